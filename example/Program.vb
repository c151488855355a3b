' Exports four layers of a small map through EsriBkgrnd and prints the drawing it makes.
Module Program

    Sub Main()
        Dim map As New AxMapControl
        ' The second road lies at (500, 500)-(600, 600), outside the window 0 to 100 set below, so
        ' the stub's envelope search never returns it.
        Dim roads As New FeatureLayer("Roads", "TOID", "THEME")
        roads.AddFeature(New Polyline(New Path(10, 10, 50, 40, 90, 20)), "1001", "Roads")
        roads.AddFeature(New Polyline(New Path(500, 500, 600, 600)), "1002", "Roads")
        map.AddLayer(roads)

        ' The building runs clockwise, its courtyard counter-clockwise.
        Dim buildings As New FeatureLayer("Buildings", "TOID")
        ' The stub's Ring.IsExterior treats a clockwise ring, which has a negative shoelace sum,
        ' as exterior. So the first ring is the building, and the ring after it is its one
        ' interior ring.
        buildings.AddFeature(New Polygon(New Ring(20, 20, 20, 80, 80, 80, 80, 20, 20, 20),
                                         New Ring(40, 40, 60, 40, 60, 60, 40, 60, 40, 40)), "2001")
        map.AddLayer(buildings)

        Dim trees As New FeatureLayer("Trees", "TOID")
        trees.AddFeature(New Point(30, 70), "3001")
        map.AddLayer(trees)

        Dim labels As New FeatureLayer("Labels", "TEXT", "TEXTHEIGHT", "TEXTANGLE")
        labels.AddFeature(New Polyline(New Path(10, 90, 30, 90)), "High Street", 2.5, 90)
        map.AddLayer(labels)

        Dim export As New EsriBkgrnd(map)
        ' The handler is attached before createBackgroundVdf runs, so every status raised during
        ' the export is printed.
        AddHandler export.statusUpdate, Sub(status) Console.WriteLine("status: " & status)
        export.StatusMessage = "example tile"
        export.LayerList = {"Roads", "Buildings", "Trees", "Labels"}

        Dim window As ItpsMapControl.Extents
        window.xMin = 0 : window.yMin = 0 : window.xMax = 100 : window.yMax = 100
        Dim vd As New AxVDProLib5.AxVDPro
        Console.WriteLine("features: " & CType(export, IMapBkgrnd).createBackgroundVdf(vd, window))

        ' Each figure keeps the drawing layer that was active when it was added, along with its
        ' {x, y} points and its XProperties, as the VectorDraw stub records them.
        For Each fig As VDProLib5.vdFigure In vd.ActiveDocument.Entities
            Console.Write(fig.Layer & " " & fig.GetType().Name & " " &
                          String.Join(" ", fig.Points.Select(Function(p) "(" & p(0) & "," & p(1) & ")")))
            If TypeOf fig Is VDProLib5.vdPolyline Then Console.Write(" closed=" & (CType(fig, VDProLib5.vdPolyline).Flag = VDProLib5.VdConstPlineFlag.VD_PLF_CLOSED))
            If TypeOf fig Is VDProLib5.vdText Then
                Dim text As VDProLib5.vdText = CType(fig, VDProLib5.vdText)
                Console.Write(" """ & text.TextString & """ height=" & text.Height & " rotation=" & text.Rotation.ToString("0.###"))
            End If
            Console.WriteLine(" " & String.Join(" ", fig.XProperties.Select(Function(x) x.Key & "=" & x.Value)))
        Next
    End Sub

End Module
