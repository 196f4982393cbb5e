Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.7.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class SheetSetSettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As SheetSetSettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New SheetSetSettings), SheetSetSettings)

        Public Shared ReadOnly Property GetDefaultInstance() As SheetSetSettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module SettingsAccessor
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.My.SheetSetSettings
            Get
                Return Global.My.SheetSetSettings.GetDefaultInstance
            End Get
        End Property
    End Module
End Namespace
