''' <summary>
''' Jobs 10 and 11: the layers panel and layer files; circles and arcs drawn at their size.
''' </summary>
Public Class layerTests
    ''' <summary>
    ''' Single makes the test fail when the panel is missing or a layer has more than one checkbox.
    ''' </summary>
    Private Shared Function layersPanelCheckBox(ByVal frm As mainForm, ByVal layerName As String) As CheckBox
        Dim panel As Control = frm.drawing.Controls.OfType(Of FlowLayoutPanel).Single
        Return panel.Controls.OfType(Of CheckBox).Single(Function(c) c.Text = layerName)
    End Function

    <Fact>
    Public Sub layersPanelHidesAndShowsTheTriangulatedSectionsLayers()
        ' After a paint the LAYERS row opens the panel. Unchecking the layers hides entities
        ' inside the DTM block, including its one block reference. Rechecking WALLS brings back
        ' only that layer's polylines.
        Using frm As New mainForm(example("section.xml"))
            paint(frm)
            frm.drawingUI.contextMenuMan.getMenuItem("LAYERS").PerformClick()
            Dim block As classEntitiesCollection = frm.project.dtm.dtmBlock
            Dim wall As sPolylineType = block.polylines.First(Function(p) p.layer = "WALLS")
            For Each name As String In {"WALLS", "SUPPORTS", "TRIANGLES"}
                layersPanelCheckBox(frm, name).Checked = False
            Next
            Assert.False(block.shouldDraw(wall))
            Assert.False(block.shouldDraw(block.simpleBlocks.Single))
            Assert.False(block.shouldDraw(block.polylines.First(Function(p) p.layer = "SUPPORTS")))
            layersPanelCheckBox(frm, "WALLS").Checked = True
            Assert.True(block.shouldDraw(wall))
        End Using
    End Sub

    ''' <summary>
    ''' Only exact ARGB matches count, so antialiased edge pixels blended with the background are
    ''' left out.
    ''' </summary>
    Private Shared Function pixelsOf(ByVal bmp As Bitmap, ByVal colour As Color) As Integer
        Dim n As Integer = 0
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                If bmp.GetPixel(x, y).ToArgb = colour.ToArgb Then n += 1
            Next
        Next
        Return n
    End Function

    <Fact>
    Public Sub edgesAndBreaklinesInsideTheTrianglesBlockFollowTheirLayers()
        Using frm As New mainForm(example("section.xml"))
            ' Hull edges are cyan (colour 4), breaklines and their markers magenta (colour 6).
            Dim hullEdges As Integer = pixelsOf(paint(frm), Color.Cyan)
            ' The cyan count taken before hiding EDGES is compared after showing the layer again,
            ' so the toggle must restore the same drawing.
            Assert.True(hullEdges > 0)
            Assert.True(pixelsOf(paint(frm), Color.Magenta) > 0)
            frm.drawingUI.contextMenuMan.getMenuItem("LAYERS").PerformClick()
            layersPanelCheckBox(frm, "EDGES").Checked = False
            Assert.Equal(0, pixelsOf(paint(frm), Color.Cyan))
            layersPanelCheckBox(frm, "EDGES").Checked = True
            Assert.Equal(hullEdges, pixelsOf(paint(frm), Color.Cyan))
            layersPanelCheckBox(frm, "BREAKLINES").Checked = False
            Assert.Equal(0, pixelsOf(paint(frm), Color.Magenta))
        End Using
    End Sub

    <Fact>
    Public Sub layerFileSetsStateColourAndWeightAndAnUnreadableFileChangesNothing()
        Dim pr As New classProject
        pr.entities.addLayer("WALLS")
        Dim file As String = scratch("layers.txt")
        ' Five lines: a "#" header, a comma-separated WALLS line, a blank line, "X, SHORT" with
        ' only two fields, and a tab-separated SUPPORTS line. The asserts show that both
        ' separators are read, that a weight of 0 becomes 1, that DASHED is not the default
        ' linetype, and that the short line creates no layer (two layers in all).
        IO.File.WriteAllLines(file, {"# tag, name, colour, linetype, on, weight", "W, WALLS, 1, Continuous, OFF, 60", "", "X, SHORT", "S" & vbTab & "SUPPORTS" & vbTab & "5" & vbTab & "DASHED" & vbTab & "ON" & vbTab & "0"})
        pr.initLayersFromFile(pr.entities, file)
        Dim walls As sLayerClass = pr.entities.getLayer("WALLS", False)
        Assert.False(walls.isLayerON)
        Assert.Equal(1, walls.acadColor)
        Assert.Equal(60S, walls.lineWeight)
        Dim supports As sLayerClass = pr.entities.getLayer("SUPPORTS", False)
        Assert.True(supports.isLayerON And Not supports.isLayerFrozen)
        Assert.Equal(1S, supports.lineWeight)
        Assert.False(supports.flagDefaultLinetype)

        ' A file that cannot be read leaves the same WALLS object in place and adds no layer.
        pr.initLayersFromFile(pr.entities, scratch("missing.txt"))
        Assert.Same(walls, pr.entities.getLayer("WALLS", False))
        Assert.Equal(2, pr.entities.layers.Count)
    End Sub

    <Fact>
    Public Sub circleAndArcBoxesAreTheSquareAroundTheCentre()
        ' A radius of 3 around (4,4) gives a 6 by 6 square whose X is 4 − 3 = 1 and whose Y is the
        ' negated top edge, 4 + 3 = 7. The 0–90 arc gets the same full square, not the box of its
        ' quarter.
        Dim expected As New RectangleF(1, 7, 6, 6)
        Assert.Equal(expected, New sCircleType(New sVertexType(4, 4), 3).getBoundBox)
        Assert.Equal(expected, New sArcType(New sVertexType(4, 4), 3, 0, 90).getBoundBox)
    End Sub

    <Fact>
    Public Sub aDrawnCircleShowsOnItsOutlineOnly()
        Dim ents As New classEntitiesCollection
        ' With the default display state, the centre (50,−50) lands on pixel (50,50). The four
        ' probes lie 30 pixels from it, and a probe passes when it or its left or upper neighbour
        ' reaches full red. The centre pixel must stay black, so the circle is not filled.
        ents.addCircle(New sCircleType(New sVertexType(50, -50), 30) With {.color = "1"})
        Using bmp As New Bitmap(100, 100), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Black)
            ents.drawGDI(g, New classDisplayState)
            For Each p As Point In {New Point(80, 50), New Point(20, 50), New Point(50, 20), New Point(50, 80)}
                Assert.Equal(255, {bmp.GetPixel(p.X, p.Y).R, bmp.GetPixel(p.X - 1, p.Y).R, bmp.GetPixel(p.X, p.Y - 1).R}.Max)
            Next
            Assert.Equal(Color.Black.ToArgb, bmp.GetPixel(50, 50).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub topoPointLabelsLeaveOutTheCode()
        Dim ents As New classEntitiesCollection
        ' The point has an empty name and the code "WWWW". Something is still drawn, but no pixel
        ' may be a strongly blue, neutral-grey blend.
        ents.addTopoPoint(New sTopoPointType(New sVertexType(4, -4)) With {.name = "", .pcode = "WWWW"})
        Using bmp As New Bitmap(200, 200), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.ScaleTransform(18, 18)
            ents.drawGDI(g, New classDisplayState With {.textscale = 18})
            ' The count must be above zero, which shows that the point's marker or label is drawn
            ' at all.
            Assert.True(inkPixels(bmp, Color.White) > 0)
            ' The code would be blue text, blended with the white background.
            Assert.Equal(0, Enumerable.Range(0, 200).SelectMany(Function(y) Enumerable.Range(0, 200).Select(Function(x) bmp.GetPixel(x, y))).Count(Function(c) c.B = 255 And c.R = c.G And c.R < 160))
        End Using
    End Sub
End Class
