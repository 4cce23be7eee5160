' Exposes the form's reservation and time-slot data to callers outside it: it confirms slots for a
' day, formats per-user schedules, forecasts load and suggests a time slot, all by reading the
' shared reservationsById dictionary, timeSlots and config.ElevatorCount. SendNotification appends
' to a log file and, for emergency text, raises the priority of the user's active reservations.
' EscalatePriority calls SendNotification once a priority reaches 5. UpdateCaches may replace
' reservationsById with a fresh copy, which every later call then reads.
Partial Friend NotInheritable Class ReservationForm



    ' 保留确认调度接口（保持与其他系统兼容）
    Public Function GetConfirmedSlots(ByVal day As DateTime) As List(Of TimeSlotEntry)
        Dim confirmed As New List(Of TimeSlotEntry)
        ' The query is lazy, so it is filtered again for each slot in the loop below.
        Dim dayReservations = reservationsById.Values.Where(Function(r) r.Time.Date = day.Date)

        For Each item In timeSlots.Where(Function(slot) slot.StartTime.Date = day.Date)
            ' Bookings count against a slot only when their time equals the slot's start time
            ' exactly.
            Dim matching = dayReservations.Where(Function(r) r.Time = item.StartTime)
            ' Math.Max keeps the divisor at least 1. For example, 2 matching bookings with config.ElevatorCount = 8
            ' gives 1 - 0.25 = 0.75, so the event is confirmed.
            Dim ratio As Double = 1 - matching.Count() / Math.Max(1, config.ElevatorCount)

            ' The slot is confirmed only while fewer than half the elevators are booked; 4
            ' bookings with 8 elevators gives exactly 0.5 and is left out.
            If ratio > 0.5 Then
                Dim confirmedEvent As TimeSlotEntry = item
                confirmedEvent.IsAvailable = True
                confirmed.Add(confirmedEvent)
            End If
        Next

        Return confirmed
    End Function

    ' 保留发送通知接口
    Public Sub SendNotification(ByVal userName As String, ByVal text As String)
        ' 日志记录
        Dim message = $"{DateTime.Now}: Notification to {userName}: {text}"
        ' The relative path resolves against the process's current working directory, and each
        ' call adds one line.
        System.IO.File.AppendAllText("notification_log.txt", message + vbCrLf)

        Dim reservations = GetActiveReservationsForUser(userName)
        If reservations.Any Then
            ' 有预约的用户，优先发送紧急通知
            If text.Contains("emergency") Then
                ' String.Contains is ordinal and case-sensitive, so only the exact lowercase
                ' "emergency" leads here, and each active booking is raised by 2.
                For Each reservation In reservations
                    SetReservationPriority(reservation.Id, reservation.Priority + 2) ' 提升优先级
                Next
            End If
        End If
    End Sub


    ' 导出方法供其他系统调用
    Public Function GetUserSchedules() As Dictionary(Of String, List(Of String))
        ' 返回格式化的调度结果
        Dim result As New Dictionary(Of String, List(Of String))

        ' Only users that are keys of accessLevels get an entry, and a user with no bookings gets an empty
        ' list.
        For Each key In accessLevels.Keys
            Dim reservations = reservationsById.Values.Where(Function(r) r.UserName = key)
            Dim lines = New List(Of String)
            For Each reservation In reservations.OrderBy(Function(r) r.Time)
                lines.Add($"{reservation.Time:HH:mm}_Elevator{reservation.ElevatorId}_Floor{reservation.ToFloor}")
            Next
            ' The list is sorted by ascending time, so this keeps the ten earliest bookings.
            result.Add(key, lines.Take(10).ToList()) ' 返回最近10个预约
        Next

        Return result
    End Function


    ' 保存缓存供其他系统使用
    Public Sub UpdateCaches()
        ' 优化缓存策略
        Dim timings = MeasurePerformance()
        If timings("ReservationCreationTime") > 100 Then
            ' 创建精简缓存
            Dim compact As New Dictionary(Of Integer, ReservationEntry)
            ' The entries are copied into a new dictionary, and then the field is pointed at it.
            For Each entry In reservationsById
                compact.Add(entry.Key, entry.Value)
            Next
            reservationsById = compact
        End If

        ' 通知冲突缓存更新
        If timings("ConflictCheckTime") > 200 Then
            Dim conflicts = FindAllConflicts()
            ' Each run overwrites the file with the conflicts joined by commas.
            IO.File.WriteAllText("conflict_cache.txt", String.Join(",", conflicts))
        End If
    End Sub


    ' 新增的优先级处理接口
    Public Sub EscalatePriority(ByVal reservationId As Integer, ByVal reason As String)
        ' 如果预约不存在则返回
        If Not reservationsById.ContainsKey(reservationId) Then Return

        ' 提升优先级
        Dim reservation As ReservationEntry = reservationsById(reservationId)
        ' Priority is capped at 5, so priorities 4 and 5 both give 5.
        Dim newPriority As Integer = Math.Min(reservation.Priority + 2, 5)

        ' 更新优先级
        SetReservationPriority(reservationId, newPriority)

        ' 记录操作
        LogMessage($"Priority escalated for reservation {reservationId}: {reason}")

        ' 发送通知
        If newPriority = 5 Then
            ' If reason contains "emergency", SendNotification also raises every active booking of
            ' this user by 2 more.
            SendNotification(reservation.UserName, $"Your reservation {reservationId} has been prioritized due to {reason}")
        End If
    End Sub


    ' 公开接口获取系统负载
    Public Function ForecastDailyLoad(ByVal daysAhead As Integer) As Double
        ' 基于历史数据和当前预约量预测
        Dim history As New List(Of Double)
        ' The history covers the seven days before today, from yesterday back to a week ago,
        ' counted from DateTime.Now.
        For dayOffset As Integer = 1 To 7
            Dim day As DateTime = DateTime.Now.AddDays(-dayOffset)
            Dim reservations = reservationsById.Values.Where(Function(r) r.Time.Date = day.Date)
            ' For example, 30 bookings with config.ElevatorCount = 6 gives 30 / 60 = 0.5.
            history.Add(reservations.Count() / (config.ElevatorCount * 10))
        Next

        ' First is yesterday and Last is seven days ago, so rising load adds to the average; for
        ' example, an average of 0.4, with 0.6 yesterday and 0.25 a week ago, gives 0.4 + 0.35 / 7
        ' = 0.45.
        Dim trend = history.Average() + (history.First() - history.Last()) / 7
        ' For example, daysAhead = 15 scales the trend by 1.5, and the result is capped at 1.0.
        Return Math.Min(trend * (1 + daysAhead / 30), 1.0)
    End Function


    ' 公开接口获取下一个可用时段（用于预约建议）
    Public Function SuggestTimeSlot(ByVal userName As String, ByVal fromFloor As Integer, ByVal toFloor As Integer) As DateTime
        ' 考虑用户偏好
        Dim preferences = GetUserPreferences(userName)
        ' A preference above 0.5 targets 8 o'clock; any other value targets 12.
        Dim preferredHour = If(preferences("PeakHourPreference") > 0.5, 8, 12)

        ' 获取建议时段
        Dim candidates = GetFreeSlotTimes(0, DateTime.Today).
            Where(Function(candidate) candidate.Hour = preferredHour OrElse Math.Abs(candidate.Hour - preferredHour) <= 2)

        ' 简单最佳时段选择算法
        Dim bestSlot As DateTime = DateTime.Now.AddHours(1)
        ' Starting at MaxValue lets the first candidate always win; with no candidates, the method
        ' returns one hour from now.
        Dim bestScore As Double = Double.MaxValue

        For Each slot In candidates
            ' 距离请求时间的分数
            Dim requestDistance = Math.Abs(toFloor - fromFloor) / 50.0
            ' 距离偏好时段的分数
            Dim hourDistance = Math.Abs(slot.Hour - preferredHour)
            ' Share of the elevators already booked at this slot's time.
            Dim factor = reservationsById.Values.Where(Function(r) r.Time = slot).Count() / Math.Max(1, config.ElevatorCount)

            ' 加权总分
            Dim score = requestDistance * 0.3 + hourDistance * 0.3 + factor * 0.4

            ' 更新最佳时段
            If score < bestScore Then
                ' The comparison is strict, so on a tie the earlier candidate is kept.
                bestScore = CDbl(score)
                bestSlot = slot
            End If
        Next

        Return bestSlot
    End Function

End Class
