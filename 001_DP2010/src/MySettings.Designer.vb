<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0"),  _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
    
    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property WriteToLogfile() As Boolean
        Get
            Return CType(Me("WriteToLogfile"),Boolean)
        End Get
        Set
            Me("WriteToLogfile") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipSlideProperties() As Boolean
        Get
            Return CType(Me("ShowTipSlideProperties"),Boolean)
        End Get
        Set
            Me("ShowTipSlideProperties") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipConnectionsList() As Boolean
        Get
            Return CType(Me("ShowTipConnectionsList"),Boolean)
        End Get
        Set
            Me("ShowTipConnectionsList") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipPresentationProperties() As Boolean
        Get
            Return CType(Me("ShowTipPresentationProperties"),Boolean)
        End Get
        Set
            Me("ShowTipPresentationProperties") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipSnapShotGeneration() As Boolean
        Get
            Return CType(Me("ShowTipSnapShotGeneration"),Boolean)
        End Get
        Set
            Me("ShowTipSnapShotGeneration") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipSlideScrolling() As Boolean
        Get
            Return CType(Me("ShowTipSlideScrolling"),Boolean)
        End Get
        Set
            Me("ShowTipSlideScrolling") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeTextbox() As Boolean
        Get
            Return CType(Me("ShowTipShapeTextbox"),Boolean)
        End Get
        Set
            Me("ShowTipShapeTextbox") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeTable() As Boolean
        Get
            Return CType(Me("ShowTipShapeTable"),Boolean)
        End Get
        Set
            Me("ShowTipShapeTable") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeChart() As Boolean
        Get
            Return CType(Me("ShowTipShapeChart"),Boolean)
        End Get
        Set
            Me("ShowTipShapeChart") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeClock() As Boolean
        Get
            Return CType(Me("ShowTipShapeClock"),Boolean)
        End Get
        Set
            Me("ShowTipShapeClock") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapePicture() As Boolean
        Get
            Return CType(Me("ShowTipShapePicture"),Boolean)
        End Get
        Set
            Me("ShowTipShapePicture") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeClear() As Boolean
        Get
            Return CType(Me("ShowTipShapeClear"),Boolean)
        End Get
        Set
            Me("ShowTipShapeClear") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeTableRangeSelection() As Boolean
        Get
            Return CType(Me("ShowTipShapeTableRangeSelection"),Boolean)
        End Get
        Set
            Me("ShowTipShapeTableRangeSelection") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipConnectionsRefresh() As Boolean
        Get
            Return CType(Me("ShowTipConnectionsRefresh"),Boolean)
        End Get
        Set
            Me("ShowTipConnectionsRefresh") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeObject() As Boolean
        Get
            Return CType(Me("ShowTipShapeObject"),Boolean)
        End Get
        Set
            Me("ShowTipShapeObject") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeMeter() As Boolean
        Get
            Return CType(Me("ShowTipShapeMeter"),Boolean)
        End Get
        Set
            Me("ShowTipShapeMeter") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeAudio() As Boolean
        Get
            Return CType(Me("ShowTipShapeAudio"),Boolean)
        End Get
        Set
            Me("ShowTipShapeAudio") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeVideo() As Boolean
        Get
            Return CType(Me("ShowTipShapeVideo"),Boolean)
        End Get
        Set
            Me("ShowTipShapeVideo") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property DisableMenu() As Boolean
        Get
            Return CType(Me("DisableMenu"),Boolean)
        End Get
        Set
            Me("DisableMenu") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ShowTipShapePointer() As Boolean
        Get
            Return CType(Me("ShowTipShapePointer"),Boolean)
        End Get
        Set
            Me("ShowTipShapePointer") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property FacebookAccessToken() As String
        Get
            Return CType(Me("FacebookAccessToken"),String)
        End Get
        Set
            Me("FacebookAccessToken") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUsedForecastIOAPISecretKey() As String
        Get
            Return CType(Me("LastUsedForecastIOAPISecretKey"),String)
        End Get
        Set
            Me("LastUsedForecastIOAPISecretKey") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUsedForecastIOLongitude() As String
        Get
            Return CType(Me("LastUsedForecastIOLongitude"),String)
        End Get
        Set
            Me("LastUsedForecastIOLongitude") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUsedForecastIOLatitude() As String
        Get
            Return CType(Me("LastUsedForecastIOLatitude"),String)
        End Get
        Set
            Me("LastUsedForecastIOLatitude") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUsedFacebookURL() As String
        Get
            Return CType(Me("LastUsedFacebookURL"),String)
        End Get
        Set
            Me("LastUsedFacebookURL") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUsedRSSURL() As String
        Get
            Return CType(Me("LastUsedRSSURL"),String)
        End Get
        Set
            Me("LastUsedRSSURL") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUsedWeatherLocation() As String
        Get
            Return CType(Me("LastUsedWeatherLocation"),String)
        End Get
        Set
            Me("LastUsedWeatherLocation") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property LightWeightChartProcessing() As Boolean
        Get
            Return CType(Me("LightWeightChartProcessing"),Boolean)
        End Get
        Set
            Me("LightWeightChartProcessing") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeGraph() As Boolean
        Get
            Return CType(Me("ShowTipShapeGraph"),Boolean)
        End Get
        Set
            Me("ShowTipShapeGraph") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property CleanupPowerPointTemporaryFiles() As Boolean
        Get
            Return CType(Me("CleanupPowerPointTemporaryFiles"),Boolean)
        End Get
        Set
            Me("CleanupPowerPointTemporaryFiles") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("1440")>  _
    Public Property CleanupPowerPointOlderThan() As Double
        Get
            Return CType(Me("CleanupPowerPointOlderThan"),Double)
        End Get
        Set
            Me("CleanupPowerPointOlderThan") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUsedMicrosoftYammerToken() As String
        Get
            Return CType(Me("LastUsedMicrosoftYammerToken"),String)
        End Get
        Set
            Me("LastUsedMicrosoftYammerToken") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUsedOPCServer() As String
        Get
            Return CType(Me("LastUsedOPCServer"),String)
        End Get
        Set
            Me("LastUsedOPCServer") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastUsedWeatherLanguage() As String
        Get
            Return CType(Me("LastUsedWeatherLanguage"),String)
        End Get
        Set
            Me("LastUsedWeatherLanguage") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowTipShapeWebsitePicture() As Boolean
        Get
            Return CType(Me("ShowTipShapeWebsitePicture"),Boolean)
        End Get
        Set
            Me("ShowTipShapeWebsitePicture") = value
        End Set
    End Property
End Class
