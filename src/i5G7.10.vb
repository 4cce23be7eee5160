Partial Friend NotInheritable Class i5G7

    ''' <summary>
    ''' State shared by the program's parts: o9K3 is the Dashboard window's lighting state, s7QF
    ''' the reservation system's configuration and EmergencyState the controller's emergency mode.
    ''' </summary>
    Friend NotInheritable Class Xc98

        Friend NotInheritable Class o9K3
            Public J, w, R, H As Label
            Public o As System.Timers.Timer
            Public F As Color
            Public M, c, K As Boolean
            Public Q As Random
            Public a, e, u As Integer
            Public B, t As Double
            Public L, V As String
            Public s As List(Of String)
            Public N, P As Queue(Of String)
            Public D As TimeSpan
            Public G As List(Of Color)
            Public I As Dictionary(Of String, Double)
            Public Z As Object
            ' Collaborators, called late-bound.
            Public Xy, XR, Xc, Xw, Xo As Object
        End Class

        Friend NotInheritable Class s7QF
            ' h: online; l: emergency mode; o: the number of elevators; K: the last backup.
            Public h, l As Boolean
            Public o As Integer
            Public K As DateTime
            Public InitializeTime As DateTime
            Public NextAppointmentID As Integer
        End Class

        Friend NotInheritable Class EmergencyState
            Public IsActive As Boolean
        End Class

    End Class

End Class
