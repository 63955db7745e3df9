Imports Newtonsoft.Json

''' <summary>
''' Root object that LoadAppConfig builds from the decrypted settings JSON. Both lists are created
''' with the instance, so a new object starts with empty lists rather than Nothing.
''' </summary>
Public Class clsAppConfig

    Public Property SiteList As List(Of clsAppConfigSite) = New List(Of clsAppConfigSite)
    ''' <summary>
    ''' Holds only a file name. LoadAppConfig joins it to the LogFilePath app setting, or to
    ''' C:\BridgeData when that setting is absent.
    ''' </summary>
    Public Property LogFileName As String
    Public Property SiteKeyList As List(Of String) = New List(Of String)

End Class

''' <summary>
''' One entry per site. LoadAppConfig copies each value onto a SitePMSDataProcessor and calls Trim
''' on SiteCode, SiteKey, SiteUsername and SitePassword, so those four must not be Nothing.
''' </summary>
Public Class clsAppConfigSite

    Public Property SiteName As String
    Public Property SiteKey As String
    Public Property SiteCode As String
    Public Property SiteUsername As String
    Public Property SitePassword As String
    Public Property FileFormatType As String
    Public Property PMSDataFilePath As String
    ''' <summary>
    ''' When absent, LoadAppConfig uses Result.dat in the folder of PMSDataFilePath.
    ''' </summary>
    Public Property ResultDataFilePath As String
    Public Property StorLogixInterfaceCopyFilePath As String

    Public Property LeaveUnitName As Boolean
    Public Property ConvertTrailingQ_Z As Boolean
    Public Property DontUseUnitNameForFirstNameWhenMissing As Boolean
    Public Property SuspendUserOnlyAfterAllUnitsSuspended As Boolean
    Public Property AllowMultipleCodesOnUnit As Boolean
    Public Property EasyCodeOption As String
    Public Property EnableAddingUnits As Boolean
    ' On unless the settings file turns it off; the window writes no such key.
    Public Property EnableVacateConflictedTenants As Boolean = True

End Class

''' <summary>
''' LoadAppConfig adds one of these per site, in the same order as the processors, so a processor's
''' StatusListIndex points at its own row.
''' </summary>
Public Class clsAppStatusSite

    Public Property SiteCode As String
    Public Property SiteName As String
    Public Property State As String
    Public Property RecordCount As Integer
    Public Property ErrorCount As Integer
    Public Property LastProcessTime As Date

End Class

Public Class clsAPIProcessData

    Public VersionInfo As String
    Public ProcessData As Boolean
    Public DataRecords As List(Of String) = New List(Of String)

End Class

Public Class clsAPIProcessResultInfo

    Public VersionInfo As String
    Public DataRecords As List(Of String) = New List(Of String)

End Class
