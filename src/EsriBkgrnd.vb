' Copies features from chosen map layers into a VD drawing, one VD layer per source layer, for one
' rectangular window at a time. createBackgroundVdf turns the window into an intersects filter and
' walks LayerList against the map's layers, including the children of group layers. For each match
' it calls DumpToVD, which creates and activates a VD layer and runs the filter's cursor. Each
' feature goes to CreateVD, which turns polygons with holes, polylines, text labels and points
' into VD entities, and AddXProperties then copies attributes onto them. The VD field is set by
' createBackgroundVdf and read by the other methods, so they depend on that call having run first.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports VDProLib5
Imports Brimeto.BELLENO.BellenoGisMapControls.ItpsMapControl


Partial Public Class EsriBkgrnd
    Implements IMapBkgrnd

    ''' <summary>
    ''' Raised with progress text at the start and end of each export, and about every two seconds
    ''' while a layer's rows are read.
    ''' </summary>
    Public Event statusUpdate(ByVal status As String) Implements Brimeto.BELLENO.BellenoGisMapControls.IMapBkgrnd.statusUpdate

#Region "Private Members"

    Private sVdfFile As String
    Private sGrpFile As String
    ''' <summary>
    ''' Drawing that receives the entities. createBackgroundVdf replaces it on every call, and
    ''' DumpToVD and CreateVD read it from here rather than taking it as a parameter.
    ''' </summary>
    Private VD As AxVDProLib5.AxVDPro
    ''' <summary>
    ''' Supplies the layers to search and the spatial reference that both the filter and every
    ''' feature geometry are put into.
    ''' </summary>
    Private ESRIMap As AxMapControl

    ''' <summary>
    ''' When True, CreateVD skips every tile containment test and draws each feature the filter
    ''' returns.
    ''' </summary>
    Private gbEntireDataset As Boolean
    ''' <summary>
    ''' Read by AddXProperties to decide whether fields beyond the fixed attribute list are copied
    ''' too.
    ''' </summary>
    Private gbExportAllFields As Boolean
    Private dGridSize As Double
    Private iMaxEntities As Integer


    Private gbTestPolylineMiddlePoint As Boolean

    ''' <summary>
    ''' Layer names to export, compared against each map layer's Name. Nothing entries are ignored.
    ''' </summary>
    Private sLayerList() As String


    Private sApplicationPath As String

#End Region

#Region "Public Properties"

    Public Property TestPolylineMiddlePoint() As Boolean Implements IMapBkgrnd.TestPolylineMiddlePoint
        Get
            Return (gbTestPolylineMiddlePoint)
        End Get
        Set(ByVal value As Boolean)
            gbTestPolylineMiddlePoint = value
        End Set
    End Property

    ''' <summary>
    ''' Appended to every status and trace message of an export, so setting it before a call labels
    ''' that export's progress.
    ''' </summary>
    Private gsStatusMessage As String

    Public Property StatusMessage() As String
        Get
            Return (gsStatusMessage)
        End Get
        Set(ByVal value As String)
            gsStatusMessage = value
        End Set
    End Property

    ''' <summary>
    ''' This is not used any more - the Application folder is now obtained from GIS
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ApplicationPath() As String Implements IMapBkgrnd.ApplicationPath
        Get
            Return (sApplicationPath)
        End Get
        Set(ByVal value As String)
            sApplicationPath = value
        End Set
    End Property


    ''' <summary>
    ''' Hands back and keeps the same array reference, so editing the array after setting it changes
    ''' what the next export looks for.
    ''' </summary>
    Public Property LayerList() As String() Implements IMapBkgrnd.LayerList
        Get
            Return (sLayerList)
        End Get
        Set(ByVal value As String())
            sLayerList = value
        End Set
    End Property


    Public Property gridSize() As Double Implements IMapBkgrnd.gridSize
        Get
            Return (dGridSize)
        End Get
        Set(ByVal value As Double)
            dGridSize = value
        End Set
    End Property

    Public Property ExportAllFields() As Boolean Implements IMapBkgrnd.ExportAllFields
        Get
            Return (gbExportAllFields)
        End Get
        Set(ByVal value As Boolean)
            gbExportAllFields = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Save a copy of the Map control reference
    ''' </summary>
    ''' <param name="mapControl"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal mapControl As AxMapControl)
        ' Every layer lookup and reprojection goes through this control, so it has to stay alive
        ' for as long as exports run.
        ESRIMap = mapControl
    End Sub

    ''' <summary>
    ''' Do the export
    ''' </summary>
    ''' <param name="VD"></param>
    ''' <param name="window">Envelope to export from the current Map display in GIS can specify a Tile size or any other necessary export size</param>
    ''' <remarks></remarks>
    Private Function createBackgroundVdf(ByVal VD As AxVDProLib5.AxVDPro, ByVal window As Extents) As Integer Implements IMapBkgrnd.createBackgroundVdf

        ' Running total across all matched layers. It stays 0 when no listed name matches a map
        ' layer.
        Dim iEntitiesCreated As Integer
        Try
            ' Stored on the instance because DumpToVD and CreateVD add entities through the field.
            Me.VD = VD
            '
            Dim fenv As Envelope = New Envelope
            ' Extents are given as min and max corners, which is the order PutCoords takes: xmin,
            ' ymin, xmax, ymax.
            fenv.PutCoords(window.xMin, window.yMin, window.xMax, window.yMax)

            Dim frtab As ITable
            Dim fFilter As SpatialFilter = New SpatialFilter
            ' The window is tagged with the map's spatial reference so the search compares it in
            ' map coordinates, the same coordinates CreateVD projects each shape into.
            fFilter.Geometry = fenv
            fFilter.Geometry.SpatialReference = ESRIMap.SpatialReference
            ' Intersects also returns features that only cross the window edge. CreateVD then
            ' checks a single representative point, so a feature spanning two tiles is usually
            ' drawn only in the tile that holds that point.
            fFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects


            'Dump out given geometry and its x properties to the drawing


            RaiseEvent statusUpdate("Export Count " & gsStatusMessage)
            Trace.WriteLine("Exporting " & gsStatusMessage)

            Dim bArcGISDumpOK As Boolean

            ' Nothing entries in the list are skipped, and an unset list exports nothing.
            For Each sLayer As String In If(sLayerList, New String() {})
                If Not sLayer Is Nothing Then
                    Trace.WriteLine("Layer " & sLayer)
                    ' Each listed name is checked against every map layer. Two map layers with the
                    ' same name are both exported, and a name listed twice is exported twice.
                    For iLayer As Integer = 0 To _
                           ESRIMap.LayerCount - 1
                        Dim lyr As ILayer = _
                          ESRIMap.Layer(iLayer)
                        frtab = Nothing


                        If lyr.Name = sLayer Then
                            ' Reset for each match. A feature layer is tried first, and only if
                            ' that cast fails is the layer tried as a group.
                            bArcGISDumpOK = False
                            Trace.WriteLine("Found Layer " & sLayer & " in ESRI")

                            If Not bArcGISDumpOK Then
                                Dim fl As FeatureLayer = TryCast(lyr, FeatureLayer)
                                If Not (fl Is Nothing) Then
                                    Trace.WriteLine("Layer cast OK")
                                    ' The feature layer object also exposes ITable, and DumpToVD
                                    ' runs the spatial filter against that table.
                                    frtab = TryCast(lyr, ITable)
                                    If Not (frtab Is Nothing) Then
                                        Trace.WriteLine("Tab cast OK")
                                        iEntitiesCreated += Me.DumpToVD(frtab, fFilter, fenv, sLayer)
                                    End If
                                    ' Set even when the ITable cast fails, so a feature layer is
                                    ' never retried as a group layer.
                                    bArcGISDumpOK = True
                                End If
                            End If

                            If Not bArcGISDumpOK Then
                                ' For a group layer, each child feature layer is exported
                                ' separately into a VD layer named after the child, not after the
                                ' group.
                                Dim grpLyr As GroupLayer = TryCast(lyr, GroupLayer)
                                If Not (grpLyr Is Nothing) Then
                                    Dim cl As ICompositeLayer = grpLyr
                                    For i As Integer = 0 To cl.Count - 1
                                        ' A child that is not a feature layer, such as a nested group, is skipped.
                                        Dim SubLyr As FeatureLayer = TryCast(cl(i), FeatureLayer)

                                        frtab = TryCast(SubLyr, ITable)
                                        If Not (frtab Is Nothing) Then
                                            ' Child results go into the same running total as
                                            ' top-level layers.
                                            iEntitiesCreated += Me.DumpToVD(frtab, fFilter, fenv, SubLyr.Name)
                                        End If
                                    Next
                                End If
                                ' Set whether or not the layer was a group, so a matched layer of
                                ' any other kind is passed over without output.
                                bArcGISDumpOK = True
                            End If
                        End If

                    Next
                End If
            Next

            ' The completion message carries the local time, so repeated tile exports can be told
            ' apart in the status display.
            RaiseEvent statusUpdate("Exporting " & gsStatusMessage & " (Complete @ " & Now.ToShortTimeString & ")")
            Trace.WriteLine("Exporting " & gsStatusMessage & " (Complete)")

        Catch ex As System.Exception
            ' A failed export goes on to the caller rather than returning a partial count.
            Throw
        Finally

        End Try
        ' The total counts the features visited in every matched layer, not the VD entities
        ' created; see DumpToVD.
        Return (iEntitiesCreated)
    End Function

    ''' <summary>
    ''' Click Export Map button from Tiles Dialog
    ''' </summary>
    ''' <param name="tab">ArcMap FeatureLayer being exported</param>
    ''' <param name="spfil">ESRI spatial filter to use</param>
    ''' <param name="Tile">Spatial Envelope describing the VD Tile</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DumpToVD(ByVal tab As Table, ByVal spfil As SpatialFilter, ByVal Tile As IEnvelope, ByVal sLayerName As String) As Integer

        ' These trace lines record the tile corners and the number of filtered rows before any
        ' entity is made.
        Trace.WriteLine("DumpToVD")
        Trace.WriteLine("Tile Min " & Tile.XMin.ToString & "," & Tile.YMin.ToString)
        Trace.WriteLine("Tile Max " & Tile.XMax.ToString & "," & Tile.YMax.ToString)
        ' RowCount runs the filter once just for this trace, and Search below runs it again.
        Trace.WriteLine("Filtered Entity Count=" & (tab.RowCount(spfil)).ToString)

        ' With recycling set to True, the cursor reuses one row object for every NextRow. Each row
        ' is therefore used by CreateVD straight away and is not kept once the next row is
        ' fetched.
        Dim reader As ICursor = _
            tab.Search(spfil, True)

        ' A new VD layer named after the source layer is made the active layer, so the entities
        ' CreateVD adds for these rows are placed on it.
        VD.ActiveDocument.Layers.Add(sLayerName)

        VD.ActiveDocument.ActiveLayer = sLayerName


        ' Maps each attribute name to its field index in this table. FindField gives -1 for a
        ' missing field, and AddXProperties skips those entries.
        Dim XProperties As New Dictionary(Of String, Integer)
        XProperties.Clear()

        'Hard-wired XProperties For NGWEB
        XProperties.Add("TOID", tab.FindField("TOID"))
        XProperties.Add("THEME", tab.FindField("THEME"))
        XProperties.Add("FEATCODE", tab.FindField("FEATCODE"))
        XProperties.Add("MAKE", tab.FindField("MAKE"))
        XProperties.Add("DESCGROUP", tab.FindField("DESCGROUP"))
        XProperties.Add("DESCTERM", tab.FindField("DESCTERM"))


        Dim row As _
            IRow

        Dim iEntCount As Integer = 0
        Dim feat As IFeature

        row = reader.NextRow
        ' The first progress event comes two seconds after the first row, and later ones no sooner
        ' than two seconds apart.
        Dim tShowStatus As DateTime = Now.AddSeconds(2)
        Dim sStatus As String = "Exporting VD Features" & gsStatusMessage

        While Not (row Is Nothing)


            ' Rows that are not features are traced and skipped, and they are not counted.
            feat = TryCast(row, IFeature)
            If Not (feat Is Nothing) Then
                '
                ' Translate the row from arcgis to VDF
                '
                CreateVD(feat.Shape, row, XProperties, Tile)

                ' Counted even when CreateVD draws nothing because the feature's test point lies
                ' outside the tile.
                iEntCount += 1

                If tShowStatus.Ticks < Now.Ticks Then
                    tShowStatus = Now.AddSeconds(2)
                    RaiseEvent statusUpdate(sStatus & " (" & iEntCount.ToString & ") @ " & Now.ToShortTimeString)
                    Trace.WriteLine(sStatus & " (" & iEntCount.ToString & ")")
                End If

            Else
                Trace.WriteLine("ftr cast failed")
            End If
            row = reader.NextRow

        End While
        Trace.WriteLine("No of entities created=" & iEntCount.ToString)
        ' Release the cursor so its database locks and COM resources do not pile up across tiles.
        If Marshal.IsComObject(reader) Then Marshal.ReleaseComObject(reader)

        Return (iEntCount)
    End Function

    ''' <summary>
    ''' Conert the ESRI geometry into a VDF entity and add to the VD map
    ''' </summary>
    ''' <param name="geom">ESRI geometry</param>
    ''' <param name="row">Current feature row from the data source</param>
    ''' <param name="xproplist">A dictionary of base attributes to export based on underlying source file. Other attributes are added in automatically</param>
    ''' <param name="tile">The envelope used for  the current tile - maps to the plot or a subset of the plot</param>
    ''' <remarks></remarks>

    Private Sub CreateVD(ByVal geom As IGeometry, ByVal row As IRow, ByVal xproplist As Dictionary(Of String, Integer), ByVal tile As IEnvelope)

        ' Each element is a two-item Object array {x, y}, which is the vertex form that
        ' AddPolyLine and AddText take here.
        Dim PolylinePointArray() As Object = Nothing


        Dim i As Integer

        ' Project changes the geometry in place into the map's reference, so its coordinates can
        ' be compared with the tile envelope.
        geom.Project(ESRIMap.SpatialReference)

        Trace.WriteLine("Convert EntType:" & CType(geom.GeometryType(), Integer))
        ' Polylines, polygons and rings share one branch. Only polygons reach the ring handling,
        ' and everything else goes to the part-by-part path below.
        Select Case geom.GeometryType
            Case esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryRing
                Dim line As vdPolyline

                Trace.WriteLine("PolyAnal")
                ' True only once the hole handling has drawn the polygon. Otherwise the generic
                ' path further down handles the shape.
                Dim bCompleted As Boolean = False

                If geom.GeometryType = esriGeometryType.esriGeometryPolygon Then

                    Dim pPolygon As IPolygon4 = TryCast(geom, IPolygon4)
                    Dim pExteriorRingBag As IGeometryBag


                    ' Only the first exterior ring's hole count picks the path. A multi-part
                    ' polygon whose first ring has no holes goes to the generic path, even if a
                    ' later ring has holes.
                    pExteriorRingBag = pPolygon.ExteriorRingBag
                    Dim bCreatePolygon As Boolean = True

                    'Loop through rings
                    Dim pExteriorRings As IEnumGeometry = TryCast(pExteriorRingBag, IEnumGeometry)
                    pExteriorRings.Reset()
                    Dim pRing As IRing = CType(pExteriorRings.Next, IRing)
                    Trace.WriteLine("DonutCount:" & pPolygon.InteriorRingCount(pRing))

                    If pPolygon.InteriorRingCount(pRing) = 1 And False Then
                        Dim sToid As String = ""
                        If row.Fields.FindField("Toid") >= 0 Then sToid = CType(row.Value(row.Fields.FindField("Toid")), String)

                        If sToid = "5000005101962282" Then
                            sToid = sToid
                            bCreatePolygon = True
                        End If

                        Dim pGeomColl As IGeometryCollection = CType(pPolygon, IGeometryCollection)
                        Dim iComponents As Integer = 0
                        Dim iPoints As Integer = 0
                        Do Until iComponents >= pGeomColl.GeometryCount
                            Dim pNewGeom As IGeometry = pGeomColl.Geometry(iComponents)
                            Dim pNewColl As IPointCollection = TryCast(pNewGeom, IPointCollection)
                            Trace.WriteLine("Original:" & pNewColl.PointCount)
                            iPoints += pNewColl.PointCount
                            iComponents += 1
                        Loop

                        If iPoints > 32000 Then
                            iPoints = iPoints
                        End If
                        pPolygon.SimplifyEx(False, True, True)
                        Trace.WriteLine("DonutCountNow:" & pPolygon.InteriorRingCount(pRing))


                        Dim pGeomColl2 As IGeometryCollection = CType(pPolygon, IGeometryCollection)
                        Dim iComponents2 As Integer = 0
                        Dim ptFirst As IPoint = Nothing
                        Dim ptFirstOrig As IPoint = Nothing
                        Dim iPointOffset As Integer = 0
                        Dim iPointIndex As Integer = 0

                        Do Until iComponents2 >= pGeomColl2.GeometryCount
                            Dim pNewGeom As IGeometry = pGeomColl2.Geometry(iComponents2)
                            Dim pNewColl As IPointCollection = TryCast(pNewGeom, IPointCollection)
                            Dim pt As IPoint

                            Trace.WriteLine("New:" & pNewColl.PointCount)

                            iPointIndex = iPointOffset
                            If iComponents2 = 0 Then
                                iPointOffset = pNewColl.PointCount
                                ReDim PolylinePointArray(pNewColl.PointCount - 1)

                            Else
                                'Insert a break  so IE calls to Parcels can be handled separately
                                iPointOffset = iPointOffset + pNewColl.PointCount + 1
                                ReDim Preserve PolylinePointArray(iPointOffset - 1)
                            End If


                            For i = 0 To pNewColl.PointCount - 1
                                pt = pNewColl.Point(i)
                                PolylinePointArray(iPointIndex + i) = New Object() {pt.X, pt.Y}
                                If i = 0 Then ptFirstOrig = pt
                                If iComponents2 = 0 Then ptFirst = pt
                            Next
                            If iComponents2 > 0 Then
                                'Join back to first point of outer ring
                                PolylinePointArray(iPointOffset - 1) = New Object() {ptFirst.X, ptFirst.Y}
                            End If

                            iComponents2 += 1
                        Loop
                        If gbEntireDataset Or testPointInsideRectangle(ptFirst, tile.LowerLeft.X, tile.LowerLeft.Y, tile.Height, tile.Width) Then

                            If bCreatePolygon Then

                                line = VD.ActiveDocument.Entities.AddPolyLine(PolylinePointArray)
                                line.Flag = VDProLib5.VdConstPlineFlag.VD_PLF_CLOSED
                                Me.AddXProperties(line, row, xproplist)
                                line.XProperties.AddXProperty("MPOLY", _
                                   VDProLib5.VdConstXPropType.VD_XPT_STRING, _
                                     "True")
                            End If


                        End If
                        bCompleted = True


                    ElseIf pPolygon.InteriorRingCount(pRing) > 0 Then ' Donut count is >0

                        Dim sToid As String
                        Dim iCount As Integer

                        ' Raised once for each feature whose first exterior ring has at least one
                        ' hole.
                        RaiseEvent statusUpdate("HOLE ENCOUNTERED")

                        sToid = ""
                        If row.Fields.FindField("Toid") >= 0 Then sToid = CType(row.Value(row.Fields.FindField("Toid")), String)
                        If sToid = "" And row.Fields.FindField("HA_ID") >= 0 Then sToid = CType(row.Value(row.Fields.FindField("HA_ID")), String)

                        If sToid = "5000005101962282" Then
                            sToid = sToid
                        End If
                        If sToid = "1000001771530731" Then
                            sToid = sToid
                        End If
                        If sToid = "9" Then
                            sToid = sToid
                        End If

                        ' The MPOLY and ISHOLE numbering below relies on each exterior ring coming
                        ' before its own holes in this collection.
                        Dim pRingColl As IGeometryCollection = TryCast(pPolygon, IGeometryCollection)
                        Dim iComponents As Integer = 0
                        Dim pt As IPoint
                        Dim ptFirst As IPoint = Nothing
                        Dim iPoints As Integer = 0
                        Dim iPointIndex As Integer = 0
                        Dim iHoleCount As Integer = pRingColl.GeometryCount - 1


                        If iHoleCount <> pPolygon.InteriorRingCount(pRing) Then
                            sToid = sToid
                        End If

                        ' Every ring, exterior or hole, becomes its own closed VD polyline instead
                        ' of one combined outline.
                        Do Until iComponents >= pRingColl.GeometryCount


                            Dim pNewGeom As IGeometry = pRingColl.Geometry(iComponents)
                            Dim pNewColl As IPointCollection = TryCast(pNewGeom, IPointCollection)

                            Trace.WriteLine("New:" & pNewColl.PointCount)

                            ReDim PolylinePointArray(pNewColl.PointCount - 1)
                            For i = 0 To pNewColl.PointCount - 1
                                pt = pNewColl.Point(i)
                                PolylinePointArray(i) = New Object() {pt.X, pt.Y}
                                ' Only the first ring sets ptFirst, which ends up as that ring's
                                ' last vertex, the same as its start for a closed ring. Every ring
                                ' is tested with this point, so the whole polygon is drawn or
                                ' skipped as a unit.
                                If iComponents = 0 Then
                                    ptFirst = pt
                                End If
                            Next

                            ' The tile test counts points on the edge as inside, so a ring
                            ' starting exactly on an edge shared by two tiles is drawn in both.
                            If gbEntireDataset Or testPointInsideRectangle(ptFirst, tile.LowerLeft.X, tile.LowerLeft.Y, tile.Height, tile.Width) Then

                                If bCreatePolygon Then
                                    line = VD.ActiveDocument.Entities.AddPolyLine(PolylinePointArray)
                                    line.Flag = VDProLib5.VdConstPlineFlag.VD_PLF_CLOSED
                                    Me.AddXProperties(line, row, xproplist)
                                    If CType(pNewGeom, IRing).IsExterior Then
                                        ' iCount starts at this exterior ring's hole count, and
                                        ' the holes that follow count it down.
                                        iCount = pPolygon.InteriorRingCount(CType(pNewGeom, IRing))
                                        line.XProperties.AddXProperty("MPOLY", _
                                           VDProLib5.VdConstXPropType.VD_XPT_STRING, _
                                           (iCount.ToString))
                                    Else
                                        ' Holes are numbered down to zero after their exterior
                                        ' ring. With three holes, rings 1, 2 and 3 get ISHOLE 2, 1
                                        ' and 0, while the first ring gets MPOLY 3. A later exterior
                                        ' ring gets MPOLY with its own holes and starts again.
                                        iCount -= 1
                                        line.XProperties.AddXProperty("ISHOLE", _
                                           VDProLib5.VdConstXPropType.VD_XPT_STRING, _
                                           (iCount.ToString))
                                    End If


                                End If

                            End If
                            iComponents += 1
                        Loop
                        bCompleted = True

                    End If
                End If


                ' Reached by polylines, rings, and polygons whose first exterior ring has no
                ' holes. Each part of the shape is handled on its own.
                If Not bCompleted Then
                    Dim bLinesAsPolys As Boolean = True


                    ' not a polygon or Polygon ring was not created in above Shapeclean routine

                    Dim pPoints As IPointCollection
                    Dim pt As IPoint

                    ' When the shape offers no part collection, nothing is drawn for it.
                    Dim pGeometryCollection As IGeometryCollection = TryCast(geom, IGeometryCollection)
                    If Not (pGeometryCollection Is Nothing) Then

                        Dim iPart As Integer = 0


                        Dim sToid As String = ""
                        If row.Fields.FindField("Toid") >= 0 Then sToid = CType(row.Value(row.Fields.FindField("Toid")), String)


                        If sToid = "1000000041355" Then 'residential
                            sToid = sToid
                            bLinesAsPolys = True
                        End If

                        Do Until iPart >= pGeometryCollection.GeometryCount
                            Dim pGeometry As IGeometry = pGeometryCollection.Geometry(iPart)
                            pPoints = TryCast(pGeometry, IPointCollection)
                            ' Parts of up to 32000 vertices are copied one to one into a freshly
                            ' sized array.
                            If pPoints.PointCount <= 32000 Then
                                ReDim PolylinePointArray(pPoints.PointCount - 1)
                                Dim j As Integer
                                For j = 0 To pPoints.PointCount - 1
                                    pt = pPoints.Point(j)
                                    PolylinePointArray(j) = New Object() {pt.X, pt.Y}
                                Next
                            Else
                                'VD will only take 32K at a time - so strip the shapes into 31K points
                                ReDim PolylinePointArray(0)
                                Dim isegment As Integer = 1
                                ' isegment becomes the smallest step that brings the part within
                                ' 32000 kept vertices. For 70000 points, 64000 is too few and
                                ' 96000 is enough, so the step is 3.
                                While pPoints.PointCount > (isegment * 32000)
                                    isegment += 1
                                End While
                                ReDim PolylinePointArray(0)
                                ' Every isegment-th vertex is written into the last slot, and the
                                ' array then grows by one. With 70000 points and a step of 3, that
                                ' gives j = 0, 3, ..., 69999, which is 23334 vertices and leaves
                                ' 23335 slots.
                                For j As Integer = 0 To pPoints.PointCount - 1 Step isegment
                                    pt = pPoints.Point(j)
                                    PolylinePointArray(PolylinePointArray.Length - 1) = New Object() {pt.X, pt.Y}
                                    ReDim Preserve PolylinePointArray(PolylinePointArray.Length)
                                Next
                                'Ensure last point is correct
                                pt = pPoints.Point(pPoints.PointCount - 1)
                                ' The extra slot left by the loop is filled with the true last
                                ' vertex, so the shortened line still ends where the source did.
                                PolylinePointArray(PolylinePointArray.Length - 1) = New Object() {pt.X, pt.Y}

                            End If

                            ' TEXT_ is preferred, then TEXT. When either field exists, the part
                            ' becomes a text label instead of a line, and no tile test is applied
                            ' to it.
                            Dim lAttribIndex As Integer = row.Fields.FindField("TEXT_")
                            If lAttribIndex < 0 Then lAttribIndex = row.Fields.FindField("TEXT")

                            If Not (lAttribIndex < 0) Then
                                'Label creation - add a text entity at the midpoint or start of the curve

                                If pPoints.PointCount > 1 Then
                                    ' With two or more vertices, the label sits halfway between
                                    ' the first two. Otherwise it stays at the single vertex
                                    ' already in the array.
                                    PolylinePointArray(0) = New Object() {(pPoints.Point(0).X + pPoints.Point(1).X) / 2, (pPoints.Point(0).Y + pPoints.Point(1).Y) / 2}
                                End If
                                ' The text is created with rotation 0 and centred horizontally.
                                ' Height and angle are then taken from the row when those fields
                                ' exist.
                                Dim text As vdText = VD.ActiveDocument.Entities.AddText(CType(row.Value(lAttribIndex), String), PolylinePointArray(0), 0.0)
                                text.HorJustify = VDProLib5.VdConstHorJust.VD_JUST_MIDDLE

                                If Not (text Is Nothing) Then
                                    'Set height
                                    If Not (row.Fields.FindField("TEXTHEIGHT") < 0) Then _
                                       text.Height = CType(row.Value(row.Fields.FindField("TEXTHEIGHT")), Double)
                                    ' Height is copied as given, while the angle field is read in
                                    ' degrees.
                                    If Not (row.Fields.FindField("TEXTANGLE") < 0) Then
                                        ' Degrees become radians, so 90 gives pi/2, about 1.5708.
                                        text.Rotation = (row.Value(row.Fields.FindField("TEXTANGLE")) * Math.PI) / 180
                                    End If
                                End If
                            Else

                                ' The middle vertex of the original part is tested, using integer
                                ' division: 5 points test index 2, and 4 points also test index 2.
                                If gbEntireDataset Or testPointInsideRectangle(pPoints.Point(pPoints.PointCount \ 2), tile.LowerLeft.X, tile.LowerLeft.Y, tile.Height, tile.Width) Then
                                    If bLinesAsPolys Then
                                        ' This polyline is not flagged closed, so polygon rings
                                        ' that come through this path are drawn as open lines
                                        ' along their stored vertices.
                                        line = VD.ActiveDocument.Entities.AddPolyLine(PolylinePointArray)

                                        Me.AddXProperties(line, row, xproplist)
                                    End If


                                End If
                            End If
                            iPart += 1
                        Loop
                    End If
                End If

            Case esriGeometryType.esriGeometryPoint
                'Add a point entity
                Dim _gPoint As IPoint = TryCast(geom, IPoint)
                Dim _eNewPoint As vdPoint

                If Not (_gPoint Is Nothing) Then
                    ' Points are added without any tile test, so every point the filter returns is
                    ' drawn.
                    _eNewPoint = VD.ActiveDocument.Entities.AddPoint(New Object() {_gPoint.X, _gPoint.Y})
                    Me.AddXProperties(_eNewPoint, row, xproplist)
                End If
            Case Else
                ' Any other geometry type, such as a multipoint, opens a message box for each such
                ' feature, and the export waits until it is dismissed.
                MessageBox.Show(geom.GeometryType.ToString & "Not handled yet")

        End Select


    End Sub

    ''' <summary>
    ''' Test whether the given rectangle and the contents is within the given area - used to test whether part of a polyline crosses the tile edge
    ''' </summary>
    ''' <param name="pt">ESRI point</param>
    ''' <param name="dX">X coordinate in same reference system as pt</param>
    ''' <param name="dY">Y Coordinate in same reference system as pt</param>
    ''' <param name="dHeight">Height of search rectangle in same reference system as pt</param>
    ''' <param name="dWidth">Width of search rectangle in same referece system as pt</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function testPointInsideRectangle(ByVal pt As IPoint, _
     ByVal dX As Double, ByVal dY As Double, _
      ByVal dHeight As Double, ByVal dWidth As Double) As Boolean

        ' All four bounds include the edge. For a tile with its lower left at (100,200), width 50
        ' and height 30, the point (150,230) is inside and (150.1,230) is not. Note that height
        ' comes before width in the parameters.
        If (pt.X < dX) Then Return (False)
        If (pt.Y < dY) Then Return (False)
        If (pt.X > dX + dWidth) Then Return (False)
        If (pt.Y > dY + dHeight) Then Return (False)

        ' The caller's point must not be Nothing, since its X and Y are read right away.
        Return (True)

    End Function

    ''' <summary>
    ''' Copy the required attributes from the ESRI feature into the newly created VDF entity
    ''' </summary>
    ''' <param name="fig"></param>
    ''' <param name="row"></param>
    ''' <param name="XPropList"></param>
    ''' <remarks></remarks>
    Private Sub AddXProperties(ByVal fig As vdFigure, ByVal row As IRow, ByVal XPropList As Dictionary(Of String, Integer))

        ' fix up for missing Xprops. 

        For Each sX As String In XPropList.Keys
            ' Fixed attributes whose field is missing from the table were stored as -1 and are
            ' skipped. The values that exist are written as strings.
            If XPropList.Item(sX) > -1 Then
                fig.XProperties.AddXProperty(sX, _
              VDProLib5.VdConstXPropType.VD_XPT_STRING, _
              row.Value(XPropList.Item(sX)).ToString)
            End If
        Next

        If gbExportAllFields Then
            For i As Integer = 0 To row.Fields.FieldCount - 1
                ' ContainsKey uses the dictionary's default case-sensitive comparison, so a field
                ' named Toid is not matched to TOID and is written a second time under its own
                ' name.
                If Not XPropList.ContainsKey(row.Fields.Field(i).Name) Then
                    fig.XProperties.AddXProperty(row.Fields.Field(i).Name, _
                     VDProLib5.VdConstXPropType.VD_XPT_STRING, _
                     row.Value(i).ToString)
                End If
            Next
        End If

    End Sub

End Class
