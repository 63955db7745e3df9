''' <summary>
''' Holds one record: the raw line in PMSRawStr, flags for the unit, tenant details, and result
''' fields. The four nested element objects are created with each instance, so callers can set their
''' members without allocating them first.
''' </summary>
Public Class clsPMSDataElements

    Public Property PMSRawStr As String
    Public Property UnitSuspended As Boolean
    Public Property UnitAlarmOn As Boolean
    Public Property UnitVacant As Boolean
    Public Property FullName As String
    Public Property PayXpressEasyCodeFlag As String
    Public Property UserNumber As Integer
    Public Property ExpirationDate As Date
    Public Property TenantPhoneNumber As String
    Public Property UserInfo As clsUserElements = New clsUserElements
    Public Property UnitInfo As clsUnitElements = New clsUnitElements
    Public Property AccessInfo As clsAccessLevelElements = New clsAccessLevelElements
    Public Property CardInfo As clsCardElements = New clsCardElements
    Public Property UserSalutation As String
    Public Property VacateUnit As Boolean
    Public Property UserToUnitID As Integer
    Public Property resultStatus As String
    Public Property resultName As String

End Class
