''' <summary>
''' A booking of an elevator ride, kept by ElevatorController by its Id.
''' </summary>
Friend NotInheritable Class Reservation
    Public Id As Integer
    Public ElevatorId As Integer
    Public Time As DateTime
    Public FromFloor As Integer
    Public ToFloor As Integer
    Public UserName As String
    Public Status As String
End Class

Friend NotInheritable Class MaintenanceRecord
    Public ElevatorId As Integer
    Public ElevatorName As String
    Public Technician As String
    Public ScheduledDate As DateTime
    Public Status As String
End Class

Friend NotInheritable Class ActivityEntry
End Class

''' <summary>
''' Holds an elevator id so Matches can serve as a predicate.
''' </summary>
Friend NotInheritable Class ElevatorMatcher
    Public ElevatorId As Integer

    Public Function Matches(ByVal reservation As Reservation) As Boolean
        Return reservation.ElevatorId = ElevatorId
    End Function
End Class

''' <summary>
''' The predicates ElevatorController hands to Any, kept on one shared instance.
''' </summary>
Friend NotInheritable Class ControllerPredicates
    Public Shared ReadOnly Instance As New ControllerPredicates

    Public Function IsPending(ByVal reservation As Reservation) As Boolean
        Return reservation.Status = "Pending"
    End Function

    Public Function IsActiveReservation(ByVal reservation As Reservation) As Boolean
        ' The same rule as ReservationForm's active reservations: exactly "Confirmed" and not yet past.
        Return reservation.Status = "Confirmed" AndAlso reservation.Time >= DateTime.Now
    End Function

    Public Function IsAdministrator(ByVal pair As KeyValuePair(Of String, Integer)) As Boolean
        ' Levels above 2 are the ones ReservationForm gives the larger booking limit.
        Return pair.Value > 2
    End Function
End Class
