''' <summary>
''' Plain data shapes for JSON messages exchanged with a remote service, with no logic of their own.
''' clsStandardElements holds the fields that every synced record shares. Each element class derives
''' from it and adds the fields of one record kind, so one JSON record fills one flat object that
''' carries both sets. The token, error and endpoint classes stand alone and share nothing with that
''' hierarchy. Property names match the JSON keys as spelled, except where an attribute renames one.
''' </summary>
Public Class clsRequestError
    ''' <summary>
    ''' The attribute binds the JSON key "error" to strError. Without it the key would not match the
    ''' property name and would be left unread.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("error")>
    Public Property strError As String
    Public Property error_description As String
End Class
Public Class clsAuthToken
    '        {
    '"access_token":"<access-token>",
    '"token_type":"token_type",
    '"expires_in": 4388
    '}
    Public Property access_token As String
    Public Property token_type As String
    ''' <summary>
    ''' expires_in is an Integer, so a JSON number outside Integer range cannot be held here. The
    ''' sample above shows 4388.
    ''' </summary>
    Public Property expires_in As Integer
End Class
Public Class clsEndpoint
    Public Property SiteKey As String
    Public Property VALVIVELSystemID As String
    Public Property ECAPIEndpoint As String
    Public Property SLSyncAPIEndpoint As String
End Class
''' <summary>
''' Every member here and in the derived classes is a value type or a string, so an absent JSON
''' field leaves 0, False, Nothing or DateTime.MinValue rather than failing.
''' </summary>
Public Class clsStandardElements
    Public Property ControllerType As Integer
    Public Property SiteGuid As String
    Public Property ObjectID As Integer
    Public Property SiteCode As Integer
    Public Property Updated As DateTime
    Public Property WasDeleted As Boolean
    ''' <summary>
    ''' SyncVersion is stored apart from SyncMajor, SyncMinor and SyncBuild, and nothing here keeps
    ''' them in step. The sample further down pairs "1.0.0" with 1, 0 and 0.
    ''' </summary>
    Public Property SyncVersion As String
    Public Property SyncMajor As Integer
    Public Property SyncMinor As Integer
    Public Property SyncBuild As Integer
    Public Property TotalObjects As Integer
    Public Property NextStartId As Integer
End Class
Public Class clsActionElements
    Inherits clsStandardElements
    ''' <summary>
    ''' No Overloads property in these classes shares a name with a base member, so each one adds a
    ''' field and all base fields stay visible on the derived object.
    ''' </summary>
    Public Overloads Property ResultCode As Long
    Public Overloads Property ResultDesc As String
End Class
Public Class clsSyncElements
    Inherits clsStandardElements
    '        "StorLogixVersion": "Storlogix 2.4.5",
    '"LogixServerVersion": "13072",
    '"FalconXTVersion": "12000"
    Public Overloads Property StorLogixVersion As String
    Public Overloads Property LogixServerVersion As String
    Public Overloads Property FalconXTVersion As String
End Class
Public Class clsAccessLevelElements
    Inherits clsStandardElements
    '    "AccessLevelDescription": "Level_Loading0838744001491508293",
    '"RequiredLevel": 0,
    '"InterfaceZone": 1,
    Public Overloads Property AccessLevelDescription As String
    ''' <summary>
    ''' A Byte holds only 0 to 255, so a larger JSON number cannot be stored. SecurityLevelId and
    ''' InAreaId have the same limit.
    ''' </summary>
    Public Overloads Property RequiredLevel As Byte
    Public Overloads Property InterfaceZone As Integer
End Class
Public Class clsCardElements
    Inherits clsStandardElements
    '        "CardNumber": 1000096,
    '"UserId": 0,
    '"CardName": "",
    '"CardDescription": "",
    '"AllowedUses": 0,
    '"ValidAfter": "2008-05-20T19:36:20.82-05:00",
    '"ExpiresOn": "2012-11-01T00:00:00-05:00",
    '"IsPermanent": true
    Public Overloads Property CardNumber As Long
    Public Overloads Property UserId As Integer
    Public Overloads Property CardName As String
    Public Overloads Property CardDescription As String
    Public Overloads Property AllowedUses As Integer
    ''' <summary>
    ''' Date carries no offset, so the -05:00 in the sample strings above is not kept with the
    ''' value.
    ''' </summary>
    Public Overloads Property ValidAfter As Date
    Public Overloads Property ExpiresOn As Date
    Public Overloads Property IsPermanent As Boolean
End Class
Public Class clsSitesElements
    Inherits clsStandardElements
    '        "AlarmCount": 0,
    '"CompanyName": "",
    '"ConnectionStatus": 5,
    '"SitePhone": "",
    '"UsersOnsite": 0,
    '"SecurityLevelId": 1,
    '"LocalOffset": -18000

    Public Overloads Property AlarmCount As Integer
    Public Overloads Property CompanyName As String
    Public Overloads Property ConnectionStatus As Integer
    Public Overloads Property SitePhone As String
    Public Overloads Property UsersOnsite As Integer
    Public Overloads Property SecurityLevelId As Byte
    Public Overloads Property LocalOffset As Integer
End Class
Public Class clsUnitElements
    Inherits clsStandardElements
    '        "AccessArea": "",
    '"IsRented": true,
    '"IsSuspended": false,
    '"UnitName": "1-1",
    '"HasInputs": true,
    '"HasOverlocks": false,
    '"IsOpen": true,
    '"IsSecure": false,
    '"AlarmActive": false,
    '"HasLocks": true,
    '"IsLocked": true,
    '"LockFault": false,
    Public Overloads Property AccessArea As String
    Public Overloads Property IsRented As Boolean
    Public Overloads Property IsSuspended As Boolean
    Public Overloads Property UnitName As String
    Public Overloads Property HasInputs As Boolean
    Public Overloads Property HasOverlocks As Boolean
    Public Overloads Property IsOpen As Boolean
    Public Overloads Property IsSecure As Boolean
    Public Overloads Property AlarmActive As Boolean
    Public Overloads Property HasLocks As Boolean
    Public Overloads Property IsLocked As Boolean
    Public Overloads Property LockFault As Boolean
End Class
Public Class clsUserElements
    Inherits clsStandardElements
    '        "InArea": "",
    '"IsOnsite": false,
    '"IsSuspended": false,
    '"UserName": "",
    '"HomePhone": "",
    '"MobilePhone": "",
    '"WorkPhone": "",
    '"InAreaId": 0,
    '"FirstName": "",
    '"LastName": "",
    '"PayXpressEligible": false,
    '"EasyCodeEligible": false,
    '"EmailAddress": "",
    Public Overloads Property InArea As String
    Public Overloads Property IsOnsite As Boolean
    Public Overloads Property IsSuspended As Boolean
    Public Overloads Property UserName As String
    Public Overloads Property HomePhone As String
    Public Overloads Property MobilePhone As String
    Public Overloads Property WorkPhone As String
    ''' <summary>
    ''' InAreaId is a Byte and InArea is a string, and they are separate fields; the sample gives 0
    ''' and "".
    ''' </summary>
    Public Overloads Property InAreaId As Byte
    Public Overloads Property FirstName As String
    Public Overloads Property LastName As String
    Public Overloads Property PayXpressEligible As Boolean
    Public Overloads Property EasyCodeEligible As Boolean
    Public Overloads Property EmailAddress As String

End Class
''' <summary>
''' The sample below shows a whole record, base fields included, all landing on this one object.
''' </summary>
Public Class clsUserToUnitElements
    Inherits clsStandardElements
    '        "WasDeleted": false,
    '"UserId": 135,
    '"UnitId": 0,
    '"UserNumber": 0,
    '"SyncVersion": "1.0.0",
    '"SyncMajor": 1,
    '"SyncMinor": 0,
    '"SyncBuild": 0,
    '"TotalObjects": 1,
    '"NextStartId": 2,
    '"ObjectID": 2,
    '"SiteCode": 1186899,
    '"Updated": "2017-07-25T14:17:27.707Z"
    Public Overloads Property UserId As Integer
    Public Overloads Property UnitId As Integer
    Public Overloads Property UserNumber As Integer
End Class
