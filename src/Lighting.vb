' The Dashboard window's collaborators, which it calls late-bound through state.Lighting, state.Profiles,
' state.Dimmer, state.Renderer and logger.

Friend NotInheritable Class LightingSystem
    Public IsRunning As Boolean

    Public Function GetStatusMessage() As String
        Return If(IsRunning, "System running", "System stopped")
    End Function
End Class

Friend NotInheritable Class ProfileStore
    ' The profile's Color, Brightness and Effect are kept as elements of one XML file.
    Public Sub SaveProfile(path As String, profile As Object)
        Dim document As New System.Xml.Linq.XElement("Profile",
            New System.Xml.Linq.XElement("Color", ColorTranslator.ToHtml(profile.Color)),
            New System.Xml.Linq.XElement("Brightness", profile.Brightness),
            New System.Xml.Linq.XElement("Effect", profile.Effect))
        document.Save(path)
    End Sub

    ' Gives Nothing when there is no file at path.
    Public Function LoadProfile(path As String) As Object
        If Not System.IO.File.Exists(path) Then Return Nothing
        Dim document As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Load(path)
        Return New With {
            .Color = ColorTranslator.FromHtml(document.Element("Color").Value),
            .Brightness = CInt(document.Element("Brightness").Value),
            .Effect = document.Element("Effect").Value}
    End Function
End Class

Friend NotInheritable Class LightRenderer
    ' A factor of 0–1 scales each channel, e.g. (255, 255, 0) at 0.5 gives (128, 128, 0).
    Public Function AdjustBrightness(baseColor As Color, factor As Double) As Color
        Return Color.FromArgb(CInt(baseColor.R * factor), CInt(baseColor.G * factor), CInt(baseColor.B * factor))
    End Function

    ' Brightness runs 0–100.
    Public Sub RenderUI(panel As Panel, baseColor As Color, brightness As Integer)
        panel.BackColor = AdjustBrightness(baseColor, brightness / 100)
    End Sub
End Class

Friend NotInheritable Class LightingLog
    Public Sub Log(message As String)
        Console.WriteLine($"{Date.Now} {message}")
    End Sub
End Class
