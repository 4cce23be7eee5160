Imports System.Text

Partial Friend NotInheritable Class ElevatorTrafficSystem

    Public Function n4M1() As Double
        Dim covered As Integer = 0
        Dim total As Integer = 4
        ' The date is read again in each check, so a run across midnight can mix two days.
        If g.Exists($"Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Performance_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Optimization_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Energy_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        ' The result runs from 0 to 1. For example, 3 of the 4 files found gives 0.75.
        Return CDbl(covered) / total
    End Function

    Public Sub i3GL()
        Dim report = New StringBuilder()
        report.AppendLine("Reporting Coverage Report")
        report.AppendLine($"Coverage: {(n4M1):P2}")
        g.WriteAllText($"Reporting_Coverage_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub
    Public Sub St89()
        Dim report = New StringBuilder()
        report.AppendLine("System Analytics")
        report.AppendLine(Xz12())
        report.AppendLine(Qx9i())
        report.AppendLine(f3DT())
        g.WriteAllText($"Analytics_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    ' Coverage: Proportion of predictive analytics coverage
    Public Function d8QP() As Double
        Dim covered As Integer = 0
        Dim total As Integer = 3
        If g.Exists($"Performance_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Optimization_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        If g.Exists($"Monitoring_Report_{DateTime.Now:yyyyMMdd}.txt") Then
            covered += 1
        End If
        Return CDbl(covered) / total
    End Function

    Public Sub q7A0()
        Dim report = New StringBuilder()
        report.AppendLine("Analytics Coverage Report")
        report.AppendLine($"Coverage: {(d8QP):P2}")
        g.WriteAllText($"Analytics_Coverage_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub
    Public Sub Rj9s()
        Dim report = New StringBuilder()
        report.AppendLine("Passenger Flow Forecast")
        ' Forecasts start one hour ahead and run to 24 hours ahead.
        For hour As Integer = 1 To 24
            Dim forecastTime = DateTime.Now.AddHours(hour)
            report.AppendLine($"Hour {hour}: {Bi6s(forecastTime):F2} passengers")
        Next
        g.WriteAllText($"Forecast_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    ' Evaluating the accuracy of flow forecast
    Public Function t5PN() As Double
        Dim correct As Integer = 0
        Dim total As Integer = 0
        For Each reading In O
            Dim prevTime = Bi6s(reading.Key.AddHours(-1))
            ' Each reading is checked against the forecast for one hour before its own time. A hit
            ' needs the gap to be strictly under U.U times the reading, so a reading of zero or
            ' less never counts as correct.
            If Math.Abs(prevTime - reading.Value) < U.U * reading.Value Then correct += 1
            total += 1
        Next
        ' With no readings the accuracy is 0, not a division by zero.
        If total = 0 Then Return 0
        Return CDbl(correct) / total
    End Function

    Public Sub Tn9r()
        Dim report = New StringBuilder()
        report.AppendLine("Forecast Accuracy Report")
        report.AppendLine($"Accuracy: {t5PN:P2}")
        g.WriteAllText($"Forecast_Accuracy_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    Public Sub a3QM()
        Ck1n()
        a1EX()
        s4F8()
    End Sub

    ' Coverage: Proportion of scheduled systems
    Public Function Dx75() As Double
        Dim scheduled As Integer = 0
        Dim total As Integer = I.Count * 2
        If g.Exists($"Maintenance_Schedule_{DateTime.Now:yyyyMMdd}.txt") Then
            scheduled += I.Count
        End If
        If g.Exists($"Upgrade_Schedule_{DateTime.Now:yyyyMMdd}.txt") Then
            scheduled += I.Count
        End If
        Return CDbl(scheduled) / total
    End Function

    Public Sub k6SG()
        Dim report = New StringBuilder()
        report.AppendLine("Scheduling Efficiency Report")
        report.AppendLine($"Efficiency: {(Dx75):P2}")
        g.WriteAllText($"Scheduling_Efficiency_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    Public Sub q0C1()
        ' The entry is appended before validation, so Pg29 reads the line just written.
        Xt64()
        Pg29()
    End Sub

    Private Sub Xt64()
        ' One line a sync, dated as Pg29 looks for it.
        Dim syncEntry As Object = $"Sync at {DateTime.Now:yyyy-MM-dd HH:mm:ss}: {Xz12().Replace(Environment.NewLine, " ").Trim()}"
        g.AppendAllText("Integration_Sync.txt", CStr(syncEntry) & vbCrLf)
    End Sub

    Public Sub Pg29()
        Dim file As String = "Integration_Sync.txt"
        If g.Exists(file) Then
            Dim lines As String() = g.ReadAllLines(file)
            Dim lastSync = CStr(lines.Last())
            If lastSync.Contains(DateTime.Now.ToString("yyyy-MM-dd")) Then
                Console.WriteLine("Integration validated")
            End If
        End If
    End Sub

    ' Coverage: Proportion of integrated systems with validation
    Public Function Wc18() As Double
        Dim validated = 0
        Dim total = 0
        If g.Exists("Integration_Sync.txt") Then
            Dim syncEntries = CType(g.ReadAllLines("Integration_Sync.txt"), String())
            For Each entry In syncEntries
                total += 1
                If entry.Contains("Sync at") Then validated += 1
            Next
        End If
        If total = 0 Then Return 0
        Return CDbl(validated) / total
    End Function

    Public Sub s0NE()
        Dim report = New StringBuilder()
        report.AppendLine("Integration Report")
        report.AppendLine($"Success Rate: {Wc18():P2}")
        ' The count is 0 when the sync file does not exist.
        report.AppendLine($"Sync Entries: {If(g.Exists("Integration_Sync.txt"), g.ReadAllLines("Integration_Sync.txt").Length, 0)}")
        g.WriteAllText($"Integration_Report_{DateTime.Now:yyyyMMdd}.txt", report.ToString())
    End Sub

    Public Sub n8C0()
        ' The correction n1E4(0) runs whenever Am69 is false, so either metric at or below its
        ' threshold triggers it.
        If Not Am69() Then
            n1E4(0)
        End If
    End Sub

    ''' <summary>
    ''' Both thresholds are strict, so a value of exactly 0.95 or 0.8 fails. AndAlso skips Wn0q when
    ''' Nn43 already fails.
    ''' </summary>
    Public Function Am69() As Boolean
        Return Nn43() > 0.95 AndAlso Wn0q() > 0.8
    End Function

    ''' <summary>
    ''' The correction f1NM and n8C0 run: the seconds per floor are set again from the load (e7FR),
    ''' which leaves U.i positive, and every car is put back into service at floor a, raised to 1
    ''' as Mn8w raises floor 0 and kept within T, so the callers' 0 sends them to floor 1.
    ''' </summary>
    Private Sub n1E4(ByVal a As Integer)
        e7FR()
        Dim floor As Integer = Math.Max(1, Math.Min(T, a))
        For Each elevatorId As Integer In I.Keys
            I(elevatorId) = "IDLE"
            Wf5x(elevatorId, floor)
        Next
    End Sub
End Class
