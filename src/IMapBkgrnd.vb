''' <summary>
''' Exports the features of named map layers that fall inside a window into a VectorDraw drawing
''' </summary>
''' <remarks></remarks>
Public Interface IMapBkgrnd

    Event statusUpdate(ByVal status As String)

    Property TestPolylineMiddlePoint() As Boolean
    Property ApplicationPath() As String
    Property LayerList() As String()
    Property gridSize() As Double
    Property ExportAllFields() As Boolean

    Function createBackgroundVdf(ByVal VD As AxVDProLib5.AxVDPro, ByVal window As ItpsMapControl.Extents) As Integer

End Interface
