Imports Battle
Namespace Global.App.Config

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend NotInheritable Class AppSettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As AppSettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New AppSettings), AppSettings)

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub New()
            MyBase.New()
        End Sub

        Public Shared ReadOnly Property [Default]() As AppSettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace
