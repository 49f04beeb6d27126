' Defines two action types: a user-built custom action with a script, settings and shared-library
' details, and a MongoDB lookup action. The custom action builds markdown help and a description
' by putting setting values into its template. SetFromLibrary merges a library copy into a local
' one while keeping the local setting values, and Clone makes a copy through JSON that then has
' its setting values cleared. Both types turn themselves into JSON through ToString. Members
' marked BsonIgnore and JsonIgnore are computed, or are fields left out of both LiteDB and JSON
' storage.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports LiteDB
Imports System.Runtime.CompilerServices
Imports System.Web
Imports ThinkAutomationCoreClasses.ThinkAutomation.ExtensionMethods

''' <summary>
''' A custom action whose behaviour comes from a user script and a list of settings; sorting a list
''' of these orders them by CustomClassName.
''' </summary>
Public Class clsActionCustom
    Implements IComparable(Of clsActionCustom)

    Public Property _id As String
    ''' <summary>
    ''' Core action class type name
    ''' </summary>
    ''' <returns></returns>
    Public Property ClassName As String
    ''' <summary>
    ''' Core action class description
    ''' </summary>
    ''' <returns></returns>
    Public Property ClassDesc As String
    ''' <summary>
    ''' Core action class group name
    ''' </summary>
    ''' <returns></returns>
    Public Property ClassGroup As String
    ''' <summary>
    ''' The name of which this custom action will be referred to
    ''' </summary>
    ''' <returns></returns>
    Public Property CustomClassName As String
    ''' <summary>
    ''' Template read by ActionDescription, where %SettingName% placeholders are replaced by setting
    ''' values.
    ''' </summary>
    Public Property ActionDescriptionTemplate As String
    Public Property Settings As List(Of clsActionCustomSetting)
    Public Property SettingsWidth As Integer
    Public Property SettingsHeight As Integer
    Public Property Script As String
    ''' <summary>
    ''' ScriptLanguage 0 gives C# class casing in ScriptClassRenamed; any other value gives Visual
    ''' Basic casing.
    ''' </summary>
    Public Property ScriptLanguage As Integer
    Public Property References As List(Of String)
    Public Property Packages As clsNugetPackages
    ''' <summary>
    ''' The script timeout in seconds
    ''' </summary>
    ''' <returns></returns>
    Public Property Timeout As Integer
    ''' <summary>
    ''' Assigns the script result output to this field.
    ''' </summary>
    ''' <returns></returns>
    Public Property AssignReturnValueTo As String

    ''' <summary>
    ''' Shared library class properties
    ''' </summary>
    ''' <returns></returns>
    Public Property ServerUid As String
    Public Property Author As String
    Public Property AuthorName As String
    Public Property Version As Integer
    Public Property CreatedByUserName As String
    Public Property CreatedDate As DateTime
    Public Property LastEditedByUsername As String
    Public Property LastEditedDate As DateTime
    Public Property CanEdit As Boolean
    Public Property Published As Boolean
    Public Property UploadToAzure As Boolean
    Public Property Downloaded As Boolean
    Public Property Downloads As Integer
    Public Property HelpDetails As String
    Public Property HelpNotes As String
    Public Property Icon As String
    ''' <summary>
    ''' Filled with the library action's _id by SetFromLibrary and added to the end of the class
    ''' name made by ScriptClassRenamed.
    ''' </summary>
    Public Property LibraryId As String
    Public Property ScriptForm As String
    Public Property ScriptFormLanguage As Integer
    Public Property ScriptFormReferences As List(Of String)
    Public Property ScriptFormPackages As clsNugetPackages

    ''' <summary>
    ''' Each new instance gets a fresh _id. Packages, ScriptFormReferences and ScriptFormPackages
    ''' are not set here, so they stay Nothing until assigned.
    ''' </summary>
    Public Sub New()
        'Action
        ClassName = "Custom"
        ClassDesc = "Custom Action"
        ClassGroup = "Custom Actions"
        CustomClassName = "Custom1"
        ActionDescriptionTemplate = ""
        SettingsWidth = 400
        SettingsHeight = 300
        Script = ""
        Timeout = 10
        AssignReturnValueTo = ""

        'These are properties defined when the class is moved to the shared custom action library
        ServerUid = ""
        Author = ""
        AuthorName = ""
        CreatedByUserName = ""
        LastEditedByUsername = ""
        CanEdit = True
        HelpDetails = ""
        HelpNotes = ""
        Icon = "f4fe"
        LibraryId = ""
        ScriptForm = ""

        _id = UniqueKey()
        References = New List(Of String)
        Settings = New List(Of clsActionCustomSetting)
    End Sub

    ''' <summary>
    ''' Starter C# script; its class name ThinkAutomationScript is the text that ScriptClassRenamed
    ''' searches for.
    ''' </summary>
    <BsonIgnore, JsonIgnore> Public ReadOnly Property DefaultScriptCSharp As String
        Get
            Return <String>using System;
using System.Text;
using System.Collections.Generic;
using ThinkAutomationCoreClasses.Scripting;

public class ThinkAutomationScript
{
    public string execute(actionSettings settings, currentMessage message)
    {
        try
        {
            // Action execution code
            // Get custom action settings using settings.value("settingname")
            // Get extracted fields/variable values using message.GetValue("name")
            // Set extracted fields/variable values using message.SetValue("name","value")

            return "";

        }
        catch (Exception e)
        {
            // Pass the error back to the automation log
            message.AddErrorToLog(e.Message);
            return "";
        }
    }
}
</String>.Value
        End Get
    End Property

    ''' <summary>
    ''' Visual Basic counterpart of DefaultScriptCSharp, with the same class name and execute
    ''' signature.
    ''' </summary>
    <BsonIgnore, JsonIgnore> Public ReadOnly Property DefaultScriptVisualBasic As String
        Get
            Return <String>Imports System
Imports System.Text
Imports System.Collections.Generic
Imports ThinkAutomationCoreClasses.Scripting

Public Class ThinkAutomationScript

    Public Function execute(ByVal settings As actionSettings, message As currentMessage) As String
        Try

            ' Action execution code
            ' Get custom action settings using settings.value("settingname")
            ' Get extracted fields/variable values using message.GetValue("name")
            ' Set extracted fields/variable values using message.SetValue("name","value")

            Return ""

        Catch e As Exception
            ' Pass the error back to the automation log
            message.AddErrorToLog(e.Message)
            Return ""
        End Try
    End Function

End Class
</String>.Value
        End Get
    End Property

    ''' <summary>
    ''' Builds help text: a level-two title from ClassDesc, or a "Details" heading when NoHeader is
    ''' set, then HelpDetails, the visible settings and any notes. An exception returns "" instead
    ''' of partial text; for example, a Nothing HelpNotes makes .Length throw.
    ''' </summary>
    <BsonIgnore, JsonIgnore> Public ReadOnly Property HelpMarkdown(Optional NoHeader As Boolean = False) As String
        Get
            Try
                Dim ms As New System.Text.StringBuilder

                If Not NoHeader Then
                    ms.AppendLine($"## {ClassDesc.EscapeMarkDown}")
                    ms.AppendLine("")
                Else
                    ms.AppendLine($"### Details")
                    ms.AppendLine("")
                End If

                ms.AppendLine(HelpDetails)

                If Settings.Count > 0 Then
                    Dim LookFor As String = ""
                    ms.AppendLine($"### Settings")
                    ms.AppendLine("  ")

                    For Each aSetting In Settings
                        ' Hidden settings are left out of the help entirely.
                        If aSetting.InputType = ActionSettingInputType.inputHidden Then
                            Continue For
                        End If
                        ' The trailing two spaces force a markdown line break, so label and help
                        ' text go on separate lines.
                        ms.AppendLine($"**{aSetting.Label.EscapeMarkDown}** ({aSetting.Name}) {IIf(aSetting.IsRequired, "*(Required)*", "")}  ")
                        LookFor = aSetting.HelpText.Trim
                        ' An assign-to combo with no help text gets the default text "Assign to
                        ' variable" rather than an empty line.
                        If LookFor.Length = 0 And aSetting.InputType = ActionSettingInputType.inputComboAssignTo Then
                            LookFor = "Assign to variable"
                        End If
                        If LookFor.Length > 0 Then ms.AppendLine($"{LookFor}")
                        ms.AppendLine("  ")

                    Next
                    ms.AppendLine("  ")
                End If
                If HelpNotes.Length > 0 Then
                    ms.AppendLine("  ")
                    ms.AppendLine($"### Notes")
                    ms.AppendLine($"{HelpNotes}")
                    ms.AppendLine("  ")
                End If

                Return ms.ToString

            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the description from the template markup, plus the assign-to markup when
    ''' AssignReturnValueTo is set. Any exception, such as a Nothing template field, yields "".
    ''' </summary>
    <BsonIgnore, JsonIgnore> Public ReadOnly Property ActionDescription As String
        Get
            Try
                Dim res As String = MarkupFromTemplate(Me.ActionDescriptionTemplate)
                If Me.AssignReturnValueTo.Length > 0 Then
                    res += MarkUpAssignTo(Me.AssignReturnValueTo, "Assign Return Value To")
                End If
                If res.Length > 0 Then
                    'Replace the settings placeholders with the value
                    For Each aSetting In Me.Settings
                        ' Matches regardless of case. For example, a setting named Email with
                        ' value "x" turns both %Email% and %email% into "x". This also covers
                        ' placeholders in the assign-to markup.
                        res = Replace(res, $"%{aSetting.Name}%", aSetting.Value, , , CompareMethod.Text)
                    Next
                End If
                Return res
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Refreshes this action from its library definition while keeping the values the user entered.
    ''' SetScript copies the script, language, timeout, references and packages. Otherwise the form
    ''' script is copied only when SetFormScript is set, and Script, HelpDetails and HelpNotes are
    ''' cleared. A Nothing library action returns with nothing changed.
    ''' </summary>
    Public Sub SetFromLibrary(LibraryCustomAction As clsActionCustom, Optional SetScript As Boolean = False, Optional SetFormScript As Boolean = False)
        Try
            Dim LocalBackup As List(Of clsActionCustomSetting)
            Dim AOld As clsActionCustomSetting
            Dim ANew As clsActionCustomSetting
            Dim ALocalCopy As clsActionCustomSetting

            If LibraryCustomAction Is Nothing Then Exit Sub

            'Main properties not editable by the user
            Me.ActionDescriptionTemplate = LibraryCustomAction.ActionDescriptionTemplate
            Me.SettingsHeight = LibraryCustomAction.SettingsHeight
            Me.SettingsWidth = LibraryCustomAction.SettingsWidth
            Me.CustomClassName = LibraryCustomAction.CustomClassName
            Me.ClassDesc = LibraryCustomAction.ClassDesc
            Me.LibraryId = LibraryCustomAction._id

            'Copy the script only the first time
            If SetScript Then
                ' References is assigned rather than copied, so this action and the library object
                ' then share the same list.
                Me.Script = LibraryCustomAction.Script
                Me.ScriptLanguage = LibraryCustomAction.ScriptLanguage
                Me.Timeout = LibraryCustomAction.Timeout
                Me.References = LibraryCustomAction.References
                Me.Packages = LibraryCustomAction.Packages
            Else
                If SetFormScript Then
                    Me.ScriptForm = LibraryCustomAction.ScriptForm
                    Me.ScriptFormLanguage = LibraryCustomAction.ScriptFormLanguage
                    Me.ScriptFormReferences = LibraryCustomAction.ScriptFormReferences
                    Me.ScriptFormPackages = LibraryCustomAction.ScriptFormPackages
                Else
                    'Removes the form script form the custom action
                    Me.ScriptForm = ""
                End If
                'If we are not deploying the script then we remove the default script and the help
                Me.Script = ""
                Me.HelpDetails = ""
                Me.HelpNotes = ""
            End If

            'Changes the settings collection, keeping the local values
            LocalBackup = New List(Of clsActionCustomSetting)
            ' The old settings are kept in a separate list because Me.Settings is replaced with a
            ' new list below.
            For Each AOld In Me.Settings
                LocalBackup.Add(AOld)
            Next
            ' The rebuilt list follows the library's settings and their order. Local settings with
            ' no matching library name are dropped.
            Me.Settings = New List(Of clsActionCustomSetting)
            'Copies the library setting to the settings list
            For Each ANew In LibraryCustomAction.Settings
                'Slightly round about way of doing it. Is similar to a merge.
                ALocalCopy = ANew.Clone
                For Each AOld In LocalBackup
                    ' Names are matched without regard to case, and the first match wins. For
                    ' example, a local "Email" holding "x" gives its value and OAuthSettings to a
                    ' library "email".
                    If AOld.Name.ToLower = ANew.Name.ToLower Then
                        ALocalCopy.Value = AOld.Value
                        ALocalCopy.OAuthSettings = AOld.OAuthSettings
                        Exit For
                    End If
                Next
                Me.Settings.Add(ALocalCopy)
            Next
        Catch
            SystemError("clsActionCustom.SetFromLibrary")
        End Try
    End Sub

    ''' <summary>
    ''' Renames the script class so each library action gets its own class name. The search ignores
    ''' case, so the Visual Basic "Public Class ThinkAutomationScript" is found too. For example,
    ''' ScriptLanguage 0 with LibraryId "abc" gives "public class TaCustomabc".
    ''' </summary>
    <BsonIgnore, JsonIgnore> Public ReadOnly Property ScriptClassRenamed As String
        Get
            Return Me.Script.ReplaceCaseInsensitive("public class ThinkAutomationScript", $"{IIf(Me.ScriptLanguage = 0, "public class TaCustom", "Public Class TaCustom")}{Me.LibraryId}")
        End Get
    End Property

    ''' <summary>
    ''' JSON form uses the shared JsonSettings; JsonIgnore members are not included.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

    ''' <summary>
    ''' Empties the value of every setting through ClearValue; failures are reported through
    ''' SystemError.
    ''' </summary>
    Public Sub ClearSettings()
        'This has been added to support the Azure library. It is not intenderd to be called during an automation
        Try
            For Each aSetting In Settings
                aSetting.ClearValue()
            Next
        Catch
            SystemError("clsActionCustom.ClearSettings")
        End Try
    End Sub
    ''' <summary>
    ''' Makes a deep copy by turning this action into JSON and reading it back, so _id is kept while
    ''' CompiledScript and CompileFailed are not carried over. The copy then has all setting values
    ''' cleared. Returns Nothing if either step fails.
    ''' </summary>
    Public Function Clone() As clsActionCustom
        Try
            Dim res As clsActionCustom
            res = JsonConvert.DeserializeObject(Of clsActionCustom)(JsonConvert.SerializeObject(Me, JsonSettings))
            res.ClearSettings()
            Return res
        Catch
            SystemError("clsactionCustom.Clone")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Orders by CustomClassName using String.CompareTo, which follows the current culture. A
    ''' Nothing argument counts as equal, giving 0.
    ''' </summary>
    Public Function CompareTo(other As clsActionCustom) As Integer _
    Implements IComparable(Of clsActionCustom).CompareTo
        If other Is Nothing Then
            Return 0
        End If
        Return Me.CustomClassName.CompareTo(other.CustomClassName)
    End Function

    ''' <summary>
    ''' Script object held only in memory; it is neither stored in LiteDB nor written to JSON.
    ''' </summary>
    <BsonIgnore>
    <JsonIgnore>
    Public CompiledScript As Object

    ''' <summary>
    ''' In-memory flag, also left out of both LiteDB and JSON.
    ''' </summary>
    <BsonIgnore>
    <JsonIgnore>
    Public CompileFailed As Boolean
End Class

''' <summary>
''' Settings for looking up documents in a MongoDB collection. Defaults point at a local server with
''' a match-all query, an empty projection, a sort by _id ascending and a limit of 1.
''' </summary>
Public Class clsActionDatabaseLookupMongo

    Public Property _id As String
    ''' <summary>
    ''' Core action class type name
    ''' </summary>
    ''' <returns></returns>
    Public Property ClassName As String
    ''' <summary>
    ''' Core action class description
    ''' </summary>
    ''' <returns></returns>
    Public Property ClassDesc As String
    ''' <summary>
    ''' Core action class group name
    ''' </summary>
    ''' <returns></returns>
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String

    Public Property ConnectionString As String
    Public Property DatabaseName As String
    Public Property CollectionName As String
    Public Property Query As String
    Public Property Projection As String
    Public Property Sort As String
    Public Property Limit As Integer
    Public Property OutputMode As Integer
    Public Property AssignTo As String

    Public Sub New()
        'Core action class properties
        ClassName = "DatabaseLookupMongo"
        ClassDesc = "Lookup From A MongoDB Database"
        ClassGroup = "Data"

        'Class properties
        ConnectionString = "mongodb://localhost:27017"
        DatabaseName = ""
        CollectionName = ""
        Query = "{}"
        Projection = "{}"
        Sort = "{ ""_id"": 1 }"
        Limit = 1
        AssignTo = ""
        'Class variables
        _id = TGlobals.UniqueKey
    End Sub

    ''' <summary>
    ''' Builds a marked-up summary of the lookup. On Error Resume Next means a failing step is
    ''' skipped and the later parts are still added. An empty Query or Projection, or a Limit of 0
    ''' or less, leaves that part out.
    ''' </summary>
    <BsonIgnore, JsonIgnore> Public ReadOnly Property ActionDescription As String
        Get
            On Error Resume Next
            Dim res As String = TGlobals.MarkUp($"Database {Me.DatabaseName}", TGlobals.Theme.SyntaxColor.Param1)
            res += TGlobals.MarkUp("Collection") + TGlobals.MarkUp(Me.CollectionName, TGlobals.Theme.SyntaxColor.Param1)
            If Me.Query.Length > 0 Then res += TGlobals.MarkUp("Query") + TGlobals.MarkUp(Me.Query, TGlobals.Theme.SyntaxColor.Param2)
            If Me.Projection.Length > 0 Then res += TGlobals.MarkUp("Projection") + TGlobals.MarkUp(Me.Projection, TGlobals.Theme.SyntaxColor.Param2)
            If Me.Limit > 0 Then res += TGlobals.MarkUp("Limit") + TGlobals.MarkUp(Me.Limit.ToString, TGlobals.Theme.SyntaxColor.Param3)
            res += TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
            Return res
        End Get
    End Property

    ''' <summary>
    ''' JSON form of this action, using the shared JsonSettings.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
