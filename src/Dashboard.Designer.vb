Partial Class Dashboard
    Inherits System.Windows.Forms.Form

    Private WithEvents moodComboBox As ComboBox
    Private WithEvents brightnessTrackBar As TrackBar
    Private WithEvents effectToggleButton As Button
    Private WithEvents saveProfileButton As Button
    Private WithEvents loadProfileButton As Button
    Private WithEvents displayPanel As Panel
End Class
