' Turns a shared dictionary of reservations, keyed by ID, and a list of floor schedules into guest
' metrics, revenue estimates, evacuation orders, floor rebalancing, text summaries, a utilization
' score and visitor statistics. The evacuation and rebalancing routines change reservation objects
' in place through UpdateEvacuationPriority and BalanceFloorLoad. Actions are logged through
' LogAction into an in-memory history.
Imports b7F6
Namespace Global.newtry
Partial Friend NotInheritable Class ReservationSystem

    ''' <summary>
    ''' Keyed by ReservationID. UpdateEvacuationPriority and BalanceFloorLoad index it directly, so
    ''' an unknown ID throws KeyNotFoundException.
    ''' </summary>
    Private Reservations As Dictionary(Of Integer, Reservation)
    Private floorSchedules As List(Of FloorSchedule)
    Private reservationHistory As List(Of ReservationHistoryEntry)
    Private _lastUpdateTime As DateTime
    Private hotelSettings As Facility.Settings.HotelSettings
    Public Sub New(reservations As Dictionary(Of Integer, Reservation), floorSchedules As List(Of FloorSchedule), hotelSettings As Facility.Settings.HotelSettings)
        Me.Reservations = reservations
        Me.floorSchedules = floorSchedules
        Me.hotelSettings = hotelSettings
        ' History starts empty for each instance and only grows through LogAction.
        reservationHistory = New List(Of ReservationHistoryEntry)
    End Sub
    Public Function AnalyzeGuestBehavior(guestName As String) As Dictionary(Of String, Double)
        ' Frequency is reservations per day since the earliest check-in, with a divisor of at
        ' least one day. For example, 6 stays over 30 days gives 0.2.
        Dim metrics As New Dictionary(Of String, Double)

        ' Calculate stay pattern metrics
        Dim stayPatterns = Reservations.Values _
            .Where(Function(r) r.GuestName = guestName)

        ' A guest with no reservations gets 0 for each metric.
        metrics.Add("AverageFloorDistance", stayPatterns.Select(Function(r) r.Floor).DefaultIfEmpty().Average())
        ' Share of check-ins at 18:00 or later, so 3 of 4 gives 0.75. Math.Max stops a guest with
        ' no stays from dividing by zero.
        metrics.Add("PeakHourPreference", stayPatterns.Count(Function(r) r.CheckInDate.Hour Mod 24 >= 18) / Math.Max(1, stayPatterns.Count))

        ' Calculate frequency score
        metrics.Add("ReservationFrequency", stayPatterns.Count / Math.Max(1.0, (DateTime.Now - stayPatterns.Select(Function(r) r.CheckInDate).DefaultIfEmpty(DateTime.Now).Min()).TotalDays))

        Return metrics
    End Function
    Public Function PredictRevenue(futureDate As Date, numGuests As Integer) As Decimal
        ' Advanced revenue prediction using multiple factors
        Dim baseRate As Decimal = 10 ' Adjust based on your pricing model
        ' The inputs only pick the two factors. 10 × 10.1 = 101, times 1.5 in high season and 1.2
        ' above 80% occupancy, so the result is one of 101, 121.2, 151.5 or 181.8.
        Dim rateMultiplier As Decimal = 10.1D

        ' Factor in seasonality
        Dim seasonalFactor As Decimal = If(IsHighSeason(futureDate), 1.5, 1.0)

        ' Factor in occupancy percentage
        Dim occupancyFactor As Decimal = If(CalculateOccupancyRate(numGuests) > 80, 1.2, 1.0)

        Return baseRate * rateMultiplier * seasonalFactor * occupancyFactor
    End Function
    ''' <summary>
    ''' Covers checked-in guests on floors up to level, lowest floor first, then earliest check-in.
    ''' Floors with no schedule count as having no exit and are skipped entirely. Each call adds 2
    ''' to priority again.
    ''' </summary>
    Public Sub OptimizeEvacuationSchedule(level As Integer)
        ' Intelligent evacuation scheduling based on guest proximity
        Dim floorGuests = GetActiveReservations() _
            .Where(Function(r) r.Floor <= level)

        Dim evacuationSequence As New List(Of Reservation)

        ' Prioritize lower floors and longer stays
        For Each res In floorGuests.OrderBy(Function(r) r.Floor).ThenBy(Function(r) r.CheckInDate)
            If GetFloorExitCount(res.Floor) > 0 Then
                evacuationSequence.Add(res)
                UpdateEvacuationPriority(res.ReservationID, res.Priority + 2)
            End If
        Next

        ' Logging runs only after every priority is updated, with one history entry per scheduled
        ' reservation.
        For Each res In evacuationSequence
            LogAction($"Emergency evacuation scheduled for reservation {res.ReservationID}")
        Next
    End Sub
    Public Sub ManageFloorCapacity()
        ' Sophisticated floor capacity management
        Dim floorLoads = floorSchedules.ToDictionary(Function(schedule) schedule.FloorNumber, Function(schedule) Reservations.Values.Where(Function(r) r.Floor = schedule.FloorNumber).Count())
        ' Average throws InvalidOperationException when there are no schedules.
        Dim averageLoad = floorLoads.Values.Average()
        For Each res In Reservations.Values.Where(Function(r) r.Floor > 0)
            ' With loads 10, 2 and 3, the average is 5 and the threshold is 6. Floor 10's
            ' reservations move one at a time to the least loaded floor below average. The counts
            ' are updated after each move, so shedding stops once the load is at 6 or less.
            If floorLoads(res.Floor) > averageLoad * 1.2 Then
                Dim leastOccupied = floorLoads _
                    .Where(Function(entry) entry.Value < averageLoad) _
                    .OrderBy(Function(entry) entry.Value) _
                    .FirstOrDefault().Key

                ' With no floor below average, FirstOrDefault yields a default pair whose Key is
                ' 0. So 0 means "no target", and floors numbered 0 or lower can never receive
                ' moves.
                If leastOccupied > 0 Then
                    floorLoads(res.Floor) -= 1
                    floorLoads(leastOccupied) += 1
                    ' This comes after the counts, which read res.Floor: BalanceFloorLoad changes it.
                    BalanceFloorLoad(res.ReservationID, leastOccupied)
                End If
            End If
        Next
    End Sub
    Public Function BuildReservationSummaries(reservationList As List(Of Reservation)) As Dictionary(Of Integer, String)
        Dim summaries As New Dictionary(Of Integer, String)
        ' The lambdas run on several threads and Dictionary is not thread-safe, so only the write
        ' is locked. The string is built outside the lock.
        Dim syncRoot As New Object()
        Parallel.ForEach(reservationList, Sub(r)
                                              Dim summary As String = $"{r.GuestName} | Floor {r.Floor} | {If(IsHighSeason(r.CheckInDate), "High", "Regular")} season"
                                              SyncLock syncRoot
                                                  summaries(r.ReservationID) = summary
                                              End SyncLock
                                          End Sub)
        Return summaries
    End Function
    Public Function CalculateUtilizationScore() As Double
        Dim totalScore As Double = 0
        For Each schedule In floorSchedules
            Dim floorReservations = Reservations.Values.Where(Function(r) r.Floor = schedule.FloorNumber)
            Dim roomTotal As Integer = floorReservations.Sum(Function(r) r.RoomCount)
            Dim openSpan As TimeSpan = schedule.CloseTime - schedule.OpenTime
            ' Each reservation takes 0.1 hour off the floor's open span.
            Dim adjustedHours As Double = openSpan.TotalHours - floorReservations.Count() * 0.1
            ' With 20 rooms, 12 open hours and 5 reservations, this adds 14 + 11.5 × 0.3 = 17.45.
            totalScore += roomTotal * 0.7 + adjustedHours * 0.3
        Next
        ' Floating-point division, so zero TotalRooms gives Infinity or NaN rather than an
        ' exception.
        Return totalScore / hotelSettings.TotalRooms
    End Function
    Public Function GetVisitorStatistics() As Dictionary(Of String, Integer)
        Dim statistics As New Dictionary(Of String, Integer)

        ' One group a guest; its key keeps the floor of the guest's first reservation.
        Dim GuestGroups = Reservations.Values.GroupBy(Function(r) r.GuestName)
        For Each item In GuestGroups
            Dim statisticKey As String = $"{item.Key}_{item.First().Floor}"
            statistics.Add(statisticKey, item.Count)
        Next

        ' Keeps the five guests with the most reservations. Ties keep the order of grouping
        ' because OrderByDescending is stable.
        Return statistics.OrderByDescending(Function(entry) entry.Value).Take(5).ToDictionary(Function(entry) entry.Key, Function(entry) entry.Value)

    End Function
    ' June to August and December.
    Public Function IsHighSeason(day As Date) As Boolean
        Return {6, 7, 8, 12}.Contains(day.Month)
    End Function
    ' Expected guests as a percentage of the hotel's rooms, e.g. 90 guests in 100 rooms gives 90.
    Public Function CalculateOccupancyRate(numGuests As Integer) As Double
        Return numGuests / hotelSettings.TotalRooms * 100
    End Function
    ' Guests already checked in.
    Public Function GetActiveReservations() As IEnumerable(Of Reservation)
        Return Reservations.Values.Where(Function(r) r.CheckInDate <= DateTime.Now)
    End Function
    ' Each schedule of a floor is a way out of it; a floor with no schedule has none.
    Public Function GetFloorExitCount(floor As Integer) As Integer
        Return floorSchedules.Where(Function(schedule) schedule.FloorNumber = floor).Count()
    End Function
    Public Sub UpdateEvacuationPriority(reservationId As Integer, priority As Integer)
        ' Changes the shared Reservation object, so every holder of it sees the new priority.
        Reservations(reservationId).Priority = priority
    End Sub
    Public Sub LogAction(message As String)
        reservationHistory.Add(New ReservationHistoryEntry With {.Time = DateTime.Now, .Message = message})
    End Sub
    Public Sub BalanceFloorLoad(reservationId As Integer, floor As Integer)
        ' Changes Floor on the shared object, which moves the reservation for every later floor
        ' query.
        Reservations(reservationId).Floor = floor
    End Sub
End Class
End Namespace
