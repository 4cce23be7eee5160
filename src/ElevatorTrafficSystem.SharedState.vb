Partial Friend NotInheritable Class ElevatorTrafficSystem

    ''' <summary>
    ''' State shared by the program's parts: LightingState is the Dashboard window's lighting state, ReservationConfig
    ''' the reservation system's configuration and EmergencyState the controller's emergency mode.
    ''' </summary>
    Friend NotInheritable Class SharedState

        ''' <summary>
        ''' The class holds only public fields without initializers, so every reference field here
        ''' (labels, timer, lists, queues, lock) is Nothing until the owner assigns it.
        ''' </summary>
        Friend NotInheritable Class LightingState
            Public MoodLabel, BrightnessLabel, EffectLabel, StatusLabel As Label
            ''' <summary>
            ''' System.Timers.Timer raises Elapsed on a thread-pool thread unless
            ''' SynchronizingObject is set, so handlers that update the labels above must marshal to
            ''' the UI thread.
            ''' </summary>
            Public AnimationTimer As System.Timers.Timer
            Public BaseColor As Color
            Public EffectEnabled, AnimationEnabled, RenderPending As Boolean
            Public RandomGenerator As Random
            Public EffectDuration As Integer
            Public ProfilePath, SessionId As String
            Public ActivityLog As List(Of String)
            ''' <summary>
            ''' Each queue hands its strings back in the order they were enqueued.
            ''' </summary>
            Public EffectQueue, MoodQueue As Queue(Of String)
            Public Uptime As TimeSpan
            Public PaletteColors As List(Of Color)
            Public EffectSpeeds As Dictionary(Of String, Double)
            Public StateLock As Object
            ' Collaborators, called late-bound.
            Public Lighting, Profiles, Dimmer, Renderer, Interpolator As Object
        End Class

        ''' <summary>
        ''' Until they are set, the fields keep language defaults: both flags False, both counts 0,
        ''' and both DateTime fields DateTime.MinValue.
        ''' </summary>
        Friend NotInheritable Class ReservationConfig
            Public IsOnline, IsEmergencyMode As Boolean
            Public ElevatorCount As Integer
            Public LastBackupTime As DateTime
            Public InitializeTime As DateTime
            Public NextReservationId As Integer
        End Class

        Friend NotInheritable Class EmergencyState
            Public IsActive As Boolean
        End Class

    End Class

End Class
