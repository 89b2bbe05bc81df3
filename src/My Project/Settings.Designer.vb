Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.10.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BlockToLayout___LayoutTemplateDWG() As String
            Get
                Return CType(Me("BlockToLayout___LayoutTemplateDWG"), String)
            End Get
            Set(value As String)
                Me("BlockToLayout___LayoutTemplateDWG") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BlockToLayout___AttNameForDisplay() As String
            Get
                Return CType(Me("BlockToLayout___AttNameForDisplay"), String)
            End Get
            Set(value As String)
                Me("BlockToLayout___AttNameForDisplay") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BlockToLayout___LayerFilter() As String
            Get
                Return CType(Me("BlockToLayout___LayerFilter"), String)
            End Get
            Set(value As String)
                Me("BlockToLayout___LayerFilter") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___CartBlockLayerName() As String
            Get
                Return CType(Me("CarpetToCart___CartBlockLayerName"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___CartBlockLayerName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___CartLineLayerName() As String
            Get
                Return CType(Me("CarpetToCart___CartLineLayerName"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___CartLineLayerName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___CartBlockName() As String
            Get
                Return CType(Me("CarpetToCart___CartBlockName"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___CartBlockName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___AttNameCartID() As String
            Get
                Return CType(Me("CarpetToCart___AttNameCartID"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___AttNameCartID") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___AttNameCartArea() As String
            Get
                Return CType(Me("CarpetToCart___AttNameCartArea"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___AttNameCartArea") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___AttNameCarpetCoreDiameter() As String
            Get
                Return CType(Me("CarpetToCart___AttNameCarpetCoreDiameter"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___AttNameCarpetCoreDiameter") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___CarpetBlockLayerName() As String
            Get
                Return CType(Me("CarpetToCart___CarpetBlockLayerName"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___CarpetBlockLayerName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___CarpetBlockName() As String
            Get
                Return CType(Me("CarpetToCart___CarpetBlockName"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___CarpetBlockName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___AttNameCarpetType() As String
            Get
                Return CType(Me("CarpetToCart___AttNameCarpetType"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___AttNameCarpetType") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___AttNameCarpetPos() As String
            Get
                Return CType(Me("CarpetToCart___AttNameCarpetPos"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___AttNameCarpetPos") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___AttNameCarpetLength() As String
            Get
                Return CType(Me("CarpetToCart___AttNameCarpetLength"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___AttNameCarpetLength") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___AttNameCarpetCartNumber() As String
            Get
                Return CType(Me("CarpetToCart___AttNameCarpetCartNumber"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___AttNameCarpetCartNumber") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___AttNameCarpetCartPosition() As String
            Get
                Return CType(Me("CarpetToCart___AttNameCarpetCartPosition"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___AttNameCarpetCartPosition") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___CarpetDoubleWarningLayerName() As String
            Get
                Return CType(Me("CarpetToCart___CarpetDoubleWarningLayerName"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___CarpetDoubleWarningLayerName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___CarpetMissingWarningLayerName() As String
            Get
                Return CType(Me("CarpetToCart___CarpetMissingWarningLayerName"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___CarpetMissingWarningLayerName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___ExcelBaseValuesFullFileName() As String
            Get
                Return CType(Me("CarpetToCart___ExcelBaseValuesFullFileName"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___ExcelBaseValuesFullFileName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CarpetToCart___ExcelExportFullFileName() As String
            Get
                Return CType(Me("CarpetToCart___ExcelExportFullFileName"), String)
            End Get
            Set(value As String)
                Me("CarpetToCart___ExcelExportFullFileName") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.TORTERIO.CBox.My.MySettings
            Get
                Return Global.TORTERIO.CBox.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
