Option Strict On
Option Explicit On

' My.Resources: the entries of My\Resources.resx (the request action names the utility compares).
Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LOAUtility.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ACTION_PDF_DOCUMENTS() As String
            Get
                Return ResourceManager.GetString("ACTION_PDF_DOCUMENTS")
            End Get
        End Property

        Friend ReadOnly Property ACTION_PDF_MULTIPLE_DOCUMENTS() As String
            Get
                Return ResourceManager.GetString("ACTION_PDF_MULTIPLE_DOCUMENTS")
            End Get
        End Property

        Friend ReadOnly Property ACTION_PRINT_WITH_WORD() As String
            Get
                Return ResourceManager.GetString("ACTION_PRINT_WITH_WORD")
            End Get
        End Property

        Friend ReadOnly Property ACTION_PREPARE_WORD_MAILING() As String
            Get
                Return ResourceManager.GetString("ACTION_PREPARE_WORD_MAILING")
            End Get
        End Property

        Friend ReadOnly Property ACTION_PREPARE_EXCEL_MAILING() As String
            Get
                Return ResourceManager.GetString("ACTION_PREPARE_EXCEL_MAILING")
            End Get
        End Property

        Friend ReadOnly Property ACTION_COMBINE_COMMENTS_PRINT() As String
            Get
                Return ResourceManager.GetString("ACTION_COMBINE_COMMENTS_PRINT")
            End Get
        End Property

        Friend ReadOnly Property ACTION_CREATE_EMAIL_FROM_PRECEDENT() As String
            Get
                Return ResourceManager.GetString("ACTION_CREATE_EMAIL_FROM_PRECEDENT")
            End Get
        End Property

        Friend ReadOnly Property ACTION_CONVERT_FIELDS_TO_TEXT() As String
            Get
                Return ResourceManager.GetString("ACTION_CONVERT_FIELDS_TO_TEXT")
            End Get
        End Property

    End Module
End Namespace
