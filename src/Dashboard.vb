' Implements a mood-lighting control form. Choosing a mood loads that mood's colour, brightness
' and effect flag from moodProfiles, the track bar and buttons change brightness, toggle effects
' and save or load a profile, and a 50 ms timer recomputes the base colour on each tick and paints
' it onto displayPanel. State is split between private fields and the shared `state` object, which
' holds the labels, the timer, the palette, effect speeds, queues and the activity log. The
' constructor's order matters: `state` before InitializeState, the dictionaries before the
' profiles are added, the profiles before the combo box selects its first mood, and the timer
' before InitializeEffects starts it. Most colour changes end in ApplyBrightness, which scales the
' base colour by brightness / 100 and writes the result to the panel and to the lightingState
' snapshot.
Imports System.Threading

Partial Friend NotInheritable Class Dashboard

    ''' <summary>
    ''' Keyed by mood name; each value is an anonymous object whose Color, Brightness and Effect are
    ''' read late-bound, because the field is typed Object. InitializeState creates it as a
    ''' Dictionary(Of String, Object).
    ''' </summary>
    Private moodProfiles As Object
    ''' <summary>
    ''' Key into moodProfiles and moodIntensities, so it must be one of the five combo box strings;
    ''' an unknown value makes the per-tick profile lookup throw.
    ''' </summary>
    Private currentMood As String
    ''' <summary>
    ''' Percentage, 0–100, matching the track bar range; ApplyBrightness divides it by 100.
    ''' </summary>
    Private brightness As Integer
    ''' <summary>
    ''' Grows by 0.05 on each 50 ms tick, so it counts roughly seconds of animation; toggling the
    ''' effect resets it to 0.
    ''' </summary>
    Private animationPhase As Double
    Private effectHistory As Object
    Private startTime As Date
    ''' <summary>
    ''' Rolling record of the last 100 base colours; the tick handler drops the oldest once the
    ''' count passes 100.
    ''' </summary>
    Private colorHistory As Queue(Of Color)
    ''' <summary>
    ''' Order in which effects play; UpdateEffectColor and the profile save both index it by elapsed
    ''' phase.
    ''' </summary>
    Private effectNames As List(Of String)
    Private tickCount As Integer
    Private moodLock As Object
    Private transitionSpeed As Double
    ''' <summary>
    ''' Every selected mood, pushed in order, so enumerating it yields the newest first.
    ''' </summary>
    Private moodHistory As Stack(Of String)
    Private fractalField As Double(,)
    Private lastMoodChange As Date
    ''' <summary>
    ''' Per-mood factor between 0 and 1 that scales effect speeds, colour-cycle steps and the
    ''' animation curve.
    ''' </summary>
    Private moodIntensities As Dictionary(Of String, Double)
    Private renderLock As Object
    Private sceneController As Object
    Private paletteManager As Object
    Private activeProfileName As String
    Private systemMonitor As Object
    Private lightingState As Object
    Private deviceController As Object
    Private logger As Object
    Private sensorMonitor As Object
    Private scheduleManager As Object
    Private engagementTracker As Object
    Private transitionEngine As Object
    Private patternEngine As Object
    Private audioAnalyzer As Object
    Private ambientSensor As Object
    Private themeManager As Object
    Private statsCollector As Object
    Private ReadOnly configStore As Object
    Private ReadOnly colorPalette As Object
    Private ReadOnly effectLibrary As Object
    Private ReadOnly sentimentAnalyzer As Object
    Private ReadOnly usageTracker As Object
    Private ReadOnly diagnosticsMonitor As Object
    ''' <summary>
    ''' Shared lighting state; InitializeState and BuildUserInterface fill its members before the
    ''' timer reads them.
    ''' </summary>
    Private state As ElevatorTrafficSystem.SharedState.LightingState

    Public Sub New()
        ' Must come first, because InitializeState writes into `state`. Dimmer and Renderer are
        ' two separate LightRenderer instances, used for brightness and drawing respectively.
        state = New ElevatorTrafficSystem.SharedState.LightingState With {.Lighting = New LightingSystem, .Profiles = New ProfileStore, .Dimmer = New LightRenderer, .Renderer = New LightRenderer}
        ' Anonymous object whose properties ApplyBrightness later overwrites through late binding.
        lightingState = New With {.CurrentColor = Color.Black, .Brightness = 0, .EffectActive = False}
        logger = New LightingLog
        systemMonitor = New With {.StartTime = Date.MinValue}
        ' Creates moodProfiles, moodIntensities and the collections, so it must run before the Add
        ' calls below.
        InitializeState()
        InitializeMoodIntensities()
        ' One profile per mood in the list, with Brightness 0–100 and Effect "None" or an effect name.
        moodProfiles.Add("Happy", New With {.Color = Color.Yellow, .Brightness = 80, .Effect = "None"})
        moodProfiles.Add("Calm", New With {.Color = Color.SkyBlue, .Brightness = 40, .Effect = "None"})
        moodProfiles.Add("Energetic", New With {.Color = Color.OrangeRed, .Brightness = 90, .Effect = "Strobe"})
        moodProfiles.Add("Sad", New With {.Color = Color.Blue, .Brightness = 30, .Effect = "None"})
        moodProfiles.Add("Focused", New With {.Color = Color.White, .Brightness = 60, .Effect = "None"})
        ' The profiles already exist at this point, so when the combo box selects its first item,
        ' "Happy" is found and applied (brightness 80) over the initial 50.
        BuildUserInterface()
        ' Fills the speeds and the palette before it starts the timer, so the first tick finds
        ' every key it reads.
        InitializeEffects()
        ' Marks the lighting system as running and records the start time in both the log and
        ' systemMonitor.
        StartSystem()
    End Sub

#Region "Methods"

    ''' <summary>
    ''' Places each control at a fixed pixel position in an 800×600 fixed-border window.
    ''' ScaleUserInterface treats these sizes and positions as its base values.
    ''' </summary>
    Private Sub BuildUserInterface()
        Text = "Mood-Based Lighting System"
        Size = New Size(800, 600)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False

        ' The item strings become currentMood verbatim, so each must match a key in moodProfiles
        ' and moodIntensities exactly.
        moodComboBox = New ComboBox
        With moodComboBox
            .Location = New Point(20, 20)
            .Size = New Size(200, 30)
            .Items.AddRange(New Object() {"Happy", "Calm", "Energetic", "Sad", "Focused"})
        End With
        Controls.Add(moodComboBox)

        ' The 0–100 range matches brightness / 100 in ApplyBrightness; assigning a Value outside
        ' this range throws ArgumentOutOfRangeException.
        brightnessTrackBar = New TrackBar
        With brightnessTrackBar
            .Location = New Point(20, 60)
            .Size = New Size(200, 45)
            .Minimum = 0
            .Maximum = 100
            .Value = brightness
        End With
        Controls.Add(brightnessTrackBar)

        effectToggleButton = New Button
        With effectToggleButton
            .Location = New Point(20, 120)
            .Size = New Size(100, 30)
            .Text = "Toggle Effect"
        End With
        Controls.Add(effectToggleButton)

        saveProfileButton = New Button
        With saveProfileButton
            .Location = New Point(130, 120)
            .Size = New Size(100, 30)
            .Text = "Save Profile"
        End With
        Controls.Add(saveProfileButton)

        loadProfileButton = New Button
        With loadProfileButton
            .Location = New Point(240, 120)
            .Size = New Size(100, 30)
            .Text = "Load Profile"
        End With
        Controls.Add(loadProfileButton)

        ' The surface whose BackColor ApplyBrightness sets and on which the draw helpers paint.
        displayPanel = New Panel
        With displayPanel
            .Location = New Point(20, 160)
            .Size = New Size(740, 380)
            .BackColor = Color.Black
        End With
        Controls.Add(displayPanel)

        state.MoodLabel = New Label
        With state.MoodLabel
            .Location = New Point(230, 20)
            .Size = New Size(100, 30)
            .Text = "Mood:"
        End With
        Controls.Add(state.MoodLabel)

        state.BrightnessLabel = New Label
        With state.BrightnessLabel
            .Location = New Point(230, 60)
            .Size = New Size(100, 30)
            .Text = "Brightness: 50"
        End With
        Controls.Add(state.BrightnessLabel)

        state.EffectLabel = New Label
        With state.EffectLabel
            .Location = New Point(230, 100)
            .Size = New Size(100, 30)
            .Text = "Effect: Off"
        End With
        Controls.Add(state.EffectLabel)

        state.StatusLabel = New Label
        With state.StatusLabel
            .Location = New Point(20, 550)
            .Size = New Size(740, 30)
            .Text = "System Ready"
        End With
        Controls.Add(state.StatusLabel)

        ' Assigning the WithEvents field attaches MoodComboBox_SelectedIndexChanged. Setting
        ' SelectedIndex can therefore run that handler here, so moodLock, moodHistory,
        ' state.MoodQueue, the track bar and the labels must already exist.
        moodComboBox.SelectedIndex = 0

        ' Created but not started here; InitializeEffects starts it once the effect speeds and
        ' palette exist.
        state.AnimationTimer = New System.Timers.Timer(50)
        With state.AnimationTimer
            ' With AutoReset on, Elapsed fires every 50 ms. Once the window has its handle,
            ' SynchronizingObject runs each handler on the UI thread, one after another, so the
            ' handlers change the controls and colorHistory from that thread alone. 50 ms is about
            ' 20 ticks per second.
            .AutoReset = True
            .SynchronizingObject = Me
            AddHandler .Elapsed, AddressOf AnimationTimer_Elapsed
        End With
    End Sub

    ''' <summary>
    ''' Creates every collection and sets the starting values. The constructor calls it before
    ''' anything reads these fields.
    ''' </summary>
    Private Sub InitializeState()
        moodProfiles = New Dictionary(Of String, Object)
        currentMood = "Happy"
        brightness = 50
        ' Yellow matches the "Happy" profile, which is the starting mood.
        state.BaseColor = Color.Yellow
        state.EffectEnabled = False
        animationPhase = 0
        state.RandomGenerator = New Random
        effectHistory = New List(Of Object)
        startTime = Date.Now
        state.AnimationEnabled = True
        ' The initial capacity of 100 matches the cap applied in the tick handler.
        colorHistory = New Queue(Of Color)(100)
        ' A relative path, so the file is resolved against the process's current directory.
        state.ProfilePath = "lighting_profiles.xml"
        effectNames = New List(Of String)(New String() {"Pulse", "Fade", "Strobe", "Wave"})
        tickCount = 0
        moodLock = New Object
        state.ActivityLog = New List(Of String)
        transitionSpeed = 0.1
        moodHistory = New Stack(Of String)
        state.EffectQueue = New Queue(Of String)
        state.SessionId = Guid.NewGuid().ToString()
        state.Uptime = TimeSpan.Zero
        lastMoodChange = Date.Now
        moodIntensities = New Dictionary(Of String, Double)
        ' Each effect plays for this many milliseconds before the next name is chosen. Example:
        ' phase 2.3 gives Int(2300 / 1000) = 2, which picks "Strobe".
        state.EffectDuration = 1000
        state.RenderPending = False
        renderLock = New Object
        state.PaletteColors = New List(Of Color)
        state.EffectSpeeds = New Dictionary(Of String, Double)
        state.MoodQueue = New Queue(Of String)
        state.StateLock = New Object()
    End Sub

    ''' <summary>
    ''' Uses the same five keys as the combo box. A mood missing here makes ModulateEffectIntensity,
    ''' CycleAdaptiveColor and GenerateAnimationCurve throw.
    ''' </summary>
    Private Sub InitializeMoodIntensities()
        moodIntensities.Add("Happy", 0.8)
        moodIntensities.Add("Calm", 0.4)
        moodIntensities.Add("Energetic", 0.9)
        moodIntensities.Add("Sad", 0.3)
        moodIntensities.Add("Focused", 0.6)
    End Sub

    ''' <summary>
    ''' The speeds are the fraction of an effect cycle advanced per tick. The five palette colours
    ''' feed Fade, Strobe and CycleAdaptiveColor.
    ''' </summary>
    Private Sub InitializeEffects()
        state.EffectSpeeds.Add("Pulse", 0.1)
        state.EffectSpeeds.Add("Fade", 0.05)
        state.EffectSpeeds.Add("Strobe", 0.2)
        state.EffectSpeeds.Add("Wave", 0.15)
        state.PaletteColors.Add(Color.Red)
        state.PaletteColors.Add(Color.Green)
        state.PaletteColors.Add(Color.Blue)
        state.PaletteColors.Add(Color.Yellow)
        state.PaletteColors.Add(Color.Purple)
        ' The timer starts here, so BuildUserInterface must already have created state.AnimationTimer.
        ' InitializeState must also have created state.EffectSpeeds and state.PaletteColors, which the tick path can
        ' read. Calling this twice throws, because Dictionary.Add rejects a duplicate key.
        state.AnimationTimer.Start()
    End Sub

    Private Sub StartSystem()
        state.Uptime = TimeSpan.FromSeconds(0)
        state.Lighting.IsRunning = True
        state.ActivityLog.Add("System started at " & Date.Now.ToString())
        ' systemMonitor is an anonymous object, so this assignment goes through late binding.
        systemMonitor.StartTime = Date.Now
    End Sub

    Private Sub MoodComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles moodComboBox.SelectedIndexChanged
        ' The lock covers the whole mood change, so currentMood, moodHistory and state.MoodQueue are
        ' updated together.
        SyncLock moodLock
            ' SelectedItem is set whenever this handler runs from a selection, and its text
            ' becomes the profile key.
            currentMood = moodComboBox.SelectedItem.ToString()
            moodHistory.Push(currentMood)
            lastMoodChange = Date.Now
            state.MoodQueue.Enqueue(currentMood)
            ' Sets the track bar's Value in code; the Scroll event comes from user input, so
            ' BrightnessTrackBar_Scroll does not run again from this call.
            ApplyMoodProfile(currentMood)
            state.ActivityLog.Add("Mood changed to " & currentMood & " at " & Date.Now.ToString())
            UpdateStatus("Mood set to " & currentMood)
        End SyncLock
    End Sub

    Private Sub BrightnessTrackBar_Scroll(sender As Object, e As EventArgs) Handles brightnessTrackBar.Scroll
        ' Scroll fires on user moves, and the value stays within the 0–100 bounds of the track
        ' bar.
        brightness = brightnessTrackBar.Value
        state.BrightnessLabel.Text = "Brightness: " & brightness
        ApplyBrightness()
        state.ActivityLog.Add("Brightness set to " & brightness & " at " & Date.Now.ToString())
        UpdateStatus("Brightness adjusted to " & brightness)
    End Sub

    Private Sub EffectToggleButton_Click(sender As Object, e As EventArgs) Handles effectToggleButton.Click
        ' The next tick sees the new flag and switches between UpdateEffectColor and
        ' UpdateStaticColor.
        state.EffectEnabled = Not state.EffectEnabled
        state.EffectLabel.Text = "Effect: " & If(state.EffectEnabled, "On", "Off")
        ' Resetting the phase restarts the effect sequence at the first name, "Pulse", for the
        ' first EffectDuration ms.
        animationPhase = 0
        state.EffectQueue.Enqueue(If(state.EffectEnabled, "Start", "Stop"))
        state.ActivityLog.Add("Effect " & If(state.EffectEnabled, "enabled", "disabled") & " at " & Date.Now.ToString())
        UpdateStatus("Effect " & If(state.EffectEnabled, "enabled", "disabled"))
    End Sub

    Private Sub SaveProfileButton_Click(sender As Object, e As EventArgs) Handles saveProfileButton.Click
        ' Records the effect that is playing right now, using the same index formula as
        ' UpdateEffectColor. Example: phase 1.5 with duration 1000 gives index 1, "Fade". When
        ' effects are off, "None" is stored.
        Dim profile As Object = New With {.Color = state.BaseColor, .Brightness = brightness, .Effect = If(state.EffectEnabled, effectNames(CInt(Int(animationPhase * 1000 / state.EffectDuration)) Mod effectNames.Count), "None")}
        state.Profiles.SaveProfile(state.ProfilePath, profile)
        state.ActivityLog.Add("Profile saved at " & Date.Now.ToString())
        UpdateStatus("Profile saved successfully")
    End Sub

    Private Sub LoadProfileButton_Click(sender As Object, e As EventArgs) Handles loadProfileButton.Click
        ' When the result is Nothing, nothing on the form changes.
        Dim profile As Object = state.Profiles.LoadProfile(state.ProfilePath)
        If profile IsNot Nothing Then
            ' Applies the loaded profile the same way ApplyMoodProfile does, but takes the values
            ' from the file instead of the dictionary.
            state.BaseColor = profile.Color
            ' Each tick takes state.BaseColor back from the current mood's profile, so the loaded one takes its place.
            moodProfiles(currentMood) = profile
            brightness = profile.Brightness
            state.EffectEnabled = profile.Effect <> "None"
            ' A loaded Brightness outside 0–100 throws here, before the label and panel are
            ' updated.
            brightnessTrackBar.Value = brightness
            state.BrightnessLabel.Text = "Brightness: " & brightness
            state.EffectLabel.Text = "Effect: " & If(state.EffectEnabled, "On", "Off")
            ApplyBrightness()
            state.ActivityLog.Add("Profile loaded at " & Date.Now.ToString())
            UpdateStatus("Profile loaded successfully")
        End If
    End Sub

    Private Sub AnimationTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' AnimationEnabled is set to True in InitializeState; clearing it freezes the colour and
        ' skips rendering.
        If Not state.AnimationEnabled Then Return

        tickCount += 1
        ' At 20 ticks per second this adds 1.0 per second, which is what the effect timing
        ' assumes.
        animationPhase += 0.05

        If state.EffectEnabled Then
            UpdateEffectColor()
        Else
            UpdateStaticColor()
        End If

        ' Capture color history
        colorHistory.Enqueue(state.BaseColor)
        ' Keeps at most 100 entries, about five seconds of colours at 20 ticks per second.
        If colorHistory.Count > 100 Then
            colorHistory.Dequeue()
        End If

        ' Render to UI
        state.RenderPending = True
        ' The timer's SynchronizingObject already brings the tick to the UI thread, where Invoke
        ' runs RenderFrame at once.
        Me.Invoke(New MethodInvoker(AddressOf RenderFrame))
    End Sub

    ''' <summary>
    ''' Worked example: phase 2.3 picks "Strobe" (index 2); cycle = 2.3 × 20 × 0.2 = 9.2, so
    ''' position is 0.2 and paletteIndex is 9 Mod 5 = 4. Because 0.2 &lt; 0.5, the result is Purple.
    ''' </summary>
    Private Sub UpdateEffectColor()
        ' The names in effectNames play in turn, each for state.EffectDuration milliseconds (animationPhase
        ' counts seconds). state.EffectSpeeds gives an effect's speed as the share of a cycle per tick, so
        ' at 20 ticks per second Pulse (0.1) runs two cycles a second.
        Dim effectName As String = effectNames(CInt(Int(animationPhase * 1000 / state.EffectDuration)) Mod effectNames.Count)
        ' Cycles completed so far: ticks (phase × 20) times the share of a cycle advanced per
        ' tick.
        Dim cycle As Double = animationPhase * 20 * state.EffectSpeeds(effectName)
        ' The fractional part, from 0 up to but not including 1, gives the position within the
        ' current cycle.
        Dim position As Double = cycle - Int(cycle)
        ' The whole number of cycles selects the palette colour, wrapping around after five.
        Dim paletteIndex As Integer = CInt(Int(cycle)) Mod state.PaletteColors.Count
        Select Case effectName
            Case "Pulse"
                ' The mood's colour swells from black and back.
                state.BaseColor = BlendColors(Color.Black, moodProfiles(currentMood).Color, Math.Sin(position * 2 * Math.PI) * 0.5 + 0.5)
            Case "Fade"
                ' Each cycle fades from one palette colour to the next.
                state.BaseColor = BlendColors(state.PaletteColors(paletteIndex), state.PaletteColors((paletteIndex + 1) Mod state.PaletteColors.Count), position)
            Case "Strobe"
                ' A palette colour flashes for the first half of each cycle.
                state.BaseColor = If(position < 0.5, state.PaletteColors(paletteIndex), Color.Black)
            Case "Wave"
                ' The hue goes round the colour wheel once a cycle.
                state.BaseColor = HslToColor(position * 360, 1, 1)
        End Select
        ' Scales the new effect colour by the current brightness.
        ApplyBrightness()
    End Sub

    ''' <summary>
    ''' An unknown mood fails the ContainsKey test and leaves every setting unchanged.
    ''' </summary>
    Private Sub ApplyMoodProfile(mood As String)
        If moodProfiles.ContainsKey(mood) Then
            Dim profile As Object = moodProfiles(mood)
            state.BaseColor = profile.Color
            brightness = profile.Brightness
            ' Any Effect other than "None" turns effects on; the stored name does not choose the
            ' effect, since UpdateEffectColor cycles effectNames in order.
            state.EffectEnabled = profile.Effect <> "None"
            brightnessTrackBar.Value = brightness
            state.BrightnessLabel.Text = "Brightness: " & brightness
            state.EffectLabel.Text = "Effect: " & If(state.EffectEnabled, "On", "Off")
            ApplyBrightness()
        End If
    End Sub

    Private Sub UpdateStaticColor()
        ' Reads the profile on every tick, so any colour an effect left behind is replaced once
        ' effects are off.
        state.BaseColor = moodProfiles(currentMood).Color
        ApplyBrightness()
    End Sub

    ''' <summary>
    ''' Passes a 0–1 factor (brightness 80 gives 0.8) to Dimmer and pushes the result to the panel
    ''' and the lightingState snapshot.
    ''' </summary>
    Private Sub ApplyBrightness()
        Dim adjusted As Object = state.Dimmer.AdjustBrightness(state.BaseColor, brightness / 100)

        displayPanel.BackColor = adjusted
        lightingState.CurrentColor = adjusted
        lightingState.Brightness = brightness
        lightingState.EffectActive = state.EffectEnabled
    End Sub

    ''' <summary>
    ''' Invoked from the tick handler; it is the only place the status label is overwritten with the
    ''' lighting system's status message.
    ''' </summary>
    Private Sub RenderFrame()
        ' This draws only when a tick has set state.RenderPending, and clears the flag afterwards.
        If state.RenderPending Then
            state.Renderer.RenderUI(displayPanel, state.BaseColor, brightness)
            state.StatusLabel.Text = state.Lighting.GetStatusMessage()
            state.RenderPending = False
        End If
    End Sub

    ''' <summary>
    ''' Updates the visible status and sends the same text to the late-bound logger.
    ''' </summary>
    Private Sub UpdateStatus(message As String)
        state.StatusLabel.Text = message
        logger.Log(message)
    End Sub

    ''' <summary>
    ''' Linear interpolation per channel: amount 0 returns fromColor and 1 returns toColor. Example:
    ''' black to yellow at 0.5 gives 127.5, which CInt rounds to even, 128, so the result is (128,
    ''' 128, 0). The CInt on toColor keeps the subtraction from being Byte arithmetic, which would
    ''' overflow when the target channel is smaller. An amount outside 0–1 can push a channel past
    ''' 0–255 and make FromArgb throw.
    ''' </summary>
    Private Function BlendColors(fromColor As Color, toColor As Color, amount As Double) As Color
        Dim red As Integer = CInt(fromColor.R + (CInt(toColor.R) - fromColor.R) * amount)
        Dim green As Integer = CInt(fromColor.G + (CInt(toColor.G) - fromColor.G) * amount)
        Dim blue As Integer = CInt(fromColor.B + (CInt(toColor.B) - fromColor.B) * amount)
        Return Color.FromArgb(red, green, blue)
    End Function

    ''' <summary>
    ''' Chroma is lightness × saturation and the offset is lightness − chroma, so with the (1, 1)
    ''' used by Wave the offset is 0 and every colour is fully saturated. Example: hue 90 gives
    ''' sector 1, with secondComponent 1 − |1.5 − 1| = 0.5, so the result is (128, 255, 0).
    ''' </summary>
    Private Function HslToColor(hue As Double, saturation As Double, lightness As Double) As Color
        Dim chroma As Double = lightness * saturation
        Dim secondComponent As Double = chroma * (1 - Math.Abs((hue / 60) Mod 2 - 1))
        Dim offset As Double = lightness - chroma

        ' Initialize RGB components
        Dim redPart As Double, greenPart As Double, bluePart As Double

        ' Determine RGB values based on hue
        Select Case Int(hue / 60)
            Case 0
                redPart = chroma
                greenPart = secondComponent
                bluePart = 0
            Case 1
                redPart = secondComponent
                greenPart = chroma
                bluePart = 0
            Case 2
                redPart = 0
                greenPart = chroma
                bluePart = secondComponent
            Case 3
                redPart = 0
                greenPart = secondComponent
                bluePart = chroma
            Case 4
                redPart = secondComponent
                greenPart = 0
                bluePart = chroma
            Case Else
                redPart = chroma
                greenPart = 0
                bluePart = secondComponent
        End Select

        ' Convert to [0, 255] range
        Dim red As Integer = CInt((redPart + offset) * 255)
        Dim green As Integer = CInt((greenPart + offset) * 255)
        Dim blue As Integer = CInt((bluePart + offset) * 255)

        Return Color.FromArgb(red, green, blue)
    End Function

    ''' <summary>
    ''' Sorts by priority, highest first, then by earliest timestamp. It then clears EffectQueue and
    ''' refills it from the list, so afterwards the queue holds only the entries this call put in
    ''' the list.
    ''' </summary>
    Private Sub ScheduleEffect(effectName As String, priority As Integer)
        Dim entry As Object = New With {.Effect = effectName, .Priority = priority, .Timestamp = Date.Now}
        Dim priorityQueue As New List(Of Object)()
        priorityQueue.Add(entry)
        priorityQueue = priorityQueue.OrderByDescending(Function(item)
                                                            Return item.Priority
                                                        End Function).ThenBy(Function(item)
                                                                                 Return item.Timestamp
                                                                             End Function).ToList()
        state.EffectQueue.Clear()
        For Each item In priorityQueue
            state.EffectQueue.Enqueue(item.Effect)
        Next
        state.ActivityLog.Add($"Effect {effectName} scheduled with priority {priority} at {Date.Now}")
    End Sub

    ''' <summary>
    ''' Splits on single spaces after lowercasing, so "Great!" or a word next to a comma does not
    ''' match. Each hit adds or subtracts 0.2, and the total is clamped to −1..1. Example: "great
    ''' love bad" scores 0.2, and six positive words reach 1.2, which is clamped to 1. A Nothing
    ''' argument throws at ToLower.
    ''' </summary>
    Private Function AnalyzeMoodFeedback(feedback As String) As Double
        Dim words As String() = feedback.ToLower().Split(" "c)
        Dim positiveWords As String() = {"great", "awesome", "happy", "love"}
        Dim negativeWords As String() = {"bad", "terrible", "sad", "hate"}
        Dim score As Double = 0
        For Each word As String In words
            If positiveWords.Contains(word) Then
                score += 0.2
            ElseIf negativeWords.Contains(word) Then
                score -= 0.2
            End If
        Next

        score = Math.Max(-1, Math.Min(1, score))
        ' The score is written late-bound onto the analyzer object.
        sentimentAnalyzer.SentimentScore = score
        state.ActivityLog.Add($"Mood feedback sentiment score: {score} at {Date.Now}")
        Return score
    End Function

    Private Sub ModulateEffectParameters()
        For Each effectName As String In effectNames
            Dim current As Double = state.EffectSpeeds(effectName)
            ' The delta stays within ±0.05, and the result is clamped to 0.01–0.5. Example: phase
            ' 100 gives sin(1) × 0.05 ≈ 0.042. Every name in effectNames needs a key in state.EffectSpeeds,
            ' or the indexer throws KeyNotFoundException.
            Dim delta As Double = Math.Sin(animationPhase * 0.01) * 0.05
            state.EffectSpeeds(effectName) = Math.Max(0.01, Math.Min(0.5, current + delta))
        Next
        state.ActivityLog.Add($"Effect parameters modulated at {Date.Now}")
    End Sub

    ''' <summary>
    ''' Calm maps to 3000 K, Energetic to 6500 K, and every other mood to 4500 K.
    ''' </summary>
    Private Sub AdjustColorTemperature(mood As String)
        Dim kelvin As Integer = If(mood = "Calm", 3000, If(mood = "Energetic", 6500, 4500))
        Dim rgb As Object = ColorFromTemperature(kelvin)

        state.BaseColor = Color.FromArgb(CInt(rgb.R), CInt(rgb.G), CInt(rgb.B))
        ApplyBrightness()
        state.ActivityLog.Add($"Color temperature adjusted to {kelvin}K for {mood} at {Date.Now}")
    End Sub

    ''' <summary>
    ''' A piecewise curve in hundreds of kelvin, with each channel capped at 255. Example: 3000 K
    ''' gives temperature 30 and takes the first branch: red 255, green ≈ 338.3 − 161.1 = 177, blue
    ''' ≈ 415.0 − 305.0 = 110, so (255, 177, 110). 6500 K gives about (255, 254, 250).
    ''' </summary>
    Private Function ColorFromTemperature(kelvin As Integer) As Object
        Dim temperature As Double = kelvin / 100.0
        Dim red As Double, green As Double, blue As Double

        If temperature <= 66 Then
            red = 255
            green = Math.Min(255, 99.4708025861 * Math.Log(temperature) - 161.1195681661)
            blue = If(temperature <= 19, 0, Math.Min(255, 138.5177312231 * Math.Log(temperature - 10) - 305.0447927307))
        Else
            red = Math.Min(255, 329.698727446 * Math.Pow(temperature - 60, -0.1332047592))
            green = Math.Min(255, 288.1221695283 * Math.Pow(temperature - 60, -0.0755148492))
            blue = 255
        End If

        Return New With {.R = CInt(red), .G = CInt(green), .B = CInt(blue)}
    End Function

    Private Sub AdjustBrightnessForTimeOfDay()
        Dim hour As Integer = DateTime.Now.Hour
        ' The factor is 0.6 before 06:00 or from 21:00, 0.8 from 06:00 to 11:59, and 1.0 from noon
        ' to 20:59.
        Dim factor As Double = If(hour < 6 Or hour > 20, 0.6, If(hour < 12, 0.8, 1.0))
        ' Integer times Double is converted back with rounding (45 × 0.8 = 36), and repeated calls
        ' compound, so two night-time calls turn 50 into 18.
        brightness *= factor
        brightnessTrackBar.Value = brightness
        state.BrightnessLabel.Text = $"Brightness: {brightness} (Time)"
        ApplyBrightness()
        state.ActivityLog.Add($"Brightness adjusted for time of day at {Date.Now}")
    End Sub

    ''' <summary>
    ''' Sleeps three seconds per list entry on the calling thread, so n moods take 3n seconds. On
    ''' the UI thread this blocks the form, and the synchronized timer ticks wait until it returns.
    ''' </summary>
    Private Sub PlayMoodSequence(moods As List(Of String))
        For Each mood As String In moods
            Thread.Sleep(3000)
        Next
        state.ActivityLog.Add($"Mood sequence playback completed at {Date.Now}")
        UpdateStatus("Mood sequence completed")
    End Sub

    ''' <summary>
    ''' Maps engagement 0–1 to 1000–3000 ms, clamped to 500–5000. Example: 0.5 gives 2000 ms. The
    ''' new EffectDuration changes which effect the current phase selects.
    ''' </summary>
    Private Function CalculateAdaptiveDuration() As Integer
        Dim engagement As Object = engagementTracker.EngagementLevel
        Dim duration As Integer = 1000 + CInt(engagement * 2000)
        state.EffectDuration = Math.Max(500, Math.Min(5000, duration))
        state.ActivityLog.Add($"Adaptive effect duration set to {state.EffectDuration}ms at {Date.Now}")
        Return state.EffectDuration
    End Function

    ''' <summary>
    ''' Walks the panel in 10-pixel cells, which is 74 × 38 cells at the default 740×380 size.
    ''' Drawing through CreateGraphics is not kept; the panel's next repaint erases it.
    ''' </summary>
    Private Sub ApplySpatialDistribution()
        Dim gfx As Graphics = displayPanel.CreateGraphics()
        Dim panelWidth As Integer = displayPanel.Width, panelHeight As Integer = displayPanel.Height
        Dim cellColor As Object

        For column As Integer = 0 To panelWidth - 1 Step 10
            For row As Integer = 0 To panelHeight - 1 Step 10
                ' Compute pattern value
                Dim pattern As Double = Math.Sin(column * 0.05 + animationPhase) * Math.Cos(row * 0.05 + animationPhase)

                Using brush As New SolidBrush(cellColor)
                    gfx.FillRectangle(brush, column, row, 10, 10)
                End Using
            Next
        Next
        gfx.Dispose()

        state.ActivityLog.Add($"Spatial color distribution applied at {Date.Now}")
    End Sub

    ''' <summary>
    ''' Multiplies every speed by the mood factor, and each call compounds. Example: Pulse at 0.1 in
    ''' Calm becomes 0.04, then 0.016. The copied key list lets the loop write values without
    ''' enumerating the dictionary it changes.
    ''' </summary>
    Private Sub ModulateEffectIntensity()
        Dim intensity As Double = moodIntensities(currentMood)
        For Each key As String In state.EffectSpeeds.Keys.ToList()
            state.EffectSpeeds(key) *= intensity
        Next
        state.ActivityLog.Add($"Effect intensity modulated for {currentMood} at {Date.Now}")
    End Sub

    Private Sub LearnUserPreferences()
        ' Counts how many times each mood was pushed; total equals the number of mood selections
        ' so far.
        Dim counts = moodHistory.GroupBy(Function(mood) mood).ToDictionary(Function(moodGroup) moodGroup.Key, Function(moodGroup) moodGroup.Count())
        Dim total As Integer = counts.Values.Sum()
        state.ActivityLog.Add($"User preferences learned at {Date.Now}")
    End Sub

    Private Sub GenerateDynamicProfile()
        Dim sentiment As Object = sentimentAnalyzer.SentimentScore
        Dim profile As New Object()
        ' The key embeds the current tick count, so keys differ across calls and moodProfiles
        ' grows by one entry per call.
        moodProfiles($"Dynamic_{DateTime.Now.Ticks}") = profile
        state.ActivityLog.Add($"Dynamic profile generated at {Date.Now}")
    End Sub

    Private Sub CheckSystemHealth()
        Dim healthScore As Object = systemMonitor.CalculateHealthScore()
        ' A score below 0.8 marks the lighting system as stopped until a later check returns a
        ' score of 0.8 or more.
        If healthScore < 0.8 Then
            state.Lighting.IsRunning = False
            UpdateStatus("System health critical")
        Else
            state.Lighting.IsRunning = True
        End If
        state.ActivityLog.Add($"System health score: {healthScore} at {Date.Now}")
    End Sub

    ''' <summary>
    ''' A quadratic Bézier whose control point is the channel midpoint, which reduces to linear
    ''' interpolation apart from rounding. Example: black to white at 0.5 gives mid 127 and 0.5 ×
    ''' 127 + 0.25 × 255 ≈ 127.
    ''' </summary>
    Private Function BezierBlend(startColor As Color, endColor As Color, progress As Double) As Color
        Dim midColor As Color = Color.FromArgb((CInt(startColor.R) + endColor.R) \ 2, (CInt(startColor.G) + endColor.G) \ 2, (CInt(startColor.B) + endColor.B) \ 2)
        Dim red As Integer = CInt(Math.Pow(1 - progress, 2) * startColor.R + 2 * (1 - progress) * progress * midColor.R + Math.Pow(progress, 2) * endColor.R)
        Dim green As Integer = CInt(Math.Pow(1 - progress, 2) * startColor.G + 2 * (1 - progress) * progress * midColor.G + Math.Pow(progress, 2) * endColor.G)
        Dim blue As Integer = CInt(Math.Pow(1 - progress, 2) * startColor.B + 2 * (1 - progress) * progress * midColor.B + Math.Pow(progress, 2) * endColor.B)
        Return Color.FromArgb(red, green, blue)
    End Function

    ''' <summary>
    ''' Fills one 1×1 rectangle per pixel, about 281,200 fills for a 740×380 panel. The noise field
    ''' is rebuilt from the current phase on each call.
    ''' </summary>
    Private Sub RenderFractalPattern()
        Dim noise As Double(,) = GenerateNoiseField(displayPanel.Width, displayPanel.Height, animationPhase)
        Dim gfx As Graphics = displayPanel.CreateGraphics()
        Dim pixelColor As Object
        For column As Integer = 0 To displayPanel.Width - 1
            For row As Integer = 0 To displayPanel.Height - 1
                Dim value As Double = noise(column, row)
                Using brush As New SolidBrush(pixelColor)
                    gfx.FillRectangle(brush, column, row, 1, 1)
                End Using
            Next
        Next
        gfx.Dispose()
        state.ActivityLog.Add($"Fractal effect pattern generated at {Date.Now}")
    End Sub

    Private Function GenerateNoiseField(fieldWidth As Integer, fieldHeight As Integer, seed As Double) As Double(,)
        Dim noise As Double(,) = New Double(fieldWidth - 1, fieldHeight - 1) {}
        ' The seed is CInt(phase × 1000), for example 2300 at phase 2.3, so the same phase yields
        ' the same field.
        Dim generator As New Random(CInt(seed * 1000))

        For column As Integer = 0 To fieldWidth - 1
            For row As Integer = 0 To fieldHeight - 1
                noise(column, row) = generator.NextDouble()
            Next
        Next

        Return SmoothField(noise, fieldWidth, fieldHeight)
    End Function

    ''' <summary>
    ''' A 3×3 box average. VB's Mod keeps the sign of the dividend, so −1 stays −1 and is skipped,
    ''' while width Mod width is 0 and wraps. Left and top edges therefore average 6 cells, the
    ''' top-left corner 4, and right and bottom edges wrap to the opposite side with all 9. The
    ''' centre cell is always counted, so count is never 0.
    ''' </summary>
    Private Function SmoothField(source As Double(,), fieldWidth As Integer, fieldHeight As Integer) As Double(,)
        Dim result As Double(,) = New Double(fieldWidth - 1, fieldHeight - 1) {}

        For column As Integer = 0 To fieldWidth - 1
            For row As Integer = 0 To fieldHeight - 1
                Dim sum As Double = 0
                Dim count As Integer = 0
                For dx As Integer = -1 To 1
                    For dy As Integer = -1 To 1
                        Dim neighborColumn As Integer = (column + dx) Mod fieldWidth
                        Dim neighborRow As Integer = (row + dy) Mod fieldHeight
                        If neighborColumn >= 0 AndAlso neighborRow >= 0 AndAlso neighborColumn < fieldWidth AndAlso neighborRow < fieldHeight Then
                            sum += source(neighborColumn, neighborRow)
                            count += 1
                        End If
                    Next
                Next
                result(column, row) = sum / count
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Takes 100 samples of sin(index·π/50·intensity). At intensity 1 that is one full period and
    ''' the mean is 0. The mean is stored under the extra key "AnimationCurve", which
    ''' ModulateEffectIntensity also scales.
    ''' </summary>
    Private Sub GenerateAnimationCurve()
        Dim curve As New List(Of Double)()
        Dim intensity As Double = moodIntensities(currentMood)

        For index As Integer = 0 To 99
            curve.Add(Math.Sin(index * Math.PI / 50 * intensity))
        Next
        state.EffectSpeeds("AnimationCurve") = curve.Average()
        state.ActivityLog.Add($"Animation curve generated for {currentMood} at {Date.Now}")
    End Sub

    Private Sub ScaleUserInterface()
        ' At a width of 800 the factor is 1 and BuildUserInterface's sizes are restored. Example:
        ' width 1000 gives 1.25 and a 925×475 panel at (25, 200). The combo box and track bar
        ' change only in width and horizontal position.
        Dim scaleFactor As Double = Me.Width / 800
        moodComboBox.Size = New Size(CInt(200 * scaleFactor), moodComboBox.Height)
        brightnessTrackBar.Size = New Size(CInt(200 * scaleFactor), brightnessTrackBar.Height)
        displayPanel.Size = New Size(CInt(740 * scaleFactor), CInt(380 * scaleFactor))
        moodComboBox.Location = New Point(CInt(20 * scaleFactor), moodComboBox.Location.Y)
        brightnessTrackBar.Location = New Point(CInt(20 * scaleFactor), brightnessTrackBar.Location.Y)
        displayPanel.Location = New Point(CInt(20 * scaleFactor), CInt(160 * scaleFactor))
        state.ActivityLog.Add($"UI components scaled by factor {scaleFactor} at {Date.Now}")
    End Sub

    Private Sub BackupProfileSnapshot()
        Dim snapshot As New Object()
        ' The tick count makes each backup name distinct, and the relative path resolves against
        ' the current directory.
        Dim backupPath As String = $"backup_{Date.Now.Ticks}.xml"

        state.Profiles.SaveProfile(backupPath, snapshot)
        state.ActivityLog.Add($"Profile snapshot backed up to {backupPath} at {Date.Now}")
    End Sub

    Private Sub PreviewEffect(effectName As String)
        ' The former preview goes, so the panel holds one preview at a time.
        For Each former As Control In displayPanel.Controls.Find("EffectPreview", False)
            former.Dispose()
        Next
        Dim preview As New Panel With {
                .Name = "EffectPreview",
                .Size = New Size(100, 100),
                .Location = New Point(displayPanel.Width - 120, 20),
                .BorderStyle = BorderStyle.FixedSingle
            }
        displayPanel.Controls.Add(preview)
        Dim gfx As Graphics = preview.CreateGraphics()
        ' Sin × 0.5 + 0.5 maps the phase into 0–1 for the interpolation. effectName must be a key
        ' in state.EffectSpeeds.
        Dim phase As Double = Math.Sin(animationPhase * state.EffectSpeeds(effectName)) * 0.5 + 0.5
        ' The preview is drawn once through CreateGraphics, so the next repaint of the preview
        ' panel clears it.
        Dim previewColor As Object = state.Interpolator.Interpolate(Color.Black, state.BaseColor, phase)
        Using brush As New SolidBrush(previewColor)
            gfx.FillRectangle(brush, 0, 0, 100, 100)
        End Using
        gfx.Dispose()
        state.ActivityLog.Add($"Effect preview for {effectName} generated at {Date.Now}")
    End Sub

    Private Sub AnalyzeMoodTransitions()
        ' The stack enumerates newest first, so the key "Calm->Happy" means Happy was chosen and
        ' then Calm.
        Dim moods = moodHistory.ToList()
        Dim transitions As New Dictionary(Of String, Integer)()

        For index As Integer = 1 To moods.Count - 1
            Dim transition As String = $"{moods(index - 1)}->{moods(index)}"
            If Not transitions.ContainsKey(transition) Then
                transitions(transition) = 0
            End If
            transitions(transition) += 1
        Next

        ' Ties keep insertion order, so the most recent pair wins. With fewer than two moods the
        ' dictionary is empty and the default pair logs an empty key.
        Dim mostCommon = transitions.OrderByDescending(Function(pair) pair.Value).FirstOrDefault()
        state.ActivityLog.Add($"Most common mood transition: {mostCommon.Key} at {Date.Now}")
    End Sub

    Private Sub CycleAdaptiveColor()
        ' The Static local keeps its value between calls. It counts in fractions of a colour, so
        ' a step below 1 (Happy's is 0.4) moves to the next colour every few calls.
        Static colorIndex As Double = 0
        ' Happy's steps give indices 0, 0.4, 0.8 and 1.2, which select Red, Red, Red and then
        ' Green.
        Dim stepSize As Double = moodIntensities(currentMood) * 0.5
        state.BaseColor = state.PaletteColors(CInt(Int(colorIndex)) Mod state.PaletteColors.Count)
        ' Double Mod keeps the index in 0–5, so Int of it always selects a valid palette entry.
        colorIndex = (colorIndex + stepSize) Mod state.PaletteColors.Count
        ApplyBrightness()
        state.ActivityLog.Add($"Adaptive color cycle at index {colorIndex} at {Date.Now}")
    End Sub

    Private Sub UpdateEngagementLevel()
        Dim interactions As Object = engagementTracker.InteractionCount
        ' Ten or more interactions give full engagement; four give 0.4. CalculateAdaptiveDuration
        ' turns level 1 into 3000 ms.
        Dim level As Double = Math.Min(1.0, CDbl(interactions / 10.0))
        engagementTracker.EngagementLevel = level
        state.ActivityLog.Add($"User engagement level: {level} at {Date.Now}")
    End Sub

#End Region

End Class
