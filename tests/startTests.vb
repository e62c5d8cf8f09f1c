''' <summary>
''' Job 1 (start) and job 9 (navigate the view).
''' </summary>
Public Class startTests
    <Fact>
    Public Sub formStartsWithItsClassesJoinedAndPaintsThroughTheProject()
        ' Loading an example file must populate the project, give the drawing UI that same
        ' project, and let a real paint run the DTM rendering, which clears the cache flag and
        ' registers the DTM block.
        Using frm As New mainForm(example("section.xml"))
            Assert.Same(frm.project, frm.drawingUI.parentProject)
            Assert.NotEmpty(frm.project.entities.topoPoints)
            Dim bmp As Bitmap = paint(frm)
            ' Only classProject.draw renders the DTM and registers its block.
            Assert.False(frm.project.dtm.cacheDirty)
            Assert.True(frm.project.blockDefinitions.ContainsKey("DTM"))
            ' More than 1000 pixels on the sampled every-second grid must differ from black, so
            ' the paint put visible content on the drawing.
            Assert.True(inkPixels(bmp, Color.Black) > 1000)
        End Using
    End Sub

    <Fact>
    Public Sub zoomToExtendAndTranslateScreenCoordFollowTheirWorkedNumbers()
        Dim ui As New classdrawingUI(New classProject, "test") With {.w_width = 800, .w_height = 600}
        ' The scale is min(800/400, 600/100) = 2, and the asserted offsets are dx 0 and dy 400.
        ui.zoomToExtend(New RectangleF(0, 0, 400, 100))
        Assert.Equal(2.0, ui.draw_transform.scale)
        Assert.Equal(0.0, ui.draw_transform.dx)
        Assert.Equal(400.0, ui.draw_transform.dy)
        ui.draw_transform.dx = 100
        ' The asserted values fit world = ((sx - dx)/scale, (dy - sy)/scale): (300 - 100)/2 = 100
        ' and (400 - 100)/2 = 150.
        Assert.Equal(New PointF(100, 150), ui.translateScreenCoord(300, 100))
        ' A zero-height extent leaves the view as it is.
        ui.zoomToExtend(New RectangleF(5, 5, 10, 0))
        Assert.Equal(2.0, ui.draw_transform.scale)
    End Sub

    <Fact>
    Public Sub wheelZoomKeepsTheWorldPointUnderTheCursor()
        Dim ui As New classdrawingUI(New classProject, "test")
        ui.draw_transform.dx = 30
        ui.draw_transform.dy = 200
        Dim before As PointF = ui.translateScreenCoord(120, 80)
        ' One wheel step of delta 120 at screen point (120, 80) must bring the scale to 1.2, with
        ' the offsets moved so the same world point stays under the cursor, to three decimals.
        ui.drawing_MouseWheel(Nothing, New MouseEventArgs(MouseButtons.None, 0, 120, 80, 120))
        Assert.Equal(1.2, ui.draw_transform.scale, 9)
        Dim after As PointF = ui.translateScreenCoord(120, 80)
        Assert.Equal(before.X, after.X, 3)
        Assert.Equal(before.Y, after.Y, 3)
    End Sub

    <Fact>
    Public Sub contextMenuTableSetsVisibilityAndEnabledAndTheCommandIsReadOnce()
        Dim man As New classContextMenuManager
        Dim read As New List(Of String)
        man.initContextMenu(Sub()
                                read.Add(man.getMenuCommand())
                                read.Add(man.getMenuCommand())
                            End Sub, {{"Hidden", "A", "OFF", ""}, {"Grey", "B", "", "DISABLED"}, {"Plain", "C", "", ""}})
        Assert.False(man.getMenuItem("A").Available)
        Assert.True(man.getMenuItem("A").Enabled)
        Assert.True(man.getMenuItem("B").Available)
        Assert.False(man.getMenuItem("B").Enabled)
        Assert.Null(man.getMenuItem("unknown"))
        man.contextMenuItem_click(man.getMenuItem("C"), EventArgs.Empty)
        ' The second read returning an empty string shows that reading the command clears it.
        Assert.Equal({"C", ""}, read)
    End Sub

    <Fact>
    Public Sub zoomExtentsRowFitsTheDrawing()
        Using frm As New mainForm()
            frm.project.entities.addLine(New slineType(10, 10, 110, 60))
            frm.drawingUI.contextMenuMan.getMenuItem("ZOOM_EXTENTS").PerformClick()
            Dim lowLeft As PointF = frm.drawingUI.translateScreenCoord(0, frm.drawingUI.w_height)
            Dim scale As Double = frm.drawingUI.draw_transform.scale
            ' The line spans 100 by 50 world units, so the fitted scale is the smaller of the two
            ' window-to-extent ratios.
            Assert.Equal(Math.Min(frm.drawingUI.w_width / 100.0, frm.drawingUI.w_height / 50.0), scale, 6)
            Assert.True(lowLeft.X <= 10.001 And lowLeft.Y <= 10.001)
            Assert.True(frm.drawingUI.w_width / scale + lowLeft.X >= 109.999)
        End Using
    End Sub
End Class
