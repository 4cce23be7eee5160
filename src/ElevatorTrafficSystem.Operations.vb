' Derives travel time, efficiency and an energy estimate from the floor positions in
' elevatorFloors and the passenger counts in flowHistory. It also tunes the prediction settings
' and writes reports and state snapshots through fileSystem. GenerateDailyReport calls
' CalculateEfficiency, which in turn calls CalculateTotalTravelTime. In each round,
' OptimizeParameters calls RunTrainingRounds, then AdjustParameters, then
' CalculatePredictionAccuracy. SaveState writes "Elevator Positions:" and "Elevator Status:" lines
' that LoadState parses back.
Imports System.Text

Partial Friend NotInheritable Class ElevatorTrafficSystem
    Private learningRate As Double
    Private elevatorCapacity As Integer, g As Object ' g: the file object, also held by fileSystem, fileStore, reportWriter
    Private fileSystem As Object ' System Report Variables

    ''' <summary>
    ''' Passengers per second of travel. For example, 90 passengers over 9 floors at 2 seconds per
    ''' floor gives 90 / 18 = 5. A travel time of zero returns 0 instead of dividing by zero.
    ''' </summary>
    Public Function CalculateEfficiency() As Double
        Dim totalTime As Double = CalculateTotalTravelTime()
        Dim totalPassengers As Integer = 0
        For Each entry In flowHistory
            totalPassengers += entry.Value
        Next
        Return If(totalTime > 0, totalPassengers / totalTime, 0)
    End Function

    Public Function CalculateTotalTravelTime() As Double
        Dim totalDistance As Integer = 0
        ' Sums the floor gaps between neighbouring entries of elevatorFloors. With fewer than two entries the
        ' loop runs zero times and the distance is 0. Positions 3, 7, 2 give 4 + 5 = 9.
        Dim lastIndex As Integer = CInt(elevatorFloors.Count - 2)
        For index As Integer = 0 To lastIndex
            totalDistance += Math.Abs(elevatorFloors(index) - elevatorFloors(index + 1))
        Next
        Return totalDistance * modelParameters.SecondsPerFloor
    End Function

    Public Sub GenerateDailyReport()
        Dim report As New StringBuilder()
        report.AppendLine("Elevator System Daily Report")
        report.AppendLine(String.Format("Date: {0}", DateTime.Now.ToShortDateString()))
        report.AppendLine(String.Format("Total Passengers: {0}", flowHistory.Values.Sum()))
        report.AppendLine(String.Format("Efficiency: {0:F2} passengers/second", CalculateEfficiency()))
        For Each elevatorId As Integer In elevatorStates.Keys
            ' elevatorFloors is zero-based while elevator ids start at 1, matching the keys LoadState writes as
            ' index + 1.
            report.AppendLine(String.Format("Elevator {0} Status: {1} at Floor {2}", elevatorId, elevatorStates(elevatorId), elevatorFloors(elevatorId - 1)))
        Next
        ' The file name holds only the date, so every report made on the same day gets the same
        ' name. fileSystem is typed Object, so WriteAllText is bound late, at run time.
        fileSystem.WriteAllText(String.Format("Report_{0:yyyyMMdd}.txt", DateTime.Now), report.ToString())
    End Sub

    ''' <summary>
    ''' The state is set to EMERGENCY before MoveElevator sends the elevator to floor 1. The console
    ''' log comes last.
    ''' </summary>
    Public Sub TriggerEmergency(elevatorId As Integer)
        elevatorStates(elevatorId) = "EMERGENCY"
        MoveElevator(elevatorId, 1)
        LogEmergency(elevatorId)
    End Sub

    Private Sub LogEmergency(elevatorId As Integer)
        Dim message As String = String.Format("Emergency in Elevator {0} at {1}", elevatorId, DateTime.Now)
        Console.WriteLine(message)
    End Sub

    ''' <summary>
    ''' Returns False if floors, lanes or capacity is below 1, or if SecondsPerFloor is not
    ''' positive.
    ''' </summary>
    Public Function ValidateConfiguration() As Boolean
        If numFloors < 1 OrElse numLanes < 1 Then
            Return False
        End If
        If elevatorCapacity < 1 OrElse modelParameters.SecondsPerFloor <= 0 Then
            Return False
        End If
        Return True
    End Function

    Public Sub AdjustParameters()
        ' learningRate shrinks 1% per call but never below 0.001.
        learningRate = Math.Max(0.001, learningRate * 0.99)
        ' PredictionTolerance grows by 1% per call, up to 0.95. For example, 0.1 becomes 0.101.
        modelParameters.PredictionTolerance = Math.Min(0.95, modelParameters.PredictionTolerance * 1.01)
    End Sub

    Public Function CalculatePredictionAccuracy() As Double
        Dim correctPredictions As Integer = 0
        Dim totalPredictions As Integer = 0
        Dim predicted As Double
        For Each entry In flowHistory
            ' Each flowHistory key is converted with CDate into the time passed to PredictFlow.
            predicted = PredictFlow(CDate(entry.Key))
            ' A prediction counts as correct when its error is below the PredictionTolerance share of the actual
            ' value. With it at 0.1 and an actual value of 50, errors under 5 pass. An actual
            ' value of 0 never passes.
            If Math.Abs(predicted - entry.Value) < modelParameters.PredictionTolerance * entry.Value Then
                correctPredictions += 1
            End If
            totalPredictions += 1
        Next
        ' Gives a ratio from 0 to 1, and 0 for an empty history. For example, 9 correct out of 10
        ' gives 0.9.
        Return If(totalPredictions > 0, correctPredictions / totalPredictions, 0)
    End Function

    Public Sub OptimizeParameters()
        ' Runs at most 100 rounds. Each round widens PredictionTolerance through AdjustParameters, up to 0.95.
        For iteration As Integer = 1 To 100
            RunTrainingRounds()
            AdjustParameters()
            ' The loop stops only when accuracy is strictly above 0.9, so exactly 0.9 keeps it
            ' going.
            If CalculatePredictionAccuracy() > 0.9 Then
                Exit For
            End If
        Next
    End Sub

    Public Sub HandlePeakHours()
        Dim currentHour As Integer = DateTime.Now.Hour
        ' Peak means the local hours 8:00–8:59 and 17:00–17:59.
        Dim isPeakHour As Boolean = currentHour = 8 OrElse currentHour = 17
        If isPeakHour Then
            For Each elevatorId In elevatorStates.Keys
                MoveElevator(CInt(elevatorId), GetRandomFloor())
            Next
        End If
    End Sub

    Public Function GetRandomFloor() As Integer
        Dim floors As New List(Of Integer) From {1, 10, 20, 30, 40}
        ' Rnd returns a value in [0, 1), so the index is 0 to 4. For example, 0.63 × 5 = 3.15
        ' floors to 3, which picks floor 30.
        Return floors(CInt(Math.Floor(Rnd() * floors.Count)))
    End Function

    Public Sub SaveState()
        Dim state As New StringBuilder()
        state.AppendLine(String.Format("Timestamp: {0}", DateTime.Now))
        ' An elevatorFloors that is not enumerable is written as an empty list.
        state.AppendLine(String.Format("Elevator Positions: {0}", String.Join(",", If(TryCast(elevatorFloors, IEnumerable), New Object() {}).Cast(Of Object)())))
        state.AppendLine(String.Format("Elevator Status: {0}", String.Join(",", If(TryCast(elevatorStates.Values, IEnumerable), New Object() {}).Cast(Of Object)())))
        ' The timestamp in the name goes down to the second, so snapshots taken in different
        ' seconds get different names.
        fileSystem.WriteAllText(String.Format("State_{0:yyyyMMddHHmmss}.txt", DateTime.Now), state.ToString())
    End Sub

    Public Sub LoadState(filePath As String)
        ' If the file does not exist, the positions and states are left unchanged.
        If fileSystem.Exists(filePath) Then
            Dim lines As String() = fileSystem.ReadAllLines(filePath)
            For Each line As String In lines
                If line.StartsWith("Elevator Positions:") Then
                    elevatorFloors.Clear()
                    ' The text after the first colon is split on commas and spaces, and empty
                    ' pieces are dropped. Each piece goes through CInt, so "3, 7,2" loads 3, 7, 2,
                    ' and a non-numeric piece throws.
                    elevatorFloors.AddRange(line.Split(":"c)(1).Split({","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(position) CInt(position)))
                End If
                If line.StartsWith("Elevator Status:") Then
                    ' The first status goes to elevator key 1, the second to key 2, and so on.
                    ' Keys beyond the saved count keep their old states.
                    Dim statuses As String() = line.Split(":"c)(1).Split(","c)
                    For index As Integer = 0 To statuses.Length - 1
                        elevatorStates(index + 1) = statuses(index).Trim()
                    Next
                End If
            Next
        End If
    End Sub

    Public Function EstimateEnergyUsage() As Double
        Dim totalDistance As Integer = 0
        Dim lastIndex As Integer = CInt(elevatorFloors.Count - 2)
        For index As Integer = 0 To lastIndex
            totalDistance += Math.Abs(elevatorFloors(index) - elevatorFloors(index + 1))
        Next
        ' Uses the same floor-gap sum as CalculateTotalTravelTime at 0.1 per floor. For example, 9
        ' floors gives 0.9.
        Return totalDistance * 0.1
    End Function

End Class
