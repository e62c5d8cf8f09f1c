''' <summary>
''' A straight segment entity stored as a two-element vertex array, with the geometry the drawing
''' needs: length, midpoint, side tests, intersections, offsets, extension, arrowheads and extrusion
''' into a closed polyline. Intersections go through the sLineEquation that getEquation builds from
''' the two vertices. calcIntersectionWithLineContained then filters that infinite-line result by
''' the segments' extents and by endpoint rules. Each method here that changes the vertices resets
''' the cached boundBox to Nothing so that getBoundBox rebuilds it. draw and toDXF read the vertices
''' directly for screen and DXF output.
''' </summary>
Public Class slineType
    Inherits sEntityGeneric

    ''' <summary>
    ''' The clone gets its own copies of both vertices, and replicateCommonFrom is applied after
    ''' construction.
    ''' </summary>
    Friend Function clone() As slineType
        Dim newline As New slineType(vertex(0).clone, vertex(1).clone)
        newline.replicateCommonFrom(Me)
        Return newline
    End Function

    ''' <summary>
    ''' After any constructor this array has two elements. Index 0 is the start and index 1 the end,
    ''' which toDXF, getArrowHead and the INCLUDE_ constants rely on.
    ''' </summary>
    Friend vertex() As sVertexType
    Public Sub New()
        MyBase.New("0", "ByLayer")
        vertex = New sVertexType(1) {}
        vertex(0) = New sVertexType
        vertex(1) = New sVertexType
    End Sub
    Public Sub New(ver1 As sVertexType, ver2 As sVertexType, Optional _layer As String = "0", Optional _col As String = "ByLayer")
        MyBase.New("0", "ByLayer")
        vertex = New sVertexType(1) {}
        ' Stores clones of the arguments rather than the caller's objects.
        vertex(0) = ver1.clone
        vertex(1) = ver2.clone
        ' Layer and colour are set after the base constructor and replace its 0 and ByLayer.
        layer = _layer
        color = _col

    End Sub
    Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, Optional _layer As String = "0", Optional _col As String = "ByLayer")
        MyBase.New("0", "ByLayer")
        vertex = New sVertexType(1) {}
        ' Both points are built in the XY plane with z = 0.
        vertex(0) = New sVertexType(x1, y1, 0.0R)
        vertex(1) = New sVertexType(x2, y2, 0.0R)
        layer = _layer
        color = _col

    End Sub


    Public Function length() As Double
        length = vertex(0).distanceToVertex(vertex(1))
    End Function
    Public Overrides Function getBoundBox() As System.Drawing.RectangleF
        ' The box is cached until the line is moved, rotated, re-pointed or extended. For
        ' (0,0)-(3,4) it is X 0, Y 0, W 3, H 4. A box equal to RectangleF.Empty counts as not yet
        ' computed.
        If boundBox = Nothing Then
            Dim bbox As New System.Drawing.RectangleF

            bbox.X = Math.Min(Me.vertex(0).x, vertex(1).x)
            bbox.Y = Math.Min(Me.vertex(0).y, vertex(1).y)
            bbox.Width = Math.Abs(Me.vertex(0).x - vertex(1).x)
            bbox.Height = Math.Abs(Me.vertex(0).y - vertex(1).y)
            Me.boundBox = bbox
        End If
        Return Me.boundBox
    End Function
    Friend Function getEquation() As sLineEquation
        Return New sLineEquation(Me.vertex(0), Me.vertex(1))
    End Function

    Friend Function getMidPoint() As sVertexType
        ' z is set to 0 whatever the ends' z values are.
        Return New sVertexType((vertex(0).x + vertex(1).x) / 2.0R, (vertex(0).y + vertex(1).y) / 2.0R, 0.0R)
    End Function
    ''' <summary>
    ''' Interpolates linearly from the start. A fraction outside 0 to 1 gives a point on the
    ''' extended line: -1 on (0,0)-(2,0) gives (-2,0). z is always 0.
    ''' </summary>
    Friend Function getPointAtDistanceFraction(ByVal fraction As Double) As sVertexType

        'returns the point at distance fraction (0.5 is half way)

        Return New sVertexType((vertex(0).x + ((vertex(1).x - vertex(0).x) * fraction)), (vertex(0).y + ((vertex(1).y - vertex(0).y) * fraction)), 0.0R)


    End Function
    '================================================================
    Friend Function pointOnWhichSide(ByRef pnt As sVertexType, Optional ByVal tolerance As Double = 0.0R) As Integer

        'determines the position of a point with respect
        'to the line (1--2)
        ' Returns 0 if "pnt" is on the line, otherwise -1 or +1
        ' depending on which side of the line it lies.
        ' "tolerance" is for measurement error.
        ' NB. Nothing happens until the values are more than "tolerance" in
        ' absolute value.

        Dim equEl As Double

        Dim p0x As Double, p1x As Double, p2x As Double
        Dim p0y As Double, p1y As Double, p2y As Double

        p0x = pnt.x                         'the test point
        p0y = pnt.y

        p1x = vertex(0).x                   'first point of the line
        p1y = vertex(0).y

        p2x = vertex(1).x                   'second point of the line
        p2y = vertex(1).y

        ' This is the 2D cross product of (end - start) and (pnt - start) with its sign reversed.
        ' For the line (0,0)-(1,0) and pnt (0,1) it is 1*1 - 0*0 = 1, so the result is -1. The
        ' magnitude is the line's length times the point's distance from it, so tolerance is not a
        ' plain distance.
        equEl = (p0y - p1y) * (p2x - p1x) - (p2y - p1y) * (p0x - p1x)
        If equEl > tolerance Then
            Return -1
        ElseIf equEl >= -tolerance And equEl <= tolerance Then
            Return 0
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Start point uses group codes 10/20/30 and end point 11/21/31. The layer goes under code 8.
    ''' Numbers are written with a point as decimal separator, whatever the culture.
    ''' </summary>
    Public Overloads Function toDXF() As String
        Dim cc, outS As String
        cc = Environment.NewLine
        outS = ""
        outS = outS & "  0" & cc & "LINE" & cc
        outS = outS & "  8" & cc & Me.layer & cc
        outS = outS & "  10" & cc & vertex(0).x.ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & "  20" & cc & vertex(0).y.ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & "  30" & cc & vertex(0).z.ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & "  11" & cc & vertex(1).x.ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & "  21" & cc & vertex(1).y.ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & "  31" & cc & vertex(1).z.ToString(CultureInfo.InvariantCulture) & cc

        toDXF = outS

    End Function
    ''' <summary>
    ''' Copies the coordinates into the existing vertex objects rather than replacing them, then
    ''' clears the cached box.
    ''' </summary>
    Public Sub setFromPoints(pp1 As sTopoPointType, pp2 As sTopoPointType)
        vertex(0).x = pp1.position.x
        vertex(0).y = pp1.position.y
        vertex(0).z = pp1.position.z

        vertex(1).x = pp2.position.x
        vertex(1).y = pp2.position.y
        vertex(1).z = pp2.position.z
        boundBox = Nothing
    End Sub
    Public Sub setFromPoints(pp1 As sVertexType, pp2 As sVertexType)
        vertex(0).x = pp1.x
        vertex(0).y = pp1.y
        vertex(0).z = pp1.z

        vertex(1).x = pp2.x
        vertex(1).y = pp2.y
        vertex(1).z = pp2.z
        boundBox = Nothing
    End Sub
    Friend Function calcIntersectionWithLine(ByRef xline As slineType) As sVertexType
        Dim eq1, eq2 As sLineEquation
        eq1 = Me.getEquation
        eq2 = xline.getEquation
        ' Intersects the two infinite lines through the segments. sLineEquation decides what comes
        ' back for parallel lines, and the callers here treat Nothing as no intersection.
        Return eq1.intersectXY(eq2)
    End Function
    Friend Function calcIntersectionWithLineContained(ByRef xLine As slineType,
                                                      Optional ByVal containedInXlineToo As Boolean = False,
                                                      Optional ByVal includesVertices As Integer = INCLUDE_BOTH) As sVertexType

        ' A point is kept only if it lies within this segment's x and y ranges, within xLine's
        ' ranges as well when asked, and passes the endpoint rule.
        Dim xpnt As sVertexType = calcIntersectionWithLine(xLine)
        If Not xpnt Is Nothing Then

            Dim minx, miny, maxx, maxy As Double
            Dim cond1x, cond1y As Boolean
            minx = Math.Min(Me.vertex(0).x, Me.vertex(1).x)
            maxx = Math.Max(Me.vertex(0).x, Me.vertex(1).x)
            miny = Math.Min(Me.vertex(0).y, Me.vertex(1).y)
            maxy = Math.Max(Me.vertex(0).y, Me.vertex(1).y)
            ' The ranges are inclusive, so a point exactly at an end counts as on the segment, and
            ' only the endpoint rule below can exclude it. For this line (0,0)-(4,0) and a
            ' vertical xLine at x = 4, the point (4,0) passes cond1, but INCLUDE_START_ONLY then
            ' returns Nothing.
            cond1x = minx <= xpnt.x And xpnt.x <= maxx
            cond1y = miny <= xpnt.y And xpnt.y <= maxy
            Dim cond1 As Boolean = cond1x And cond1y
            Dim cond2 As Boolean

            If containedInXlineToo Then
                Dim minx2, miny2, maxx2, maxy2 As Double
                Dim cond2x, cond2y As Boolean
                minx2 = Math.Min(xLine.vertex(0).x, xLine.vertex(1).x)
                maxx2 = Math.Max(xLine.vertex(0).x, xLine.vertex(1).x)
                miny2 = Math.Min(xLine.vertex(0).y, xLine.vertex(1).y)
                maxy2 = Math.Max(xLine.vertex(0).y, xLine.vertex(1).y)
                cond2x = minx2 <= xpnt.x And xpnt.x <= maxx2
                cond2y = miny2 <= xpnt.y And xpnt.y <= maxy2
                cond2 = cond2x And cond2y
            Else
                ' Without the flag, xLine is treated as infinite.
                cond2 = True
            End If
            If includesVertices <> INCLUDE_BOTH Then
                '
                ' 0 = INCLUDE_BOTH, NO CHECK
                '  1 = INCLUDE_START_ONLY,  INTERSECTION MUST BE DIFFERENT FROM END
                '  2 = INCLUDE_END_ONLY,        INTERSECTION MUST BE DIFFERENT FROM START
                '  3 = INCLUDE_NONE,  INTERSECTION MUST BE DIFFERENT FROM BOTH'
                Dim checkEnd, checkStart As Boolean
                checkStart = False
                checkEnd = False
                ' Endpoint matching uses a tolerance of 0.000001.
                If xpnt.checkCoincidence(Me.vertex(0), False, 0.000001) Then checkStart = True
                If xpnt.checkCoincidence(Me.vertex(1), False, 0.000001) Then checkEnd = True
                ' A rejection here returns before cond1 and cond2 are consulted.
                If (includesVertices = INCLUDE_NONE Or includesVertices = INCLUDE_END_ONLY) And checkStart Then Return Nothing
                If (includesVertices = INCLUDE_NONE Or includesVertices = INCLUDE_START_ONLY) And checkEnd Then Return Nothing

            End If
            If cond1 And cond2 Then Return xpnt


        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a new line between the points where this line's extension meets line1 and line2. If
    ''' either meeting point is Nothing, this same instance is returned rather than a copy.
    ''' </summary>
    Friend Function calcExtendtoMeetLines(ByRef line1 As slineType, line2 As slineType) As slineType
        Dim xpnt As sVertexType = Me.calcIntersectionWithLine(line1)
        Dim xpnt2 As sVertexType = Me.calcIntersectionWithLine(line2)
        If Not xpnt Is Nothing And Not xpnt2 Is Nothing Then
            Return New slineType(xpnt, xpnt2, layer, color)
        End If
        Return Me


    End Function
    ''' <summary>
    ''' Both ends are moved by the same angle, 90 minus the line's angle beta, and the same
    ''' distance. The new line takes this line's layer and colour.
    ''' </summary>
    Friend Function calcOffset(ByVal distance As Double) As slineType
        Dim v_ab As sPolar = vertex(0).ThemB(vertex(1))
        Dim beta As Double = v_ab.getAngleDeg
        Dim cx1, cx2 As sVertexType

        cx1 = vertex(0).themA_deg(90.0R - beta, distance)
        cx2 = vertex(1).themA_deg(90.0R - beta, distance)

        Return New slineType(cx1, cx2, layer, color)

    End Function
    ''' <summary>
    ''' The end nearer the intersection is replaced. For (0,0)-(2,0) and a limit at x = 5, d1 = 5
    ''' and d2 = 3, so the end becomes (5,0). On a tie the end vertex moves. The stored vertex is
    ''' the intersection object itself.
    ''' </summary>
    Friend Function modifyExtendToLine(ByRef limitLine As slineType) As Boolean
        Dim xpnt As sVertexType = Me.calcIntersectionWithLine(limitLine)
        If Not xpnt Is Nothing Then
            Dim d1, d2 As Double
            d1 = Me.vertex(0).distanceToVertex(xpnt)
            d2 = Me.vertex(1).distanceToVertex(xpnt)
            If d1 < d2 Then
                Me.vertex(0) = xpnt

            Else
                Me.vertex(1) = xpnt
            End If
            boundBox = Nothing
            Return True

        Else
            Return False

        End If

    End Function
    ''' <summary>
    ''' Builds an open three-vertex polyline whose middle vertex is InnerV, with two arms of length
    ''' size at theLine plus and minus angle. InnerV is vertex(0) when arrowOnEnd is True and
    ''' vertex(1) otherwise.
    ''' </summary>
    Friend Function getArrowHead(ByVal size As Double, ByVal angle As Double, ByVal arrowOnEnd As Boolean) As sPolylineType
        Dim myPline As sPolylineType
        Dim theLine As Double
        Dim InnerV, OuterV As sVertexType

        If arrowOnEnd Then
            OuterV = Me.vertex(1)
            InnerV = Me.vertex(0)

        Else
            OuterV = Me.vertex(0)
            InnerV = Me.vertex(1)

        End If
        ' This is the direction from InnerV towards OuterV.
        theLine = (InnerV.ThemBproper(OuterV)).getAngleDeg

        myPline = New sPolylineType

        With myPline
            .replicateCommonFrom(Me)
            .addVertex(InnerV.themA_deg(theLine + angle, size))
            .addVertex(InnerV.clone)
            .addVertex(InnerV.themA_deg(theLine - angle, size))
        End With

        Return myPline
    End Function
    ''' <summary>
    ''' Builds a closed four-vertex strip of width distance. innerV1 and innerV2 lie on the line, or
    ''' are shifted by -distance/2 when bothSides is set so the strip straddles the line. OuterV3
    ''' and OuterV4 are those points moved by distance.
    ''' </summary>
    Friend Function extrude(ByVal distance As Double, _
                            ByVal bothSides As Boolean, _
                            Optional ByVal arcsOnEnds As Boolean = False) As sPolylineType
        '根据线和指定的宽度生成Polyline
        Dim alpha As Double
        Dim theLine As sPolar
        theLine = vertex(0).ThemB(vertex(1))
        alpha = theLine.getAngleDeg
        Dim innerV1, innerV2, OuterV3, OuterV4 As sPolylineVertexType

        Dim myPline As sPolylineType
        If bothSides Then
            innerV1 = New sPolylineVertexType(vertex(0).themA_deg(90 - alpha, -distance / 2.0R), 0.0R)
            innerV2 = New sPolylineVertexType(vertex(1).themA_deg(90 - alpha, -distance / 2.0R), 0.0R)
        Else
            innerV1 = New sPolylineVertexType(vertex(0), 0.0R)
            innerV2 = New sPolylineVertexType(vertex(1), 0.0R)
        End If

        OuterV3 = New sPolylineVertexType(innerV1.themA_deg(90 - alpha, distance), 0.0R)
        OuterV4 = New sPolylineVertexType(innerV2.themA_deg(90 - alpha, distance), 0.0R)

        ' A bulge of 1 or -1 is a half circle, so the short ends become semicircles. innerV2
        ' carries the bulge for the segment to OuterV4, and OuterV3 carries it for the closing
        ' segment back to innerV1. The sign follows the sign of distance.
        If arcsOnEnds Then
            '见DXF REFERENCE (PDF)
            'BULGE is the tangent of 1/4 of the included angle for that segment (ArcTan(bulge) * 4).
            'positive bulge(XYPOLYARC) indicates that the arc is drawn counterclockwise from the start point.
            If distance > 0 Then
                innerV2.bulge = -1.0R
                OuterV3.bulge = -1.0R
            Else
                innerV2.bulge = 1.0R
                OuterV3.bulge = 1.0R
            End If

        End If

        myPline = New sPolylineType(Me.layer, Me.color)
        myPline.addVertex(innerV1)
        myPline.addVertex(innerV2)
        myPline.addVertex(OuterV4)
        myPline.addVertex(OuterV3)
        ' Closing adds the segment from OuterV3 back to innerV1.
        myPline.closed = True

        Return myPline
    End Function
    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        For Each v As sVertexType In Me.vertex
            v.move(dx, dy, dz)
        Next
        ' Clearing the cache makes getBoundBox rebuild the box from the moved vertices.
        boundBox = Nothing
    End Sub
    Friend Overrides Sub rotateDeg(angleDeg As Double)
        For Each v As sVertexType In Me.vertex
            v.rotateDeg(angleDeg)
        Next
        boundBox = Nothing
    End Sub
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        Try
            Dim currPen As System.Drawing.Pen = caller.getPenFromAttributes(Me, scale)

            ' Any exception, including one from getPenFromAttributes, is caught and the line is
            ' not drawn.
            surf.DrawLine(currPen, Me.vertex(0).convert2screenPointF(), Me.vertex(1).convert2screenPointF())
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' These values select the endpoint rule for includesVertices in
    ''' calcIntersectionWithLineContained. START means vertex(0) and END means vertex(1).
    ''' </summary>
    Friend Const INCLUDE_BOTH As Integer = 0
    Friend Const INCLUDE_START_ONLY As Integer = 1
    Friend Const INCLUDE_END_ONLY As Integer = 2
    Friend Const INCLUDE_NONE As Integer = 3

End Class
