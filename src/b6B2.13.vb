Friend NotInheritable Partial Class ReservationForm
    Inherits Form

    ''' <summary>
    ''' As a Structure, this is copied on assignment, so changing a copy read from a collection
    ''' leaves the stored element unchanged.
    ''' </summary>
    Public Structure Aj74
        Public B As Integer
        ''' <summary>
        ''' Stays Nothing, not an empty string, until assigned.
        ''' </summary>
        Public V As String
        Public Q As Integer
        Public t As DateTime
        Public o As Integer
        Public R As Integer
        Public U As Integer
        Public L As String
    End Structure

    Public Structure Rd60
        Public L As Integer
        Public a As Integer
        Public k As DateTime
        Public J As String
        Public A2 As String
    End Structure

    Public Structure Wa94
        Public L As Integer
        Public k As DateTime
        Public X As DateTime
        Public N As Boolean
        Public a As Integer
    End Structure

    Public Structure Zf74
        Public X As DateTime
        Public w As DateTime
        Public v As Boolean
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Keeps the records dated before the cutoff I (Sc57 removes them).
    ''' </summary>
    Friend NotInheritable Class p7K8
        Public I As DateTime

        Public Function e8F9(record As Rd60) As Boolean
            Return record.k < I
        End Function
    End Class

    ''' <summary>
    ''' Keeps the records of elevator B.
    ''' </summary>
    Friend NotInheritable Class b4MS
        Public B As Integer

        Public Function n8S7(record As Rd60) As Boolean
            Return record.a = B
        End Function
    End Class

    ''' <summary>
    ''' Keeps the reservations on elevator L.
    ''' </summary>
    Friend NotInheritable Class Td3z
        Public L As Integer

        Public Function o7YB(reservation As Aj74) As Boolean
            Return reservation.Q = L
        End Function
    End Class

    ''' <summary>
    ''' Keeps the reservations with priority m.
    ''' </summary>
    Friend NotInheritable Class y5XW
        Public m As Integer

        Public Function Dp0n(reservation As Aj74) As Boolean
            Return reservation.U = m
        End Function
    End Class

    ''' <summary>
    ''' The projections and checks that need nothing but their argument; cs is the one shared
    ''' instance.
    ''' </summary>
    Friend NotInheritable Class Xc1n
        Public Shared ReadOnly cs As New Xc1n()

        Public Function b4SW(reservation As Aj74) As Boolean
            Return reservation.L = "Cancelled"
        End Function

        ' The floor a reservation starts from.
        Public Function Zj25(reservation As Aj74) As Integer
            Return reservation.o
        End Function

        ' A maintenance record whose date has come.
        Public Function a3D1(record As Rd60) As Boolean
            Return record.k <= DateTime.Now
        End Function

        ' A reservation that goes to another floor.
        Public Function Hr5j(reservation As Aj74) As Boolean
            Return reservation.o <> reservation.R
        End Function

        ' The elevator of a reservation.
        Public Function p7S0(reservation As Aj74) As Integer
            Return reservation.Q
        End Function
    End Class

    ' Arrays that only their own updates read; nothing else uses their values.
    Friend NotInheritable Class Mj93XsN
        Public Shared g(397) As Byte
    End Class

    Friend NotInheritable Class Bi28
        Public Shared w(150) As Integer
    End Class

    Friend NotInheritable Class Jk15
        Friend NotInheritable Class d0JSf97
            Public Shared Y(425) As Char
        End Class
    End Class

End Class
