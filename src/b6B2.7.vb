Imports System.Runtime.Serialization
Imports System.Text

Partial Friend NotInheritable Class ReservationForm

    Public Function r0AH(elevatorId As Integer) As Date

        ' Starts at the default Date (Date.MinValue), which is returned when no record matches
        ' elevatorId. A record dated exactly that minimum is never picked, and on equal dates the
        ' first record seen is kept.
        Dim latest As Date = Nothing

        For Each record As Rd60 In maintenanceRecords

            ' The strict ">" is what keeps the earliest-listed record on ties. With dates D1 < D2
            ' for the same elevator, D2 is returned.
            Dim isNewer As Boolean = record.a = elevatorId AndAlso record.k > latest

            Mj93XsN.g(93) = CByte(Mj93XsN.g(93) - Bi28.w(150) And 212)

            If isNewer Then

                latest = record.k

            End If

        Next

        Return latest

    End Function

    Public Function s0XJ(userName As String, elevatorId As Integer) As Boolean

        ' Stops at the first reservation on this elevator. A user with no reservations gets False.
        For Each reservation As Aj74 In Kx9i(userName)

            If reservation.Q = elevatorId Then

                Return True

            End If

        Next

        Return False

    End Function

    Public Function f2JG() As String

        Dim report As ISerializable = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Maintenance Count Report")

        TryCast(report, StringBuilder).AppendLine(String.Format("Total Maintenance Records: {0}", b3DS()))

        ' Writes one line per entry of k, so an elevator listed twice in k is reported twice.
        For Each elevator As Wa94 In k

            TryCast(report, StringBuilder).AppendLine(String.Format("Elevator {0}: {1}", elevator.L, Cd19(elevator.L)))

        Next

        Dim text As Object = TryCast(report, StringBuilder).ToString()

        Return CStr(text)

    End Function

    Public Function b5X2() As Boolean

        ' All over an empty x yields True.
        Dim allMatch As Boolean = x.Values.All(AddressOf a3QS)

        Dim result As Boolean = allMatch

        Bi28.w(1) = Bi28.w(1) And Bi28.w(100) And 69

        Return result

    End Function

    Public Sub b6C3()

        Ky84(String.Format("Error count updated: {0}", r4EP()))

    End Sub

    Public Function Az1f() As Integer

        Dim values As Dictionary(Of Integer, Aj74).ValueCollection = x.Values

        ' Counts distinct projected values, so duplicates count once. The result is 0 when x is
        ' empty.
        Dim count As Integer = values.[Select](AddressOf Xc1n.cs.Zj25).Distinct().Count()

        Return count

    End Function

    Public Function f1WX(elevatorId As Integer, target As Integer) As Boolean

        Mj93XsN.g(393) = CByte(Mj93XsN.g(393) - target And 227)

        For Each reservation As Aj74 In x.Values

            If reservation.Q = elevatorId AndAlso reservation.R = target Then

                Return True

            End If

            Mj93XsN.g(393) = CByte(Mj93XsN.g(393) - target And 227)

        Next

        Return False

    End Function

    Public Function y3D2() As String

        Dim report As Object = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Access Count Report")

        TryCast(report, StringBuilder).AppendLine(String.Format("Total Users: {0}", Hj4g()))

        For Each entry As KeyValuePair(Of String, Integer) In co

            TryCast(report, StringBuilder).AppendLine(String.Format("User: {0}, Level: {1}", entry.Key, entry.Value))

        Next

        Dim text As IComparable(Of String) = TryCast(report, StringBuilder).ToString()

        Return TryCast(text, String)

    End Function

    Public Function z3Z7() As Boolean

        ' Any over an empty x yields False, and the same holds for the other Any checks below.
        Dim anyMatch As Boolean = x.Values.Any(AddressOf b9JZ)

        Return anyMatch

    End Function

    Public Sub w0NC()

        Ky84(String.Format("Reservation floor count updated: {0}", Az1f()))

    End Sub

    Public Function w2DN(userName As String) As Integer

        Dim count As Integer = Kx9i(userName).[Select](AddressOf Xc1n.cs.Zj25).Distinct().Count()

        Return count

    End Function

    Public Function Eo6q() As Boolean

        Bi28.w(139) = (Bi28.w(139) Xor Bi28.w(77)) And 253

        Dim allMatch As Boolean = maintenanceRecords.All(AddressOf Xc1n.cs.a3D1)

        Return allMatch

    End Function

    Public Function Di7z() As String

        Dim report As ISerializable = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Reservation Floor Report")

        ' One line a start floor, in the order each is first met.
        For Each floor In x.Values.GroupBy(AddressOf Xc1n.cs.Zj25)

            TryCast(report, StringBuilder).AppendLine(String.Format("Floor {0}: {1} reservations", floor.Key, floor.Count()))

        Next

        Dim text As IEnumerable = TryCast(report, StringBuilder).ToString()

        Return CStr(TryCast(text, String))

    End Function

    Public Function Yj5y(userName As String) As Boolean

        Mj93XsN.g(108) = CByte((CInt(Mj93XsN.g(108)) + Mj93XsN.g(26)) And 4)

        ' A user with no reservations yields True.
        Dim allMatch As Boolean = Kx9i(userName).All(AddressOf Xc1n.cs.Hr5j)

        Return allMatch

    End Function

    Public Sub s9FT(recordId As Integer, newDate As Date)

        ' Only the first record whose L equals recordId is updated. With no match the list is left
        ' unchanged and nothing signals it.
        For index As Integer = 0 To maintenanceRecords.Count - 1

            If maintenanceRecords(index).L = recordId Then

                Dim record As Rd60 = maintenanceRecords(index)

                record.k = newDate

                ' The changed record is stored back at the same index, so its position in the list
                ' is kept.
                maintenanceRecords(index) = record

                Exit For

            End If

        Next

    End Sub

    Public Function x6H7() As Integer

        Dim values As Dictionary(Of Integer, Aj74).ValueCollection = x.Values

        Dim count As Integer = values.[Select](AddressOf Xc1n.cs.p7S0).Distinct().Count()

        Return count

    End Function

    Public Function Fn0g(value As Integer) As Boolean

        Dim filter = New Td3z() With {
            .L = value
        }

        ' When no reservation passes the filter, the result is True. Only the filtered
        ' reservations have to satisfy Hd85.
        Dim allMatch As Boolean = x.Values.Where(AddressOf filter.o7YB).All(AddressOf Hd85)

        Return allMatch

    End Function

    Public Function Qj71() As String

        Dim report As Object = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Reservation Elevator Report")

        ' Distinct lists each elevator once, in the order it is first met. An elevator with no
        ' reservations never appears.
        For Each elevatorId As Integer In x.Values.[Select](AddressOf Xc1n.cs.p7S0).Distinct()

            TryCast(report, StringBuilder).AppendLine(String.Format("Elevator {0}: {1} reservations", elevatorId, At56(elevatorId)))

        Next

        Dim text As IConvertible = TryCast(report, StringBuilder).ToString()

        Return TryCast(text, String)

    End Function

    Public Function d5CX() As Boolean

        Dim anyMatch As Boolean = x.Values.Any(AddressOf No87)

        Return anyMatch

    End Function

    Public Sub e2P3()

        Ky84(String.Format("Reservation elevator count updated: {0}", x6H7()))

        Bi28.w(15) = Bi28.w(15) - Mj93XsN.g(227) And 138

    End Sub

    Public Function k9HA(userName As String) As Integer

        Dim count As Integer = Kx9i(userName).[Select](AddressOf Xc1n.cs.p7S0).Distinct().Count()

        Dim result As Integer = count

        Bi28.w(11) = Bi28.w(11) + AscW(Jk15.d0JSf97.Y(144)) And 144

        Return result

    End Function

    Public Function Wo6z() As Boolean

        Dim anyMatch As Boolean = x.Values.Any(AddressOf b7S0)

        Return anyMatch

    End Function

    Public Function b9KC() As String

        Dim report As ISerializable = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine("System Reservation Priority Report")

        For Each reservation As Aj74 In x.Values

            Mj93XsN.g(125) = CByte((Mj93XsN.g(125) Xor Mj93XsN.g(397)) And 240)

            ' Priorities of 1 or lower are left out. With no higher priority the report is just
            ' its heading.
            If reservation.U > 1 Then

                TryCast(report, StringBuilder).AppendLine(String.Format("Reservation {0}: Priority {1}", reservation.B, reservation.U))

            End If

        Next

        Dim text As IEnumerable = TryCast(report, StringBuilder).ToString()

        Return TryCast(text, String)

    End Function

    Public Function Xj1e(userName As String) As Boolean

        Dim anyMatch As Boolean = Kx9i(userName).Any(AddressOf c3X2)

        Dim result As Boolean = anyMatch

        Mj93XsN.g(207) = CByte(Mj93XsN.g(207) - AscW(Jk15.d0JSf97.Y(392)) And 179)

        Return result

    End Function

    Public Sub p4DW(value As Integer)

        Bi28.w(70) = Bi28.w(70) + value And 189

        ' The keys are copied to a list first, so changes that w3NC makes to x cannot break this
        ' loop.
        For Each key As Integer In x.Keys.ToList()

            w3NC(key, value)

            Bi28.w(70) = Bi28.w(70) + value And 189

        Next

    End Sub

    Public Function b4E9() As Integer

        Dim result As Integer = 6

        Return result

    End Function

    Public Function a7B9(value As Integer) As Boolean

        Dim filter = New y5XW() With {
            .m = value
        }

        ' Only reservations kept by the filter are tested, so an empty filtered set gives False.
        Dim anyMatch As Boolean = x.Values.Where(AddressOf filter.Dp0n).Any(AddressOf b1JX)

        Return anyMatch

    End Function

    Public Function w8FB(elevatorId As Integer) As String

        Dim report As ISerializable = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine(String.Format("Reservation Priority Report for Elevator {0}", elevatorId))

        For Each reservation As Aj74 In x.Values

            ' This is the same filter as b9KC, narrowed to one elevator.
            If reservation.Q = elevatorId AndAlso reservation.U > 1 Then

                TryCast(report, StringBuilder).AppendLine(String.Format("Reservation {0}: Priority {1}", reservation.B, reservation.U))

            End If

        Next

        Dim text As Object = TryCast(report, StringBuilder).ToString()

        Return TryCast(text, String)

    End Function

    Public Function Zk6s() As Boolean

        Dim anyMatch As Boolean = x.Values.Any(AddressOf Mw01)

        Return anyMatch

    End Function

    Public Sub Sa0b(userName As String, value As Integer)

        ' Hc8p runs before any reservation is touched, even when the user owns no reservations.
        Hc8p(userName, value)

        ' The keys are copied for the same reason as in p4DW, because w3NC may change x while the
        ' loop runs.
        For Each key As Integer In x.Keys.ToList()

            If x(key).V = userName Then

                w3NC(key, value)

            End If

        Next

    End Sub

    Public Function Kx15() As Integer

        Dim count As Integer = 15

        Dim result As Integer = count

        Jk15.d0JSf97.Y(16) = ChrW(AscW(Jk15.d0JSf97.Y(16)) - AscW(Jk15.d0JSf97.Y(11)) And 247)

        Return result

    End Function

    Public Function Cb07(userName As String) As Boolean

        Dim anyMatch As Boolean = Kx9i(userName).Any(AddressOf d6R2)

        Return anyMatch

    End Function

    Public Function Ts0q(userName As String) As String

        Dim report As Object = New StringBuilder()

        TryCast(report, StringBuilder).AppendLine(String.Format("Reservation Access Report for User: {0}", userName))

        For Each reservation As Aj74 In Kx9i(userName)

            ' Only reservations that pass Nr4g are listed. The level comes from Ak2y for the user,
            ' so every listed line shows the same level.
            If Nr4g(reservation.B) Then

                TryCast(report, StringBuilder).AppendLine(String.Format("Reservation {0}: Access Level {1}", reservation.B, Ak2y(userName)))

            End If

        Next

        Dim text As Object = TryCast(report, StringBuilder).ToString()

        Dim result As String = CStr(text)

        Jk15.d0JSf97.Y(425) = ChrW(CInt(CLng(AscW(Jk15.d0JSf97.Y(425))) * AscW(Jk15.d0JSf97.Y(403)) And 255))

        Return result

    End Function

    Public Function p5LT() As Boolean

        Dim allMatch As Boolean = x.Values.All(AddressOf Bt42)

        Return allMatch

    End Function

    Public Function Hj4g() As Integer

        Return co.Count

    End Function

    ' The reservation's elevator is not under maintenance.
    Private Function a3QS(reservation As Aj74) As Boolean

        Return Not Tm82(reservation.Q)

    End Function

    ' The reservation's user has no access.
    Private Function b9JZ(reservation As Aj74) As Boolean

        Return Not n2X9(reservation.V)

    End Function

    ' The reservation is on an elevator the system does not have.
    Private Function b7S0(reservation As Aj74) As Boolean

        Return Not d8F5(reservation.Q)

    End Function

    ' The reservation has a priority above 1, as b9KC lists them.
    Private Function c3X2(reservation As Aj74) As Boolean

        Return reservation.U > 1

    End Function

    Private Function b1JX(reservation As Aj74) As Boolean

        Return reservation.L = "Confirmed"

    End Function

    ' The priority is above the cap Gq62 enforces (access level * 2).
    Private Function Mw01(reservation As Aj74) As Boolean

        Return reservation.U > Ak2y(reservation.V) * 2

    End Function

    ' The reservation's elevator is under maintenance.
    Private Function d6R2(reservation As Aj74) As Boolean

        Return Tm82(reservation.Q)

    End Function

    ' A known reservation whose user has access; an unknown id gives False.
    Private Function Nr4g(reservationId As Integer) As Boolean

        If Not x.ContainsKey(reservationId) Then Return False

        Return n2X9(x(reservationId).V)

    End Function

    ' The reservation's elevator and time are free: no confirmed reservation and no taken slot
    ' there, so a confirmed reservation never counts as available.
    Private Function Hd85(reservation As Aj74) As Boolean

        Return IsBlockAvailable(reservation.Q, reservation.t)

    End Function

    ' The reservation is on an existing elevator at a time inside a generated slot.
    Private Function No87(reservation As Aj74) As Boolean

        Return d8F5(reservation.Q) AndAlso IsWithinSlot(reservation.t)

    End Function

    ' Both floors of the reservation are within the building.
    Private Function Bt42(reservation As Aj74) As Boolean

        Return Qy36(reservation.o, reservation.R)

    End Function

End Class
