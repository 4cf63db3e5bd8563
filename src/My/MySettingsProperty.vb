Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming the module, and
    ''' DebuggerNonUserCode makes the debugger step over this code.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module MySettingsProperty

        ''' <summary>
        ''' The property has no setter, so callers can change individual settings but cannot replace
        ''' the returned settings object.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.LorroZa.Tools.Setup.My.MySettings
            Get
                ' Every caller gets the same shared MySettings.Default instance.
                Return Global.LorroZa.Tools.Setup.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
