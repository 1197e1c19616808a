Option Strict On
Option Explicit On

Namespace SheetSetResources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.9.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend NotInheritable Class UserSettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As UserSettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New UserSettings()),UserSettings)
        
        Public Shared Function GetInstance() As UserSettings
            Return defaultInstance
        End Function
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property SavedText() As String
            Get
                Return CType(Me(ResourceStrings.SavedTextKey()),String)
            End Get
            Set
                Me(ResourceStrings.SavedTextKey()) = value
            End Set
        End Property
    End Class
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsModule
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As UserSettings
            Get
                Return UserSettings.GetInstance()
            End Get
        End Property
    End Module
End Namespace
