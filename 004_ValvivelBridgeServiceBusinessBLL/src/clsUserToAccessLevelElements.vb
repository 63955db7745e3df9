''' <summary>
''' Links a user id to an access level id on a clsStandardElements base.
''' </summary>
Public Class clsUserToAccessLevelElements : Inherits clsStandardElements
    Public Sub New()

    End Sub

    Public Property UserId() As Integer

    Public Property AccessLevelId() As Integer

End Class
