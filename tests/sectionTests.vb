''' <summary>
''' Jobs 2 to 8: sections and terrain models through classProject, and the rules they rest on.
''' </summary>
Public Class sectionTests
    ''' <summary>
    ''' Files ending in "terrain.xml" go to openDTM and all others to openSection, and the open must
    ''' succeed.
    ''' </summary>
    Private Shared Function opened(ByVal file As String) As classProject
        Dim pr As New classProject
        Assert.True(If(file.EndsWith("terrain.xml"), pr.openDTM(example(file)), pr.openSection(example(file))))
        Return pr
    End Function

    <Fact>
    Public Sub openSectionTriangulatesInsideTheOutline()
        ' A triangle is active exactly when its centroid lies inside the outline read as closed,
        ' and at least one triangle falls outside. Each trigonizer point also becomes one topo
        ' point.
        Dim pr As classProject = opened("section.xml")
        Dim dtm As classDTM = pr.dtm
        Assert.True(dtm.triangleDictionary.Count > 100)
        Assert.Equal(pr.trigonizer.pointArray.Count, pr.entities.topoPoints.Count)
        Dim outline As sPolylineType = pr.trigonizer.outerBound
        Dim inactive As Integer = 0
        For Each t As classDTM.dtmTriangle In dtm.triangleDictionary.Values
            Assert.Equal(t.isActive, outline.containsVertex(t.getCentroid(dtm.terrainIsoPoints), True))
            If Not t.isActive Then inactive += 1
        Next
        Assert.True(inactive > 0)

        ' The same points, breaklines and outline triangulated without flips cross more breaklines.
        Dim raw As New classDTM
        ' This model repeats the steps of openSection without the flipping loop, so comparing the
        ' counts shows that the loop left fewer edges crossing breaklines.
        raw.importTerrainFromPoints(pr.trigonizer.pointArray, False)
        For Each poly As sPolylineType In pr.trigonizer.breaklineEntitiesSource
            raw.addBreaklineSource(poly)
        Next
        raw.boundary = outline
        raw.Triangulate()
        Assert.True(dtm.getAffectedEdges().Count < raw.getAffectedEdges().Count)
    End Sub

    <Fact>
    Public Sub openDtmAndSaveDtmRoundTrip()
        ' The counts 36 and 50 and the height of P22 come from the example terrain file; the same
        ' values must survive a save and a reopen.
        Dim pr As classProject = opened("terrain.xml")
        Assert.Equal(36, pr.entities.topoPoints.Count)
        Assert.Equal(50, pr.dtm.triangleDictionary.Count)
        Dim p22 As sTopoPointType = pr.entities.topoPoints.Find(Function(p) p.name = "P22")
        Assert.Equal(103.07, p22.position.z)
        Dim file As String = scratch("dtm.xml")
        Assert.True(pr.saveDTM(file))
        Dim again As New classProject
        Assert.True(again.openDTM(file))
        Assert.Equal(50, again.dtm.triangleDictionary.Count)
        Assert.Equal(103.07, again.entities.topoPoints.Find(Function(p) p.name = "P22").position.z)
    End Sub

    <Fact>
    Public Sub contoursCrossEachTriangleAtEveryMultipleOfTheInterval()
        ' For each triangle the expected count is floor(max/0.5) − floor(min/0.5). For heights
        ' 100.2, 100.9 and 101.3 that is 202 − 200 = 2 segments, at 100.5 and 101. Every segment
        ' is level and sits on a multiple of 0.5.
        Dim pr As classProject = opened("terrain.xml")
        pr.calculateContours()
        Dim dtm As classDTM = pr.dtm
        For Each t As classDTM.dtmTriangle In dtm.triangleDictionary.Values
            Dim z As Double() = {dtm.terrainIsoPoints(t.v0).z, dtm.terrainIsoPoints(t.v1).z, dtm.terrainIsoPoints(t.v2).z}
            Dim levels As Integer = CInt(Math.Floor(z.Max / 0.5) - Math.Floor(z.Min / 0.5))
            Dim segs = dtm.isoSeg.Where(Function(seg) seg.parentTri = t.id).ToList
            Assert.Equal(levels, segs.Count)
            For Each seg As classDTM.sIsoSegment In segs
                Assert.Equal(0.0, Math.IEEERemainder(dtm.isoVertex(seg.v0).z, 0.5), 6)
                Assert.Equal(dtm.isoVertex(seg.v0).z, dtm.isoVertex(seg.v1).z)
            Next
        Next
        Assert.True(dtm.isoSeg.Count > 20)
        ' A flat section has no contour.
        Dim flat As classProject = opened("section.xml")
        ' The example section is flat, so no triangle spans a 0.5 level.
        flat.calculateContours()
        Assert.Empty(flat.dtm.isoSeg)
    End Sub

    <Fact>
    Public Sub savedSectionOpensToTheSameTriangulation()
        ' The section kept unchanged at opening is what gets saved, so reopening it must give the
        ' same point and triangle counts.
        Dim pr As classProject = opened("section.xml")
        Dim file As String = scratch("section.xml")
        Assert.True(pr.saveSection(file))
        Dim again As New classProject
        Assert.True(again.openSection(file))
        Assert.Equal(pr.entities.topoPoints.Count, again.entities.topoPoints.Count)
        Assert.Equal(pr.dtm.triangleDictionary.Count, again.dtm.triangleDictionary.Count)
    End Sub

    <Fact>
    Public Sub dxfHasOneFacePerTriangleThenThePointsAndEndsInEof()
        ' The DXF must start with the ENTITIES header and hold one 3DFACE for each triangle index
        ' from 0 to maxTriangles. Each topo point contributes two TEXT lines, and the file ends
        ' with ENDSEC and EOF.
        Dim pr As classProject = opened("section.xml")
        Dim file As String = scratch("section.dxf")
        pr.exportDXF(file)
        Dim lines As String() = IO.File.ReadAllLines(file)
        Assert.Equal({"  0", "SECTION", "  2", "ENTITIES"}, lines.Take(4))
        Assert.Equal(pr.dtm.delaunyTriangulator.maxTriangles + 1, lines.Count(Function(l) l = "3DFACE"))
        Assert.Equal(2 * pr.entities.topoPoints.Count, lines.Count(Function(l) l = "TEXT"))
        Assert.Equal({"  0", "ENDSEC", "  0", "EOF"}, lines.Skip(lines.Length - 4))

        ' An opened model has no triangulation: only its points are written.
        pr = opened("terrain.xml")
        ' The opened terrain has no triangulation, so only its 36 points are written, giving 72
        ' TEXT lines.
        pr.exportDXF(file)
        lines = IO.File.ReadAllLines(file)
        Assert.DoesNotContain("3DFACE", lines)
        Assert.Equal(72, lines.Count(Function(l) l = "TEXT"))

        ' Numbers keep the point as decimal separator where the culture writes a comma.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' it-IT writes decimals with a comma, so a comma anywhere in the file would mean a
        ' culture-dependent number format.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Try
            pr = opened("section.xml")
            pr.exportDXF(file)
            Assert.Contains("-5.125", IO.File.ReadAllLines(file))
            Assert.DoesNotContain(IO.File.ReadAllLines(file), Function(l) l.Contains(","))
            Assert.DoesNotContain(",", New slineType(0.5, 1.5, 2.5, 3.5, "0", "ByLayer").toDXF())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub pictureHasTheAskedSizeAndShowsTheDrawing()
        ' The exported image must have exactly the asked size and more than 200 inked pixels.
        Using frm As New mainForm(example("section.xml"))
            Dim file As String = scratch("view.png")
            Dim ui As classdrawingUI = frm.drawingUI
            frm.project.exportViewportAsBitmap(file, frm.project.getCurrentViewport(ui), 320, 200)
            Using bmp As New Bitmap(file)
                Assert.Equal(New Size(320, 200), bmp.Size)
                Assert.True(inkPixels(bmp, Color.White) > 200)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub aFileOfTheWrongKindLeavesTheDrawingAsItWas()
        ' A terrain file given to openSection, a section file given to openDTM, and a missing file
        ' must each return False and leave both the DTM object and the points unchanged.
        Dim pr As classProject = opened("section.xml")
        Dim dtm As classDTM = pr.dtm
        Dim points As Integer = pr.entities.topoPoints.Count
        Assert.False(pr.openSection(example("terrain.xml")))
        Assert.False(pr.openDTM(example("section.xml")))
        Assert.False(pr.openDTM(example("missing.xml")))
        Assert.Same(dtm, pr.dtm)
        Assert.Equal(points, pr.entities.topoPoints.Count)
    End Sub
End Class

''' <summary>
''' The geometry and model rules that the section and terrain jobs rest on.
''' </summary>
Public Class sectionRuleTests
    ''' <summary>
    ''' Reads the arguments as x,y pairs and numbers the vertices from 0. A trailing odd value is
    ''' dropped by the integer division.
    ''' </summary>
    Private Shared Function terrain(ParamArray xy As Double()) As Dictionary(Of Integer, classDTM.sIsoVertex)
        Dim pts As New Dictionary(Of Integer, classDTM.sIsoVertex)
        For i As Integer = 0 To xy.Length \ 2 - 1
            pts.Add(i, New classDTM.sIsoVertex With {.x = xy(2 * i), .y = xy(2 * i + 1), .id = i})
        Next
        Return pts
    End Function

    <Fact>
    Public Sub delaunayBoxTakesInTheFirstPointAndNoEnclosingSlot()
        ' Five points triangulate into 5 triangles; maxTriangles is the last index, so the count
        ' is maxTriangles + 1.
        Dim d As New classDelaunay
        d.importTerrainFromPoints(terrain(1, 1000, 0, 0, 2, 0, 1, 1, 0.5, 0.5))
        d.Triangulate()
        Assert.Equal(5, d.maxTriangles + 1)

        ' Far from the origin the empty enclosing slots would pull the box to (0, 0): the box
        ' 100..102 by 100..1100 puts the first corner at (101 - 2000, 600 - 1000).
        d = New classDelaunay
        ' Index 5 is the first slot after the five imported points, where the box corner is
        ' stored.
        d.importTerrainFromPoints(terrain(101, 1100, 100, 100, 102, 100, 101, 101, 100.5, 100.5))
        d.Triangulate()
        Assert.Equal({-1899.0, -400.0}, {d.terrainPoints(5).x, d.terrainPoints(5).y})
    End Sub

    <Fact>
    Public Sub appendedPointsAndPairBreaklinesEnterTheModel()
        ' The second import passes True and appends, so the keys continue at 2 and 3. In the final
        ' check, only (4,4), index 2, lies in the box from (3,3) to (5,5).
        Dim dtm As New classDTM
        dtm.importTerrainFromPoints(New List(Of sTopoPointType) From {New sTopoPointType(New sVertexType(0, 0)), New sTopoPointType(New sVertexType(4, 0))}, False)
        dtm.importTerrainFromPoints(New List(Of sTopoPointType) From {New sTopoPointType(New sVertexType(4, 4)), New sTopoPointType(New sVertexType(0, 4))}, True)
        Assert.Equal({0, 1, 2, 3}, dtm.terrainIsoPoints.Keys)
        ' A point pair is a breakline even when no breakline polyline exists.
        dtm.breaklinePairsSource.Add(New classDTM.dtmEdge(0, 2))
        dtm.Triangulate()
        Assert.True(dtm.breakLines.ContainsKey(New classDTM.edgeKey(0, 2)))

        ' A box whose lower corner holds no point still finds the points inside it.
        Assert.Equal({2}, dtm.sorted.findPointsInRange(New sVertexType(3, 3), New sVertexType(5, 5), False))
    End Sub

    <Fact>
    Public Sub containsVertexCountsCrossingsOnBothSides()
        Dim square As New sPolylineType()
        square.addVertex(0, 0) : square.addVertex(10, 0) : square.addVertex(10, 10) : square.addVertex(0, 10)
        ' Open: outside unless treated as closed, and then the missing side is not crossed.
        Assert.False(square.containsVertex(New sVertexType(5, 5), False))
        square.closed = True
        Assert.True(square.containsVertex(New sVertexType(5, 5), False))
        Assert.False(square.containsVertex(New sVertexType(15, 5), False))
        ' (5,15) lies above the square, so it is outside even with the flag set.
        Assert.False(square.containsVertex(New sVertexType(5, 15), True))
    End Sub

    <Fact>
    Public Sub generateEnvelopeKeepsTheHighestPointOfEachX()
        ' The high line falls along y = 4 − x from (2,2), so it meets the flat low line at x=3.
        ' The envelope follows the high line up to that point and the low line after it.
        Dim low As New sPolylineType()
        low.addVertex(0, 1) : low.addVertex(4, 1)
        Dim high As New sPolylineType()
        high.addVertex(0, 3) : high.addVertex(2, 2) : high.addVertex(4, 0)
        Dim env As List(Of sVertexType) = New deepSectionGenerator().generateEnvelope(New List(Of sPolylineType) From {low, high})
        ' The lines cross at (3, 1), which joins the envelope.
        Assert.Equal({"0,3", "2,2", "3,1", "4,1"}, env.Select(Function(v) v.x & "," & v.y))
        ' A polyline drawn right to left gives the same envelope.
        low.vertex.Reverse()
        ' Reversing low must not change the envelope.
        env = New deepSectionGenerator().generateEnvelope(New List(Of sPolylineType) From {low, high})
        Assert.Equal({"0,3", "2,2", "3,1", "4,1"}, env.Select(Function(v) v.x & "," & v.y))
    End Sub

    <Fact>
    Public Sub checkDuplicatePointsKeepsTheFirstOfEachGroup()
        ' (1, 1.0000001) counts as a duplicate of (1,1). Only the first of each group is kept, and
        ' the order of the remaining points is preserved.
        Dim trig As New classTrigonizer
        Dim first As New sTopoPointType(New sVertexType(1, 1))
        Dim other As New sTopoPointType(New sVertexType(2, 1))
        trig.pointArray.AddRange({first, New sTopoPointType(New sVertexType(1, 1.0000001)), other, New sTopoPointType(New sVertexType(1, 1))})
        trig.checkDuplicatePoints()
        Assert.Equal({first, other}, trig.pointArray)

        ' Two coincident points of the first list remove their match from the second list once.
        Dim grid As New List(Of sTopoPointType) From {New sTopoPointType(New sVertexType(0, 0)), New sTopoPointType(New sVertexType(1, 1)), other}
        ' Both (1,1) entries of the first list match the single (1,1) in grid, which is removed
        ' once; the non-matching points stay.
        trig.checkDuplicatePointsTwoArrays(New List(Of sTopoPointType) From {first, New sTopoPointType(New sVertexType(1, 1))}, grid)
        Assert.Equal({"0,0", "2,1"}, grid.Select(Function(p) p.position.x & "," & p.position.y))
    End Sub

    <Fact>
    Public Sub flipAffectedEdgesFlipsOnlyConvexQuadrilaterals()
        Dim dtm As New classDTM
        ' A convex quad split along 0-2 flips to 1-3.
        dtm.terrainIsoPoints = terrain(0, 0, 4, 0, 4, 4, 0, 4)
        ' The triangles share edge 0-2. Flipping it returns 0, and the dictionary then holds 1-3
        ' in its place.
        dtm.triangleDictionary.Add(0, New classDTM.dtmTriangle(0, 1, 2, 0))
        dtm.triangleDictionary.Add(1, New classDTM.dtmTriangle(0, 2, 3, 1))
        dtm.populateEdgeDictionary()
        Assert.Equal(0, dtm.flipAffectedEdges(New List(Of classDTM.edgeKey) From {New classDTM.edgeKey(0, 2)}))
        Assert.True(dtm.edgeDictionary.ContainsKey(New classDTM.edgeKey(1, 3)))
        Assert.False(dtm.edgeDictionary.ContainsKey(New classDTM.edgeKey(0, 2)))

        ' A dart (point 3 inside triangle 0-1-2's side) does not flip.
        dtm.terrainIsoPoints = terrain(0, 0, 4, 0, 4, 4, 3, 1)
        dtm.triangleDictionary.Clear()
        dtm.triangleDictionary.Add(0, New classDTM.dtmTriangle(0, 1, 3, 0))
        dtm.triangleDictionary.Add(1, New classDTM.dtmTriangle(1, 2, 3, 1))
        dtm.populateEdgeDictionary()
        Assert.Equal(1, dtm.flipAffectedEdges(New List(Of classDTM.edgeKey) From {New classDTM.edgeKey(1, 3)}))
        Assert.True(dtm.edgeDictionary.ContainsKey(New classDTM.edgeKey(1, 3)))
    End Sub

    <Fact>
    Public Sub isoHeightsRoundToTheInterval()
        Dim dtm As New classDTM
        ' getAboveIsoHt gives the next multiple strictly above: 12.0 becomes 12.5. getBelowIsoHt
        ' keeps a value that is already a multiple: 13.0 stays 13.0.
        Assert.Equal(12.5, dtm.getAboveIsoHt(12.3, 0.5), 9)
        Assert.Equal(12.5, dtm.getAboveIsoHt(12.0, 0.5), 9)
        Assert.Equal(13.5, dtm.getBelowIsoHt(13.8, 0.5), 9)
        Assert.Equal(13.0, dtm.getBelowIsoHt(13.0, 0.5), 9)
        ' Below zero the levels are the same multiples.
        Assert.Equal(-12.0, dtm.getAboveIsoHt(-12.3, 0.5), 9)
        ' Negative heights use the same multiples: −13.8 rounds down to −14.0.
        Assert.Equal(-14.0, dtm.getBelowIsoHt(-13.8, 0.5), 9)
    End Sub

    <Fact>
    Public Sub aLevelUpperEdgeOnAContourLevelIsItsOwnSegment()
        Dim dtm As New classDTM With {.fl_DTMcalculated = True}
        dtm.terrainIsoPoints = terrain(0, 0, 10, 0, 0, 10)
        dtm.terrainIsoPoints(0).z = 100.2
        dtm.terrainIsoPoints(1).z = 101
        dtm.terrainIsoPoints(2).z = 101
        ' Points 1 and 2 both sit at 101, a multiple of 0.5, so the 101 contour is the edge from
        ' (0,10) to (10,0) itself, with its ends in that order.
        dtm.triangleDictionary.Add(0, New classDTM.dtmTriangle(0, 1, 2, 0))
        dtm.calculateIso()
        Dim seg As classDTM.sIsoSegment = dtm.isoSeg.Single(Function(s) dtm.isoVertex(s.v0).z = 101)
        Dim ends = {dtm.isoVertex(seg.v0), dtm.isoVertex(seg.v1)}.Select(Function(v) v.x & "," & v.y & "," & v.z)
        Assert.Equal({"0,10,101", "10,0,101"}, ends)
    End Sub

    <Fact>
    Public Sub dtmLiteInitializeReportsAnUnknownId()
        ' The vertex ids 7, 9 and 11 are renumbered 0, 1 and 2 in list order, which is why N11
        ' ends up with id 2. The second triangle names the unknown id 5; initialize returns True
        ' while initialized stays False.
        Dim lite As New sDtmLite
        For Each id As Integer In {7, 9, 11}
            lite.vertexList.Add(New sDtmVertexL With {.id = id, .name = "N" & id})
        Next
        lite.triangleList.Add(New sDtmTriangleL With {.v0 = 7, .v1 = 9, .v2 = 11})
        lite.triangleList.Add(New sDtmTriangleL With {.v0 = 11, .v1 = 9, .v2 = 5})
        Assert.True(lite.initialize())
        Assert.False(lite.initialized)
        Assert.Equal({0L, 1L, 2L}, {lite.triangleList(0).v0, lite.triangleList(0).v1, lite.triangleList(0).v2})
        Assert.Equal(2, lite.getVertexByName("N11").id)
    End Sub
End Class
