Friend NotInheritable Partial Class b6B2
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

End Class
