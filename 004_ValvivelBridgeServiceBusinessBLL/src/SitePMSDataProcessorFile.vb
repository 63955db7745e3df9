Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class SitePMSDataProcessor
    ''' <summary>
    ''' One pass over one export file: sign in, load the cloud's state, sync every record, report
    ''' to the API and write the result file. The file is deleted whatever the outcome.
    ''' </summary>
    Private Sub ProcessPMSDataFile(ByVal FilePath As String)
        ' Each pass starts with new upload containers and zeroed counters, so nothing from an
        ' earlier file reaches this file's uploads or result file.
        pmsdata = New clsAPIProcessData
        pmsdataresult = New clsAPIProcessResultInfo
        ErrorCount = 0
        ErrorFirstLineID = 0
        Try
            ' The file is read before any sign-in, so PMSDataList holds every record even when
            ' sign-in fails. That is why a refused sign-in still reports a count, as in "4,1,0".
            ReadPMSDataFile(FilePath)
            ' Sign-in happens only once the cached token has expired. Any nonzero GetToken return
            ' throws, which skips every later cloud call and leaves the catch to record the
            ' message.
            If ApiManager.TokenExpires < Now Then
                If ApiManager.GetToken(False, SiteKey, ClientID, APIKey, APISiteURL, SiteCode, SiteUsername, SitePassword) <> 0 Then
                    Throw New Exception("Sign in failed")
                End If
                ' When the endpoint lookup returns a regional URL, the manager is replaced by one
                ' bound to that URL and sign-in is repeated there. An empty URL keeps the first
                ' manager.
                regionalUrl = ApiManager.GetEndpoints(SiteKey, ClientID, APIKey, APISiteURL)
                If Not String.IsNullOrEmpty(regionalUrl) Then
                    ApiManager = New ApiManager(regionalUrl, LogManager)
                    If ApiManager.GetToken(False, SiteKey, ClientID, APIKey, regionalUrl, SiteCode, SiteUsername, SitePassword) <> 0 Then
                        Throw New Exception("Sign in failed at " & regionalUrl)
                    End If
                End If
            End If
            ' The cloud's current state is loaded into the shared lists first, because RepairUsers
            ' and ProcessPMSData work against these lists.
            ApiManager.GetAllAccessLevels(AccessLevelList)
            ApiManager.GetAllUsers(UserList)
            ApiManager.GetAllUnits(UnitList)
            ApiManager.GetAllCards(CardList)
            ApiManager.GetAllUserToUnits(UserToUnitList)
            ApiManager.GetAllCardToUnits(CardToUnitList)
            ApiManager.GetAllUserToAccessLevels(UserToAccessLevelList)
            RepairUsers()
            ProcessPMSData()
            ' Processed data is uploaded before the result, and the result's VersionInfo is copied
            ' from it.
            ApiManager.APIInsertProcessedData(pmsdata)
            pmsdataresult.VersionInfo = pmsdata.VersionInfo
            ApiManager.APIInsertProcessedDataResult(pmsdataresult)
        Catch ex As Exception
            ' Whatever throws in the block counts as one error and leaves ErrorFirstLineID as it
            ' stood.
            LogManager.LogError($"ex.Message={ex.Message}")
            pmsdataresult.DataRecords.Add($"ex.Message={ex.Message}")
            ErrorCount += 1
            StatusUpdate_IncrementErrorCount()
        End Try
        Try
            ' The result file starts with the header "records,errors,first error line", then one
            ' "unit,status,name" line per record, then the collected data records, including any
            ' exception message.
            Dim ResultLines As New List(Of String) From {$"{PMSDataList.Count},{ErrorCount},{ErrorFirstLineID}"}
            For Each thisItem As clsPMSDataElements In PMSDataList
                ResultLines.Add($"{thisItem.UnitInfo.UnitName},{thisItem.resultStatus},{thisItem.resultName}")
            Next
            ResultLines.AddRange(pmsdataresult.DataRecords)
            File.WriteAllLines(ResultDataFilePath, ResultLines)
        Catch ex As Exception
            LogManager.LogError($"ex.Message={ex.Message}")
        Finally
            ' The export file is deleted even when building or writing the result file failed.
            My.Computer.FileSystem.DeleteFile(FilePath)
        End Try
    End Sub
End Class
