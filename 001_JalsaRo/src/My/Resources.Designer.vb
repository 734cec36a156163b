Option Strict On
Option Explicit On

' My.Resources: the entries of My\Resources.resx (the images are blank placeholders).
Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JalsaRo.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Application_Main_Name() As String
            Get
                Return ResourceManager.GetString("Application_Main_Name")
            End Get
        End Property

        Friend ReadOnly Property MessageOtherUsersRunningProcess() As String
            Get
                Return ResourceManager.GetString("MessageOtherUsersRunningProcess")
            End Get
        End Property

        Friend ReadOnly Property RenmeNia() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("RenmeNia"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Icon_Default() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Icon_Default"), Global.System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
