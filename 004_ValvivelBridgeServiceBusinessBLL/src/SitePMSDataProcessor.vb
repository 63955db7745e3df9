Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Reflection

Partial Public Class SitePMSDataProcessor
    ''' <summary>
    ''' Each instance creates its own ApiManager with the site address from the constructor, and a
    ''' value assigned to this field after construction does not reach that manager.
    ''' </summary>
    Public Const APIKey As String = "YOUR_API_KEY"
    Public Const ClientID As String = "YOUR_CLIENT_ID"
    Public APISiteURL As String = "https://api.bridge-service.example"
    Public cs As New Threading.CancellationTokenSource
    ''' <summary>
    ''' The field is declared without a type, so under Option Strict Off it holds the token from cs
    ''' as an Object.
    ''' </summary>
    Public ct = cs.Token
    ''' <summary>
    ''' Delegate for UpdateAppStatusSiteList callback
    ''' </summary>
    ''' <param name="Index">listIndex - List slot to find</param>
    ''' <param name="FieldName">AppStatusSiteList field to interact with</param>
    ''' <param name="ItemValue">Value to assign OR to increment field by</param>
    ''' <param name="Increment">True to Increment (Append), False to Assign (Overwrite)</param>
    Public Delegate Sub AppStatusSiteListDelegate(ByVal Index As Integer, FieldName As String, ByVal ItemValue As Object, ByVal Increment As Boolean)

    ''' <summary>
    ''' Call this once per instance. It adds DoWorkTask as the worker's handler and starts the
    ''' worker. A second call would add another handler, and RunWorkerAsync throws
    ''' InvalidOperationException while the worker is still busy.
    ''' </summary>
    Public Sub StartTask()
        AddHandler bw_single.DoWork, AddressOf DoWorkTask
        bw_single.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Runs on the BackgroundWorker thread as a polling loop that makes one pass per second until
    ''' CancelTask becomes True. Each pass either resumes a leftover ".proc" file or takes a new PMS
    ''' file: it sets the status to Idle, copies the file to the copy path when one is set, renames
    ''' it with a ".proc" suffix, then processes the renamed file.
    ''' </summary>
    Public Sub DoWorkTask(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        While CancelTask = False
            Try
                ' A ".proc" file is checked first, so a file renamed on an earlier pass is
                ' processed again before any new input file is taken.
                If My.Computer.FileSystem.FileExists(Me.PMSDataFilePath & ".proc") Then
                    ProcessPMSDataFile(Me.PMSDataFilePath & ".proc")
                ElseIf Me.StorLogixInterfaceCopyFilePath Is Nothing Or Not My.Computer.FileSystem.FileExists(Me.StorLogixInterfaceCopyFilePath) Then
                    'CopyPMSData to PMSData Location
                    StatusUpdate_ProcessingState(-1)
                    ' The copy is made from the incoming file before it is renamed. The outer
                    ' condition has already required that the copy target does not exist yet,
                    ' because CopyFile here does not overwrite an existing file.
                    If Me.StorLogixInterfaceCopyFilePath IsNot Nothing AndAlso Me.StorLogixInterfaceCopyFilePath.Length > 0 Then
                        My.Computer.FileSystem.CopyFile(PMSDataFilePath, StorLogixInterfaceCopyFilePath)
                    End If
                    ' The rename to ".proc" marks the file as claimed, so the next PMS file can
                    ' arrive under the original name while this one is being worked on.
                    If My.Computer.FileSystem.FileExists(PMSDataFilePath) Then
                        My.Computer.FileSystem.MoveFile(PMSDataFilePath, PMSDataFilePath & ".proc")
                        ProcessPMSDataFile(PMSDataFilePath & ".proc")
                    End If
                End If
                LogManager.LogInfo("PROCESS_COMPLETE")

                ' This one-second pause sets the polling rate, and it applies whether or not a
                ' file was found on this pass.
                Threading.Thread.Sleep(1000)
            Catch ex As Exception
                ' Any exception from a pass, including a failed copy or move, is swallowed here.
                ' The loop then waits a second and tries again, so the worker never ends on an
                ' error.
                LogManager.LogInfo("PROCESS_COMPLETE")
                Threading.Thread.Sleep(1000)
            End Try
        End While
    End Sub
    ''' <summary>
    ''' Trims leading and trailing spaces from the names of every cached user that is not flagged
    ''' deleted. For each user that needs it, it sends one update carrying the trimmed names and the
    ''' other stored fields copied unchanged. It returns the number of updates sent. The cached
    ''' entries keep their untrimmed names.
    ''' </summary>
    Private Function RepairUsers() As Integer
        Dim FixedCount As Integer = 0

        For Each thisUser As clsUserElements In UserList
            Try
                If Not thisUser.WasDeleted Then

                    Dim FixRequired As Boolean = False
                    ' Trim(" ") removes only the space character, not tabs. A user with a null
                    ' name throws here; the exception is logged and the loop moves on to the next
                    ' user.
                    Dim NewFirstName As String = thisUser.FirstName.Trim(" ")
                    Dim NewLastName As String = thisUser.LastName.Trim(" ")
                    ' Any change to the first name triggers a fix. A last-name change counts only
                    ' when the trimmed last name is not empty. For example, FirstName "Ann" with
                    ' LastName "   " trims to an empty last name and is left alone.
                    If Not NewFirstName = thisUser.FirstName Then FixRequired = True
                    If Not NewLastName = thisUser.LastName Then
                        ' On a String, Any enumerates the characters, so it is True exactly when
                        ' NewLastName has at least one character.
                        If NewLastName.Any Then FixRequired = True
                    End If
                    If FixRequired Then
                        ' The count goes up before the API call, and the result of APIUserUpdate
                        ' is not checked, so a failed update still counts toward the returned
                        ' number.
                        FixedCount += 1
                        Dim thisUserUpdateInfo As clsUser = New clsUser
                        thisUserUpdateInfo.FirstName = NewFirstName
                        thisUserUpdateInfo.LastName = NewLastName
                        thisUserUpdateInfo.HomePhone = thisUser.HomePhone
                        thisUserUpdateInfo.EasyCodeEligible = thisUser.EasyCodeEligible
                        thisUserUpdateInfo.MobilePhone = thisUser.MobilePhone
                        thisUserUpdateInfo.PayXpressEligible = thisUser.PayXpressEligible
                        thisUserUpdateInfo.EmailAddress = thisUser.EmailAddress
                        thisUserUpdateInfo.WorkPhone = thisUser.WorkPhone
                        thisUserUpdateInfo.UserName = thisUser.UserName
                        thisUserUpdateInfo.IsSuspended = thisUser.IsSuspended
                        ApiManager.APIUserUpdate(thisUser.ObjectID, thisUserUpdateInfo)
                    End If
                End If
            Catch ex As Exception
                LogManager.LogError($"ex.Message={ex.Message}")
            End Try
        Next
        Return FixedCount
    End Function
    ''' <summary>
    ''' Assigned once in the constructor. Every StatusUpdate_ helper invokes it with StatusListIndex
    ''' as the slot, so a null callback makes those helpers throw.
    ''' </summary>
    Public ReadOnly UpdateAppStatusSiteListCallback As AppStatusSiteListDelegate
    ''' <summary>
    ''' Holds the records parsed from the current file in file order. ReadPMSDataFile clears it
    ''' first. ProcessPMSData walks it, and ProcessPMSDataItem reads the element after the current
    ''' one.
    ''' </summary>
    Private ReadOnly PMSDataList As New List(Of clsPMSDataElements)
    ''' <summary>
    ''' Together with the lists below, this is an in-memory copy of the remote access-control data.
    ''' Removal is recorded by setting WasDeleted rather than removing the entry, and every lookup
    ''' helper in this class skips flagged entries.
    ''' </summary>
    Private ReadOnly AccessLevelList As New List(Of clsAccessLevelElements)
    Private ReadOnly UserList As New List(Of clsUserElements)
    Private ReadOnly UnitList As New List(Of clsUnitElements)
    Private ReadOnly CardList As New List(Of clsCardElements)
    Private ReadOnly UserToUnitList As New List(Of clsUserToUnitElements)
    Private ReadOnly UserToAccessLevelList As New List(Of clsUserToAccessLevelElements)
    Private ReadOnly CardToUnitList As New List(Of clsCardToUnitElements)
    ''' <summary>
    ''' A single worker runs DoWorkTask, so one file at a time is processed for this site.
    ''' </summary>
    Private ReadOnly bw_single As New System.ComponentModel.BackgroundWorker
    Public ReadOnly LogManager As LogManager
    ''' <summary>
    ''' Read by the DoWorkTask loop and before each record in ProcessPMSData. Setting it to True
    ''' stops processing at the next record boundary and ends the polling loop.
    ''' </summary>
    Public CancelTask As Boolean = False

    ''' <summary>
    ''' Declared without a type, so it is an Object. ProcessPMSData sets it to the zero-based
    ''' position of the record in progress, and the look-ahead in ProcessPMSDataItem reads the
    ''' element at this value plus one.
    ''' </summary>
    Private PMSDataListIndex = 0
    Public SiteKey As String
    Public SiteCode As String
    Public SiteUsername As String
    Public SitePassword As String
    Public FileFormatType As String
    Public PMSDataFilePath As String
    Public PMSDataFilePath_org As String
    Public ResultDataFilePath As String
    Public StorLogixInterfaceCopyFilePath As String
    ''' <summary>
    ''' When False, a tenant given only a last name gets the unit name as first name, and the
    ''' salutation falls back to the last name.
    ''' </summary>
    Public LeaveUnitName As Boolean
    Public ConvertTrailingQ_Z As Boolean
    Public DontUseUnitNameForFirstNameWhenMissing As Boolean
    ''' <summary>
    ''' Chooses the rule used by SuspendUserCheck. When True, a user is suspended only when every
    ''' linked unit is suspended. When False, one suspended unit is enough.
    ''' </summary>
    Public SuspendUserOnlyAfterAllUnitsSuspended As Boolean
    ''' <summary>
    ''' When False, UpdateOrAddUser deletes the user's other cards on the same unit after a
    ''' successful update.
    ''' </summary>
    Public AllowMultipleCodesOnUnit As Boolean
    ''' <summary>
    ''' The value "AllEnabled" forces EasyCodeEligible to True for every record and "AllDisabled"
    ''' forces it to False. Any other value keeps the per-record flag from the file.
    ''' </summary>
    Public EasyCodeOption As String
    Public EnableAddingUnits As Boolean
    ''' <summary>
    ''' Lets ProcessPMSDataItem vacate whoever holds a primary slot before a different resolved user
    ''' is written to it.
    ''' </summary>
    Public EnableVacateConflictedTenants As Boolean
    ''' <summary>
    ''' When set, UpdateOrAddUser, RentUnit, SuspendUnit, SuspendUser, UnitVacateByID and
    ''' UnitVacateSecondaryUserID log a "Preview" line and return 0 without calling the API.
    ''' AddUnit, AssignCardToUnit, RemoveExtraCards, RemoveExtraAccessLevelsFromUser and the user
    ''' removal in VacateUser do not read it.
    ''' </summary>
    Public IsPreviewMode As Boolean = False
    ''' <summary>
    ''' This is the row in the status list that every callback invocation from this instance
    ''' addresses.
    ''' </summary>
    Public StatusListIndex As Integer
    ''' <summary>
    ''' Untyped, so every call through it is late-bound and resolved at run time. A misspelled
    ''' method name fails only when that line runs.
    ''' </summary>
    Public ApiManager
    ''' <summary>
    ''' Collects every raw line seen by ProcessPMSData. Its ProcessData and VersionInfo are set only
    ''' when the loop runs to the end.
    ''' </summary>
    Private pmsdata As New clsAPIProcessData
    ''' <summary>
    ''' Each failed step appends one human-readable message here, in the order the failures happen.
    ''' </summary>
    Private pmsdataresult As New clsAPIProcessResultInfo
    Private regionalUrl As String
    ''' <summary>
    ''' Holds the 1-based line number of the first record that returned a non-zero code. The value 0
    ''' means no such record yet.
    ''' </summary>
    Private ErrorFirstLineID As Integer
    Private ErrorCount As Integer

    ''' <summary>
    ''' LogManager is created before ApiManager because the API manager is handed that logger, and
    ''' both exist before any worker starts.
    ''' </summary>
    Public Sub New(ByVal SiteCode As String, LogWrite As LogManager.LogWriteDelegate, updateAppStatusSiteListCallback As AppStatusSiteListDelegate)
        Me.UpdateAppStatusSiteListCallback = updateAppStatusSiteListCallback
        Me.SiteCode = SiteCode
        LogManager = New LogManager(SiteCode, LogWrite)
        Me.ApiManager = New ApiManager(Me.APISiteURL, Me.LogManager)
    End Sub

    ''' <summary>
    ''' Processes the parsed records in order. For each record it appends the raw line to pmsdata,
    ''' publishes "Processing n of m", runs ProcessPMSDataItem and tallies the result through the
    ''' callback. For example, with three records where only the second returns -1, ErrorCount ends
    ''' at 1, ErrorFirstLineID at 2, and RecordCount is incremented three times.
    ''' </summary>
    Private Sub ProcessPMSData()
        ErrorCount = 0
        ErrorFirstLineID = 0
        Dim CurrentLineNumber As Integer = 0
        Dim DataListIndex As Integer = 0
        For Each thisItem As clsPMSDataElements In PMSDataList
            ' A cancel returns before the final lines below run, so ProcessData and VersionInfo
            ' are left unset.
            If CancelTask Then Return
            Try
                LogManager.LogDebug($"Processing Data '{thisItem.PMSRawStr}'")

                pmsdata.DataRecords.Add(thisItem.PMSRawStr)
                CurrentLineNumber += 1
                ' The index is published before the call because ProcessPMSDataItem uses it to
                ' look at the following record when the current one is vacant.
                PMSDataListIndex = DataListIndex
                StatusUpdate_ProcessingState(CurrentLineNumber)
                Dim result As Integer = ProcessPMSDataItem(thisItem)
                DataListIndex += 1
                ' Any non-zero code counts as an error, including positive codes added up from
                ' vacate or update steps.
                If Not result = 0 Then
                    ErrorCount += 1
                    StatusUpdate_IncrementErrorCount()
                    If ErrorFirstLineID = 0 Then
                        ErrorFirstLineID = CurrentLineNumber
                    End If
                End If
                StatusUpdate_IncrementRecordCount()
            Catch ex As Exception
                LogManager.LogError($"ex.Message={ex.Message}")
                StatusUpdate_IncrementErrorCount()
            End Try
        Next
        pmsdata.ProcessData = False
        ' GetEntryAssembly can return Nothing when the code is not started from a managed
        ' executable, so the executing assembly supplies the version in that case.
        pmsdata.VersionInfo = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly()).GetName().Version.ToString()
    End Sub
    ''' <summary>
    ''' Matches one record against the cached users, units, cards and access levels, then either
    ''' vacates the unit or writes the user, rental, suspension and card. It returns 0 on success,
    ''' -1 for an unknown unit or an exception, -2 when the access code belongs to another user, and
    ''' otherwise the sum of codes from VacateUser and UpdateOrAddUser.
    ''' </summary>
    Private Function ProcessPMSDataItem(Item As clsPMSDataElements) As Integer
        Dim vacantUnit As Boolean = False
        Dim VacateRequestID As Integer = 0
        Try
            '1 Convert PMS Data To Tracking Data
            Item.UserInfo.ObjectID = GetUserObjectID(Item.UserInfo.FirstName, Item.UserInfo.LastName)
            ' Units are matched with leading zeros ignored. On a match the cached spelling
            ' replaces the record's, so later calls by name use the remote form. For example,
            ' record "A007" matches cached "A7" and becomes "A7".
            Item.UnitInfo.ObjectID = GetUnitObjectID(Item.UnitInfo.UnitName)
            If Item.UnitInfo.ObjectID > 0 Then
                Dim tUnit As clsUnitElements = GetUnitByObjectID(Item.UnitInfo.ObjectID)
                Item.UnitInfo.UnitName = tUnit.UnitName
            End If
            ' An unknown unit gets access area 1. When adding is enabled it is created with its
            ' own name as description, lighting area 0, 720 as RearmTimerMinutes, and stopping
            ' rearm with the door open.
            If Item.UnitInfo.ObjectID <= 0 Then
                Item.UnitInfo.AccessArea = 1
                If EnableAddingUnits Then Item.UnitInfo.ObjectID = AddUnit(Item.UnitInfo.UnitName, Item.UnitInfo.UnitName, Item.UnitInfo.AccessArea, 0, 720, True)
                If Item.UnitInfo.ObjectID > 0 Then
                    ' The new unit is cached so that later records for the same unit find it
                    ' without another add.
                    UnitList.Add(New clsUnitElements With {.ObjectID = Item.UnitInfo.ObjectID, .UnitName = Item.UnitInfo.UnitName})
                Else 'Skip Record
                    LogManager.LogError($"Unit Name {Item.UnitInfo.UnitName} not found")
                    pmsdataresult.DataRecords.Add($"Unit Name {Item.UnitInfo.UnitName} not found")
                    ' The record is skipped with -1 when the unit is still unknown, either because
                    ' adding is disabled or because the add failed.
                    Return -1
                End If
            End If
            If Item.UserInfo.ObjectID = 0 And Item.UserInfo.FirstName = "" Then
                ''Detect Empty Tenant Name/No User Name but where there is an AccessCode
                Item.UserInfo.ObjectID = GetUserObjectID(Item.UserInfo.FirstName, Item.UnitInfo.UnitName)
            End If
            ' Because a cached card was found, Item.CardInfo now points at that cached object, so
            ' later assignments to Item.CardInfo fields change the cache as well.
            Dim tCardInfo As clsCardElements = GetCardbyNumber(Item.CardInfo.CardNumber)
            If tCardInfo IsNot Nothing Then
                Item.CardInfo = tCardInfo
            End If
            ' The conflict check applies only when the card exists remotely, the record carries a
            ' name, and the card belongs to a user other than the one resolved by name.
            If Item.CardInfo.ObjectID > 0 Then
                If Item.UserInfo.FirstName.Length + Item.UserInfo.LastName.Length > 0 Then
                    If Item.CardInfo.ObjectID > 0 And Item.CardInfo.UserId > 0 And Item.CardInfo.CardNumber > 0 And Item.CardInfo.UserId <> Item.UserInfo.ObjectID Then
                        If Not Item.CardInfo.WasDeleted Then
                            Dim CardUserInfo As clsUserElements = GetUserbyUserID(Item.CardInfo.UserId)
                            If CardUserInfo IsNot Nothing Then
                                ' A conflict needs both the first and the last name to differ,
                                ' compared case-insensitively. If either name matches, the record
                                ' is taken to be the card's owner. For example, owner "Ann Lee"
                                ' and record "Ann Smith" give owner adoption.
                                If Not CardUserInfo.WasDeleted And (CardUserInfo.FirstName.ToLower <> Item.UserInfo.FirstName.ToLower And CardUserInfo.LastName.ToLower <> Item.UserInfo.LastName.ToLower) Then
                                    ' Even when both names differ, an owner who already holds this
                                    ' unit at the record's user number is treated as the same
                                    ' tenant renamed, so their ID is adopted instead of returning
                                    ' -2.
                                    If (GetUserIDByUnitAndUserNumber(GetUnitObjectID(Item.UnitInfo.UnitName), Item.UserNumber) <> CardUserInfo.ObjectID) Then
                                        LogManager.LogError($"Access Code '{Item.CardInfo.CardNumber.ToString}' is already assigned to another user.")
                                        pmsdataresult.DataRecords.Add($"Access Code '{Item.CardInfo.CardNumber.ToString}' is already assigned to another user.")
                                        Return -2
                                    Else
                                        Item.UserInfo.ObjectID = Item.CardInfo.UserId
                                    End If
                                Else
                                    Item.UserInfo.ObjectID = Item.CardInfo.UserId
                                End If
                            End If
                        Else
                            ' A card flagged deleted in the cache has its ID cleared, so later
                            ' steps treat it as a card that does not exist yet.
                            Item.CardInfo.ObjectID = 0
                        End If
                    End If
                End If
            End If
            ' GetAccessLevelByInterfaceTimeZone returns 0, not -1, when no level matches. A
            ' missing level is created only for a positive zone, and the call is given the cache
            ' list and the preview flag.
            Item.AccessInfo.ObjectID = GetAccessLevelByInterfaceTimeZone(Item.AccessInfo.InterfaceZone)
            If Item.AccessInfo.ObjectID = 0 And Item.AccessInfo.InterfaceZone > 0 Then
                Item.AccessInfo.ObjectID = ApiManager.AddAccessLevel(AccessLevelList, IsPreviewMode, Item.AccessInfo.InterfaceZone)
            End If
            ' The value is -1 when no live link joins this unit and user.
            Item.UserToUnitID = GetUserToUnitObjectID(Item.UnitInfo.ObjectID, Item.UserInfo.ObjectID)
            ' An empty first name, or one equal to the unit name from an earlier substitution, is
            ' filled from the card owner. This happens only when the owner's last name matches
            ' exactly, case included.
            If Item.UserInfo.FirstName = "" Or Item.UserInfo.FirstName = Item.UnitInfo.UnitName Then ' Detect Empty Tenant Name but has AccessCode
                If Item.CardInfo.UserId > 0 Then
                    If Not Item.CardInfo.UserId = Item.UserInfo.ObjectID Then
                        Dim CardUserInfo As clsUserElements = GetUserbyUserID(Item.CardInfo.UserId)
                        If CardUserInfo IsNot Nothing Then
                            If CardUserInfo.LastName = Item.UserInfo.LastName Then
                                Item.UserInfo.FirstName = CardUserInfo.FirstName
                                Item.UserInfo.ObjectID = Item.CardInfo.UserId
                            End If
                        End If
                    End If
                End If
            End If
            ' An unresolved user takes the card owner's ID only when the owner is already linked
            ' to this unit, because a missing link gives -1.
            If Item.UserInfo.ObjectID <= 0 And Item.CardInfo.UserId > 0 Then
                Dim result As Integer = GetUserToUnitObjectID(Item.UnitInfo.ObjectID, Item.CardInfo.UserId)
                If result >= 0 Then
                    Item.UserInfo.ObjectID = Item.CardInfo.UserId
                End If
            End If
            ' A record with no name at all, or with card number 0, is vacant. Otherwise the unit's
            ' IsSuspended is set from UnitSuspended before any API call is made.
            If (Item.UserInfo.LastName.Length = 0 And Item.UserInfo.FirstName.Length = 0) Or Item.CardInfo.CardNumber = 0 Then
                Item.resultName = ""
                vacantUnit = True
                Item.resultStatus = "Vacant"
            Else
                Item.resultName = Item.FullName
                If Item.UnitSuspended Then
                    Item.UnitInfo.IsSuspended = True
                    Item.resultStatus = "Suspend"
                Else
                    Item.UnitInfo.IsSuspended = False
                    Item.resultStatus = "Rented"
                End If
            End If
            If Not vacantUnit Then
                ' This substitution happens after the vacant test, so a last-name-only tenant is
                ' still written as rented, now under the unit name as first name.
                If Item.UserInfo.LastName.Length > 0 And Item.UserInfo.FirstName.Length = 0 Then
                    If Not LeaveUnitName Then
                        Item.UserInfo.FirstName = Item.UnitInfo.UnitName
                        If Item.UserSalutation.Length = 0 Then Item.UserSalutation = Item.UserInfo.LastName
                    End If
                End If
                If ((Item.UserInfo.LastName.Length = 0 And Item.UserInfo.FirstName.Length = 0) Or Item.CardInfo.CardNumber = 0) And Item.UserInfo.ObjectID > 0 Then
                    VacateRequestID += VacateUser(Item)
                Else
                    ' User numbers 0 and 1 both take this primary path, but the occupant lookup
                    ' uses the exact number. For example, if slot 1 of a unit holds user 40 and
                    ' the record resolves user 55, the unit is vacated first when
                    ' EnableVacateConflictedTenants is set. That vacate's code is not added to the
                    ' result.
                    If Item.UserNumber <= 1 Then
                        Dim conflictedUserID = GetUserIDByUnitAndUserNumber(Item.UnitInfo.ObjectID, Item.UserNumber)
                        If Item.UserInfo.ObjectID < 0 Or Not conflictedUserID = Item.UserInfo.ObjectID Then
                            If EnableVacateConflictedTenants Then VacateUser(Item)
                        End If
                    End If
                    VacateRequestID += UpdateOrAddUser(Item)
                End If
            Else
                ' For a vacant record that is not the last one, the next record is examined first.
                ' Its unit name is normalized in place, which changes that list element before its
                ' own turn.
                If PMSDataListIndex + 1 < PMSDataList.Count Then
                    Dim ItemTest As clsPMSDataElements = PMSDataList.ElementAt(PMSDataListIndex + 1)
                    ItemTest.UnitInfo.ObjectID = GetUnitObjectID(ItemTest.UnitInfo.UnitName)
                    If ItemTest.UnitInfo.ObjectID > 0 Then
                        Dim tUnit As clsUnitElements = GetUnitByObjectID(ItemTest.UnitInfo.ObjectID)
                        ItemTest.UnitInfo.UnitName = tUnit.UnitName
                    End If
                    ' These Find calls do not skip WasDeleted entries, unlike the lookup helpers.
                    ' Each takes the first link for the next record's unit and then that link's
                    ' user.
                    Dim thisUserToUnit As clsUserToUnitElements = UserToUnitList.Find(Function(p) p.UnitId = ItemTest.UnitInfo.ObjectID)
                    Dim nextUser As clsUserElements
                    If thisUserToUnit IsNot Nothing Then
                        nextUser = UserList.Find(Function(x) x.ObjectID = thisUserToUnit.UserId)
                    Else
                        nextUser = Nothing
                    End If
                    If nextUser IsNot Nothing Then
                        ' And binds tighter than Or, so the unit is vacated when the next record
                        ' is for a different unit, or when both its first and last name differ
                        ' from the occupant. If the next record re-lists the occupant of this
                        ' unit, nothing is vacated and the result is 0.
                        If ItemTest.UnitInfo.ObjectID <> Item.UnitInfo.ObjectID Or ItemTest.UserInfo.FirstName <> nextUser.FirstName And ItemTest.UserInfo.LastName <> nextUser.LastName Then
                            VacateRequestID += VacateUser(Item)
                        Else
                            VacateRequestID = 0
                        End If
                    Else
                        VacateRequestID += VacateUser(Item)
                    End If
                Else
                    VacateRequestID += VacateUser(Item)
                End If
            End If
        Catch ex As Exception
            ' An exception anywhere above is logged and recorded, and it turns the whole record's
            ' result into -1 whatever codes had been gathered.
            LogManager.LogError($"ex.Message={ex.Message}")
            pmsdataresult.DataRecords.Add($"ex.Message={ex.Message}")
            VacateRequestID = -1
        End Try
        Return VacateRequestID
    End Function
    ''' <summary>
    ''' A negative index sets the state to Idle and leaves LastProcessTime alone. Otherwise the
    ''' state is "Starting Data Synchronization..." while the list is empty, or "Processing 3 of 10
    ''' Records" for index 3 of 10, and LastProcessTime is set to now.
    ''' </summary>
    Private Sub StatusUpdate_ProcessingState(ByVal CurrentRecIndex As Integer)
        If CurrentRecIndex < 0 Then
            StatusUpdate_SetState(StatusListIndex, "Idle")
        Else
            If PMSDataList.Count = 0 Then
                StatusUpdate_SetState(StatusListIndex, "Starting Data Synchronization...")
            Else
                StatusUpdate_SetState(StatusListIndex, String.Format("Processing {0} of {1} Records", CurrentRecIndex, Me.PMSDataList.Count))
            End If
            UpdateAppStatusSiteListCallback.Invoke(StatusListIndex, "LastProcessTime", Now(), False)
        End If
    End Sub
    ''' <summary>
    ''' Uses the callback's increment mode, passing Nothing as the value, for the RecordCount field.
    ''' </summary>
    Private Sub StatusUpdate_IncrementRecordCount()
        UpdateAppStatusSiteListCallback.Invoke(StatusListIndex, "RecordCount", Nothing, True)
    End Sub
    ''' <summary>
    ''' Uses the same increment mode for ErrorCount. ProcessPMSData calls it once per failed record,
    ''' and again from its exception handler.
    ''' </summary>
    Private Sub StatusUpdate_IncrementErrorCount()
        UpdateAppStatusSiteListCallback.Invoke(StatusListIndex, "ErrorCount", Nothing, True)
    End Sub
    Private Sub StatusUpdate_SetState(ByVal listIndex As Integer, ByVal strValue As String)
        UpdateAppStatusSiteListCallback.Invoke(listIndex, "State", strValue, False)
    End Sub


    ''' <summary>
    ''' Decides whether to clear one secondary user or the whole unit, then removes any affected
    ''' user who has no other unit left. It returns the code of the last API step that ran. Earlier
    ''' failures in the same call are only logged and recorded.
    ''' </summary>
    Private Function VacateUser(Item As clsPMSDataElements) As Integer
        Dim VacateError As Integer = 0
        Dim VacateUnit As Boolean = False
        Dim vacateIndividualUser As Boolean = False
        ' This local list shadows the UserList field of cached users. Within this method UserList
        ' means the snapshot of this unit's links, copied before any vacate changes the cached
        ' links.
        Dim UserList As New List(Of clsUserToUnitElements)
        UserListForUnit(Item.UnitInfo.ObjectID, UserList)
        ' With both unit and user known, user number 1 clears the whole unit and any other number
        ' clears only that user's slot.
        If Item.UnitInfo.ObjectID > 0 And Item.UserInfo.ObjectID > 0 Then 'set base on data
            If Item.UserNumber = 1 Then
                VacateUnit = True
            Else
                vacateIndividualUser = True
            End If

        ElseIf Item.UnitInfo.ObjectID > 0 And Item.UserInfo.ObjectID = 0 And Item.UserNumber > 1 Then
            ' A secondary record with no resolved user falls back to whoever holds that slot on
            ' the unit. If no one holds it, nothing is vacated.
            Dim thisUserId As Integer = GetUserIDByUnitAndUserNumber(Item.UnitInfo.ObjectID, Item.UserNumber)
            If thisUserId > 0 Then
                Item.UserInfo.ObjectID = thisUserId
                vacateIndividualUser = True
            End If
        ElseIf Item.UnitInfo.ObjectID > 0 And Item.UserInfo.ObjectID <= 0 And Item.UserNumber <= 1 Then
            VacateUnit = True
        ElseIf Item.UnitInfo.ObjectID > 0 And (Item.UserInfo.LastName.Length = 0 And Item.UserInfo.FirstName.Length = 0) Or Item.CardInfo.CardNumber = 0 Then
            VacateUnit = True
        End If
        'Vacate a User From a Unit
        If vacateIndividualUser Then
            ' After the slot is cleared, the user is deleted outright only if no live link to
            ' another unit remains.
            VacateError = UnitVacateSecondaryUserID(Item.UnitInfo.ObjectID, Item.UserInfo.ObjectID)
            If VacateError <> 0 Then
                LogManager.LogError($"Unable to Vacate User {Item.UserInfo.LastName}, error code {VacateError}")
                pmsdataresult.DataRecords.Add($"Unable to Vacate User {Item.UserInfo.LastName}, error code {VacateError}")
            End If
            Dim RemoveUserId = Item.UserInfo.ObjectID
            ' When the record has no user ID, the card's owner is the one considered for removal.
            If RemoveUserId <= 0 Then RemoveUserId = Item.CardInfo.UserId
            If RemoveUserId > 0 Then
                ' The count ignores this unit. For example, a user linked to units 12 and 15 who
                ' is vacated from 12 gets a count of 1 and is kept.
                If UserToUnitList_UserIDCount(RemoveUserId, Item.UnitInfo.ObjectID) = 0 Then
                    VacateError = ApiManager.APIUserRemove(RemoveUserId)
                    If VacateError <> 0 Then
                        LogManager.LogError($"Unable to Remove User {Item.UserInfo.LastName}, error code {VacateError}")
                        pmsdataresult.DataRecords.Add($"Unable to Remove User {Item.UserInfo.LastName}, error code {VacateError}")
                    Else
                        RemoveUserFromLists(RemoveUserId)
                    End If
                End If
            End If
        End If
        ' Secondary users are released one by one before the unit itself is vacated. Their
        ' individual codes are overwritten by the unit vacate's code.
        If VacateUnit Then
            For Each thisUserToUnit As clsUserToUnitElements In UserList
                If thisUserToUnit.UserId > 0 Then
                    If thisUserToUnit.UserNumber > 1 Then
                        'Vacate Secondary Users
                        VacateError = UnitVacateSecondaryUserID(Item.UnitInfo.ObjectID, thisUserToUnit.UserId)
                    End If
                End If
            Next
            'Vacate Unit
            VacateError = UnitVacateByID(Item.UnitInfo.ObjectID)
            If VacateError <> 0 Then
                LogManager.LogError($"Unable to Vacate User {Item.UserInfo.LastName}, error code {VacateError}")
                pmsdataresult.DataRecords.Add($"Unable to Vacate User {Item.UserInfo.LastName}, error code {VacateError}")
            End If
            ' The snapshot still lists the former occupants even after the cached links were
            ' rewritten, so each one is checked and deleted when no other unit still holds them.
            For Each thisUserToUnit As clsUserToUnitElements In UserList
                Dim RemoveUserId = thisUserToUnit.UserId
                If RemoveUserId > 0 Then
                    If UserToUnitList_UserIDCount(RemoveUserId, Item.UnitInfo.ObjectID) = 0 Then
                        VacateError = ApiManager.APIUserRemove(RemoveUserId)
                        If VacateError <> 0 Then
                            LogManager.LogError($"Unable to Remove User {Item.UserInfo.LastName}, error code {VacateError}")
                            pmsdataresult.DataRecords.Add($"Unable to Remove User {Item.UserInfo.LastName}, error code {VacateError}")
                        Else
                            RemoveUserFromLists(RemoveUserId)
                        End If
                    End If
                End If
            Next
        End If
        Return VacateError
    End Function
    ''' <summary>
    ''' Builds the unit record from the parameters and returns APIUnitAdd's result through the
    ''' function name. A value of 0 or below means the add failed, and that is logged and recorded.
    ''' </summary>
    Private Function AddUnit(UnitName As String, UnitDescription As String, AccessAreaID As Byte, LightingAreaID As Byte, RearmTimerMinutes As Integer, StopRearmWithDoorOpen As Boolean) As Integer
        Dim newUnitInfo = New clsUnitExtended
        newUnitInfo.UnitName = UnitName
        newUnitInfo.UnitDescription = UnitDescription
        newUnitInfo.AccessAreaId = AccessAreaID
        newUnitInfo.LightingAreaId = LightingAreaID
        newUnitInfo.RearmTime = RearmTimerMinutes
        newUnitInfo.StopRearmWithDoorOpen = StopRearmWithDoorOpen
        AddUnit = ApiManager.APIUnitAdd(newUnitInfo)
        If AddUnit <= 0 Then
            LogManager.LogError($"Unit add failed for Unit = {newUnitInfo.UnitName}")
            pmsdataresult.DataRecords.Add($"Unit add failed for Unit = {newUnitInfo.UnitName}")
        End If
    End Function
    ''' <summary>
    ''' Writes the record's user to the API, either by updating a known user or by adding a new one,
    ''' and keeps the caches in step. It then places the user on the unit: as a secondary user, or
    ''' as renter with unit and user suspension applied. It returns the first negative code it
    ''' meets, the failing code from the user update or add, or 0.
    ''' </summary>
    Private Function UpdateOrAddUser(Item As clsPMSDataElements) As Integer
        Dim responseCode As Integer
        If IsPreviewMode Then
            LogManager.LogDebug($"Preview - Update User {Item.UserInfo.LastName}")
            Return 0
        End If
        Dim newUserInfo = New clsUserExtended
        If Item.UserInfo.ObjectID > 0 Then
            ' A known user with no matching card reuses a card they already hold on this unit,
            ' changing its number to the record's code instead of creating another card.
            If Not Item.CardInfo.ObjectID > 0 Then
                Dim tCardInfo As clsCardElements = GetCardItemForUserUnit(Item.UserInfo.ObjectID, Item.UnitInfo.ObjectID)
                If tCardInfo IsNot Nothing Then
                    Item.CardInfo.ObjectID = tCardInfo.ObjectID
                    Dim newCardInfo = New clsAPICard
                    newCardInfo.CardNumber = Item.CardInfo.CardNumber
                    newCardInfo.CardName = tCardInfo.CardName
                    newCardInfo.CardDescription = tCardInfo.CardDescription
                    newCardInfo.UserId = tCardInfo.UserId
                    newCardInfo.AllowedUses = tCardInfo.AllowedUses
                    newCardInfo.ValidAfter = tCardInfo.ValidAfter
                    newCardInfo.ExpiresOn = tCardInfo.ExpiresOn
                    newCardInfo.IsPermanent = tCardInfo.IsPermanent
                    responseCode = ApiManager.APICardUpdate(tCardInfo.ObjectID, newCardInfo)
                    ' The cache entry gets the new number only when the card update did not return
                    ' a negative code.
                    If responseCode >= 0 Then
                        tCardInfo.CardNumber = newCardInfo.CardNumber
                        CardList_UpdateOrAddItem(tCardInfo)
                    End If
                End If
            End If
            newUserInfo.FirstName = Item.UserInfo.FirstName
            newUserInfo.LastName = Item.UserInfo.LastName
            newUserInfo.TimeZone = Item.AccessInfo.InterfaceZone
            newUserInfo.HomePhone = Item.UserInfo.HomePhone
            newUserInfo.EasyCodeEligible = Item.UserInfo.EasyCodeEligible
            newUserInfo.AccessCode = Item.CardInfo.CardNumber
            responseCode = ApiManager.APIUserUpdateExtended(Item.UserInfo.ObjectID, newUserInfo)
            ' A failed update returns at once, so the cache, access levels and unit assignment are
            ' left untouched.
            If responseCode <> 0 Then
                LogManager.LogError($"User update Failed for user = {newUserInfo.LastName}, error code = {responseCode}")
                pmsdataresult.DataRecords.Add($"User update Failed for user = {newUserInfo.LastName}, error code = {responseCode}")
                Return responseCode
            Else
                UserList_UpdateItem(Item.UserInfo)
                ' Prunes the user from every access level other than the one for the record's
                ' zone. Its return value is not used.
                RemoveExtraAccessLevelsFromUser(Item.UserInfo.ObjectID, Item.AccessInfo.InterfaceZone)
                Item.CardInfo.UserId = Item.UserInfo.ObjectID
                If Not Item.CardInfo.ObjectID > 0 Then
                    ' This local CardList shadows the CardList field inside this block. The user's
                    ' cards are fetched from the API, and the one whose number equals the record's
                    ' code becomes Item.CardInfo and is cached.
                    Dim CardList As List(Of clsCardElements) = ApiManager.APICardsGetByUserID(Item.UserInfo.ObjectID)
                    For Each CardInfo As clsCardElements In CardList
                        Try
                            If CardInfo.CardNumber = Item.CardInfo.CardNumber Then
                                Item.CardInfo = CardInfo
                                CardList_UpdateOrAddItem(Item.CardInfo)
                            End If
                        Catch ex As Exception
                            LogManager.LogError($"GetCardByUser UserID={Item.UserInfo.ObjectID},ex.Message={ex.Message}")
                            pmsdataresult.DataRecords.Add($"GetCardByUser UserID={Item.UserInfo.ObjectID},ex.Message={ex.Message}")
                        End Try
                    Next
                End If
                ' Runs after the card was resolved, so the card now in Item.CardInfo is the one
                ' kept.
                If Not AllowMultipleCodesOnUnit Then
                    RemoveExtraCards(Item.UserInfo.ObjectID, Item.UnitInfo.ObjectID, Item.CardInfo.ObjectID)
                End If
            End If
        Else
            newUserInfo.FirstName = Item.UserInfo.FirstName
            newUserInfo.LastName = Item.UserInfo.LastName
            newUserInfo.TimeZone = Item.AccessInfo.InterfaceZone
            newUserInfo.HomePhone = Item.UserInfo.HomePhone
            newUserInfo.EasyCodeEligible = Item.UserInfo.EasyCodeEligible
            newUserInfo.AccessCode = Item.CardInfo.CardNumber
            responseCode = ApiManager.APIUserAddExtended(newUserInfo)
            ' APIUserAddExtended returns the new user ID, so a value of 0 or below is treated as
            ' failure.
            If responseCode <= 0 Then
                LogManager.LogError($"User add failed for User = {newUserInfo.LastName}")
                pmsdataresult.DataRecords.Add($"User add failed for User = {newUserInfo.LastName}")
                Return responseCode
            End If
            Item.UserInfo.ObjectID = responseCode
            ' The record's own user object is added to the cache, so later changes to
            ' Item.UserInfo also change the cached entry.
            UserList.Add(Item.UserInfo)
            If Not Item.CardInfo.ObjectID > 0 Then
                Dim CardList As List(Of clsCardElements) = ApiManager.APICardsGetByUserID(Item.UserInfo.ObjectID)
                For Each CardInfo As clsCardElements In CardList
                    Try
                        If CardInfo.CardNumber = Item.CardInfo.CardNumber Then
                            Item.CardInfo = CardInfo
                            CardList_UpdateOrAddItem(Item.CardInfo)
                        End If
                    Catch ex As Exception
                        LogManager.LogError($"GetCardByUser UserID={Item.UserInfo.ObjectID},ex.Message={ex.Message}")
                        pmsdataresult.DataRecords.Add($"GetCardByUser UserID={Item.UserInfo.ObjectID},ex.Message={ex.Message}")
                    End Try
                Next
            End If
        End If
        ' Secondary users skip RentUnit and SuspendUnit. Only the primary record controls the
        ' rental and the unit's suspension.
        If Item.UserNumber > 1 Then
            responseCode = ApiManager.APIUnitAddSecondaryUserID(Item.UnitInfo.ObjectID, Item.UserInfo.ObjectID)
            If responseCode < 0 Then Return responseCode
            responseCode = SuspendUser(Item.UserInfo)
            If responseCode < 0 Then Return responseCode
            responseCode = AssignCardToUnit(Item.CardInfo.ObjectID, Item.UnitInfo.ObjectID)
            If responseCode < 0 Then Return responseCode
        Else
            responseCode = RentUnit(Item.UnitInfo, Item.UserInfo, Item.CardInfo)
            If responseCode < 0 Then Return responseCode
            ' SuspendUnit must run before SuspendUser, because SuspendUserCheck reads the unit's
            ' suspension from the cache that SuspendUnit updates.
            responseCode = SuspendUnit(Item.UnitInfo)
            If responseCode < 0 Then Return responseCode
            responseCode = SuspendUser(Item.UserInfo)
            If responseCode < 0 Then Return responseCode
            responseCode = AssignCardToUnit(Item.CardInfo.ObjectID, Item.UnitInfo.ObjectID)
            If responseCode < 0 Then Return responseCode
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Finds the access level for the zone; when several live levels share the zone, the last one
    ''' in the list wins. It returns 0 when none matches. Otherwise it removes the user from every
    ''' other live level, marks those links deleted whatever the API returns, and returns -1.
    ''' </summary>
    Private Function RemoveExtraAccessLevelsFromUser(ByVal UserId As Integer, UserInterfaceZone As Integer) As Integer
        Dim UserAccessLevelID = -1
        'Find Required AccessLevel
        For Each thisitem As clsAccessLevelElements In AccessLevelList
            If Not thisitem.WasDeleted Then
                If thisitem.InterfaceZone = UserInterfaceZone Then
                    UserAccessLevelID = thisitem.ObjectID
                End If
            End If
        Next
        If UserAccessLevelID = -1 Then Return 0
        For Each thisItem As clsUserToAccessLevelElements In UserToAccessLevelList
            If Not thisItem.WasDeleted Then
                If thisItem.UserId = UserId And Not thisItem.AccessLevelId = UserAccessLevelID Then
                    ApiManager.APIAccessLevelRemoveUser(thisItem.AccessLevelId, UserId)
                    thisItem.WasDeleted = True
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Rents only when the cache has no live link for this unit and user, sending the user ID and
    ''' the card number. On result 0 it caches a new link so that later records see the rental. The
    ''' return type is undeclared, so the value comes back as Object.
    ''' </summary>
    Private Function RentUnit(UnitInfo As clsUnitElements, UserInfo As clsUserElements, CardInfo As clsCardElements)
        If IsPreviewMode Then
            LogManager.LogDebug($"Preview - Rent Unit {UnitInfo.UnitName} to User {UserInfo.LastName}")
            Return 0
        End If
        Dim result As Integer = 0
        If GetUserToUnitObjectID(UnitInfo.ObjectID, UserInfo.ObjectID) <= 0 Then
            Dim RentExInfo As clsRentUnitExtendedInfo = New clsRentUnitExtendedInfo
            RentExInfo.StorLogixId = UserInfo.ObjectID
            RentExInfo.AccessCode = CardInfo.CardNumber
            result = ApiManager.APIUnitRentByName(UnitInfo.UnitName, RentExInfo)
            If result = 0 Then
                LogManager.LogDebug($"Rented Unit {UnitInfo.UnitName} to User {UserInfo.LastName}")
                Dim thisInfo = New clsUserToUnitElements
                thisInfo.ObjectID = 9999
                thisInfo.UnitId = UnitInfo.ObjectID
                thisInfo.UserId = UserInfo.ObjectID
                UserToUnitList.Add(thisInfo)
            Else
                LogManager.LogError($"Unable to Rent Unit {UnitInfo.UnitName} for User {UserInfo.LastName}, error code {result}")
                pmsdataresult.DataRecords.Add($"Unable to Rent Unit {UnitInfo.UnitName} for User {UserInfo.LastName}, error code {result}")
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Calls the API only when the cached suspension differs from the record's, and mirrors a
    ''' successful change into UnitList. An unknown unit counts as not suspended.
    ''' </summary>
    Private Function SuspendUnit(UnitInfo As clsUnitElements)
        If IsPreviewMode Then
            LogManager.LogDebug($"Preview - Suspend Unit {UnitInfo.UnitName} = {UnitInfo.IsSuspended.ToString}")
            Return 0
        End If
        Dim result As Integer = 0
        If Not GetUnitSuspendStatus(UnitInfo.ObjectID) = UnitInfo.IsSuspended Then
            result = ApiManager.APIUnitSuspendByID(UnitInfo.ObjectID, UnitInfo.IsSuspended)
            If result = 0 Then
                LogManager.LogDebug($"Suspend Unit {UnitInfo.UnitName} = {UnitInfo.IsSuspended}")
                UnitList_UpdateSuspend(UnitInfo.ObjectID, UnitInfo.IsSuspended)
            Else
                LogManager.LogDebug($"Unable to Suspend Unit {UnitInfo.UnitName} = {UnitInfo.IsSuspended}, error code = {result}")
                pmsdataresult.DataRecords.Add($"Unable to Suspend Unit {UnitInfo.UnitName} = {UnitInfo.IsSuspended}, error code = {result}")
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' The new state comes from the user's units, not from the record. It is written into UserInfo
    ''' before the API call, so UserInfo holds the new state even when the call fails.
    ''' UserList_UpdateItem copies it into the cache only on success.
    ''' </summary>
    Private Function SuspendUser(UserInfo As clsUserElements)
        If IsPreviewMode Then
            LogManager.LogDebug($"Preview - Suspend User {UserInfo.LastName}")
            Return 0
        End If
        Dim resultInt As Integer = 0
        Dim tSuspendStatus As Boolean = GetUserSuspendState(UserInfo.ObjectID)
        UserInfo.IsSuspended = SuspendUserCheck(UserInfo.ObjectID)
        If Not tSuspendStatus = UserInfo.IsSuspended Then
            resultInt = ApiManager.APIUserUpdateSuspendStatus(UserInfo.ObjectID, UserInfo.IsSuspended)
            If resultInt = 0 Then
                LogManager.LogDebug($"Suspend User {UserInfo.LastName} = {UserInfo.IsSuspended}")
                UserList_UpdateItem(UserInfo)
            Else
                LogManager.LogError($"Unable to Change Suspend Status for User {UserInfo.LastName}, error code {resultInt}")
                pmsdataresult.DataRecords.Add($"Unable to Change Suspend Status for User {UserInfo.LastName}, error code {resultInt}")
            End If
        End If
        Return resultInt
    End Function
    ''' <summary>
    ''' Assigns the card only when no live card-to-unit link exists. A non-negative API result is
    ''' the new link's ID, which is stored in the cached link.
    ''' </summary>
    Private Function AssignCardToUnit(CardID As Integer, UnitID As Integer)
        Dim resultInt As Integer = 0
        Dim cardIndex = CardToUnitIndex(CardID, UnitID)
        If cardIndex < 0 Then
            resultInt = ApiManager.APICardAssignToUnit(CardID, UnitID)
            If resultInt >= 0 Then
                LogManager.LogDebug($"Assigned Card {CardID} to Unit {UnitID}")
                Dim newCardToUnit As clsCardToUnitElements = New clsCardToUnitElements
                newCardToUnit.CardId = CardID
                newCardToUnit.UnitId = UnitID
                newCardToUnit.ObjectID = resultInt
                CardToUnitList.Add(newCardToUnit)
            Else
                LogManager.LogError($"Unable to Assign Card {CardID} to Unit {UnitID} , error code {resultInt}")
                pmsdataresult.DataRecords.Add($"Unable to Assign Card {CardID} to Unit {UnitID} , error code {resultInt}")
            End If
        End If
        Return resultInt
    End Function

    ''' <summary>
    ''' Returns the position of the first live link for this card and unit in CardToUnitList, or -1
    ''' when there is none.
    ''' </summary>
    Private Function CardToUnitIndex(CardID As Integer, UnitID As Integer) As Integer
        For cardIndex As Integer = 0 To CardToUnitList.Count - 1
            Dim thisItem As clsCardToUnitElements = CardToUnitList.Item(cardIndex)
            If Not thisItem.WasDeleted Then
                If thisItem.CardId = CardID Then
                    If thisItem.UnitId = UnitID Then
                        Return cardIndex
                    End If
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Deletes every other live card of the user that is linked to this unit, through the API, and
    ''' flags it in the caches on success. It returns the last API code, or 0 when nothing was
    ''' removed.
    ''' </summary>
    Private Function RemoveExtraCards(UserId As Integer, UnitID As Integer, CardID As Integer) As Integer
        Dim resultInt As Integer = 0
        For Each thisCard As clsCardElements In CardList
            If Not thisCard.WasDeleted Then
                If thisCard.UserId = UserId Then
                    If Not thisCard.ObjectID = CardID Then
                        Dim cardIndex = CardToUnitIndex(thisCard.ObjectID, UnitID)
                        If cardIndex >= 0 Then
                            ''Remove card from unit
                            resultInt = ApiManager.APICardRemove(thisCard.ObjectID)
                            If resultInt = 0 Then
                                RemoveCardFromLists(thisCard.ObjectID)
                                LogManager.LogDebug($"Removed Card {thisCard.CardNumber}")
                            Else
                                LogManager.LogDebug($"Unable to Removed Card {thisCard.CardNumber}, errorcode = {resultInt}")
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return resultInt
    End Function
    ''' <summary>
    ''' Returns the first live card owned by the user that is linked to the unit, or Nothing.
    ''' </summary>
    Private Function GetCardItemForUserUnit(UserId As Integer, UnitID As Integer) As clsCardElements
        For Each thisCard As clsCardElements In CardList
            If Not thisCard.WasDeleted Then
                If thisCard.UserId = UserId Then
                    Dim result = CardToUnitIndex(thisCard.ObjectID, UnitID)
                    If result >= 0 Then
                        Return thisCard
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Vacates only a unit that is cached and marked rented. tUnit is the cached object itself, so
    ''' clearing IsRented changes the cache directly. Every link on the unit is then rewritten by
    ''' UserToUnitList_VacateUnit with a user ID of 0.
    ''' </summary>
    Private Function UnitVacateByID(ByVal UnitID As Integer) As Integer
        If IsPreviewMode Then
            LogManager.LogDebug($"Preview - Vacate Unit:{UnitID}")
            Return 0
        End If
        Dim result As Integer = 0
        Dim tUnit As clsUnitElements = GetUnitByObjectID(UnitID)
        If tUnit IsNot Nothing Then
            If tUnit.IsRented Then
                result = ApiManager.APIUnitVacateByID(UnitID)
                If result = 0 Then
                    LogManager.LogDebug($"Vacated Unit {tUnit.UnitName}")
                    tUnit.IsRented = False
                    UnitList_UpdateItem(tUnit)
                    UserToUnitList_VacateUnit(UnitID, 0)
                Else
                    LogManager.LogDebug($"Unable to Vacate Unit {tUnit.UnitName}, errorcode = {result}")
                    pmsdataresult.DataRecords.Add($"Unable to Vacate Unit {tUnit.UnitName}, errorcode = {result}")
                End If
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Uses the same rented-unit guard as UnitVacateByID. On success only this user's links on the
    ''' unit are rewritten, and failures are logged without being recorded in the results.
    ''' </summary>
    Private Function UnitVacateSecondaryUserID(ByVal UnitID As Integer, ByVal UserID As Integer) As Integer
        If IsPreviewMode Then
            LogManager.LogDebug($"Preview - Vacate Unit:{UnitID}")
            Return 0
        End If
        Dim result As Integer = 0
        Dim tUnit As clsUnitElements = GetUnitByObjectID(UnitID)
        If tUnit IsNot Nothing Then
            If tUnit.IsRented Then
                result = ApiManager.APIUnitVacateSecondaryUserID(UnitID, UserID)
                If result = 0 Then
                    LogManager.LogDebug($"Vacated User {UserID} from Unit {tUnit.UnitName}")
                    UserToUnitList_VacateUnit(UnitID, UserID)
                Else
                    LogManager.LogDebug($"Unable to Vacate User {UserID} from Unit {tUnit.UnitName}, errorcode = {result}")
                End If
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Instead of flagging the links deleted, this moves them to unit and user 99999, so lookups by
    ''' the old unit or user ID no longer match them. A UserID of 0 or less affects every link on
    ''' the unit. The method always returns 0.
    ''' </summary>
    Private Function UserToUnitList_VacateUnit(UnitID As Integer, UserID As Integer) As Integer
        For Each thisUsertoUnit As clsUserToUnitElements In UserToUnitList
            If Not thisUsertoUnit.WasDeleted Then
                If thisUsertoUnit.UnitId = UnitID Then
                    If UserID <= 0 Or UserID = thisUsertoUnit.UserId Then
                        thisUsertoUnit.UnitId = 99999
                        thisUsertoUnit.UserId = 99999
                    End If
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Flags the card and each of its card-to-unit links as deleted. The links go first so that no
    ''' live link refers to a deleted card.
    ''' </summary>
    Private Sub RemoveCardFromLists(CardID As Integer)
        For Each thisCard As clsCardElements In CardList
            If Not thisCard.WasDeleted Then
                If thisCard.ObjectID = CardID Then
                    thisCard.WasDeleted = True
                    For Each thisItem As clsCardToUnitElements In CardToUnitList
                        If Not thisItem.WasDeleted Then
                            If thisItem.CardId = thisCard.ObjectID Then
                                thisItem.WasDeleted = True
                            End If
                        End If
                    Next
                    thisCard.WasDeleted = True
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Flags, in order, the user's unit links, each card the user owns together with that card's
    ''' unit links, and finally the user itself. The method always returns 0.
    ''' </summary>
    Private Function RemoveUserFromLists(UserID As Integer) As Integer
        For Each thisUser As clsUserToUnitElements In UserToUnitList
            If Not thisUser.WasDeleted Then
                If thisUser.UserId = UserID Then
                    thisUser.WasDeleted = True
                End If
            End If
        Next
        For Each thiscard As clsCardElements In CardList
            If Not thiscard.WasDeleted Then
                If thiscard.UserId = UserID Then
                    For Each thisItem As clsCardToUnitElements In CardToUnitList
                        If Not thisItem.WasDeleted Then
                            If thisItem.CardId = thiscard.ObjectID Then
                                thisItem.WasDeleted = True
                            End If
                        End If
                    Next
                    thiscard.WasDeleted = True

                End If
            End If
        Next

        'UserList_Remove
        For Each thisItem As clsUserElements In UserList
            If Not thisItem.WasDeleted Then
                If thisItem.ObjectID = UserID Then
                    thisItem.WasDeleted = True
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Counts the user's live links to units other than ignoreUnitID. VacateUser deletes a user
    ''' only when this count is 0.
    ''' </summary>
    Private Function UserToUnitList_UserIDCount(UserID As Integer, ignoreUnitID As Integer) As Integer
        Dim resultInt As Integer = 0
        For thisIndex As Integer = 0 To UserToUnitList.Count - 1
            Dim thisUsertoUnit As clsUserToUnitElements = UserToUnitList.Item(thisIndex)
            If Not thisUsertoUnit.WasDeleted Then
                If thisUsertoUnit.UserId = UserID Then
                    If Not thisUsertoUnit.UnitId = ignoreUnitID Then
                        resultInt += 1
                    End If
                End If
            End If
        Next
        Return resultInt
    End Function

    ''' <summary>
    ''' Adds copies of the unit's live links holding only UnitId, UserNumber and UserId, so later
    ''' changes to the cached links do not affect the copies. It returns the number added.
    ''' </summary>
    Private Function UserListForUnit(ByVal UnitID As Integer, ByRef rvUserList As List(Of clsUserToUnitElements)) As Integer
        Dim resultInt As Integer = 0
        For Each ItemCheck As clsUserToUnitElements In UserToUnitList
            If Not ItemCheck.WasDeleted Then
                If ItemCheck.UnitId = UnitID Then
                    Dim NewUserToUnit As New clsUserToUnitElements
                    NewUserToUnit.UnitId = ItemCheck.UnitId
                    NewUserToUnit.UserNumber = ItemCheck.UserNumber
                    NewUserToUnit.UserId = ItemCheck.UserId
                    rvUserList.Add(NewUserToUnit)
                    resultInt += 1
                End If
            End If
        Next
        Return resultInt
    End Function
    ''' <summary>
    ''' Decides the user's suspension from the cached states of all their linked units. For example,
    ''' with 3 units of which 1 is suspended, the all-units rule gives False and the any-unit rule
    ''' gives True. A user with no live links is never suspended.
    ''' </summary>
    Private Function SuspendUserCheck(UserID As Integer) As Boolean
        Dim unitCount = 0
        Dim unitSuspendedCount = 0
        For Each thisItem As clsUserToUnitElements In UserToUnitList
            If Not thisItem.WasDeleted Then
                If thisItem.UserId = UserID Then
                    unitCount += 1
                    If GetUnitSuspendStatus(thisItem.UnitId) Then
                        unitSuspendedCount += 1
                    End If
                End If
            End If
        Next
        If unitCount = 0 Then Return False
        If (SuspendUserOnlyAfterAllUnitsSuspended And unitCount = unitSuspendedCount) Or (Not SuspendUserOnlyAfterAllUnitsSuspended And unitSuspendedCount > 0) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' An unknown or deleted unit reports False.
    ''' </summary>
    Private Function GetUnitSuspendStatus(UnitID As Integer) As Boolean
        For Each thisItem As clsUnitElements In UnitList
            If Not thisItem.WasDeleted Then
                If thisItem.ObjectID = UnitID Then
                    Return thisItem.IsSuspended
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Strips the zeros after the first character so that names can be compared regardless of
    ''' padding. For example, "007" becomes "7", "A007" becomes "A7", and "000" becomes empty. Names
    ''' of zero or one character are returned unchanged.
    ''' </summary>
    Private Function ConvertToSimpleUnitName(ByVal UnitName As String) As String
        If UnitName.Length <= 1 Then
            Return UnitName
        ElseIf Char.IsNumber(UnitName(0)) Then
            'Remove leading zeros from Unit Number
            Return UnitName.TrimStart("0")
        Else
            Return UnitName.Substring(0, 1) & UnitName.Substring(1).TrimStart("0")
        End If
    End Function
    ''' <summary>
    ''' Both sides are simplified before comparing, so "0012" matches a cached "12". Returns -1 when
    ''' no live unit matches.
    ''' </summary>
    Private Function GetUnitObjectID(UnitName As String) As Integer
        'Remove leading zeros from Unit Number
        Dim SimpleUnitName As String = ConvertToSimpleUnitName(UnitName)
        For Each thisItem As clsUnitElements In UnitList
            If Not thisItem.WasDeleted Then
                If ConvertToSimpleUnitName(thisItem.UnitName) = SimpleUnitName Then
                    Return thisItem.ObjectID
                End If
            End If
        Next
        Return -1
    End Function
    Private Function GetUnitByObjectID(UnitId As Integer) As clsUnitElements
        For Each thisItem As clsUnitElements In UnitList
            If Not thisItem.WasDeleted Then
                If thisItem.ObjectID = UnitId Then
                    Return thisItem
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds "First Last" with one space and compares it, case-sensitive, with the cached
    ''' UserName. For example, "Ann" and "Lee" look for "Ann Lee", and an empty first name looks for
    ''' " Lee". Returns -1 when not found.
    ''' </summary>
    Private Function GetUserObjectID(UserFirstName As String, UserLastName As String) As Integer
        Dim UserName As String = UserFirstName & " " & UserLastName
        For Each thisItem As clsUserElements In UserList
            If Not thisItem.WasDeleted Then
                If thisItem.UserName = UserName Then
                    Return thisItem.ObjectID
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Unknown users report as not suspended.
    ''' </summary>
    Private Function GetUserSuspendState(UserID As Integer) As Boolean
        For Each thisItem As clsUserElements In UserList
            If Not thisItem.WasDeleted Then
                If thisItem.ObjectID = UserID Then
                    Return thisItem.IsSuspended
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns 0 when a live user with the same ID was updated and -1 when there is none.
    ''' </summary>
    Private Function UserList_UpdateItem(UserInfo As clsUserElements) As Integer
        For Each thisItem As clsUserElements In UserList
            If Not thisItem.WasDeleted Then
                If thisItem.ObjectID = UserInfo.ObjectID Then
                    ' The cached user takes what the update sent.
                    thisItem.FirstName = UserInfo.FirstName
                    thisItem.LastName = UserInfo.LastName
                    thisItem.HomePhone = UserInfo.HomePhone
                    thisItem.EasyCodeEligible = UserInfo.EasyCodeEligible
                    thisItem.IsSuspended = UserInfo.IsSuspended
                    Return 0
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Cards are matched by number, not by ID. On a match only the owner's ID is copied over and 0
    ''' is returned. Otherwise the passed object itself is appended and -1 is returned.
    ''' </summary>
    Private Function CardList_UpdateOrAddItem(CardInfo As clsCardElements) As Integer
        Dim FirstFreeObjectID As Integer = 1
        For Each thisItem As clsCardElements In CardList
            If Not thisItem.WasDeleted Then
                If thisItem.ObjectID >= FirstFreeObjectID Then FirstFreeObjectID = thisItem.ObjectID + 1
                If thisItem.CardNumber = CardInfo.CardNumber Then
                    thisItem.UserId = CardInfo.UserId
                    thisItem.WasDeleted = False
                    Return 0
                End If
            End If
        Next
        CardList.Add(CardInfo)
        Return -1
    End Function
    ''' <summary>
    ''' Returns 0 when a live unit with this ID is in the cache and -1 otherwise.
    ''' </summary>
    Private Function UnitList_UpdateItem(UnitInfo As clsUnitElements) As Integer
        For Each thisItem As clsUnitElements In UnitList
            If Not thisItem.WasDeleted Then
                If thisItem.ObjectID = UnitInfo.ObjectID Then
                    thisItem = UnitInfo
                    Return 0
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Changes only the cached flag and returns -1 when the unit is not cached.
    ''' </summary>
    Private Function UnitList_UpdateSuspend(UnitID As Integer, SuspendState As Boolean) As Integer
        For Each thisItem As clsUnitElements In UnitList
            If Not thisItem.WasDeleted Then
                If thisItem.ObjectID = UnitID Then
                    thisItem.IsSuspended = SuspendState
                    Return 0
                End If
            End If
        Next
        Return -1
    End Function
    Private Function GetUserbyUserID(ByVal UserID As Integer) As clsUserElements
        For Each ItemCheck As clsUserElements In UserList
            If Not ItemCheck.WasDeleted Then
                If ItemCheck.ObjectID = UserID Then
                    Return ItemCheck
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the link's ObjectID, or -1 when no live link joins the unit and user.
    ''' </summary>
    Private Function GetUserToUnitObjectID(UnitId As Integer, UserID As Integer) As Integer
        For Each ItemCheck As clsUserToUnitElements In UserToUnitList
            If Not ItemCheck.WasDeleted Then
                If ItemCheck.UnitId = UnitId And ItemCheck.UserId = UserID Then
                    Return ItemCheck.ObjectID
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the user in the given slot of the unit, or -1 when the slot is empty. Slot numbers
    ''' must match exactly.
    ''' </summary>
    Private Function GetUserIDByUnitAndUserNumber(UnitID As Integer, UserNumber As Integer) As Integer
        For Each ItemCheck As clsUserToUnitElements In UserToUnitList
            If Not ItemCheck.WasDeleted Then
                If ItemCheck.UnitId = UnitID And ItemCheck.UserNumber = UserNumber Then
                    Return ItemCheck.UserId
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Under Option Strict Off the numeric card numbers passed in and stored are converted late for
    ''' this comparison. Returns the first live card with that number.
    ''' </summary>
    Private Function GetCardbyNumber(ByVal CardNumber As String) As clsCardElements
        For Each ItemCheck As clsCardElements In CardList
            If Not ItemCheck.WasDeleted Then
                If ItemCheck.CardNumber = CardNumber Then
                    Return ItemCheck
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns 0 rather than -1 when no live level matches, and ProcessPMSDataItem tests for that
    ''' 0.
    ''' </summary>
    Private Function GetAccessLevelByInterfaceTimeZone(InterfaceZone As Integer) As Integer
        For Each ItemCheck As clsAccessLevelElements In AccessLevelList
            If Not ItemCheck.WasDeleted Then
                If ItemCheck.InterfaceZone = InterfaceZone Then
                    Return ItemCheck.ObjectID
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Splits a name given as "Last, First": characters before the first comma go to the last name,
    ''' characters after it to the first name, and commas are dropped. Without a comma it splits at
    ''' the last space, so "Ann Marie Lee" gives "Ann Marie" and "Lee". The first name is capped at
    ''' 20 characters and the last name at 30.
    ''' </summary>
    Private Sub SetFirstAndLastName(sName As String, ByRef firstName As String, ByRef lastName As String, ByRef xtUserSalutation As String)
        Dim x As Integer
        Dim firstNameFlag As Boolean

        sName = sName.Trim()
        firstName = ""
        lastName = ""
        xtUserSalutation = ""
        firstNameFlag = False

        For x = 0 To sName.Length - 1
            If sName.Substring(x, 1) = "," Then
                firstNameFlag = True
            Else
                If firstNameFlag = True Then
                    firstName = firstName & sName.Substring(x, 1)
                Else
                    lastName = lastName & sName.Substring(x, 1)
                End If
            End If
        Next

        ' Reaching here with no comma means the first loop put the whole name into lastName, so
        ' the space split below replaces both names.
        If firstName = "" Then
            Dim FoundSpace As Integer = 0
            For x = 0 To sName.Length - 1
                If sName.Substring(x, 1) = " " Then
                    FoundSpace = x
                End If
            Next

            If FoundSpace > 0 Then
                firstName = sName.Substring(0, FoundSpace)
                lastName = sName.Substring(FoundSpace, sName.Length - FoundSpace)
            End If
        End If

        firstName = firstName.Trim
        lastName = lastName.Trim

        Dim NameMaxLength As Integer = 20
        If firstName.Length > NameMaxLength Then
            firstName = firstName.Substring(0, NameMaxLength)
            firstName = firstName.Trim
        End If
        NameMaxLength = 30
        If lastName.Length > NameMaxLength Then
            lastName = lastName.Substring(0, NameMaxLength)
            lastName = lastName.Trim
        End If
        ' firstName here is a single space, so the trimmed salutation taken from it is always
        ' empty. The salutation therefore becomes up to 15 characters of the last name, and
        ' firstName is returned as " ".
        If firstName.Length = 0 And lastName.Length > 0 Then
            firstName = " "
            Dim tLng As Integer = firstName.Length
            If tLng > 15 Then tLng = 15
            xtUserSalutation = firstName.Substring(0, tLng)
            xtUserSalutation = xtUserSalutation.Trim
            tLng = xtUserSalutation.Length
            If tLng = 0 Then
                tLng = lastName.Length
                If tLng > 15 Then tLng = 15
                xtUserSalutation = lastName.Substring(0, tLng)
                xtUserSalutation = xtUserSalutation.Trim
            End If
        End If
    End Sub
    ''' <summary>
    ''' Doubles every single quote and trims the name. Since r is False, it then upper-cases the
    ''' name and replaces each control character, double quote and character above code 126 with a
    ''' space. For example, "a'7" becomes "A''7".
    ''' </summary>
    Private Function ParseUnitName(ByVal unitName As String, noConvertSpaceId As Boolean) As String

        Dim scrub As String
        Dim vReturnValue As String

        Dim count As Integer
        Dim r As Boolean = False

        Dim SingleQuote As String = "'"
        Dim SingleQuoteReplace As String = "''"

        vReturnValue = unitName.Replace(SingleQuote, SingleQuoteReplace)

        'strip off leading and trailing spaces
        vReturnValue = vReturnValue.Trim()

        If r And noConvertSpaceId Then
            Return vReturnValue
        Else
            vReturnValue = vReturnValue.ToUpper
            scrub = vReturnValue
            'scan for invalid characters for upper ascii and lower ascii, includes a check for the " for now
            For count = 0 To vReturnValue.Length - 1

                If AscW(vReturnValue(count)) < 32 Or vReturnValue(count) = """" Or AscW(vReturnValue(count)) > 126 Then
                    ' Replace changes every occurrence of that character in scrub, not just the
                    ' one at this position.
                    scrub = scrub.Replace(vReturnValue(count), " ")
                End If
            Next count

            vReturnValue = scrub

            Return vReturnValue
        End If

    End Function

    ''' <summary>
    ''' Reads one fixed-width record of at least 230 characters; shorter data returns False and
    ''' leaves datRec untouched. ReadPMSDataFile ignores the returned value. Each field is cut by
    ''' fixed offset and trimmed.
    ''' </summary>
    Private Function ProcessDigiGateRecord(Data As String, ByRef datRec As clsPMSDataElements) As Boolean
        Dim vRec As String = ""
        Dim count = Data.Length
        If count < 230 Then
            Data = "***Bad Length: "
            Data = Data & count.ToString

            Return False
        Else
            Dim ThisRecord As String = Data
            Dim xtUnitName As String = ThisRecord.Substring(0, 6).Trim
            Dim xtAccessCode As String = ThisRecord.Substring(6, 10).Trim
            Dim xtLastName As String = ThisRecord.Substring(16, 19).Trim
            Dim xtFirstName As String = ThisRecord.Substring(35, 19).Trim
            Dim xtMilitaryBranch As String = ThisRecord.Substring(54, 19).Trim
            Dim xtSpouseName As String = ThisRecord.Substring(73, 29).Trim
            Dim xtSpouseBranch As String = ThisRecord.Substring(102, 19).Trim
            Dim xtTenancyCode As String = ThisRecord.Substring(121, 2).Trim
            Dim xtTenancyNumber As String = ThisRecord.Substring(123, 10).Trim
            Dim xtHomePhone As String = ThisRecord.Substring(133, 13).Trim
            Dim xtWorkPhone As String = ThisRecord.Substring(146, 13).Trim
            Dim xtMilitaryBase As String = ThisRecord.Substring(159, 11).Trim
            Dim xtMovedOutDate As String = ThisRecord.Substring(170, 11).Trim
            Dim xtMobilePhone As String = ThisRecord.Substring(181, 13).Trim
            Dim xtMilitaryBranchID As String = ThisRecord.Substring(194, 12).Trim
            Dim xtUnitTilt As String = ThisRecord.Substring(206, 7).Trim
            Dim xtTimeZone As String = ThisRecord.Substring(213, 2).Trim
            Dim xtTimeZoneCode As String = ThisRecord.Substring(215, 10).Trim
            Dim xtUnitAccessMask As String = ThisRecord.Substring(225, 4).Trim
            Dim xtStatusMask As String = ThisRecord.Substring(229, 1).Trim
            Dim xtStatusMask2 As String = ""
            ' The optional trailing fields are read only when the line is long enough to hold
            ' them, so a 230-character record leaves them empty instead of throwing.
            If Not ThisRecord.Length < 232 Then xtStatusMask2 = ThisRecord.Substring(230, 2).Trim
            Dim xtUnitLightsAccessMask As String = ""
            If Not ThisRecord.Length < 236 Then xtUnitLightsAccessMask = ThisRecord.Substring(232, 4).Trim
            Dim xtTmpField3 As String = ""
            If Not ThisRecord.Length < 238 Then xtTmpField3 = ThisRecord.Substring(236, 2).Trim
            Dim xtUnitSpecials As String = ""
            If Not ThisRecord.Length < 239 Then xtUnitSpecials = ThisRecord.Substring(238, 1).Trim

            'Unit Name will come as PMS raw, if the Unit Name in StorLogix does not have leading zeros, you need 
            'to set Me.LeaveUnitName=false in ReadINIFile to remove them

            datRec.UnitInfo.UnitName = ParseUnitName(xtUnitName, True)

            'Tenancy Code is the Access Level Time Zone from StorLogix (Revolution is 01-99)
            If String.IsNullOrEmpty(xtTimeZone) Then xtTimeZone = "01"
            ' An empty zone counts as "01", zone 0 becomes 100, and any value above 99 becomes 1.
            ' For example, "05" gives 5 and "00" gives 100. Non-numeric text throws, which drops
            ' the line.
            Dim xtStorLogixAccessLevel As UInt16 = Convert.ToInt32(xtTimeZone)
            If xtStorLogixAccessLevel = 0 Then xtStorLogixAccessLevel = 100
            If xtStorLogixAccessLevel > 99 Then xtStorLogixAccessLevel = 1
            datRec.AccessInfo.InterfaceZone = xtStorLogixAccessLevel

            ''last name and first name backwards in digigate
            datRec.UserInfo.FirstName = xtFirstName.Trim()
            datRec.UserInfo.LastName = xtLastName.Trim()

            ' The full name is built here only while UserName is still empty and at least one name
            ' part is present.
            If String.IsNullOrEmpty(datRec.UserInfo.UserName) And (Not String.IsNullOrEmpty(datRec.UserInfo.FirstName) Or Not String.IsNullOrEmpty(datRec.UserInfo.LastName)) Then
                datRec.UserInfo.UserName = datRec.UserInfo.FirstName.Trim & " " & datRec.UserInfo.LastName.Trim
                datRec.FullName = datRec.UserInfo.FirstName.Trim & " " & datRec.UserInfo.LastName.Trim
                datRec.UserInfo.UserName = datRec.FullName
            End If

            'Select Case digi gate status codes into usable info:
            datRec.UnitSuspended = False
            datRec.UnitAlarmOn = True
            datRec.UnitVacant = False
            ' Status "1" or "5" turns the alarm off and "2" or "3" marks the unit suspended. Any
            ' other value, blank included, marks the unit vacant and clears every name field.
            Select Case xtStatusMask
                Case "1"
                    datRec.UnitAlarmOn = False
                Case "5"
                    datRec.UnitAlarmOn = False
                Case "2"
                    datRec.UnitSuspended = True
                Case "3"
                    datRec.UnitSuspended = True
                Case Else
                    datRec.UnitVacant = True
                    datRec.UserInfo.UserName = ""
                    datRec.FullName = ""
                    datRec.UserInfo.FirstName = ""
                    datRec.UserInfo.LastName = ""
            End Select
            ' Set to 0 here; ReadPMSDataFile later derives the user number from a trailing unit
            ' letter or forces it to 1.
            datRec.UserNumber = 0

            ' The work phone fills the home phone slot when the home phone is blank, and the
            ' result also becomes TenantPhoneNumber.
            If String.IsNullOrWhiteSpace(xtHomePhone) Then
                datRec.UserInfo.HomePhone = xtWorkPhone.Trim() ''Cell Phones are stored in xtMobilePhone
            Else
                datRec.UserInfo.HomePhone = xtHomePhone.Trim
            End If
            datRec.TenantPhoneNumber = datRec.UserInfo.HomePhone

            ' A blank code gives 0, and non-numeric text throws, which drops the line in the
            ' caller.
            datRec.CardInfo.CardNumber = If(xtAccessCode = "", 0, Convert.ToInt64(xtAccessCode))

            datRec.ExpirationDate = New DateTime(2035, 12, 31)

            ' A record with no code or no name is reduced to an empty tenant, so
            ' ProcessPMSDataItem treats it as vacant.
            If datRec.CardInfo.CardNumber = 0 Or String.IsNullOrEmpty(datRec.UserInfo.UserName) Then
                datRec.FullName = ""
                datRec.UserInfo.UserName = ""
                datRec.UserInfo.FirstName = ""
                datRec.UserInfo.LastName = ""
                datRec.CardInfo.CardNumber = 0
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Clears PMSDataList and fills it with one parsed record per line longer than 60 characters,
    ''' choosing the layout by FileFormatType. A line that is too short or fails to parse is logged
    ''' and skipped, so one bad line never stops the file. Shared steps after parsing normalize the
    ''' zone, names, eligibility flags and user number.
    ''' </summary>
    Private Sub ReadPMSDataFile(filepath As String)
        PMSDataList.Clear()
        '**** Read PMS File in directory
        StatusUpdate_ProcessingState(0)
        Try
            Dim objReader As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(filepath)
            Dim lineIn As String
            Dim advancedFlags As Integer
            While Not objReader.EndOfStream
                Try
                    lineIn = objReader.ReadLine()
                    If lineIn.Length > 60 Then
                        Dim pdataItem As clsPMSDataElements = New clsPMSDataElements
                        pdataItem.PMSRawStr = lineIn
                        If FileFormatType = "DIGIGATE.FIL" Then
                            ProcessDigiGateRecord(lineIn, pdataItem)
                        ElseIf FileFormatType = "PTI.DAT" Then
                            ' In this layout the unit is in columns 1-6, the code in 7-16, the
                            ' zone in 17-18, the flag digit in 19 and the name in 32-51.
                            pdataItem.UnitInfo.UnitName = lineIn.Substring(1, 6)
                            Dim tCardString As String = lineIn.Substring(7, 10).Trim
                            If tCardString = "" Then
                                pdataItem.CardInfo.CardNumber = 0
                            Else
                                pdataItem.CardInfo.CardNumber = Convert.ToUInt64(tCardString)
                            End If

                            pdataItem.FullName = lineIn.Substring(32, 20)
                            pdataItem.AccessInfo.InterfaceZone = Convert.ToInt32(lineIn.Substring(17, 2))
                            advancedFlags = Convert.ToInt32(lineIn.Substring(19, 1))
                            pdataItem.UnitSuspended = False
                            pdataItem.UnitAlarmOn = False
                            pdataItem.UnitVacant = False
                            ' The flag digit is a bit mask: bit 1 marks the unit suspended and bit
                            ' 2 turns the alarm on. For example, 3 sets both.
                            If (advancedFlags And 1) <> 0 Then pdataItem.UnitSuspended = True
                            If (advancedFlags And 2) <> 0 Then pdataItem.UnitAlarmOn = True ' Alarm On
                            ' A tab at column 62 is followed by the eligibility flag character. A
                            ' tab at 64 is followed by the user number, taken as two digits when
                            ' the line is longer than 66 characters.
                            If lineIn.Length > 63 Then
                                If lineIn.Substring(62, 1)(0) = vbTab Then
                                    pdataItem.PayXpressEasyCodeFlag = lineIn.Substring(63, 1)
                                    If lineIn.Length > 65 Then
                                        If lineIn.Substring(64, 1)(0) = vbTab Then
                                            If lineIn.Length > 66 Then
                                                pdataItem.UserNumber = Convert.ToInt32(lineIn.Substring(65, 2))
                                            Else
                                                pdataItem.UserNumber = Convert.ToInt32(lineIn.Substring(65, 1))
                                            End If
                                        End If
                                    End If
                                End If

                                Try
                                    ' The date is stored as MMDDYY with year 2000 + YY, so
                                    ' "123125" gives 31 December 2025. A zero date gets a fixed
                                    ' far expiry, and an invalid date is logged and leaves the
                                    ' previous value.
                                    If lineIn.Substring(26, 6) <> "000000" Then
                                        pdataItem.ExpirationDate = New DateTime(Convert.ToInt32(lineIn.Substring(30, 2)) + 2000, Convert.ToInt32(lineIn.Substring(26, 2)), Convert.ToInt32(lineIn.Substring(28, 2)))
                                    Else
                                        pdataItem.ExpirationDate = New DateTime(2035, 12, 31)
                                    End If
                                Catch ex As Exception
                                    LogManager.LogError($"ex.Message={ex.Message}")
                                End Try
                                ' In this layout the expiration date and the phone are read only
                                ' for lines longer than 63 characters.
                                pdataItem.TenantPhoneNumber = lineIn.Substring(52, 10)

                            End If
                        Else
                            ' The fallback layout has the unit in columns 0-9, the code in 10-19,
                            ' the name in 20-49, the zone in 50-51 and a status digit in 52.
                            pdataItem.UnitInfo.UnitName = lineIn.Substring(0, 10)
                            Dim tCardString = lineIn.Substring(10, 10).Trim
                            If tCardString = "" Then
                                pdataItem.CardInfo.CardNumber = 0
                            Else
                                pdataItem.CardInfo.CardNumber = Convert.ToUInt64(tCardString)
                            End If
                            pdataItem.FullName = lineIn.Substring(20, 30)
                            pdataItem.AccessInfo.InterfaceZone = Convert.ToInt32(lineIn.Substring(50, 2))
                            advancedFlags = Convert.ToInt32(lineIn.Substring(52, 1))
                            pdataItem.UnitSuspended = False
                            pdataItem.UnitAlarmOn = False
                            pdataItem.UnitVacant = False
                            ' The status digit 2 marks the unit suspended and 0 marks it vacant.
                            ' Unlike the other layout, the digit is compared as a whole value and
                            ' not as a bit mask.
                            If advancedFlags = 2 Then pdataItem.UnitSuspended = True
                            If advancedFlags = 0 Then pdataItem.UnitVacant = True
                            If lineIn.Length > 63 Then
                                If lineIn.Substring(62, 1)(0) = vbTab Then
                                    pdataItem.PayXpressEasyCodeFlag = lineIn.Substring(63, 1)
                                    If lineIn.Length > 65 Then
                                        If lineIn.Substring(64, 1)(0) = vbTab Then
                                            If lineIn.Length > 66 Then
                                                pdataItem.UserNumber = Convert.ToInt32(lineIn.Substring(65, 2))
                                            Else
                                                pdataItem.UserNumber = Convert.ToInt32(lineIn.Substring(65, 1))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Zone 0 becomes 100, the same mapping the first format applies.
                        If pdataItem.AccessInfo.InterfaceZone = 0 Then pdataItem.AccessInfo.InterfaceZone = 100

                        pdataItem.UnitInfo.UnitName = pdataItem.UnitInfo.UnitName.TrimEnd(" ")
                        pdataItem.FullName = pdataItem.FullName.TrimEnd(" ")
                        If Not pdataItem.TenantPhoneNumber = "" Then pdataItem.TenantPhoneNumber = pdataItem.TenantPhoneNumber.TrimEnd(" ")
                        pdataItem.UserInfo.HomePhone = pdataItem.TenantPhoneNumber
                        If Not FileFormatType = "DIGIGATE.FIL" Then
                            ' A comma after the first character splits "Lee,Ann" into last "Lee"
                            ' and first "Ann". Otherwise the last space splits "Ann Marie Lee"
                            ' into first "Ann Marie" and last "Lee". A name with neither is taken
                            ' entirely as the last name.
                            Dim CommaOffset As Int16 = pdataItem.FullName.IndexOf(",", StringComparison.Ordinal)
                            If CommaOffset > 0 Then
                                pdataItem.UserInfo.LastName = pdataItem.FullName.Substring(0, CommaOffset)
                                pdataItem.UserInfo.FirstName = pdataItem.FullName.Substring(CommaOffset + 1)
                            Else
                                Dim SpaceOffset As Int16 = pdataItem.FullName.LastIndexOf(" ", StringComparison.Ordinal)
                                If SpaceOffset > 0 Then
                                    pdataItem.UserInfo.FirstName = pdataItem.FullName.Substring(0, SpaceOffset)
                                    pdataItem.UserInfo.LastName = pdataItem.FullName.Substring(SpaceOffset + 1)
                                Else
                                    pdataItem.UserInfo.LastName = pdataItem.FullName
                                    pdataItem.UserInfo.FirstName = ""
                                End If
                            End If
                            pdataItem.UserInfo.LastName = pdataItem.UserInfo.LastName.Trim(" ")
                            pdataItem.UserInfo.FirstName = pdataItem.UserInfo.FirstName.Trim(" ")
                        End If


                        ' Bit 1 of the flag sets EasyCodeEligible and bit 2 sets
                        ' PayXpressEligible. A non-numeric flag throws and drops the line.
                        If Not pdataItem.PayXpressEasyCodeFlag = "" Then
                            Dim clearFlag = Convert.ToInt16(pdataItem.PayXpressEasyCodeFlag)
                            If (clearFlag And 1) <> 0 Then pdataItem.UserInfo.EasyCodeEligible = True
                            If (clearFlag And 2) <> 0 Then pdataItem.UserInfo.PayXpressEligible = True
                        End If
                        If EasyCodeOption = "AllEnabled" Then
                            pdataItem.UserInfo.EasyCodeEligible = True
                        ElseIf EasyCodeOption = "AllDisabled" Then
                            pdataItem.UserInfo.EasyCodeEligible = False
                        End If
                        Dim reverseCodesFlag As Boolean = False
                        ' reverseCodesFlag is a local set to False just above, so this branch
                        ' depends only on ConvertTrailingQ_Z.
                        If pdataItem.UnitInfo.UnitName = "" And pdataItem.UserNumber = 0 Then
                            If (reverseCodesFlag Or Not ConvertTrailingQ_Z) Then
                                pdataItem.UserNumber = 1
                            End If
                        Else
                            If pdataItem.UnitInfo.UnitName.Length > 1 Then
                                Dim lastChar As Char = pdataItem.UnitInfo.UnitName(pdataItem.UnitInfo.UnitName.Length - 1)
                                ' Only upper-case Q to Z count, and only on names longer than one
                                ' character. The letter is stripped and maps to a user number from
                                ' 2 (Z) up to 11 (Q). For example, "A12Y" becomes unit "A12" with
                                ' user number 3, which overrides any number read after the tab.
                                If Char.IsLetter(lastChar) And (New Char() {"Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}).Contains(lastChar) Then
                                    If lastChar >= "Q"c And lastChar <= "Z"c Then
                                        pdataItem.UserNumber = 90 - Asc(lastChar) + 2
                                        pdataItem.UnitInfo.UnitName = pdataItem.UnitInfo.UnitName.Substring(0, pdataItem.UnitInfo.UnitName.Length - 1)
                                    Else
                                        pdataItem.UserNumber = 1
                                    End If
                                End If
                            End If
                        End If
                        ' Any user number outside 1-255, including the unset 0, becomes 1, the
                        ' primary tenant.
                        If pdataItem.UserNumber <= 0 Or pdataItem.UserNumber > 255 Then pdataItem.UserNumber = 1
                        If pdataItem.UserInfo.FirstName.Length > 0 Then
                            pdataItem.UserSalutation = pdataItem.UserInfo.FirstName
                        Else
                            pdataItem.UserSalutation = pdataItem.UserInfo.LastName
                        End If
                        ' A primary record without a code or a last name is flagged for vacating.
                        If (pdataItem.UserNumber = 1) Then
                            If pdataItem.CardInfo.CardNumber = 0 Or pdataItem.UserInfo.LastName.Length = 0 Then
                                pdataItem.VacateUnit = True
                            End If
                        End If
                        ' An oversized code is only logged; the record is still added and
                        ' processed.
                        If pdataItem.CardInfo.CardNumber > 4294967296 Then
                            LogManager.LogError("Code Exceeds Max Value")
                        End If
                        PMSDataList.Add(pdataItem)
                    Else
                        LogManager.LogError($"PMS record too short")
                    End If
                Catch ex As Exception
                    LogManager.LogError($"ex.Message={ex.Message}")
                End Try
            End While
            objReader.Close()
        Catch ex As Exception
            LogManager.LogError($"ex.Message={ex.Message}")
        End Try

        ' The count logged here is the number of lines that parsed, not the number of lines in the
        ' file.
        LogManager.LogDebug($"{PMSDataList.Count} Records")
    End Sub

End Class
