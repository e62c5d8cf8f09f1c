''' <summary>
''' The program's drawing commands: each INSERT command gets an accessory that collects the
''' clicked points, and commit turns them into an entity of the project.
''' </summary>
Class classCLI
    Inherits baseClassCLI

    ''' <summary>
    ''' Screen pixels within which the pointer snaps to a topo point.
    ''' </summary>
    Friend Const SNAP_PIXELS As Double = 8

    ''' <summary>
    ''' Hands the project and the drawing area to the base class, which supplies the members used
    ''' below: parentProject, drState, getPointer, activeAccessory and activeCommand.
    ''' </summary>
    Public Sub New(_pr As obbeNia.classProject, _drUI As obbeNia.baseclassDrawingUI)
        MyBase.New(_pr, _drUI)
    End Sub

    ''' <summary>
    ''' Picks the accessory kind that will collect the command's points. Any command other than the
    ''' five INSERT commands returns False before anything is set, so the current accessory, flags
    ''' and pointer stay as they were.
    ''' </summary>
    Public Overrides Function initCommand(ByVal com As Long) As Boolean
        Dim accType As Integer
        Select Case com
            Case sCommand.INSERT_POINT
                accType = sAccesoryType.POINT
            Case sCommand.INSERT_LINE
                accType = sAccesoryType.LINE
            Case sCommand.INSERT_POLYLINE
                accType = sAccesoryType.POLYLINE
            Case sCommand.INSERT_CIRCLE
                accType = sAccesoryType.CIRCLE
            Case sCommand.INSERT_RECTANGLE
                accType = sAccesoryType.RECTANGLE
            Case Else
                Return False
        End Select
        activeAccessory = New accessory(accType)
        ' A polyline has no fixed number of points: it collects vertices until a right click.
        flag_AddVertexAdvances = (com <> sCommand.INSERT_POLYLINE)
        ' Only the polyline commits on a right click. In the fixed-count commands the right click
        ' goes to the base class, which the line test shows cancels the command.
        flag_RightClickCommits = (com = sCommand.INSERT_POLYLINE)
        getPointer().pointerType = sPointerType.sPointerWidget.CROSS
        ' POINT snapping lets a click land on a topo point near the pointer, as the snapping test
        ' checks.
        getPointer().snapType = sPointerType.sSnapType.POINT
        Return MyBase.initCommand(com)
    End Function

    ''' <summary>
    ''' Turns the pixel tolerance into drawing units by dividing by the view scale: at scale 2 the 8
    ''' pixels become a 4-unit search radius around the pointer. Returns Nothing when snapping is
    ''' off.
    ''' </summary>
    Friend Overrides Function getSnapPoint(type As Long) As sVertexType
        If type = sPointerType.sSnapType.OFF Then Return Nothing
        Return parentProject.entities.snap_to_point(getPointer().X, getPointer().Y, SNAP_PIXELS / drState.draw_transform.scale, type)
    End Function

    ''' <summary>
    ''' Builds the entity from the clicked vertices in click order. A polyline with fewer than two
    ''' vertices adds nothing but still ends the command. For a rectangle, the minimum corner and
    ''' absolute sizes make either diagonal order give the same result: (100,150) then (0,0) gives a
    ''' 100 by 150 rectangle at (0,0).
    ''' </summary>
    Public Overrides Function commit(Optional repeat As Boolean = False) As Boolean
        Dim v As List(Of sVertexType) = activeAccessory.getVertexList
        Dim ents As classEntitiesCollection = parentProject.entities
        Select Case activeCommand
            Case sCommand.INSERT_POINT
                ents.addPoint(New sPointType With {.position = v(0).clone})
            Case sCommand.INSERT_LINE
                ents.addLine(New slineType(v(0), v(1)))
            Case sCommand.INSERT_POLYLINE
                If v.Count > 1 Then
                    Dim poly As New sPolylineType()
                    poly.addVertexArray(v)
                    ents.addPolyline(poly)
                End If
            Case sCommand.INSERT_CIRCLE
                ents.addCircle(New sCircleType(v(0), v(0).distanceToVertex(v(1))))
            Case sCommand.INSERT_RECTANGLE
                ents.addRectangle(Math.Min(v(0).x, v(1).x), Math.Min(v(0).y, v(1).y), Math.Abs(v(1).x - v(0).x), Math.Abs(v(1).y - v(0).y))
        End Select
        ' The base commit runs before exitCommand, and the view is redrawn last so that it shows
        ' the new entity.
        MyBase.commit(repeat)
        exitCommand(repeat)
        drState.updateView()
        Return True
    End Function
End Class
