''' <summary>
''' Drives a real Dashboard window through reflection: private fields are read by name, private
''' event handlers are invoked directly, and the panel's background colour is compared as an ARGB
''' integer against the mood's base colour scaled by brightness. Open stops the animation timer
''' first, so the animation only advances when a test calls AnimationTimer_Elapsed itself. The two
''' profile tests delete lighting_profiles.xml in the working directory before they run, because the
''' dashboard saves to and loads from that one file.
''' </summary>
Public Class DashboardTests
    ''' <summary>
    ''' Every field and method looked up below must be a non-public instance member, since GetField
    ''' and GetMethod with these flags do not find public ones.
    ''' </summary>
    Private Const Flags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance

    ' A real window with its 50 ms timer stopped, so each test runs the ticks itself.
    Private Shared Function Open() As Dashboard
        Dim form As New Dashboard()
        ' Stopping the timer before the form is returned keeps background ticks from changing the
        ' panel between a test's steps.
        StateOf(form).AnimationTimer.Stop()
        Return form
    End Function

    Private Shared Function Field(form As Dashboard, name As String) As Object
        ' A misspelt name makes GetField return Nothing, so the test then fails with a
        ' NullReferenceException rather than with an assertion.
        Return GetType(Dashboard).GetField(name, Flags).GetValue(form)
    End Function

    Private Shared Function StateOf(form As Dashboard) As ElevatorTrafficSystem.SharedState.LightingState
        ' The Object is converted to LightingState on return, which needs the project to allow
        ' implicit narrowing conversions.
        Return Field(form, "state")
    End Function

    Private Shared Sub Run(form As Dashboard, name As String)
        ' Each handler takes a sender and event arguments, so both are passed as Nothing, and the
        ' tests rely on the handlers working with both null.
        GetType(Dashboard).GetMethod(name, Flags).Invoke(form, New Object() {Nothing, Nothing})
    End Sub

    Private Shared Function PanelColor(form As Dashboard) As Integer
        Return CType(Field(form, "_displayPanel"), Panel).BackColor.ToArgb()
    End Function

    Private Shared Function Dimmed(baseColor As Color, brightness As Integer) As Integer
        ' Scales each channel by the brightness percent, and CInt rounds halves to even: Blue at
        ' 30 gives 255 × 30 / 100 = 76.5, stored as 76, and Yellow at 80 gives (204, 204, 0), with
        ' alpha 255.
        Return Color.FromArgb(CInt(baseColor.R * brightness / 100), CInt(baseColor.G * brightness / 100), CInt(baseColor.B * brightness / 100)).ToArgb()
    End Function

    <Fact>
    Public Sub MoodAndSliderSetThePanel()
        Using form = Open()
            Dim moods As ComboBox = Field(form, "_moodComboBox")
            ' The list holds five moods, and Happy is selected at start, which shows yellow at 80
            ' percent.
            Assert.Equal(5, moods.Items.Count)
            Assert.Equal("Happy", moods.SelectedItem)
            Assert.Equal(Dimmed(Color.Yellow, 80), PanelColor(form))

            ' The mood at index 3 is blue at brightness 30, and choosing it also moves the slider
            ' to 30.
            moods.SelectedIndex = 3
            Assert.Equal(Dimmed(Color.Blue, 30), PanelColor(form))
            Assert.Equal(30, CType(Field(form, "_brightnessTrackBar"), TrackBar).Value)

            CType(Field(form, "_brightnessTrackBar"), TrackBar).Value = 90
            ' Setting Value from code raises no Scroll event, so the handler is run by hand to
            ' apply the brightness of 90.
            Run(form, "BrightnessTrackBar_Scroll")
            Assert.Equal(Dimmed(Color.Blue, 90), PanelColor(form))
            Assert.Equal("Brightness: 90", StateOf(form).BrightnessLabel.Text)
        End Using
    End Sub

    <Fact>
    Public Sub EffectAnimatesTheTicksAndStops()
        Using form = Open()
            ' Reading Handle creates the window handle, and DoEvents then pumps the messages this
            ' queues before any handler runs.
            Dim handle = form.Handle
            Application.DoEvents()
            Run(form, "EffectToggleButton_Click")
            Assert.Equal("Effect: On", StateOf(form).EffectLabel.Text)
            Dim seen As New HashSet(Of Integer)
            For tick = 1 To 40
                Run(form, "AnimationTimer_Elapsed")
                seen.Add(PanelColor(form))
            Next
            ' The effect is expected to produce more than ten distinct panel colours over 40
            ' manual ticks.
            Assert.True(seen.Count > 10, $"{seen.Count} colours in 40 ticks")

            Run(form, "EffectToggleButton_Click")
            ' A single tick after the effect is turned off is enough to bring back Happy's plain
            ' colour.
            Run(form, "AnimationTimer_Elapsed")
            Assert.False(StateOf(form).EffectEnabled)
            Assert.Equal(Dimmed(Color.Yellow, 80), PanelColor(form))
        End Using
    End Sub

    <Fact>
    Public Sub SavedProfileComesBackAfterMoodChange()
        ' File.Delete raises no error when the file is absent, so the test always starts without a
        ' saved profile.
        File.Delete("lighting_profiles.xml")
        Using form = Open()
            Dim handle = form.Handle
            Application.DoEvents()
            CType(Field(form, "_brightnessTrackBar"), TrackBar).Value = 55
            Run(form, "BrightnessTrackBar_Scroll")
            Run(form, "SaveProfileButton_Click")

            ' Energetic's effect is "Strobe", which turns the effect on; the saved "None" turns it off.
            CType(Field(form, "_moodComboBox"), ComboBox).SelectedIndex = 2
            Assert.True(StateOf(form).EffectEnabled)
            Run(form, "LoadProfileButton_Click")
            ' The expected values are checked only after a tick that follows the load.
            Run(form, "AnimationTimer_Elapsed")
            Assert.False(StateOf(form).EffectEnabled)
            Assert.Equal(55, CType(Field(form, "_brightnessTrackBar"), TrackBar).Value)
            Assert.Equal(Dimmed(Color.Yellow, 55), PanelColor(form))

            ' An effect that is on is saved under its name, so loading turns it on again.
            Run(form, "EffectToggleButton_Click")
            Run(form, "SaveProfileButton_Click")
            Run(form, "EffectToggleButton_Click")
            Run(form, "LoadProfileButton_Click")
            Assert.True(StateOf(form).EffectEnabled)
        End Using
    End Sub

    <Fact>
    Public Sub MissingProfileFileLoadsNothing()
        File.Delete("lighting_profiles.xml")
        Using form = Open()
            Run(form, "LoadProfileButton_Click")
            ' With no profile file, the private brightness field keeps its starting value of 80.
            Assert.Equal(80, Field(form, "brightness"))
            Assert.Equal(Dimmed(Color.Yellow, 80), PanelColor(form))
        End Using
    End Sub

    <Fact>
    Public Sub AdaptiveColorCycleMovesOn()
        Using form = Open()
            ' Happy's step is 0.8 × 0.5 = 0.4 of a colour, so the fourth call shows the second colour.
            For calls = 1 To 4
                ' CycleAdaptiveColor takes no parameters, so Invoke gets Nothing for its argument
                ' array.
                GetType(Dashboard).GetMethod("CycleAdaptiveColor", Flags).Invoke(form, Nothing)
            Next
            ' Brightness stays at Happy's 80, so only the base colour has changed.
            Assert.Equal(Color.Green, StateOf(form).BaseColor)
            Assert.Equal(Dimmed(Color.Green, 80), PanelColor(form))
        End Using
    End Sub
End Class
