' Typed access to the project's resources (Resources.resx), as My.Resources.X in the root
' namespace. The resources are embedded under the name ResourceManager reads (LogicalName in
' the project file).
Imports System.Resources

Namespace My.Resources

    Friend Module Resources

        Private objResourceManager As ResourceManager

        Friend ReadOnly Property ResourceManager As ResourceManager
            Get
                If objResourceManager Is Nothing Then
                    objResourceManager = New ResourceManager("ThinkAutomationCoreClasses.ThinkAutomation.Resources", GetType(Resources).Assembly)
                End If
                Return objResourceManager
            End Get
        End Property

        ''' <summary>The page of the web chat, with %tokens% that clsBootStrapTemplate fills in.</summary>
        Friend ReadOnly Property BlankChatFormTemplate As String
            Get
                Return ResourceManager.GetString("BlankChatFormTemplate")
            End Get
        End Property

        ''' <summary>Dark highlight.js theme (github-dark) as a style block.</summary>
        Friend ReadOnly Property ChatFormHighlightJS As String
            Get
                Return ResourceManager.GetString("ChatFormHighlightJS")
            End Get
        End Property

        ''' <summary>Light highlight.js theme (github) as a style block.</summary>
        Friend ReadOnly Property ChatFormHighlightJSLight As String
            Get
                Return ResourceManager.GetString("ChatFormHighlightJSLight")
            End Get
        End Property

        ''' <summary>The default e-mail CSS (light): plain element rules for the page the Markdown template makes.</summary>
        Friend ReadOnly Property github As String
            Get
                Return ResourceManager.GetString("github")
            End Get
        End Property

        ''' <summary>Words filtered out as profanity, one per line.</summary>
        Friend ReadOnly Property ProfanityWords As String
            Get
                Return ResourceManager.GetString("ProfanityWords")
            End Get
        End Property

        ''' <summary>SQL reserved words, comma separated.</summary>
        Friend ReadOnly Property ReservedWords As String
            Get
                Return ResourceManager.GetString("ReservedWords")
            End Get
        End Property

        ''' <summary>Default CSS of generated tables.</summary>
        Friend ReadOnly Property tablecss As String
            Get
                Return ResourceManager.GetString("tablecss")
            End Get
        End Property

        ''' <summary>Windows time zone ids with their standard UTC offset in minutes, "Id,minutes" per line.</summary>
        Friend ReadOnly Property TimeZones As String
            Get
                Return ResourceManager.GetString("TimeZones")
            End Get
        End Property

    End Module

End Namespace
