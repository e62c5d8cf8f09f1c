' Models a 2D polyline as an ordered list of vertices, where a vertex's bulge turns the segment
' that starts at it into an arc, plus a closed flag that adds a segment from the last vertex back
' to the first. The vertex-changing members set cacheDirty. getBoundBox recomputes while that flag
' is set, and draw rebuilds the cached GraphicsPath through render, which is the only place that
' clears the flag. The geometry helpers treat consecutive vertices as straight slineType segments.
' Offsetting, intersecting, splitting, hatching and the area and centroid sums are built on those
' segments.
Option Strict Off
Option Explicit On

Public Class sPolylineType
    Inherits sEntityGeneric

    '0=import all segments loop
    '1=import all segments only non repeated vertex
    '2=imports intersection segments
    Friend Const IMPORT_LINE_TYPE_ALL = 0
    Friend Const IMPORT_LINE_TYPE_ALL_IF_NEW = 1
    Friend Const IMPORT_LINE_TYPE_INTERSECT = 2

    ''' <summary>
    ''' Pairs a piece's index in the split result with its signed distance along the cutting
    ''' segment, plus a used flag.
    ''' </summary>
    Public Structure sortVertex
        Public index As Integer
        Public distance As Double
        Public used As Boolean
    End Structure

    Public Property elevation As Double = 0
    Public Property extrusionHeight As Double = 0

    ''' <summary>
    ''' The add methods wrap or clone what they are given, so the caller's vertex objects are not
    ''' stored here.
    ''' </summary>
    Public Property vertex As List(Of sPolylineVertexType) = New List(Of sPolylineVertexType)
    Public Property closed As Boolean = False

    ''' <summary>
    ''' Holds one segment's two end vertices. The bulge read is always the start vertex's, so the
    ''' start vertex decides whether the segment is a line or an arc.
    ''' </summary>
    Private Class sPolySegmentType
        Private v0 As sPolylineVertexType
        Private v1 As sPolylineVertexType
        Sub New(ByRef startVertex As sPolylineVertexType, ByRef endVertex As sPolylineVertexType)
            v0 = startVertex
            v1 = endVertex
        End Sub
        ''' <summary>
        ''' Appends this segment to grPath as a straight line or an arc. It returns Nothing, so
        ''' callers get False in both cases.
        ''' </summary>
        Friend Function addSegmentToPath(ByRef grPath As Drawing2D.GraphicsPath) As Boolean

            If v0.bulge = 0 Then
                grPath.AddLine(v0.convert2screenPointF, v1.convert2screenPointF)
                Return Nothing
            End If

            ' A positive bulge selects the cw branch. It picks which side of the chord the centre
            ' lies on and the sign of the sweep.
            Dim cw As Boolean = v0.bulge > 0

            Dim alpha As Double
            Dim r As Double
            Dim seg As Double
            Dim chord As Double

            Dim midPoint As sVertexType = New sVertexType((v1.x + v0.x) / 2, (v1.y + v0.y) / 2)
            Dim polv01 As sPolar = v0.ThemBproper(v1)
            chord = polv01.distance

            ' The bulge is the tangent of a quarter of the included angle, so alpha =
            ' 4*atan(bulge). A bulge of 1 gives alpha = pi, so seg = 180 degrees, a semicircle.
            alpha = Math.Abs(4 * Math.Atan(v0.bulge))
            seg = 180 * alpha / Math.PI
            Dim bulgeApex As Double
            ' This is the sagitta, the arc's height above the chord midpoint. With bulge 1 and
            ' chord 10 it is 5.
            bulgeApex = Math.Abs(v0.bulge * chord / 2)
            ' Simplifies to chord / (2 * sin(2*atan(bulge))). With bulge 1 and chord 10, sin(pi/2)
            ' = 1, so r = 5, which is half the chord as expected for a semicircle.
            r = Math.Abs(chord / (2 * (Math.Sin(2 * Math.Atan(v0.bulge))) / 2)) / 2

            Dim ang As Double
            ' The centre lies on the chord's perpendicular, on the side opposite the bulge.
            If cw = True Then
                ang = polv01.getAngleRad - (Math.PI / 2)
            Else
                ang = polv01.getAngleRad + (Math.PI / 2)
            End If
            ' The centre is moved from the chord midpoint by r minus the sagitta. For the
            ' semicircle example that is 5 - 5 = 0, so the centre is the midpoint.
            Dim centro As sVertexType = midPoint.themA_rad(ang, r - bulgeApex)
            Dim startAng As Double
            startAng = centro.ThemBproper(v0).getAngleDeg
            Dim SweepAngle As Single
            SweepAngle = seg
            Dim startangle As Single
            ' The start angle is shifted by -90 degrees and wrapped into 0..360 before being
            ' passed to AddArc.
            startangle = startAng - 90
            If startangle < 0 Then
                startangle += 360
            End If
            ' This is the arc's circle bounding square, built in drawing coordinates around the
            ' centre.
            Dim rec As New RectangleF(centro.x - r, centro.y - r, r * 2, r * 2)
            Try
                If cw Then
                    ' The square's top is passed as -(Y + Height), mirroring it in Y. The sweep is
                    ' negated for cw, so the arc turns the other way.
                    grPath.AddArc(rec.X, -rec.Y - rec.Height, rec.Width, rec.Height, startangle, -SweepAngle)
                Else
                    grPath.AddArc(rec.X, -rec.Y - rec.Height, rec.Width, rec.Height, startangle, SweepAngle)
                End If
            Catch ex As Exception
            End Try
        End Function
    End Class

    Sub New()
        MyBase.New("0", "ByLayer")
    End Sub

    ''' <summary>
    ''' The base is always built with layer "0" and "ByLayer", and then the given layer and color
    ''' overwrite those values.
    ''' </summary>
    Sub New(Optional _layer As String = "0", Optional _color As String = "ByLayer")
        MyBase.New("0", "ByLayer")
        layer = _layer
        color = _color
    End Sub

    ''' <summary>
    ''' Returns the axis-aligned box of the vertex coordinates, ignoring bulge arcs. The list must
    ''' hold at least one vertex, or vertex(0) throws.
    ''' </summary>
    Public Overrides Function getBoundBox() As RectangleF


        ' The box is rebuilt when boundBox is still the empty RectangleF or while cacheDirty is
        ' set. Only render clears the flag, so until the next render every call recomputes.
        If boundBox = Nothing Or cacheDirty Then
            Dim x1 As Single
            Dim y1 As Single
            Dim box As RectangleF

            ' Seeding min and max from vertex 0 keeps the box correct for all-negative
            ' coordinates. Vertices (1,5) and (4,2) give X=1, Y=2, Width=3, Height=3 in Single
            ' precision.
            box.X = vertex(0).x
            box.Y = vertex(0).y
            x1 = box.X
            y1 = box.Y
            For i As Integer = 0 To maxVertex()
                box.X = Math.Min(box.X, vertex(i).x)
                box.Y = Math.Min(box.Y, vertex(i).y)
                x1 = Math.Max(x1, vertex(i).x)
                y1 = Math.Max(y1, vertex(i).y)
            Next
            box.Width = x1 - box.X
            box.Height = y1 - box.Y
            boundBox = box
        End If
        Return boundBox
    End Function

    ''' <summary>
    ''' A z left out arrives as Nothing, which is 0 for a Double.
    ''' </summary>
    Public Sub addVertex(ByVal x As Double, ByVal y As Double, Optional ByVal z As Double = Nothing)
        vertex.Add(New sPolylineVertexType(New sVertexType(x, y, z)))
        cacheDirty = True
    End Sub
    Public Sub addVertex(ByRef ver As sVertexType)
        vertex.Add(New sPolylineVertexType(ver))
        cacheDirty = True
    End Sub
    ''' <summary>
    ''' The vertex is cloned, so bulge and coordinates are not shared with the caller's object.
    ''' </summary>
    Public Sub addVertex(ByVal ver As sPolylineVertexType)
        vertex.Add(ver.clone)
        cacheDirty = True
    End Sub
    ''' <summary>
    ''' An out-of-range index is swallowed, and cacheDirty is then left unchanged.
    ''' </summary>
    Public Sub removeVertex(ByVal index As Integer)
        Try
            vertex.RemoveAt(index)
            cacheDirty = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' sPolyline addSegment
    ''' </summary>
    ''' <param name="lin">slineType line to add</param>
    ''' <param name="importType">0=all segments to loop;1=all segments, only unrepeated verts; 2=Intersection addsegment</param>
    ''' <remarks></remarks>
    Public Sub addSegment(ByRef lin As slineType, ByVal importType As Integer)
        ' Unknown importType values add nothing.
        Select Case importType
            Case IMPORT_LINE_TYPE_ALL 'all vertex, import always
                addVertex(lin.vertex(0))
                addVertex(lin.vertex(1))
            Case IMPORT_LINE_TYPE_ALL_IF_NEW 'all segments but add only new verticies. does not add repeated vertex but add lines out of poly
                Dim ve As sVertexType
                Dim v As Integer
                ' The last vertex is read once, before both endpoints are compared with it. On an
                ' empty polyline getLastVertex returns Nothing and neither endpoint is added.
                ve = getLastVertex()
                If Not (ve Is Nothing) Then
                    For v = 0 To 1
                        ' Only the line's start is likely to coincide with the last vertex. The
                        ' end point is compared with the same old last vertex, not with a freshly
                        ' added start.
                        If Not ve.checkCoincidence(lin.vertex(v)) Then
                            addVertex(lin.vertex(v))
                        End If
                    Next
                End If
            ' Joins the new line to the previous segment at the point where the two meet, instead
            ' of leaving a gap or an overlap.
            Case IMPORT_LINE_TYPE_INTERSECT
                Dim oseg As slineType

                oseg = getLastSegment()
                If Not (oseg Is Nothing) Then
                    Dim newv As slineType
                    newv = lin.clone
                    ' The clone is extended against the previous segment, so the caller's line is
                    ' left unchanged.
                    newv.modifyExtendToLine(oseg)
                    ' The previous segment's old end vertex is dropped and replaced by the
                    ' adjusted line's start point, which becomes the shared corner.
                    vertex.RemoveAt(maxVertex)
                    addVertex(newv.vertex(0))
                    addVertex(newv.vertex(1))
                Else
                    addVertex(lin.vertex(0))
                    addVertex(lin.vertex(1))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Offsets each segment separately, then rebuilds the chain with the INTERSECT mode of
    ''' addSegment so that neighbouring offsets meet at corners. The result starts open, with
    ''' default layer and color.
    ''' </summary>
    Friend Function calcOffset(ByVal distance As Double) As sPolylineType
        If vertex.Count <= 1 Then Return Nothing
        Dim newSegList As List(Of slineType) = New List(Of slineType)
        Dim newSeg As slineType
        Dim skeletonSeg As slineType
        Dim i As Integer
        ' The loop stops at maxVertex - 1, so the closing segment from the last vertex back to
        ' vertex 0 is never offset, even when closed is set.
        For i = 0 To maxVertex() - 1
            skeletonSeg = getSegmentFromIndex(i)
            newSeg = skeletonSeg.calcOffset(distance)
            newSegList.Add(newSeg)
        Next i
        Dim newPoly As sPolylineType = New sPolylineType
        For Each s In newSegList
            newPoly.addSegment(s, IMPORT_LINE_TYPE_INTERSECT)
        Next
        Return newPoly
    End Function

    ''' <summary>
    ''' Shoelace formula over all vertices, always wrapping from the last one back to vertex 0
    ''' whatever closed says. The square (0,0),(2,0),(2,2),(0,2) gives cross terms 0,4,4,0, so 8/2 =
    ''' 4.
    ''' </summary>
    Friend Function getArea() As Double
        Dim Area As Double = 0
        Dim X_ As Double = 0
        Dim Y_ As Double = 0
        Dim Xp As Double
        Dim Yp As Double
        Dim x1 As Double
        Dim y1 As Double
        For i As Integer = 0 To vertex.Count - 1
            Xp = vertex(i).x
            Yp = vertex(i).y
            If i = vertex.Count - 1 Then
                x1 = vertex(0).x
                y1 = vertex(0).y
            Else
                x1 = vertex(i + 1).x
                y1 = vertex(i + 1).y
            End If
            Area = Area + (Xp * y1 - x1 * Yp)
            X_ = X_ + (Xp + x1) * (Xp * y1 - x1 * Yp)
            Y_ = Y_ + (Yp + y1) * (Xp * y1 - x1 * Yp)
        Next i
        ' The absolute value makes the result independent of winding direction. An empty list
        ' gives 0.
        Area = Area / 2
        getArea = Math.Abs(Area)
    End Function
    ''' <summary>
    ''' Polygon centroid from the same shoelace cross terms, weighted by edge midpoints.
    ''' </summary>
    Friend Function getCentroid() As sVertexType
        Dim Area As Double = 0
        Dim X_ As Double = 0
        Dim Y_ As Double = 0
        Dim Xp As Double
        Dim Yp As Double
        Dim x1 As Double
        Dim y1 As Double
        For i As Integer = 0 To vertex.Count - 1
            Xp = vertex(i).x
            Yp = vertex(i).y
            If i = vertex.Count - 1 Then
                x1 = vertex(0).x
                y1 = vertex(0).y
            Else
                x1 = vertex(i + 1).x
                y1 = vertex(i + 1).y
            End If

            Area = Area + (Xp * y1 - x1 * Yp)
            X_ = X_ + (Xp + x1) * (Xp * y1 - x1 * Yp)
            Y_ = Y_ + (Yp + y1) * (Xp * y1 - x1 * Yp)
        Next i
        ' The signed area is kept here. Reversing the winding flips both the area and the weighted
        ' sums, so the centroid comes out the same either way.
        Area = Area / 2
        ' A degenerate (zero-area) outline falls back to vertex 0 with z = 0. An empty list throws
        ' here.
        If Area = 0 Then Return New sVertexType(vertex(0).x, vertex(0).y, 0)
        Dim xc As Double
        Dim yc As Double
        ' For the 2x2 square, X_ = 0 + 16 + 8 + 0 = 24 and Area = 4, so xc = 24 / 24 = 1. yc works
        ' out to 1 the same way.
        xc = (1 / (6 * Area)) * X_
        yc = (1 / (6 * Area)) * Y_
        Dim ver As sVertexType
        ver = New sVertexType
        ver.x = xc : ver.y = yc
        Return ver
    End Function

    ''' <summary>
    ''' Each point is cloned here and cloned again by addVertex, so no input object ends up in the
    ''' list.
    ''' </summary>
    Public Sub addVertexArray(ByVal ver As List(Of sVertexType))
        For Each v In ver
            addVertex(New sPolylineVertexType(v.clone))
        Next
        cacheDirty = True
    End Sub

    Public Sub addVertexArray(ByVal ver As List(Of sPolylineVertexType))
        For Each v In ver
            addVertex(v.clone)
        Next
        cacheDirty = True
    End Sub
    Public Sub reverse()
        vertex.Reverse()
        cacheDirty = True
    End Sub
    ''' <summary>
    ''' Flattens the vertices into x,y,z triples. The upper bound maxVertex*3+2 gives exactly
    ''' Count*3 elements, for example 6 for two vertices, and an empty array when there are none.
    ''' </summary>
    Public Function getAcadPointArray() As Double()
        Dim dubi(maxVertex() * 3 + 2) As Double
        For i As Integer = 0 To maxVertex()
            dubi(i * 3) = vertex(i).x
            dubi(i * 3 + 1) = vertex(i).y
            dubi(i * 3 + 2) = vertex(i).z
        Next
        Return dubi
    End Function

    ''' <summary>
    ''' Segment i runs from vertex i to vertex i+1. When index equals the last index, the segment
    ''' wraps to vertex 0 whether or not closed is set. Larger indexes give Nothing, and the index
    ''' must not be negative.
    ''' </summary>
    Public Function getSegmentFromIndex(ByVal index As Integer) As slineType
        Dim lin As slineType = Nothing
        Dim lastv As Integer
        lastv = maxVertex()
        If index < lastv Then
            lin = New slineType(vertex(index), vertex(index + 1), layer, color)
        ElseIf index = lastv Then
            lin = New slineType(vertex(index), vertex(0), layer, color)
        Else
            lin = Nothing
        End If
        Return lin
    End Function
    ''' <summary>
    ''' Returns -1 for an empty list, so loops of the form 0 To maxVertex() do not run.
    ''' </summary>
    Public Function maxVertex() As Integer
        Return vertex.Count - 1
    End Function
    ''' <summary>
    ''' On an empty list the index -1 throws, and that exception becomes a Nothing result.
    ''' </summary>
    Public Function getLastVertex() As sPolylineVertexType
        Dim tmp As sPolylineVertexType
        Try
            tmp = vertex(maxVertex())

        Catch ex As Exception
            tmp = Nothing
        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Returns the segment between the last two vertices, never the closing one. It is Nothing with
    ''' fewer than two vertices.
    ''' </summary>
    Public Function getLastSegment() As slineType
        If vertex.Count > 1 Then
            Return getSegmentFromIndex(vertex.Count - 2)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Drops any vertex within 1e-6 in both x and y of its predecessor in the original list,
    ''' ignoring z, and returns the count dropped. It needs at least one vertex.
    ''' </summary>
    Friend Function removeDuplicateVertices() As Integer
        Dim cont As Integer = 0
        Dim res As List(Of sPolylineVertexType) = New List(Of sPolylineVertexType)
        res.Add(vertex(0))
        Dim difx As Double
        Dim dify As Double
        ' Each vertex is compared with its predecessor in the original list, not with the last
        ' vertex kept. With y values 0, 5e-7 and 1e-6 at the same x, both later points are
        ' dropped. The last vertex is never compared with the first.
        For i As Integer = 1 To maxVertex()
            difx = Math.Abs(vertex(i).x - vertex(i - 1).x)
            dify = Math.Abs(vertex(i).y - vertex(i - 1).y)
            If difx < 0.000001 And dify < 0.000001 Then
                cont += 1
            Else
                res.Add(vertex(i))
            End If
        Next
        ' The list is replaced only when something was removed.
        If cont > 0 Then
            vertex = res
        End If
        Return cont
    End Function

    ''' <summary>
    ''' Plain mean of the vertex coordinates, z included, which differs from getCentroid when
    ''' vertices are unevenly spaced. It is Nothing for an empty list.
    ''' </summary>
    Friend Function calcVertexAverage() As sVertexType
        Dim tx As Double
        Dim ty As Double
        Dim tz As Double
        Dim av As sVertexType
        Dim n As Integer
        If vertex.Count > 0 Then
            For Each v In vertex
                tx += v.x
                ty += v.y
                tz += v.z
            Next
            n = vertex.Count
            av = New sVertexType(tx / n, ty / n, tz / n)
            Return av
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Collects the crossing points of xLine with every segment, in vertex order.
    ''' </summary>
    Friend Function calcIntersectPointsWithLine(ByRef xLine As slineType) As List(Of sVertexType)
        Dim res As List(Of sVertexType) = New List(Of sVertexType)
        Dim lin As slineType
        Dim closeSection As Integer
        Dim iv As sVertexType
        closeSection = maxVertex()
        For i As Integer = 0 To closeSection
            If i < closeSection Then
                lin = New slineType(vertex(i), vertex(i + 1))
            ElseIf closed Then
                lin = New slineType(vertex(i), vertex(0))
            Else
                Continue For
            End If
            iv = lin.calcIntersectionWithLineContained(xLine)
            If Not iv Is Nothing Then
                'avoids duplicate
                Dim duplicated As Boolean
                duplicated = False
                ' A crossing exactly at a shared vertex is reported by both adjacent segments.
                ' Comparing with the last stored point keeps one copy, but the first and last
                ' points of a closed outline are not compared.
                If res.Count > 0 Then
                    If iv.checkCoincidence(res(res.Count - 1)) Then
                        duplicated = True
                    End If
                End If
                If Not duplicated Then
                    res.Add(iv)
                End If
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Poligono Convexo o Cerrado Determina si un punto esta adentro o afuera de un poligono (ConvexoCerrado)-->Hacia la derecha
    ''' </summary>
    ''' <param name="pnt">sVertexType pintu punto a determinar</param>
    ''' <param name="treatAsClosed">bool treatAsClosed treats the polygon as closed in any case</param>
    ''' <returns>Boolean True=Adentro, False=Afuera</returns>
    ''' <remarks>No valido para polígonos con intversectores,Sirve para polígonos Convexos o Cerrados. Rayo a la derecha</remarks>
    Friend Function containsVertex(ByRef pnt As sVertexType, ByVal treatAsClosed As Boolean) As Boolean
        ' An open polyline returns Nothing (False) unless treatAsClosed is set. That flag only
        ' skips this check, because calcIntersectPointsWithLine still adds the closing segment
        ' only when closed is set.
        If treatAsClosed = False Then
            If closed = False Then Return Nothing
        End If
        Dim xLine As slineType
        Dim inters As List(Of sVertexType)
        ' A horizontal line through the point, one unit long, used to cast the ray.
        xLine = New slineType(pnt.x, pnt.y, pnt.x + 1, pnt.y)
        inters = calcIntersectPointsWithLine(xLine)
        Dim nInters As Integer
        Dim left As Integer = 0, right As Integer = 0
        Dim iRight As Integer, iLeft As Integer
        nInters = inters.Count
        If nInters = 0 Then Return False
        For Each v In inters
            ' A crossing at exactly the point's x counts as left.
            If v.x <= pnt.x Then left += 1 Else right += 1
        Next
        iLeft = left Mod 2
        iRight = right Mod 2
        ' Inside requires an odd count on both sides. For (1,1) in the 2x2 square, crossings at
        ' x=0 and x=2 give left=1 and right=1, so the result is True. For (3,1), both crossings
        ' fall on the left, left=2, and the result is False.
        If iLeft = 1 And iRight = 1 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Poligono Convexo o Cerrado Genera los polilies de las intersecciones de un polily con un slineType
    ''' </summary>
    ''' <param name="xLine">Line of intersection</param>
    ''' <returns>Returns  list of polyline closed and open</returns>
    ''' <remarks>Para polígonos cerrados o Abiertos convexos</remarks>
    Friend Function splitByLineNew(ByRef xLine As slineType) As List(Of sPolylineType)
        ' Walks the segments in order and starts a new piece at each crossing. For a closed
        ' polyline the pieces are then regrouped into closed polygons, one for each side of the
        ' line.
        Dim nver As Integer
        Dim res As List(Of sPolylineType) = New List(Of sPolylineType)
        ' With fewer than two vertices the list holds this instance itself, not a copy.
        If Me.maxVertex < 1 Then
            res.Add(Me)
            Return res
        End If
        Dim poliOut As sPolylineType
        Dim segPoly As slineType
        Dim newVer As sVertexType
        Dim cont As Integer = 0
        poliOut = New sPolylineType
        With poliOut
            .replicateCommonFrom(Me)
            .addVertex(vertex(0).clone)
        End With
        ' An open polyline stops one segment earlier, so nver indexes its last real segment.
        If closed Then
            nver = Me.maxVertex
        Else
            nver = Me.maxVertex - 1
        End If
        For v As Integer = 0 To nver
            ' Only a closed polyline's last segment runs back to vertex 0.
            If v < nver Or Not closed Then
                segPoly = New slineType(vertex(v), vertex(v + 1))
            Else
                segPoly = New slineType(vertex(v), vertex(0))
            End If
            newVer = segPoly.calcIntersectionWithLineContained(xLine)
            If newVer Is Nothing Then
                poliOut.addVertex(segPoly.vertex(1).clone)
            Else
                ' At a crossing the current piece ends at the crossing point. The next piece
                ' starts at that same point and continues to the segment's end.
                poliOut.addVertex(newVer.clone)
                res.Add(poliOut)
                poliOut = New sPolylineType
                poliOut.replicateCommonFrom(Me)
                poliOut.addVertex(newVer.clone)
                poliOut.addVertex(segPoly.vertex(1).clone)
                cont += 1

            End If
            ' After the last segment the piece that is still open is stored as well.
            If v = nver Then
                poliOut.addVertex(segPoly.vertex(1).clone)
                res.Add(poliOut)
                cont += 1
            End If
        Next
        ' A single piece means the line crossed nothing.
        If res.Count = 1 Then res.Clear()
        If res.Count = 0 Then
            res.Add(Me)
            Return res
        End If
        ' Open pieces are returned in the order they were walked.
        If closed = False Then
            For Each poli In res
                poli.closed = False
            Next
            Return res
        End If
        Dim struc As sortVertex
        Dim resClose As List(Of sPolylineType) = New List(Of sPolylineType)
        Dim firstPolyClose As sPolylineType
        Dim lastVertexClose As sPolylineVertexType
        Dim totalSeg As slineType
        lastVertexClose = res(1).vertex(0)
        totalSeg = New slineType(res(0).vertex(0), res(0).vertex(1))
        Dim polyOrdered As List(Of sortVertex) = New List(Of sortVertex)
        For i As Integer = 1 To res.Count - 1
            struc = New sortVertex
            struc.index = i
            struc.distance = res(i).vertex(0).distanceToVertex(lastVertexClose)
            struc.used = False
            struc.distance *= totalSeg.pointOnWhichSide(res(i).vertex(0))
            polyOrdered.Add(struc)
        Next
        polyOrdered.Sort(Function(p1, p2) p1.distance.CompareTo(p2.distance))
        ' For a closed outline the first and last pieces meet at vertex 0. The even-numbered
        ' pieces lie on the same side of the line, so they are appended to piece 0. With two
        ' crossings, v0..c1 plus c2..v0 makes one side, and c1..c2 is the other side.
        firstPolyClose = res(0)
        For i As Integer = 2 To res.Count - 1 Step 2
            firstPolyClose.addVertexArray(res(i).vertex)
        Next
        firstPolyClose.closed = True
        resClose.Add(firstPolyClose)
        ' The odd-numbered pieces are each closed as polygons of their own.
        For i As Integer = 1 To res.Count - 2 Step 2
            res(i).closed = True
            resClose.Add(res(i))
        Next
        Return resClose
    End Function

    ''' <summary>
    ''' Poligono Convexo o Cerrado Genera los polilies de las intersecciones de un polily con un slineType
    ''' </summary>
    ''' <param name="xLine">Line of intersection</param>
    ''' <returns>Returns  list of polyline closed and open</returns>
    ''' <remarks>Para polígonos cerrados o Abiertos convexos</remarks>
    Friend Function splitByLine(ByRef xLine As slineType) As List(Of sPolylineType)
        ' Splits at each crossing with xLine. It returns first one polyline that skips the
        ' vertices between the first and second crossing of each pair, then one piece for each
        ' pair of crossings.
        Dim res As List(Of sPolylineType) = New List(Of sPolylineType)
        Dim inters As New List(Of sPolylineVertexType)
        Dim interPos As New List(Of Integer)
        Dim lastv As Integer
        Dim vout As sVertexType
        Dim vpos As Integer
        Dim polyOut As sPolylineType
        Dim startCount As Boolean
        Dim polyClose As sPolylineType
        Dim segPoly As slineType

        lastv = maxVertex()
        ' The last segment always wraps to vertex 0. Its crossing is recorded only when closed is
        ' set.
        For v = 0 To lastv
            If v < lastv Then
                segPoly = New slineType(vertex(v), vertex(v + 1))
            Else
                segPoly = New slineType(vertex(v), vertex(0))
            End If
            vout = segPoly.calcIntersectionWithLineContained(xLine)
            If Not vout Is Nothing Then
                If v = lastv And Me.closed = False Then Continue For
                inters.Add(New sPolylineVertexType(vout))
                interPos.Add(v)
            End If
        Next

        startCount = False
        ' The sentinel lies past every vertex index, so the lookups below never match it. It also
        ' makes interPos(i+1) valid when the crossing count is odd.
        interPos.Add(lastv + 100)
        If inters.Count > 0 Then
            polyClose = New sPolylineType(layer, color)
            polyClose.closed = closed
            vpos = 0
            ' Vertex 0 is added once here and again when the next loop starts at i = 0.
            ' removeDuplicateVertices later drops the repeat.
            polyClose.addVertex(vertex(0).clone)
            For i = 0 To interPos(0)
                polyClose.addVertex(vertex(i).clone)
            Next
            ' From the first crossing on, each crossing point is added and flips startCount.
            ' Vertices are copied only while startCount is False, so the span between the two
            ' crossings of a pair is skipped.
            For i = interPos(0) To lastv
                If interPos(vpos) = i Then
                    polyClose.addVertex(inters(vpos).clone)
                    vpos += 1
                    startCount = Not (startCount)
                End If
                If i > 0 And i < lastv Then
                    If startCount = False Then
                        polyClose.addVertex(vertex(i + 1).clone)
                    End If
                End If
            Next

            ' Removes the repeats left where a crossing point meets a copied vertex or vertex 0
            ' was added twice.
            polyClose.removeDuplicateVertices()
            res.Add(polyClose)

            ' Each piece runs from crossing i through the vertices after its segment, up to
            ' crossing i+1's segment.
            For i = 0 To inters.Count - 1 Step 2
                polyOut = New sPolylineType(layer, color)
                polyOut.closed = closed
                polyOut.addVertex(inters(i).clone)
                ' When the crossing count is odd, the upper bound is the sentinel, and the i2 <=
                ' lastv guard keeps the loop inside the vertex list.
                For i2 As Integer = interPos(i) + 1 To interPos(i + 1)
                    If i2 <= lastv Then
                        polyOut.addVertex(vertex(i2).clone)
                    End If
                Next
                If i < inters.Count - 1 Then
                    polyOut.addVertex(inters(i + 1).clone)
                End If
                res.Add(polyOut)
            Next

        Else
            res.Add(Me)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Draws the cached path with the pen chosen by caller. Any exception triggers a fresh render.
    ''' The function returns Nothing.
    ''' </summary>
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        Try
            If vertex.Count > 0 Then
                Dim pen As Pen
                pen = caller.getPenFromAttributes(Me, scale)
                ' The path is rebuilt only after a vertex change has set cacheDirty.
                If cacheDirty Then render()
                surf.DrawPath(pen, polylinePath)
            End If
        Catch ex As Exception
            render()
        End Try
    End Function
    ''' <summary>
    ''' Owned by this polyline. render disposes the previous path before creating the next one.
    ''' </summary>
    Private _polylinePath As Drawing2D.GraphicsPath
    Property polylinePath As Drawing2D.GraphicsPath
        Get
            Return _polylinePath
        End Get
        Set(value As Drawing2D.GraphicsPath)
            _polylinePath = value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds the path from one segment per consecutive vertex pair, plus the closing segment
    ''' when closed. It then clears cacheDirty, which also lets getBoundBox use its cached box.
    ''' </summary>
    Public Sub render()
        If polylinePath IsNot Nothing Then polylinePath.Dispose()
        polylinePath = New Drawing2D.GraphicsPath
        Dim seg As sPolySegmentType
        For i As Integer = 0 To vertex.Count - 2
            seg = New sPolySegmentType(vertex(i), vertex(i + 1))
            seg.addSegmentToPath(polylinePath)
        Next
        If closed Then
            seg = New sPolySegmentType(vertex(vertex.Count - 1), vertex(0))
            seg.addSegmentToPath(polylinePath)
        End If
        cacheDirty = False

    End Sub

    ''' <summary>
    ''' Fills the outline with parallel lines spaced by spacing at angleDeg. Each line is clipped to
    ''' the spans between pairs of crossings and collected in a new block.
    ''' </summary>
    Public Function renderLineHatch(ByVal spacing As Double, ByVal angleDeg As Double, ByVal layerName As String) As sSimpleBlock
        ' For a String, comparing with Nothing is also true for "", so an empty name falls back to
        ' this polyline's layer as well.
        If layerName = Nothing Then layerName = layer
        Dim box As RectangleF
        box = getBoundBox()
        Dim firstVer As sVertexType
        ' The hatch starts at the box corner with the smallest x and the largest y, on a unit line
        ' at angleDeg.
        firstVer = New sVertexType(box.X, box.Y + box.Height)
        Dim segFirst As slineType
        segFirst = New slineType(firstVer, firstVer.themA_deg(angleDeg, 1))
        Dim newBlock As sSimpleBlock
        newBlock = New sSimpleBlock(layerName)

        Dim inters As List(Of sVertexType)
        Dim offsets As Double
        ' Stepping the offset up to the box diagonal covers the box for any angle. A 3x4 box with
        ' spacing 1 gives a diagonal of 5 and offsets 0 to 5, so six lines.
        For offsets = 0 To Math.Sqrt((box.Height ^ 2 + box.Width ^ 2)) / spacing
            Dim segOffset As slineType
            segOffset = segFirst.calcOffset(offsets * spacing)
            Dim i As Integer
            For i = 0 To 0
                inters = calcIntersectPointsWithLine(segOffset)
                If inters.Count > 1 Then
                    ' Sorting by x orders the crossings along the hatch line, so pairs 0-1, 2-3
                    ' and so on become the spans inside the outline.
                    inters.Sort(Function(p1, p2) p1.x.CompareTo(p2.x))

                    Dim seg As slineType
                    For i2 As Integer = 0 To inters.Count - 1 Step 2
                        ' An unpaired last crossing is left out.
                        If i2 + 1 < inters.Count Then
                            seg = New slineType(inters(i2), inters(i2 + 1))
                            newBlock.addEntity(seg)
                        End If
                    Next
                End If
            Next
        Next

        Return newBlock
    End Function

    ''' <summary>
    ''' Shifts every vertex in place and marks the cached path and box as stale.
    ''' </summary>
    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        For Each ver In vertex
            ver.x += dx
            ver.y += dy
            ver.z += dz
        Next
        cacheDirty = True
    End Sub

    ''' <summary>
    ''' Each vertex rotates by its own rotateDeg, and the caches are marked stale afterwards.
    ''' </summary>
    Friend Overrides Sub rotateDeg(ByVal angleDeg As Double)
        For Each v In vertex
            v.rotateDeg(angleDeg)
        Next
        cacheDirty = True
    End Sub
End Class
