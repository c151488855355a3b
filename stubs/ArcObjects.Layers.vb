' Stand-in for ESRI ArcObjects tables, layers and the map control (ESRI.ArcGIS.Geodatabase,
' ESRI.ArcGIS.Carto, ESRI.ArcGIS.Controls), which can't be had here. A feature layer holds its
' fields and features in memory; its search yields the features whose envelope intersects the
' filter geometry's envelope. The map control is no control: it only holds its layers.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects
    End Enum

    Public Class SpatialFilter
        Public Property Geometry() As IGeometry
        Public Property SpatialRel() As esriSpatialRelEnum
    End Class

    Public Class Field
        Public Property Name() As String
    End Class

    Public Class Fields
        Private ReadOnly sNames() As String

        Public Sub New(ByVal names() As String)
            sNames = names
        End Sub

        Public ReadOnly Property FieldCount() As Integer
            Get
                Return (sNames.Length)
            End Get
        End Property

        Public ReadOnly Property Field(ByVal index As Integer) As Field
            Get
                Return (New Field With {.Name = sNames(index)})
            End Get
        End Property

        ''' <summary>The index of the named field, whatever its case, or -1</summary>
        Public Function FindField(ByVal name As String) As Integer
            Return (Array.FindIndex(sNames, Function(s) String.Equals(s, name, StringComparison.OrdinalIgnoreCase)))
        End Function
    End Class

    Public Interface IRow
        ReadOnly Property Fields() As Fields
        ReadOnly Property Value(ByVal index As Integer) As Object
    End Interface

    Public Interface IFeature
        Inherits IRow
        ReadOnly Property Shape() As IGeometry
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface ITable
        Function FindField(ByVal name As String) As Integer
        Function RowCount(ByVal filter As SpatialFilter) As Integer
        Function Search(ByVal filter As SpatialFilter, ByVal recycling As Boolean) As ICursor
    End Interface

    Friend Class Feature
        Implements IFeature

        Private ReadOnly oValues() As Object

        Public Sub New(ByVal fields As Fields, ByVal shape As IGeometry, ByVal values() As Object)
            Me.Fields = fields
            Me.Shape = shape
            oValues = values
        End Sub

        Public ReadOnly Property Fields() As Fields Implements IRow.Fields
        Public ReadOnly Property Shape() As IGeometry Implements IFeature.Shape

        Public ReadOnly Property Value(ByVal index As Integer) As Object Implements IRow.Value
            Get
                Return (oValues(index))
            End Get
        End Property
    End Class

    Public Class Table
        Implements ITable

        Private ReadOnly tFields As Fields
        Private ReadOnly featList As New List(Of IFeature)

        Public Sub New(ByVal ParamArray fieldNames() As String)
            tFields = New Fields(fieldNames)
        End Sub

        ''' <summary>Adds a feature with one value for each field, in field order</summary>
        Public Sub AddFeature(ByVal shape As IGeometry, ByVal ParamArray values() As Object)
            featList.Add(New Feature(tFields, shape, values))
        End Sub

        Public Function FindField(ByVal name As String) As Integer Implements ITable.FindField
            Return (tFields.FindField(name))
        End Function

        Public Function RowCount(ByVal filter As SpatialFilter) As Integer Implements ITable.RowCount
            Return (Found(filter).Count())
        End Function

        Public Function Search(ByVal filter As SpatialFilter, ByVal recycling As Boolean) As ICursor Implements ITable.Search
            ' The recycling argument is ignored here. Each NextRow hands back the stored feature
            ' object itself, whereas an ArcObjects recycling cursor reuses one row object for
            ' every call.
            Return (New Cursor(Found(filter).GetEnumerator()))
        End Function

        Private Function Found(ByVal filter As SpatialFilter) As IEnumerable(Of IFeature)
            Dim window() As Double = Bounds(filter.Geometry)
            ' Only envelopes are compared, and the filter's SpatialRel is never read. ArcObjects
            ' with esriSpatialRelIntersects tests the shapes themselves, so a feature whose
            ' envelope meets the window but whose shape misses it is found only by this stub.
            Return (featList.Where(Function(f)
                                       Dim b() As Double = Bounds(f.Shape)
                                       Return b(0) <= window(2) AndAlso b(2) >= window(0) AndAlso
                                              b(1) <= window(3) AndAlso b(3) >= window(1)
                                   End Function))
        End Function

        ''' <summary>xMin, yMin, xMax, yMax of a geometry's vertices</summary>
        Private Shared Function Bounds(ByVal geom As IGeometry) As Double()
            Dim pts As IEnumerable(Of IPoint) = CType(geom, GeometryBase).Vertices()
            Return (New Double() {pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y)})
        End Function

        Private Class Cursor
            Implements ICursor

            Private ReadOnly rows As IEnumerator(Of IFeature)

            Public Sub New(ByVal rows As IEnumerator(Of IFeature))
                Me.rows = rows
            End Sub

            Public Function NextRow() As IRow Implements ICursor.NextRow
                If rows.MoveNext() Then Return (rows.Current)
                Return (Nothing)
            End Function
        End Class

    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
        ReadOnly Property Name() As String
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count() As Integer
        Default ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Class FeatureLayer
        Inherits Geodatabase.Table
        Implements ILayer

        Public Sub New(ByVal name As String, ByVal ParamArray fieldNames() As String)
            MyBase.New(fieldNames)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name() As String Implements ILayer.Name
    End Class

    Public Class GroupLayer
        Implements ILayer, ICompositeLayer

        Private ReadOnly layerList As New List(Of ILayer)

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name() As String Implements ILayer.Name

        Public Sub Add(ByVal layer As ILayer)
            layerList.Add(layer)
        End Sub

        Public ReadOnly Property Count() As Integer Implements ICompositeLayer.Count
            Get
                Return (layerList.Count)
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return (layerList(index))
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.Controls

    Public Class AxMapControl

        Private ReadOnly layerList As New List(Of ILayer)

        Public Property SpatialReference() As ISpatialReference

        Public ReadOnly Property LayerCount() As Integer
            Get
                Return (layerList.Count)
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer
            Get
                Return (layerList(index))
            End Get
        End Property

        Public Sub AddLayer(ByVal layer As ILayer)
            layerList.Add(layer)
        End Sub

    End Class

End Namespace
