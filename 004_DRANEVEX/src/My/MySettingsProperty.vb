' Exposes the application's settings object as a read-only module property that returns
' Settings.Default; the hidden module name lets callers write My.Settings directly.
Option Strict On
Option Explicit On

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.DRANEVEX.Settings
            Get
                Return Global.DRANEVEX.Settings.Default
            End Get
        End Property
    End Module
End Namespace
