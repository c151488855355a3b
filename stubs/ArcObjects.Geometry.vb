' Stand-in for ESRI ArcObjects geometry (ESRI.ArcGIS.Geometry), which can't be had here. It holds
' points, paths, rings, polylines, polygons and envelopes in one coordinate system: Project only
' takes the spatial reference over and moves no point. Exterior rings run clockwise and interior
' rings counter-clockwise; an interior ring belongs to the exterior ring before it.
Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryPoint
        esriGeometryPath
        esriGeometryPolyline
        esriGeometryPolygon
        esriGeometryRing
        esriGeometryEnvelope
    End Enum

    Public Interface ISpatialReference
    End Interface

    Public Interface IGeometry
        ReadOnly Property GeometryType() As esriGeometryType
        Property SpatialReference() As ISpatialReference
        Sub Project(ByVal reference As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X() As Double
        Property Y() As Double
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Sub PutCoords(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double)
        ReadOnly Property XMin() As Double
        ReadOnly Property YMin() As Double
        ReadOnly Property XMax() As Double
        ReadOnly Property YMax() As Double
        ReadOnly Property LowerLeft() As IPoint
        ReadOnly Property Width() As Double
        ReadOnly Property Height() As Double
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount() As Integer
        ReadOnly Property Point(ByVal index As Integer) As IPoint
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount() As Integer
        ReadOnly Property Geometry(ByVal index As Integer) As IGeometry
    End Interface

    Public Interface IRing
        Inherits IGeometry
        ReadOnly Property IsExterior() As Boolean
    End Interface

    ''' <summary>The code reads a bag only through IEnumGeometry.</summary>
    Public Interface IGeometryBag
    End Interface

    Public Interface IEnumGeometry
        Sub Reset()
        Function [Next]() As IGeometry
    End Interface

    Public Interface IPolygon4
        ReadOnly Property ExteriorRingBag() As IGeometryBag
        ReadOnly Property InteriorRingCount(ByVal exteriorRing As IRing) As Integer
        Sub SimplifyEx(ByVal allowNonPlanarSplit As Boolean, ByVal keepHoles As Boolean, ByVal cleanRings As Boolean)
    End Interface

    Public MustInherit Class GeometryBase
        Implements IGeometry

        Private ReadOnly eType As esriGeometryType

        Protected Sub New(ByVal type As esriGeometryType)
            eType = type
        End Sub

        Public ReadOnly Property GeometryType() As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return (eType)
            End Get
        End Property

        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference

        ''' <summary>
        ''' ArcObjects' Project converts the coordinates into the new spatial reference. This stub
        ''' only records the reference and leaves every X and Y as it was.
        ''' </summary>
        Public Sub Project(ByVal reference As ISpatialReference) Implements IGeometry.Project
            SpatialReference = reference
        End Sub

        ''' <summary>Every vertex, for the search's envelope test</summary>
        Friend MustOverride Function Vertices() As IEnumerable(Of IPoint)

    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint

        Public Sub New(ByVal x As Double, ByVal y As Double)
            MyBase.New(esriGeometryType.esriGeometryPoint)
            Me.X = x
            Me.Y = y
        End Sub

        Public Property X() As Double Implements IPoint.X
        Public Property Y() As Double Implements IPoint.Y

        Friend Overrides Function Vertices() As IEnumerable(Of IPoint)
            Return ({Me})
        End Function

    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope

        Private dXMin, dYMin, dXMax, dYMax As Double

        Public Sub New()
            MyBase.New(esriGeometryType.esriGeometryEnvelope)
        End Sub

        Public Sub PutCoords(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) Implements IEnvelope.PutCoords
            dXMin = xMin
            dYMin = yMin
            dXMax = xMax
            dYMax = yMax
        End Sub

        Public ReadOnly Property XMin() As Double Implements IEnvelope.XMin
            Get
                Return (dXMin)
            End Get
        End Property

        Public ReadOnly Property YMin() As Double Implements IEnvelope.YMin
            Get
                Return (dYMin)
            End Get
        End Property

        Public ReadOnly Property XMax() As Double Implements IEnvelope.XMax
            Get
                Return (dXMax)
            End Get
        End Property

        Public ReadOnly Property YMax() As Double Implements IEnvelope.YMax
            Get
                Return (dYMax)
            End Get
        End Property

        Public ReadOnly Property LowerLeft() As IPoint Implements IEnvelope.LowerLeft
            Get
                Return (New Point(dXMin, dYMin))
            End Get
        End Property

        Public ReadOnly Property Width() As Double Implements IEnvelope.Width
            Get
                Return (dXMax - dXMin)
            End Get
        End Property

        Public ReadOnly Property Height() As Double Implements IEnvelope.Height
            Get
                Return (dYMax - dYMin)
            End Get
        End Property

        Friend Overrides Function Vertices() As IEnumerable(Of IPoint)
            Return ({LowerLeft, New Point(dXMax, dYMax)})
        End Function

    End Class

    ''' <summary>
    ''' A part of a polyline, made from x, y pairs
    ''' </summary>
    Public Class Path
        Inherits GeometryBase
        Implements IPointCollection

        Protected ReadOnly ptList As New List(Of IPoint)

        Public Sub New(ByVal ParamArray xy() As Double)
            Me.New(esriGeometryType.esriGeometryPath, xy)
        End Sub

        Protected Sub New(ByVal type As esriGeometryType, ByVal xy() As Double)
            MyBase.New(type)
            For i As Integer = 0 To xy.Length - 2 Step 2
                ptList.Add(New Point(xy(i), xy(i + 1)))
            Next
        End Sub

        Public ReadOnly Property PointCount() As Integer Implements IPointCollection.PointCount
            Get
                Return (ptList.Count)
            End Get
        End Property

        Public ReadOnly Property Point(ByVal index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return (ptList(index))
            End Get
        End Property

        Friend Overrides Function Vertices() As IEnumerable(Of IPoint)
            Return (ptList)
        End Function

    End Class

    ''' <summary>
    ''' A closed part of a polygon, made from x, y pairs whose last pair repeats the first
    ''' </summary>
    Public Class Ring
        Inherits Path
        Implements IRing

        Public Sub New(ByVal ParamArray xy() As Double)
            MyBase.New(esriGeometryType.esriGeometryRing, xy)
        End Sub

        ''' <summary>Clockwise rings, whose signed area is negative, are exterior.</summary>
        Public ReadOnly Property IsExterior() As Boolean Implements IRing.IsExterior
            Get
                Dim dArea As Double = 0
                For i As Integer = 0 To ptList.Count - 2
                    dArea += ptList(i).X * ptList(i + 1).Y - ptList(i + 1).X * ptList(i).Y
                Next
                Return (dArea < 0)
            End Get
        End Property

    End Class

    Public MustInherit Class MultipartGeometry
        Inherits GeometryBase
        Implements IGeometryCollection

        Protected ReadOnly parts() As GeometryBase

        Protected Sub New(ByVal type As esriGeometryType, ByVal parts() As GeometryBase)
            MyBase.New(type)
            Me.parts = parts
        End Sub

        Public ReadOnly Property GeometryCount() As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return (parts.Length)
            End Get
        End Property

        Public ReadOnly Property Geometry(ByVal index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return (parts(index))
            End Get
        End Property

        Friend Overrides Function Vertices() As IEnumerable(Of IPoint)
            Return (parts.SelectMany(Function(part) part.Vertices()))
        End Function

    End Class

    Public Class Polyline
        Inherits MultipartGeometry

        Public Sub New(ByVal ParamArray paths() As Path)
            MyBase.New(esriGeometryType.esriGeometryPolyline, paths)
        End Sub

    End Class

    Public Class Polygon
        Inherits MultipartGeometry
        Implements IPolygon4

        Public Sub New(ByVal ParamArray rings() As Ring)
            MyBase.New(esriGeometryType.esriGeometryPolygon, rings)
        End Sub

        Public ReadOnly Property ExteriorRingBag() As IGeometryBag Implements IPolygon4.ExteriorRingBag
            Get
                Return (New GeometryBag(parts.Cast(Of Ring).Where(Function(r) r.IsExterior)))
            End Get
        End Property

        ''' <summary>The interior rings that follow the given exterior ring up to the next exterior one</summary>
        Public ReadOnly Property InteriorRingCount(ByVal exteriorRing As IRing) As Integer Implements IPolygon4.InteriorRingCount
            Get
                Dim iCount As Integer = 0
                For i As Integer = Array.IndexOf(parts, exteriorRing) + 1 To parts.Length - 1
                    If CType(parts(i), Ring).IsExterior Then Exit For
                    iCount += 1
                Next
                Return (iCount)
            End Get
        End Property

        ''' <summary>The rings are kept as they were given: the stand-in does not repair them.</summary>
        Public Sub SimplifyEx(ByVal allowNonPlanarSplit As Boolean, ByVal keepHoles As Boolean, ByVal cleanRings As Boolean) Implements IPolygon4.SimplifyEx
        End Sub

    End Class

    Public Class GeometryBag
        Implements IGeometryBag, IEnumGeometry

        Private ReadOnly geomList As List(Of IGeometry)
        Private iNext As Integer

        Public Sub New(ByVal geometries As IEnumerable(Of IGeometry))
            geomList = geometries.ToList()
        End Sub

        Public Sub Reset() Implements IEnumGeometry.Reset
            iNext = 0
        End Sub

        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            If iNext >= geomList.Count Then Return (Nothing)
            iNext += 1
            Return (geomList(iNext - 1))
        End Function

    End Class

End Namespace
