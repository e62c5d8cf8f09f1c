''' <summary>
''' Job 12: drawing commands through classCLI.clickManager, as the drawing area's mouse-up calls it.
''' </summary>
Public Class commandTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a fresh project that
    ''' has no entities and no active command.
    ''' </summary>
    Private ReadOnly ui As New classdrawingUI(New classProject, "test")

    ''' <summary>
    ''' With this transform a click maps to world x = (px − 100) / 2 and y = (400 − py) / 2, so
    ''' pixel (300,100) becomes (100,150) and pixel (100,400) becomes the origin.
    ''' </summary>
    Public Sub New()
        ui.draw_transform.scale = 2
        ui.draw_transform.dx = 100
        ui.draw_transform.dy = 400
    End Sub

    ''' <summary>
    ''' Calls clickManager as the mouse-up does. Its result is False while points are still being
    ''' collected and True on the click that completes an entity.
    ''' </summary>
    Private Function click(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left) As Boolean
        Return ui.CLI.clickManager(Nothing, New MouseEventArgs(button, 1, x, y, 0), ui, False)
    End Function

    Private ReadOnly Property ents As classEntitiesCollection
        Get
            Return ui.parentProject.entities
        End Get
    End Property

    <Fact>
    Public Sub pointCommandAddsAPointAndStartsAgain()
        ' Pixel (300,100) maps to (100,150). The command is still active afterwards, so a further
        ' click would add another point.
        ui.initCommand(sCommand.INSERT_POINT)
        click(300, 100)
        Assert.Equal(100.0, ents.points.Single.position.x)
        Assert.Equal(150.0, ents.points.Single.position.y)
        Assert.Equal(sCommand.INSERT_POINT, ui.CLI.activeCommand)
    End Sub

    <Fact>
    Public Sub lineCommandJoinsTwoClicks()
        ui.initCommand(sCommand.INSERT_LINE)
        ' The first click only stores a vertex. The second commits the line and empties the
        ' accessory, ready for the next line.
        Assert.False(click(300, 100))
        Assert.True(click(500, 300))
        Dim line As slineType = ents.lines.Single
        Assert.Equal({100.0, 150.0, 200.0, 50.0}, {line.vertex(0).x, line.vertex(0).y, line.vertex(1).x, line.vertex(1).y})
        Assert.Empty(ui.CLI.activeAccessory.getVertexList)
    End Sub

    <Fact>
    Public Sub rightClickInsideALineCommandCancelsIt()
        ui.initCommand(sCommand.INSERT_LINE)
        click(300, 100)
        ' A right click with one vertex stored cancels the command: no line is added and inCommand
        ' turns False.
        click(300, 100, MouseButtons.Right)
        Assert.Empty(ents.lines)
        Assert.False(ui.CLI.inCommand)
        ' The command left can be started again.
        ui.CLI.repeatLastCommand()
        Assert.Equal(sCommand.INSERT_LINE, ui.CLI.activeCommand)
    End Sub

    <Fact>
    Public Sub polylineCollectsClicksUntilTheRightClick()
        ui.initCommand(sCommand.INSERT_POLYLINE)
        ' The clicks map to (0,0), (100,0) and (100,100). Nothing is added until the right click,
        ' and the right click's own position is not added as a vertex.
        click(100, 400) : click(300, 400) : click(300, 200)
        Assert.Empty(ents.polylines)
        click(0, 0, MouseButtons.Right)
        Dim poly As sPolylineType = ents.polylines.Single
        Assert.Equal({"0,0", "100,0", "100,100"}, poly.vertex.Select(Function(v) v.x & "," & v.y))
        Assert.False(ui.CLI.inCommand)
    End Sub

    <Fact>
    Public Sub circleIsCentredOnTheFirstClickThroughTheSecond()
        ui.initCommand(sCommand.INSERT_CIRCLE)
        ' The second click maps to (3,4), so the radius is the distance √(3² + 4²) = 5.
        click(100, 400) : click(106, 392)
        Dim c As sCircleType = ents.circles.Single
        Assert.Equal({0.0, 0.0, 5.0}, {c.center.x, c.center.y, c.radius})
    End Sub

    <Fact>
    Public Sub rectangleSpansTheTwoOppositeCorners()
        ui.initCommand(sCommand.INSERT_RECTANGLE)
        ' The top-right corner (100,150) is clicked first, then the bottom-left (0,0). Both orders
        ' give the same 100 by 150 closed polyline.
        click(300, 100) : click(100, 400)
        Dim rect As sPolylineType = ents.polylines.Single
        Assert.True(rect.closed)
        Assert.Equal(New RectangleF(0, 0, 100, 150), rect.getBoundBox)
    End Sub

    <Fact>
    Public Sub clicksSnapToATopoPointWithinAFewPixels()
        ' The topo point (10,10) sits at pixel (120,380). Pixel 123 is 1.5 units from it, within
        ' the 4-unit radius; pixel 140 is 10 units away. drawAuxObjects is where the pointer is
        ' tested for snapping, so the point committed takes the snapped (10,10).
        ents.addTopoPoint(New sTopoPointType(New sVertexType(10, 10)))
        ui.initCommand(sCommand.INSERT_POINT)
        ' 3 pixels away (1.5 units at scale 2) snaps; 20 pixels away does not.
        ui.pointer.setCoordsByMouse(New MouseEventArgs(MouseButtons.None, 0, 123, 380, 0), ui.draw_transform)
        Using bmp As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(bmp)
            ui.CLI.drawAuxObjects(g)
            Assert.True(ui.pointer.snapped)
            click(123, 380)
            ui.pointer.setCoordsByMouse(New MouseEventArgs(MouseButtons.None, 0, 140, 380, 0), ui.draw_transform)
            ui.CLI.drawAuxObjects(g)
            Assert.False(ui.pointer.snapped)
        End Using
        Assert.Equal({10.0, 10.0}, {ents.points.Single.position.x, ents.points.Single.position.y})
    End Sub
End Class

''' <summary>
''' The rules of the entities that the commands draw: lines, polylines, dimensions and viewports.
''' </summary>
Public Class entityRuleTests
    <Fact>
    Public Sub aLineTellsItsSideAndKeepsItsBoxAndExtensionTrue()
        ' The line lies on the x axis, so (2,0) is on it (side 0) and its box has zero height.
        ' After the move by (1,2) the box starts at (1,2). Extending it to the vertical line at
        ' x=8 moves its far end from 5 to 8, giving a width of 7.
        Dim line As New slineType(0, 0, 4, 0)
        Assert.Equal(0, line.pointOnWhichSide(New sVertexType(2, 0)))
        Assert.Equal(New RectangleF(0, 0, 4, 0), line.getBoundBox)
        line.move(1, 2, 0)
        Assert.Equal(New RectangleF(1, 2, 4, 0), line.getBoundBox)
        Assert.True(line.modifyExtendToLine(New slineType(8, -5, 8, 5)))
        Assert.Equal(New RectangleF(1, 2, 7, 0), line.getBoundBox)
    End Sub

    <Fact>
    Public Sub splittingAPolylineKeepsItsEndsAndANonCrossingLineLeavesItWhole()
        ' The cut at x=2 crosses only the first segment, giving two pieces; the second keeps the
        ' original last vertex (4,4).
        Dim open As New sPolylineType()
        open.addVertex(0, 0) : open.addVertex(4, 0) : open.addVertex(4, 4)
        Dim pieces As List(Of sPolylineType) = open.splitByLineNew(New slineType(2, -1, 2, 1))
        Assert.Equal(2, pieces.Count)
        Assert.Equal("4,4", pieces(1).vertex.Select(Function(v) v.x & "," & v.y).Last)

        Dim square As New sPolylineType() With {.closed = True}
        square.addVertex(0, 0) : square.addVertex(4, 0) : square.addVertex(4, 4) : square.addVertex(0, 4)
        ' A line at x=10 misses the square, so the result is a single-item list holding the same
        ' instance.
        Assert.Same(square, square.splitByLineNew(New slineType(10, -1, 10, 1)).Single)
    End Sub

    <Fact>
    Public Sub viewportsAndDimensionsFollowAMove()
        Dim vp As New sViewport("V")
        vp.setViewportByPoints(New sVertexType(0, 0), New sVertexType(10, 5))
        ' Moved as any entity is.
        Dim ent As sEntityGeneric = vp
        ' Moved by (2,3), the viewport spans (2,3) to (12,8). The expected Y of −8 is the negated
        ' top edge.
        ent.move(2, 3, 0)
        Assert.Equal(New RectangleF(2, -8, 10, 5), vp.getDrawRectF)

        Dim dm As New sLinearDimension(New sVertexType(0, 0), New sVertexType(4, 0), sLinearDimension.LD_orientation_ALLIGNED, 1, 0.5)
        Dim box As RectangleF = dm.getBoundBox
        Using bmp As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(bmp)
            ' The dimension's lines are rebuilt on each draw, so after a move by 10 the first
            ' line's start shifts by exactly 10, and so does the box.
            dm.draw(g, New classEntitiesCollection, 1)
            Dim x0 As Double = dm.entities.OfType(Of slineType).First.vertex(0).x
            dm.move(10, 0, 0)
            dm.draw(g, New classEntitiesCollection, 1)
            Assert.Equal(x0 + 10, dm.entities.OfType(Of slineType).First.vertex(0).x, 9)
        End Using
        Assert.Equal(box.X + 10, dm.getBoundBox.X, 5)
    End Sub

    <Fact>
    Public Sub anAngleAcrossNorthIsLabelledOnItsArcAndCountedInItsOrientation()
        ' Rays at about 354 and 6 degrees from north.
        Dim clockwise As New sAngularDimension(New sVertexType(0, 0), New sVertexType(-1, 10), New sVertexType(1, 10), sAngularDimension.AD_orientation_CLOCKWISE, 2)
        ' The same rays in the opposite orientation measure the other part of the full turn: 11.42
        ' + 348.58 = 360.
        Dim counter As New sAngularDimension(New sVertexType(0, 0), New sVertexType(-1, 10), New sVertexType(1, 10), sAngularDimension.AD_orientation_COUNTERCLOCKWISE, 2)
        Using bmp As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(bmp)
            clockwise.draw(g, New classEntitiesCollection, 1)
            counter.draw(g, New classEntitiesCollection, 1)
        End Using
        Assert.Equal("11.42°", clockwise.textEnt.text)
        Assert.True(clockwise.textEnt.insertP.y > 1)
        Assert.Equal("348.58°", counter.textEnt.text)
    End Sub
End Class
