' Aligns elevator cars to a reference car and scores that alignment, flags passenger-flow readings
' that stray far from their sample average, and caps the size of the flow history. Car positions
' come from elevatorFloors, indexed by car id minus one, while the set of cars comes from the keys
' of elevatorStates. Each report method builds its text in a StringBuilder and hands it to
' reportWriter under a file name stamped with the current day. The anomaly rule, a deviation of
' more than twice the average, is repeated in three methods and must change in all of them
' together.
Imports System.Text
Partial Friend NotInheritable Class ElevatorTrafficSystem

    ''' <summary>
    ''' Every car other than car 1 is sent to car 1's floor; that floor is read once before the
    ''' loop, so the target stays fixed while cars move.
    ''' </summary>
    Public Sub SynchronizeElevators()
        Dim referenceId As Integer = 1
        ' Car ids start at 1 and map to index id - 1 in elevatorFloors, so the reference car 1 reads elevatorFloors(0).
        Dim referencePosition As Integer = CInt(elevatorFloors(referenceId - 1))
        Dim elevatorId As Integer
        Dim needsSync As Boolean

        For Each elevatorId In elevatorStates.Keys
            needsSync = (elevatorId <> referenceId)

            If needsSync Then
                MoveElevator(elevatorId, referencePosition)
            End If
        Next
    End Sub


    ''' <summary>
    ''' The reference car's own entry always matches, so the ratio counts it too; for example, 3
    ''' matching of numLanes = 4 gives 0.75, shown as 75.00%.
    ''' </summary>
    Public Function CalculateSynchronizationAccuracy() As Double
        Dim referencePosition As Integer = CInt(elevatorFloors(0))
        Dim matchCount As Integer = 0

        For Each elevatorId As Integer In elevatorStates.Keys
            Dim isMatch As Boolean = (elevatorFloors(elevatorId - 1) = referencePosition)

            If isMatch Then
                matchCount += 1
            End If
        Next
        Return CDbl(matchCount) / CDbl(numLanes)
    End Function


    Public Sub GenerateSynchronizationReport()
        Dim report As New StringBuilder()
        report.AppendLine("Synchronization Report")
        report.AppendLine($"Accuracy: {CalculateSynchronizationAccuracy():P2}")

        For Each elevatorId As Integer In elevatorStates.Keys
            report.AppendLine($"Elevator {elevatorId}: Position {elevatorFloors(elevatorId - 1)}")
        Next

        reportWriter.WriteAllText($"Synchronization_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub


    Public Sub DetectAnomalies()
        Dim sample = flowHistory.Take(10)
        ' Average throws on an empty sequence, so flowHistory needs at least one entry before this
        ' runs.
        Dim average As Double = sample.Average(Function(entry) entry.Value)

        For Each entry In sample
            ' For example, readings 10, 10, 10, 10, 70 average 22; 70 deviates by 48, which is
            ' above 44, so only it is reported. With non-negative counts the rule can only flag
            ' readings above three times the average.
            Dim isAnomaly As Boolean = Math.Abs(entry.Value - average) > 2 * average

            If isAnomaly Then
                ReportAnomaly(CDate(entry.Key), CInt(entry.Value))
            End If
        Next
    End Sub


    Private Sub ReportAnomaly(timestamp As Date, passengers As Integer)
        Dim message As String = $"Anomaly detected at {timestamp}: {passengers} passengers"
        Console.WriteLine(message)
    End Sub


    Public Function CalculateAnomalyFrequency() As Double
        Dim anomalyCount As Integer = 0
        Dim sample = flowHistory.Take(100)
        Dim average As Double = sample.Average(Function(entry) entry.Value)

        For Each entry In sample
            Dim isAnomaly As Boolean = Math.Abs(entry.Value - average) > 2 * average

            If isAnomaly Then
                anomalyCount += 1
            End If
        Next
        ' The count is divided by a fixed 100, so 3 anomalies give 0.03, which the report shows as
        ' 3.00%.
        Return anomalyCount / 100
    End Function


    Public Sub GenerateAnomalyReport()
        Dim report As New StringBuilder()
        report.AppendLine("Anomaly Report")
        report.AppendLine($"Anomaly Frequency: {CalculateAnomalyFrequency():P2}")
        Dim sample = flowHistory.Take(100)
        ' Uses the same sample and rule as CalculateAnomalyFrequency, so the listed anomalies match the reported
        ' frequency.
        Dim average As Double = sample.Average(Function(entry) entry.Value)

        For Each entry In sample
            If Math.Abs(entry.Value - average) > 2 * average Then
                report.AppendLine($"Anomaly at {entry.Key}: {entry.Value} passengers")
            End If
        Next

        reportWriter.WriteAllText($"Anomaly_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub


    Public Sub TrimFlowHistory()
        If flowHistory.Count > 5000 Then
            ' Once the history exceeds 5000 entries, the 1000 smallest keys are dropped, so 5001
            ' entries shrink to 4001.
            Dim oldestKeys = flowHistory.Keys.OrderBy(Function(key) key).Take(1000)

            ' ToList gathers the keys first, because removing from flowHistory while the lazy
            ' query is still enumerating its keys would break the enumeration.
            For Each key In oldestKeys.ToList()
                flowHistory.Remove(key)
            Next
        End If
    End Sub

    Public Function GetScalabilityMetrics() As String
        Dim metrics As New StringBuilder()
        metrics.AppendLine($"Data Points: {flowHistory.Count}")
        ' VB's / operator divides as Double, so the megabyte figure keeps its fraction instead of
        ' rounding down.
        metrics.AppendLine($"Memory Usage: {System.Diagnostics.Process.GetCurrentProcess().WorkingSet64 / 1024 / 1024} MB")
        Return metrics.ToString()
    End Function

    Public Sub GenerateScalabilityReport()
        Dim report As New StringBuilder()
        report.AppendLine("Scalability Report")
        report.AppendLine(GetScalabilityMetrics())
        reportWriter.WriteAllText($"Scalability_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub


End Class
