' Each test fills the map stand-in, exports the window (0,0)-(100,100) through IMapBkgrnd and
' reads what the VectorDraw stand-in holds.
Public Class EsriBkgrndTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts with an empty
    ''' drawing and an empty status list. Several Export calls within one test share them.
    ''' </summary>
    Private ReadOnly vd As New AxVDProLib5.AxVDPro
    Private ReadOnly statuses As New List(Of String)

    ''' <summary>
    ''' A fresh map control holds only the given layers. The status text "tile 7" is set so that the
    ''' status assertions can find it.
    ''' </summary>
    Private Function Export(ByVal layerList() As String, ByVal exportAllFields As Boolean, ByVal ParamArray layers() As ILayer) As Integer
        Dim map As New AxMapControl
        For Each lyr As ILayer In layers
            map.AddLayer(lyr)
        Next
        Dim bkgrnd As New EsriBkgrnd(map) With {.LayerList = layerList, .ExportAllFields = exportAllFields, .StatusMessage = "tile 7"}
        AddHandler bkgrnd.statusUpdate, Sub(status) statuses.Add(status)
        Dim window As New ItpsMapControl.Extents With {.xMin = 0, .yMin = 0, .xMax = 100, .yMax = 100}
        Return (CType(bkgrnd, IMapBkgrnd).createBackgroundVdf(vd, window))
    End Function

    ''' <summary>
    ''' The function name doubles as the return variable. The values array passes straight through
    ''' as AddFeature's ParamArray, one value per field in field order.
    ''' </summary>
    Private Function Layer(ByVal name As String, ByVal shape As IGeometry, ByVal fieldNames() As String, ByVal ParamArray values() As Object) As FeatureLayer
        Layer = New FeatureLayer(name, fieldNames)
        Layer.AddFeature(shape, values)
    End Function

    Private ReadOnly Property Drawn() As List(Of vdFigure)
        Get
            Return (vd.ActiveDocument.Entities)
        End Get
    End Property

    ''' <summary>
    ''' The clockwise form runs up, right, then down, which gives a negative shoelace sum that the
    ''' stub's IsExterior reads as exterior. For Square(0, 0, 8, True) the terms are 0, -64, -64 and
    ''' 0, which sum to -128.
    ''' </summary>
    Private Shared Function Square(ByVal x As Double, ByVal y As Double, ByVal size As Double, ByVal clockwise As Boolean) As Ring
        If clockwise Then Return (New Ring(x, y, x, y + size, x + size, y + size, x + size, y, x, y))
        Return (New Ring(x, y, x + size, y, x + size, y + size, x, y + size, x, y))
    End Function

    <Fact>
    Public Sub LineInsideWindowBecomesPolylineWithFixedAttributes()
        ' The last vertex, at x 200, lies outside the window. The test still expects all five
        ' points, including the middle one (40, 50). It expects only six named fields as
        ' XProperties, with OTHER left out while ExportAllFields is False, and the numeric
        ' FEATCODE as the string "10000".
        Dim roads As FeatureLayer = Layer("Roads", New Polyline(New Path(10, 10, 20, 30, 40, 50, 60, 50, 200, 50)),
                                          {"TOID", "THEME", "FEATCODE", "MAKE", "DESCGROUP", "DESCTERM", "OTHER"},
                                          "1001", "Roads", 10000, "Manmade", "Road", "A Road", "x")
        ' Its envelope, (300, 300)-(400, 400), misses the window, so the stub's search never
        ' returns it and the expected count stays 1.
        roads.AddFeature(New Polyline(New Path(300, 300, 400, 400)), "1002", "Roads", 1, "", "", "", "")

        Assert.Equal(1, Export({"Roads"}, False, roads))

        Dim line As vdPolyline = Assert.IsType(Of vdPolyline)(Assert.Single(Drawn))
        Assert.Equal("Roads", line.Layer)
        Assert.Equal({40.0, 50.0}, line.Points(2))
        Assert.Equal(5, line.Points.Count)
        Assert.NotEqual(VdConstPlineFlag.VD_PLF_CLOSED, line.Flag)
        Assert.Equal({"TOID", "THEME", "FEATCODE", "MAKE", "DESCGROUP", "DESCTERM"}, line.XProperties.Keys)
        Assert.Equal("10000", line.XProperties("FEATCODE"))
    End Sub

    <Fact>
    Public Sub MiddleVertexOnWindowEdgeIsDrawnAndOnePastItIsDroppedButCounted()
        ' Both lines run from x 90 to 110, so both envelopes meet the window and both are counted.
        ' Only the first has its middle vertex within xMax 100, exactly on it, and only that line
        ' is expected in the drawing.
        Dim roads As FeatureLayer = Layer("Roads", New Polyline(New Path(90, 10, 100, 10, 110, 10)), {"TOID"}, "edge")
        roads.AddFeature(New Polyline(New Path(90, 20, 100.5, 20, 110, 20)), "past")

        Assert.Equal(2, Export({"Roads"}, False, roads))

        Assert.Equal("edge", Assert.Single(Drawn).XProperties("TOID"))
    End Sub

    <Fact>
    Public Sub PolygonWithHolesBecomesClosedRingsNumbered()
        ' There are two exterior rings, each followed by its holes. The first is the 80-wide
        ' square with two 10-wide holes, then comes the 8-wide square at the origin with one
        ' 2-wide hole. The stub's InteriorRingCount gives 2 and 1, the MPOLY values expected on
        ' Drawn(0) and Drawn(3).
        Dim building As New Polygon(Square(10, 10, 80, True), Square(20, 20, 10, False), Square(50, 50, 10, False),
                                    Square(0, 0, 8, True), Square(2, 2, 2, False))

        Assert.Equal(1, Export({"Buildings"}, False, Layer("Buildings", building, {"TOID"}, "2001")))

        Assert.Contains("HOLE ENCOUNTERED", statuses)
        Assert.Equal(5, Drawn.Count)
        Assert.All(Drawn, Sub(fig) Assert.Equal(VdConstPlineFlag.VD_PLF_CLOSED, CType(fig, vdPolyline).Flag))
        Assert.All(Drawn, Sub(fig) Assert.Equal("2001", fig.XProperties("TOID")))
        Assert.Equal("2", Drawn(0).XProperties("MPOLY"))
        ' The expected ISHOLE values are "1" for the first hole of the first ring, "0" for its
        ' second hole (the one at (50, 50), expected third in the drawing) and "0" for the hole of
        ' the second exterior ring.
        Assert.Equal({"1", "0"}, {Drawn(1).XProperties("ISHOLE"), Drawn(2).XProperties("ISHOLE")})
        Assert.Equal({50.0, 50.0}, Drawn(2).Points(0))
        Assert.Equal({"1", "0"}, {Drawn(3).XProperties("MPOLY"), Drawn(4).XProperties("ISHOLE")})
        Assert.False(Drawn(3).XProperties.ContainsKey("ISHOLE"))
    End Sub

    <Fact>
    Public Sub PolygonWhoseFirstRingHasNoHoleGoesOutAsOpenPolylines()
        ' The first ring is followed directly by another exterior ring, so InteriorRingCount gives
        ' 0 for it even though the third ring is a hole. The test then expects three open
        ' polylines, no MPOLY and no hole status.
        Dim parts As New Polygon(Square(10, 10, 20, True), Square(50, 50, 40, True), Square(60, 60, 10, False))

        Assert.Equal(1, Export({"Parcels"}, False, Layer("Parcels", parts, {"TOID"}, "3001")))

        Assert.DoesNotContain("HOLE ENCOUNTERED", statuses)
        Assert.Equal(3, Drawn.Count)
        Assert.All(Drawn, Sub(fig) Assert.NotEqual(VdConstPlineFlag.VD_PLF_CLOSED, CType(fig, vdPolyline).Flag))
        Assert.All(Drawn, Sub(fig) Assert.False(fig.XProperties.ContainsKey("MPOLY")))
    End Sub

    <Fact>
    Public Sub PointBecomesDrawingPoint()
        Export({"Trees"}, False, Layer("Trees", New Point(30, 70), {"TOID"}, "4001"))

        Dim pt As vdPoint = Assert.IsType(Of vdPoint)(Assert.Single(Drawn))
        Assert.Equal({30.0, 70.0}, pt.Points(0))
        Assert.Equal("4001", pt.XProperties("TOID"))
    End Sub

    <Fact>
    Public Sub TextFieldYieldsOnlyALabelAtFirstSegmentMidpoint()
        ' The label is expected only at the midpoint of the first segment: ((0 + 10) / 2, (0 + 4)
        ' / 2) = (5, 2). The 90 in TEXTANGLE is expected back as π / 2, degrees turned into
        ' radians, compared to six decimals.
        Export({"Labels"}, False, Layer("Labels", New Polyline(New Path(0, 0, 10, 4, 50, 50)),
                                        {"TEXT", "TEXTHEIGHT", "TEXTANGLE"}, "High Street", 2.5, 90))

        Dim text As vdText = Assert.IsType(Of vdText)(Assert.Single(Drawn))
        Assert.Equal("High Street", text.TextString)
        Assert.Equal({5.0, 2.0}, text.Points(0))
        Assert.Equal(VdConstHorJust.VD_JUST_MIDDLE, text.HorJustify)
        Assert.Equal(2.5, text.Height)
        Assert.Equal(Math.PI / 2, text.Rotation, 6)
    End Sub

    <Fact>
    Public Sub GroupLayerExportsEachChildOntoItsOwnLayer()
        Dim base As New GroupLayer("Base")
        base.Add(Layer("Roads", New Point(10, 10), {"TOID"}, "1"))
        ' An empty nested group is expected to add no figure. Each feature layer gives one figure
        ' on a drawing layer named after that child, not after Base.
        base.Add(New GroupLayer("Nested"))
        base.Add(Layer("Rivers", New Point(20, 20), {"TOID"}, "2"))

        Assert.Equal(2, Export({"Base"}, False, base))

        Assert.Equal({"Roads", "Rivers"}, Drawn.Select(Function(fig) fig.Layer))
    End Sub

    <Fact>
    Public Sub ExportAllFieldsWritesEveryOtherFieldAndCaseVariantsAgain()
        ' The expected keys follow from the stub's case-insensitive FindField and the default
        ' case-sensitive dictionary behind vdXProperties. TOID is found through "Toid", and
        ' writing "Toid" under its own spelling makes a second key. Writing THEME again hits the
        ' same key, so THEME appears once.
        Export({"Trees"}, True, Layer("Trees", New Point(30, 70), {"Toid", "THEME", "HEIGHT"}, "5001", "Trees", 12))

        Dim props As vdXProperties = Assert.Single(Drawn).XProperties
        Assert.Equal({"TOID", "THEME", "Toid", "HEIGHT"}, props.Keys)
        Assert.Equal("12", props("HEIGHT"))
        Assert.Equal("5001", props("Toid"))
    End Sub

    <Fact>
    Public Sub StatusIsRaisedAtStartAndEndOnlyForAShortExport()
        Dim trees As FeatureLayer = Layer("Trees", New Point(30, 70), {"TOID"}, "1")
        ' With only two features, the test expects exactly two statuses: the count at the start
        ' and the completion at the end, both carrying "tile 7".
        trees.AddFeature(New Point(40, 70), "2")

        Export({"Trees"}, False, trees)

        Assert.Equal(2, statuses.Count)
        Assert.StartsWith("Export Count tile 7", statuses(0))
        Assert.StartsWith("Exporting tile 7 (Complete @ ", statuses(1))
    End Sub

    <Fact>
    Public Sub LongPartIsThinnedWithItsLastPointKept()
        ' This builds 40000 points 0.0025 apart along y 50, with x from 0 to 99.9975, all inside
        ' the window. The expected result keeps every second point (indexes 0, 2, ..., 39998,
        ' which is 20000 points) plus the odd-indexed last point, 20001 in all. Points(1) is index
        ' 2, at x 0.005.
        Dim xy(79999) As Double
        For i As Integer = 0 To 39999
            xy(2 * i) = i * 0.0025
            xy(2 * i + 1) = 50
        Next

        Export({"Coast"}, False, Layer("Coast", New Polyline(New Path(xy)), {"TOID"}, "6001"))

        Dim line As vdFigure = Assert.Single(Drawn)
        Assert.Equal(20001, line.Points.Count)
        Assert.Equal({0.005, 50.0}, line.Points(1))
        Assert.Equal({39999 * 0.0025, 50.0}, line.Points(20000))
    End Sub

    <Fact>
    Public Sub HarmlessMistakesExportWhatTheyCan()
        ' A missing layer list is expected to export nothing and to throw nothing.
        Assert.Equal(0, Export(Nothing, False, Layer("Trees", New Point(30, 70), {"TOID"}, "1")))
        Assert.Empty(Drawn)

        ' Null and unknown names in the list are expected to be passed over. The layer has no TOID
        ' field, so with ExportAllFields off its figure is expected to carry no XProperties.
        Assert.Equal(1, Export({Nothing, "Missing", "Trees"}, False, Layer("Trees", New Point(30, 70), {"HEIGHT"}, 12)))

        Assert.Empty(Assert.Single(Drawn).XProperties)

        ' A TEXTHEIGHT of "tall" cannot be read as a Double. Visual Basic's conversion of such a
        ' string throws InvalidCastException, which the test expects to reach the caller.
        Assert.Throws(Of InvalidCastException)(Function() Export({"Labels"}, False, Layer("Labels", New Polyline(New Path(0, 0, 10, 4)),
                                                                                      {"TEXT", "TEXTHEIGHT"}, "Mill Lane", "tall")))
    End Sub

End Class
