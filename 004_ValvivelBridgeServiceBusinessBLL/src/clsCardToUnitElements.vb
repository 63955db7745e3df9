''' <summary>
''' Holds a card-to-unit link as two integer ids, once on a clsStandardElements base and once as a
''' standalone class.
''' </summary>
Public Class clsCardToUnitElements : Inherits clsStandardElements
    Public Sub New()

    End Sub

    Public Property CardId As Integer

    Public Property UnitId As Integer

End Class

Public Class clsAPICardToUnit

    Public Sub New()
    End Sub

    Public Property CardId As Integer

    Public Property UnitId As Integer

End Class
