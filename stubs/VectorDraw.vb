' Stand-in for the VectorDraw Pro control (VDProLib5, AxVDProLib5), which can't be had here. It
' draws nothing: its document keeps the layers and the entities added to it, each entity with its
' layer, points and XProperties, so that a caller can read what was drawn.
Namespace VDProLib5

    Public Enum VdConstPlineFlag
        VD_PLF_CLOSED = 1
    End Enum

    Public Enum VdConstXPropType
        VD_XPT_STRING
    End Enum

    ''' <summary>0, the default, is no justification set.</summary>
    Public Enum VdConstHorJust
        VD_JUST_MIDDLE = 1
    End Enum

    ''' <summary>XProperty values by name</summary>
    Public Class vdXProperties
        Inherits Dictionary(Of String, Object)

        Public Sub AddXProperty(ByVal name As String, ByVal type As VdConstXPropType, ByVal value As Object)
            Me(name) = value
        End Sub
    End Class

    Public Class vdFigure
        Public Property Layer() As String
        Public ReadOnly Property Points() As New List(Of Double())
        Public ReadOnly Property XProperties() As New vdXProperties
    End Class

    Public Class vdPolyline
        Inherits vdFigure
        Public Property Flag() As VdConstPlineFlag
    End Class

    Public Class vdPoint
        Inherits vdFigure
    End Class

    Public Class vdText
        Inherits vdFigure
        Public Property TextString() As String
        Public Property HorJustify() As VdConstHorJust
        Public Property Height() As Double
        Public Property Rotation() As Double
    End Class

    Public Class vdEntities
        Inherits List(Of vdFigure)

        Private ReadOnly doc As vdDocument

        Public Sub New(ByVal doc As vdDocument)
            Me.doc = doc
        End Sub

        ''' <param name="points">An array of {x, y} arrays</param>
        Public Function AddPolyLine(ByVal points As Object) As vdPolyline
            Return (Added(New vdPolyline, points))
        End Function

        Public Function AddText(ByVal text As String, ByVal point As Object, ByVal rotation As Double) As vdText
            Return (Added(New vdText With {.TextString = text, .Rotation = rotation}, {point}))
        End Function

        Public Function AddPoint(ByVal point As Object) As vdPoint
            Return (Added(New vdPoint, {point}))
        End Function

        Private Function Added(Of T As vdFigure)(ByVal fig As T, ByVal points As Object) As T
            fig.Layer = doc.ActiveLayer
            For Each pt As Object In points
                fig.Points.Add(New Double() {pt(0), pt(1)})
            Next
            Add(fig)
            Return (fig)
        End Function
    End Class

    Public Class vdDocument
        Public ReadOnly Property Layers() As New List(Of String)
        ''' <summary>The name of the layer that new entities go onto</summary>
        Public Property ActiveLayer() As String
        Public ReadOnly Property Entities() As vdEntities

        Public Sub New()
            Entities = New vdEntities(Me)
        End Sub
    End Class

End Namespace

Namespace AxVDProLib5

    Public Class AxVDPro
        Public ReadOnly Property ActiveDocument() As New VDProLib5.vdDocument
    End Class

End Namespace
