''' <summary>
''' Supplies fixed XAML text: an opening and closing WrapPanel tag that callers place around
''' generated markup, and, through SyntaxColor, a set of resource references for colouring the parts
''' of that markup.
''' </summary>
Public Class clsTheme

    ''' <summary>
    ''' The tag declares the presentation namespace itself, so StartPanel + content + EndPanel forms
    ''' a fragment that parses on its own.
    ''' </summary>
    Private Const XAMLStartPanel As String = "<WrapPanel xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" Style=""{DynamicResource ActionRowWrap}"">"
    Private Const XAMLEndPanel As String = "</WrapPanel>"

    Public SyntaxColor As New clsThemeSyntax


    Public ReadOnly Property StartPanel As String
        Get
            Return Me.XAMLStartPanel
        End Get
    End Property

    Public ReadOnly Property EndPanel As String
        Get
            Return Me.XAMLEndPanel
        End Get
    End Property

End Class

''' <summary>
''' Each value is DynamicResource markup text meant for an attribute, so the actual brush is looked
''' up when the XAML is loaded.
''' </summary>
Public Class clsThemeSyntax
    Public Description As String = "{DynamicResource SyntaxDescription}"
    Public Text As String = "{DynamicResource SyntaxText}"

    Public IfBlock As String = "{DynamicResource SyntaxIfBlock}"
    Public IfOperator As String = "{DynamicResource SyntaxIfOperator}"
    Public IfVar As String = "{DynamicResource SyntaxIfVar}"

    Public Label As String = "{DynamicResource SyntaxLabel}"

    Public Param1 As String = "{DynamicResource SyntaxParam1}"
    Public Param2 As String = "{DynamicResource SyntaxParam2}"
    Public Param3 As String = "{DynamicResource SyntaxParam3}"
    Public Comment As String = "{DynamicResource SyntaxComment}"
    Public AssignToColor As String = "{DynamicResource SyntaxAssignTo}"
    Public Scheduled As String = "{DynamicResource SyntaxScheduled}"


End Class
