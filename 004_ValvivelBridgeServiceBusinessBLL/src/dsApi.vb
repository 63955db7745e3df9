''' <summary>
''' Declares plain data classes that have properties only, with no methods, defaults or validation.
''' Most value-type properties are nullable, so Nothing can mark a value as not supplied, which
''' keeps it apart from 0, False or the minimum date.
''' </summary>
Public Class clsRentUnitExtendedInfo
    Public Property StorLogixId As Integer
    ''' <summary>
    ''' Long? can hold codes beyond the Integer range.
    ''' </summary>
    Public Property AccessCode As Long?
    Public Property StartDate As Date?
    Public Property ExpirationDate As Date?
    ''' <summary>
    ''' This is Integer? here but Byte? on clsUserExtended, so moving a value of 256 or more into
    ''' that field overflows.
    ''' </summary>
    Public Property TimeZone As Integer?
End Class

Public Class clsAPICard
    ''' <summary>
    ''' This is the only non-nullable card field, so an unset card number reads as 0 rather than
    ''' Nothing.
    ''' </summary>
    Public Property CardNumber As Long
    Public Property UserId As Integer?
    Public Property CardName As String
    Public Property CardDescription As String
    Public Property AllowedUses As Integer?
    Public Property ValidAfter As Date?
    Public Property ExpiresOn As Date?
    Public Property IsPermanent As Boolean?
End Class

Public Class clsAPIAccessLevel
    Public Property AccessLevelDescription As String
    ''' <summary>
    ''' Byte? limits the level to 0 through 255, or Nothing.
    ''' </summary>
    Public Property RequiredLevel As Byte?
    Public Property InterfaceZone As Integer?
End Class

Public Class clsUserExtended
    Public Property InterfaceID As Integer?
    Public Property FirstName As String
    Public Property LastName As String
    Public Property AccessCode As Long?
    Public Property TimeZone As Byte?
    Public Property Suspended As Boolean?
    Public Property EMailAddress As String
    Public Property AccessAlerts As Boolean?
    Public Property UnitAlerts As Boolean?
    Public Property HomePhone As String
    Public Property MobilePhone As String
    Public Property WorkPhone As String
    Public Property StartDate As Date?
    Public Property ExpirationDate As Date?
    Public Property PIN As Integer?
    Public Property PayXpressEligible As Boolean?
    Public Property EasyCodeEligible As Boolean?
End Class

Public Class clsUnitExtended
    Public Property UnitName As String
    Public Property UnitDescription As String
    Public Property AccessAreaId As Byte?
    Public Property LightingAreaId As Byte?
    Public Property RearmTime As Integer?
    Public Property StopRearmWithDoorOpen As Boolean?
End Class

''' <summary>
''' This class uses IsSuspended where clsUserExtended uses Suspended, so code that copies between
''' them by property name must map that pair itself.
''' </summary>
Public Class clsUser

    Public Property IsSuspended As Boolean?
    Public Property UserName As String
    Public Property HomePhone As String
    Public Property MobilePhone As String
    Public Property WorkPhone As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property EmailAddress As String
    Public Property PayXpressEligible As Boolean?
    Public Property EasyCodeEligible As Boolean?
    Public Property InterfaceID As Integer?

End Class
