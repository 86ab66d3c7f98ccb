' The viewer window's user settings (My.Settings), as the settings designer generates them from
' Settings.settings.
Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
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
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property CustomResForcedBugCleared() As Boolean
            Get
                Return CType(Me("CustomResForcedBugCleared"), Boolean)
            End Get
            Set(value As Boolean)
                Me("CustomResForcedBugCleared") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0.1")>
        Public Property CutViewCustomCellSize() As String
            Get
                Return CType(Me("CutViewCustomCellSize"), String)
            End Get
            Set(value As String)
                Me("CutViewCustomCellSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("4")>
        Public Property CutViewEndmillDiam() As String
            Get
                Return CType(Me("CutViewEndmillDiam"), String)
            End Get
            Set(value As String)
                Me("CutViewEndmillDiam") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CutViewLastOrientation() As String
            Get
                Return CType(Me("CutViewLastOrientation"), String)
            End Get
            Set(value As String)
                Me("CutViewLastOrientation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property CutViewMachineView() As Boolean
            Get
                Return CType(Me("CutViewMachineView"), Boolean)
            End Get
            Set(value As Boolean)
                Me("CutViewMachineView") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property CutViewMeshColorMode() As Integer
            Get
                Return CType(Me("CutViewMeshColorMode"), Integer)
            End Get
            Set(value As Integer)
                Me("CutViewMeshColorMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property CutViewPreferredView() As Boolean
            Get
                Return CType(Me("CutViewPreferredView"), Boolean)
            End Get
            Set(value As Boolean)
                Me("CutViewPreferredView") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property CutViewResolution() As Integer
            Get
                Return CType(Me("CutViewResolution"), Integer)
            End Get
            Set(value As Integer)
                Me("CutViewResolution") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>
        Public Property CutViewResolutionTrying() As Integer
            Get
                Return CType(Me("CutViewResolutionTrying"), Integer)
            End Get
            Set(value As Integer)
                Me("CutViewResolutionTrying") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property CutViewShowGrid() As Boolean
            Get
                Return CType(Me("CutViewShowGrid"), Boolean)
            End Get
            Set(value As Boolean)
                Me("CutViewShowGrid") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("210, 190, 160")>
        Public Property CutViewStockColour() As Global.System.Drawing.Color
            Get
                Return CType(Me("CutViewStockColour"), Global.System.Drawing.Color)
            End Get
            Set(value As Global.System.Drawing.Color)
                Me("CutViewStockColour") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("5")>
        Public Property CutViewStockMargin() As String
            Get
                Return CType(Me("CutViewStockMargin"), String)
            End Get
            Set(value As String)
                Me("CutViewStockMargin") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("20")>
        Public Property CutViewStockThickness() As String
            Get
                Return CType(Me("CutViewStockThickness"), String)
            End Get
            Set(value As String)
                Me("CutViewStockThickness") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property CutViewToolProfile() As Integer
            Get
                Return CType(Me("CutViewToolProfile"), Integer)
            End Get
            Set(value As Integer)
                Me("CutViewToolProfile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("90")>
        Public Property CutViewVBitAngle() As Double
            Get
                Return CType(Me("CutViewVBitAngle"), Double)
            End Get
            Set(value As Double)
                Me("CutViewVBitAngle") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property CutViewZ0AtBed() As Boolean
            Get
                Return CType(Me("CutViewZ0AtBed"), Boolean)
            End Get
            Set(value As Boolean)
                Me("CutViewZ0AtBed") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property DisplayUnitsMode() As Integer
            Get
                Return CType(Me("DisplayUnitsMode"), Integer)
            End Get
            Set(value As Integer)
                Me("DisplayUnitsMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property JobTypeOverride() As Integer
            Get
                Return CType(Me("JobTypeOverride"), Integer)
            End Get
            Set(value As Integer)
                Me("JobTypeOverride") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property LiveFollowJob() As Boolean
            Get
                Return CType(Me("LiveFollowJob"), Boolean)
            End Get
            Set(value As Boolean)
                Me("LiveFollowJob") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property ShowToolModel() As Boolean
            Get
                Return CType(Me("ShowToolModel"), Boolean)
            End Get
            Set(value As Boolean)
                Me("ShowToolModel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ToolModelDefaultApplied() As Boolean
            Get
                Return CType(Me("ToolModelDefaultApplied"), Boolean)
            End Get
            Set(value As Boolean)
                Me("ToolModelDefaultApplied") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.DRANEDEX.My.MySettings
            Get
                Return Global.DRANEDEX.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
