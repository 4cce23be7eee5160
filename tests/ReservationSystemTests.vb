''' <summary>
''' These tests check ReservationSystem through its public methods. Each test builds a fresh system
''' with Make and calls one method. Most assert on the values that method returns. The capacity and
''' evacuation tests instead inspect the Reservation objects they passed in, so those tests rely on
''' the system changing those same instances in place.
''' </summary>
Public Class ReservationSystemTests

    ''' <summary>
    ''' RoomCount defaults to 1, so only the utilization test sets it.
    ''' </summary>
    Private Shared Function R(id As Integer, name As String, floor As Integer, checkIn As DateTime, Optional rooms As Integer = 1) As newtry.Reservation
        Return New newtry.Reservation With {.ReservationID = id, .GuestName = name, .Floor = floor, .CheckInDate = checkIn, .RoomCount = rooms}
    End Function

    ''' <summary>
    ''' Reservations are keyed by ReservationID, so ToDictionary throws if two share an ID. Every
    ''' listed floor is open from 8:00 to 20:00, which is twelve hours.
    ''' </summary>
    Private Shared Function Make(rooms As Integer, floors As Integer(), ParamArray list As newtry.Reservation()) As newtry.ReservationSystem
        Return New newtry.ReservationSystem(list.ToDictionary(Function(reservation) reservation.ReservationID),
            floors.Select(Function(floor) New newtry.FloorSchedule With {.FloorNumber = floor, .OpenTime = TimeSpan.FromHours(8), .CloseTime = TimeSpan.FromHours(20)}).ToList(),
            New Facility.Settings.HotelSettings With {.TotalRooms = rooms})
    End Function

    <Fact>
    Public Sub AnalyzeGuestBehaviorMeasuresTheGuestsStaysAndGivesZerosForAGuestWithNone()
        Dim d = DateTime.Today.AddDays(-10)
        ' Ann is on floors 2, 4, 4 and 6, which average 4. Her check-in hours are 19, 20, 18 and
        ' 9, and three of those four count as peak, giving 0.75.
        Dim rs = Make(10, {1}, R(1, "Ann", 2, d.AddHours(19)), R(2, "Ann", 4, d.AddHours(20)), R(3, "Ann", 4, d.AddHours(18)), R(4, "Ann", 6, d.AddHours(9)), R(5, "Bob", 9, d))
        Dim metrics = rs.AnalyzeGuestBehavior("Ann")
        Assert.Equal(4.0, metrics("AverageFloorDistance"))
        Assert.Equal(0.75, metrics("PeakHourPreference"))
        ' Frequency is four stays over the days since her earliest check-in. The precision of 4
        ' absorbs the drift of DateTime.Now between the two reads.
        Assert.Equal(4 / (DateTime.Now - d.AddHours(9)).TotalDays, metrics("ReservationFrequency"), 4)
        ' A guest with no reservations gets all three metrics as zero.
        Assert.Equal({0.0, 0.0, 0.0}, rs.AnalyzeGuestBehavior("Cy").Values.ToArray())
    End Sub

    <Fact>
    Public Sub PredictRevenueIsRaisedByHighSeasonAndByOccupancyAbove80()
        Dim rs = Make(100, {1})
        ' 101 is the base at 80% occupancy. Above 80% it is multiplied by 1.2, giving 121.2. July
        ' multiplies it by 1.5, giving 151.5. December at 90% applies both, giving 101 × 1.5 × 1.2
        ' = 181.8.
        Assert.Equal(101D, rs.PredictRevenue(#1/15/2030#, 80))
        Assert.Equal(121.2D, rs.PredictRevenue(#1/15/2030#, 81))
        Assert.Equal(151.5D, rs.PredictRevenue(#7/15/2030#, 80))
        Assert.Equal(181.8D, rs.PredictRevenue(#12/15/2030#, 90))
    End Sub

    <Fact>
    Public Sub OptimizeEvacuationScheduleRaisesCheckedInGuestsOnFloorsWithAnExitUpToTheLevel()
        Dim past = DateTime.Now.AddDays(-1)
        Dim list = {R(1, "A", 1, past), R(2, "B", 2, past), R(3, "C", 3, past), R(4, "D", 1, DateTime.Now.AddDays(1))}
        Dim rs = Make(10, {1, 3}, list)
        ' Only reservation 1 qualifies, since it is checked in, on floor 1, which has an exit, and
        ' within level 2. Floor 2 has no schedule, floor 3 is above the level, and reservation 4
        ' is not yet checked in.
        rs.OptimizeEvacuationSchedule(2)
        Assert.Equal({2, 0, 0, 0}, list.Select(Function(reservation) reservation.Priority).ToArray())
        ' The private history field is read by reflection, and a single entry is expected.
        Dim history = GetType(newtry.ReservationSystem).GetField("reservationHistory", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(rs)
        Assert.Equal(1, history.Count)
    End Sub

    <Fact>
    Public Sub ManageFloorCapacityMovesGuestsUntilTheFloorIsBelow120PercentOfAverage()
        Dim d = DateTime.Today
        Dim list = Enumerable.Range(1, 5).Select(Function(index) R(index, "G", 1, d)).Concat({R(6, "H", 3, d)}).ToArray()
        Make(10, {1, 2, 3}, list).ManageFloorCapacity()
        ' Floor 1 starts with five guests against an average of 2 per floor, so the limit is 2.4.
        ' Three guests are moved, leaving two on each floor.
        Assert.Equal({2, 2, 3, 1, 1, 3}, list.Select(Function(reservation) reservation.Floor).ToArray())
    End Sub

    <Fact>
    Public Sub ManageFloorCapacityMovesNothingWithNoFloorAboveGroundBelowAverage()
        Dim d = DateTime.Today
        Dim list = {R(1, "G", 1, d), R(2, "G", 1, d), R(3, "G", 1, d)}
        ' The only other floor is 0, so no guest is moved.
        Make(10, {0, 1}, list).ManageFloorCapacity()
        Assert.True(list.All(Function(reservation) reservation.Floor = 1))
    End Sub

    <Fact>
    Public Sub BuildReservationSummariesNamesGuestFloorAndSeason()
        Dim list = New List(Of newtry.Reservation) From {R(1, "Ann", 3, #7/1/2030#), R(2, "Bob", 1, #1/1/2030#)}
        Dim summaries = Make(10, {1}).BuildReservationSummaries(list)
        Assert.Equal("Ann | Floor 3 | High season", summaries(1))
        Assert.Equal("Bob | Floor 1 | Regular season", summaries(2))
    End Sub

    <Fact>
    Public Sub CalculateUtilizationScoreWeighsRoomsAndOpenHoursPerTotalRoom()
        Dim d = DateTime.Today
        Dim rs = Make(10, {1}, Enumerable.Range(1, 5).Select(Function(index) R(index, "G", 1, d, 2)).Concat({R(6, "H", 2, d, 7)}).ToArray())
        ' Five 2-room stays plus one 7-room stay book 17 rooms out of 10 total. The comparison
        ' uses nine-decimal precision.
        Assert.Equal(1.045, rs.CalculateUtilizationScore(), 9)
    End Sub

    <Fact>
    Public Sub GetVisitorStatisticsCountsEachGuestsReservationsUnderTheFirstFloor()
        Dim d = DateTime.Today
        Dim statistics = Make(10, {1}, R(1, "Bob", 4, d), R(2, "Ann", 3, d), R(3, "Ann", 5, d), R(4, "Bob", 6, d), R(5, "Ann", 7, d)).GetVisitorStatistics()
        ' Keys join the name with the guest's first listed floor. Ann sorts ahead of Bob even
        ' though Bob is listed first.
        Assert.Equal({"Ann_3", "Bob_4"}, statistics.Keys.ToArray())
        Assert.Equal({3, 2}, statistics.Values.ToArray())
    End Sub

End Class
