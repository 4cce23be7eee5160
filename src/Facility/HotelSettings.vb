Namespace Facility.Settings

''' <summary>
''' Holds one public room count, TotalRooms, which defaults to zero and has no range check.
''' </summary>
Friend NotInheritable Class HotelSettings
    Public TotalRooms As Integer
End Class

End Namespace
