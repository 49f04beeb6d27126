''' <summary>
''' Holds a user script in C# or Visual Basic, along with its assembly references, packages,
''' timeout, description and the variable that receives its return value. Both default templates
''' define a class ThinkAutomationScript whose execute method takes the current message and returns
''' a string. ScriptClassRenamed rewrites that class header to TaS followed by this action's _id, so
''' each action gets its own class name. CompiledScript is a runtime-only slot that neither JSON nor
''' LiteDB stores.
''' </summary>
Public Class clsActionScript

    Public Property _id As String
    Public Property ClassName As String = "Script"
    Public Property ClassDesc As String = "Execute Script"

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Common"

    Public Property Script As String = ""

    ''' <summary>
    ''' Only the value 0 is tested: in ScriptClassRenamed, 0 selects the lower-case C# header and
    ''' any other value selects the Visual Basic header.
    ''' </summary>
    Public Property ScriptLanguage As Integer

    Public Property References As List(Of String)

    ''' <summary>
    ''' The constructor does not create Packages, so it stays Nothing until it is assigned, unlike
    ''' References.
    ''' </summary>
    Public Property Packages As clsNugetPackages
    Sub New()
        _id = TGlobals.UniqueKey

        References = New List(Of String)

    End Sub

    ''' <summary>
    ''' Both serialisers ignore this field, so a copy that is stored or serialised never carries a
    ''' compiled script.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public CompiledScript As Object

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property DefaultScriptCSharp As String
        Get
            ' Inside the VB string literal, doubled quotes become single quotes, so the template
            ' returns an empty string and sends any exception message to AddErrorToLog.
            Return "using System;
using System.Text;
using ThinkAutomationCoreClasses.Scripting;

public class ThinkAutomationScript
{
    public string execute(currentMessage message)
    {
        try
        {
            // Action execution code
            // Get extracted fields/variable values using message.GetValue(""name"")
            // Set extracted fields/variable values using message.SetValue(""name"",""value"")
            return """";

        }
        catch (Exception e)
        {
            // Pass the error back to the automation log
            message.AddErrorToLog(e.Message);
            return """";
        }
    }
}
"
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property DefaultScriptVisualBasic As String
        Get
            Return "Imports System
Imports System.Text
Imports ThinkAutomationCoreClasses.Scripting

Public Class ThinkAutomationScript

    Public Function execute(message As currentMessage) As String
        Try

            ' Action execution code
            ' Get extracted fields/variable values using message.GetValue(""name"")
            ' Set extracted fields/variable values using message.SetValue(""name"",""value"")
            Return """"

        Catch e As Exception
            ' Pass the error back to the automation log
            message.AddErrorToLog(e.Message)
            Return """"
        End Try

    End Function

End Class"
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get

            Dim _desc As String
            ' The description is shown in parentheses only when it is non-empty. IIf returns
            ' Object, which is why ToString is needed.
            _desc = IIf(Description.Length > 0, TGlobals.MarkUp($"({Description})", TGlobals.Theme.SyntaxColor.IfVar), "").ToString

            _desc = _desc & TGlobals.MarkUpAssignTo(AssignReturnValueTo, "Assign Return Value To")

            Return _desc

        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ScriptClassRenamed As String
        Get
            ' The match ignores case, so the Visual Basic header "Public Class
            ' ThinkAutomationScript" is found too. For example, with _id "k1" and ScriptLanguage
            ' 0, the header becomes "public class TaSk1".
            Return Script.ReplaceCaseInsensitive("public class ThinkAutomationScript", $"{IIf(ScriptLanguage = 0, "public class TaS", "Public Class TaS")}{_id}")
        End Get
    End Property

    Public Property Description As String = ""
    Public Property Timeout As Integer = 10
    Public Property AssignReturnValueTo As String = ""
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
