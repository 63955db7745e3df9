Imports System.Configuration
Imports Newtonsoft.Json
Imports System.IO

Public Module FileParser

    ''' <summary>
    ''' Fallback folder, used when the ConfigFilePath or LogFilePath app setting is missing.
    ''' </summary>
    Const USER_PATH As String = "C:\\BridgeData"
    Const CONFIG_FILE_NAME As String = "SLCloudBridgeAppSettings.config"
    ''' <summary>
    ''' Reads the whole settings file and decrypts it as a single Base64 cipher text, then
    ''' deserializes it and sets LogFileName through ByRef. It then appends one status row and one
    ''' processor per site, both at the same position. Any exception is logged and not rethrown, so
    ''' the caller keeps whatever was added to the lists before the failure.
    ''' </summary>
    Public Sub LoadAppConfig(ByRef LogFileName As String,
                             ByVal AppStatusSiteList As List(Of clsAppStatusSite), ByVal SiteProcessorList As List(Of SitePMSDataProcessor),
                             ByVal UpdateAppStatusSiteList As SitePMSDataProcessor.AppStatusSiteListDelegate,
                             ByVal LogWrite As LogManager.LogWriteDelegate)
        Dim AppConfig As New clsAppConfig
        ' The one-argument constructor sets SiteCode to 0, so these lines log with site code "0".
        Dim log As New LogManager(LogWrite)

        Try

            Dim sFilePath As String = GetConfigFilePath()
            Dim reader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(sFilePath)
            Using reader
                Dim result = reader.ReadToEnd()

                Dim jsonStr = EncryptionHelper.Decrypt(result)

                AppConfig = JsonConvert.DeserializeObject(Of clsAppConfig)(jsonStr)
                Dim logFilepath = If(ConfigurationManager.AppSettings("LogFilePath"), USER_PATH)
                LogFileName = Path.Combine(logFilepath, AppConfig.LogFileName)

            End Using

            log.LogDebug($"Sites Count: {AppConfig.SiteList.Count}", True)

            Dim j As Integer
            For j = 0 To AppConfig.SiteList.Count - 1
                Dim site As clsAppConfigSite = AppConfig.SiteList(j)
                log.LogDebug($"Site[{j}]: SiteName: {site.SiteName}, SiteCode: {site.SiteCode}, SiteKey: {site.SiteKey}, SiteUsername: {site.SiteUsername}", True)

                Dim aSite As New clsAppStatusSite
                aSite.SiteCode = site.SiteCode.Trim
                aSite.SiteName = site.SiteName
                aSite.State = "Idle"
                aSite.RecordCount = 0
                aSite.ErrorCount = 0
                ' Equals Date.MinValue, the same value as the field's default.
                aSite.LastProcessTime = #1/1/0001#
                AppStatusSiteList.Add(aSite)
                Dim p As New SitePMSDataProcessor(site.SiteCode.Trim, LogWrite, UpdateAppStatusSiteList)
                p.SiteKey = site.SiteKey.Trim
                p.SiteUsername = site.SiteUsername.Trim
                p.SitePassword = site.SitePassword.Trim
                p.FileFormatType = site.FileFormatType
                p.PMSDataFilePath = site.PMSDataFilePath
                p.ResultDataFilePath = site.ResultDataFilePath
                If (p.ResultDataFilePath Is Nothing) Then
                    ' For example, a PMSDataFilePath of C:\Data\pms.dat gives C:\Data\Result.dat.
                    p.ResultDataFilePath = My.Computer.FileSystem.GetParentPath(site.PMSDataFilePath).ToString() & "\Result.dat"
                End If
                ' Keeps the configured path, because the loop below may rewrite PMSDataFilePath.
                p.PMSDataFilePath_org = p.PMSDataFilePath
                p.StorLogixInterfaceCopyFilePath = site.StorLogixInterfaceCopyFilePath
                p.LeaveUnitName = site.LeaveUnitName
                p.ConvertTrailingQ_Z = site.ConvertTrailingQ_Z
                p.DontUseUnitNameForFirstNameWhenMissing = site.DontUseUnitNameForFirstNameWhenMissing
                p.SuspendUserOnlyAfterAllUnitsSuspended = site.SuspendUserOnlyAfterAllUnitsSuspended
                p.AllowMultipleCodesOnUnit = site.AllowMultipleCodesOnUnit
                p.EasyCodeOption = site.EasyCodeOption
                p.EnableAddingUnits = site.EnableAddingUnits
                p.EnableVacateConflictedTenants = site.EnableVacateConflictedTenants
                ' Overrides the URL only when the app setting exists; otherwise the processor
                ' keeps its own value.
                p.APISiteURL = If(ConfigurationManager.AppSettings("APISiteURL"), p.APISiteURL)
                p.StatusListIndex = j
                SiteProcessorList.Add(p)
            Next

            'Change the import file location for later element
            For Each NewProcessor As SitePMSDataProcessor In SiteProcessorList
                For Each LaterProcessor As SitePMSDataProcessor In SiteProcessorList
                    If NewProcessor.StatusListIndex >= LaterProcessor.StatusListIndex Then Continue For
                    If NewProcessor.StorLogixInterfaceCopyFilePath <> "" Then Continue For
                    If NewProcessor.PMSDataFilePath_org.ToLower <> LaterProcessor.PMSDataFilePath_org.ToLower Then Continue For
                    NewProcessor.StorLogixInterfaceCopyFilePath = NewProcessor.PMSDataFilePath & "2"
                    LaterProcessor.PMSDataFilePath = NewProcessor.PMSDataFilePath & "2"
                Next
            Next
            log.LogDebug("Application Configuration Loaded Successfully")
        Catch ex As Exception
            ' Logs only the message. Nothing is rethrown.
            log.LogError($"ex.Message={ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Throws when the file is missing. LoadAppConfig catches that exception and logs it.
    ''' </summary>
    Private Function GetConfigFilePath() As String
        Dim config_filepath = If(ConfigurationManager.AppSettings("ConfigFilePath"), USER_PATH)
        Dim sFilePath As String = Path.Combine(config_filepath, CONFIG_FILE_NAME)
        If sFilePath Is Nothing Or My.Computer.FileSystem.FileExists(sFilePath) = False Then
            Throw New Exception($"{sFilePath} does not exist")
        End If
        Return sFilePath
    End Function
End Module
