Namespace Global.newtry

''' <summary>
''' A class, not a Structure: BalanceFloorLoad and UpdateEvacuationPriority change the stored
''' reservation in place while the jobs enumerate Reservations.Values.
''' </summary>
Friend NotInheritable Class Reservation
    Public ReservationID As Integer
    Public GuestName As String
    Public Floor As Integer
    Public CheckInDate As DateTime
    Public Priority As Integer
    Public RoomCount As Integer
End Class

''' <summary>
''' A floor's daily opening hours, as times of day.
''' </summary>
Friend NotInheritable Class FloorSchedule
    Public FloorNumber As Integer
    Public OpenTime As TimeSpan
    Public CloseTime As TimeSpan
End Class

Friend NotInheritable Class ReservationHistoryEntry
    Public Time As DateTime
    Public Message As String
End Class

End Namespace
