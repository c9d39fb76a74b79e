Option Strict On
Option Explicit On


Namespace My
    
    ''' <summary>
    ''' HideModuleName lets code reach this property as My.Settings instead of
    ''' My.MySettingsProperty.Settings, and DebuggerNonUserCode keeps the debugger from stepping
    ''' into this module when stepping through calling code.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        ''' <summary>
        ''' Exposes the single synchronized MySettings.Default instance as My.Settings.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.CommOPCHart.My.MySettings
            Get
                Return Global.CommOPCHart.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
