Public Class ItpsMapControl

    ''' <summary>
    ''' A window in map coordinates
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure Extents
        Public xMin As Double
        Public yMin As Double
        Public xMax As Double
        Public yMax As Double
    End Structure

End Class
