' Declares project-wide public constants and fields: fixed program identity strings, a shared
' library application reference, a supported PowerPoint version number, and Boolean capability and
' OEM settings with their defaults.
Option Explicit On
Option Strict On

Module modVersionSpecific
    ''' <summary>
    ''' Starts as Nothing and must be assigned before any member is used through it.
    ''' </summary>
    Public PPLIB As PresentationPoint.Library.Application
    Public Const _ProgramGroupName As String = "DataPoint"
    Public Const _ProgramName As String = "DataPoint Standard"
    Public Const _ProductCode As String = "DP15STD"
    Public Const _ProgramCompany As String = "PresentationPoint"
    Public Const _EventLogName As String = "DataPoint"
    ''' <summary>
    ''' Unlike the constants above, this and the fields below can be changed at run time by any code
    ''' in the project.
    ''' </summary>
    Public _Language As String = "EN"
    Public _SupportedPowerPointVersion As Integer = 15
    Public _ProductCapabilities_SubscriptionBase As Boolean = False
    Public _ProductCapabilities_ShowMessageBox As Boolean = True
    Public _ProductCapabilities_NeedsEnterpriseSave As Boolean = False
    Public _ProductCapabilities_ContinuousConnectionsRefresh As Boolean = True
    Public _ProductCapabilities_ReadOnlyDataPoint As Boolean = False
    Public _ProductCapabilities_ShowFormTips As Boolean = True
    Public _ProductCapabilities_LogiPointErrors As Boolean = False
    Public _ProductCapabilities_RuntimeEdition As Boolean = False
    Public _ProductCapabilities_CanExitUnsavedPresentations As Boolean = False
    Public _ProductCapabilities_DisplayLicenseInfo As Boolean = True
    Public _ProductCapabilities_ShowEvaluationCopyTextInNonLicensedMode As Boolean = True
    Public _ProductCapabilities_AboutShowOrderButton As Boolean = True
    Public _ProductCapabilities_AboutShowActivateButton As Boolean = True
    Public _ProductCapabilities_AboutShowDeactivateButton As Boolean = True
    Public _ProductCapabilities_SnapShotSaveAs As Boolean = False
    Public _ProductCapabilities_Industrial As Boolean = False

    ''' <summary>
    ''' OEM mode is off by default, and its three text settings start empty.
    ''' </summary>
    Public _OEM_Enabled As Boolean = False
    Public _OEM_GeneralWebsite As String = ""
    Public _OEM_SupportWebsite As String = ""
    Public _OEM_CheckForUpdates As String = ""
End Module
