Partial Friend NotInheritable Class ElevatorTrafficSystem

    ''' <summary>
    ''' State shared by the program's parts: LightingState is the Dashboard window's lighting state, ReservationConfig
    ''' the reservation system's configuration and EmergencyState the controller's emergency mode.
    ''' </summary>
    Friend NotInheritable Class SharedState

        Friend NotInheritable Class LightingState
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

        Friend NotInheritable Class ReservationConfig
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
