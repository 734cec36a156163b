Option Strict On
Option Explicit On

' The My.Settings property that MySettings.Designer.vb is generated with (Settings.settings holds no entries).
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.PFUpdate.My.MySettings
            Get
                Return Global.PFUpdate.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
