' Builds a triangulated terrain model from surveyed points, derives breakline edges, swaps
' triangle edges that cross them, computes contour segments and draws the result. Points live in
' terrainIsoPoints; Triangulate runs classDelaunay over them and turns its output into dtmTriangle
' objects in triangleDictionary. populateEdgeDictionary then indexes every triangle side in
' edgeDictionary under an order-independent edgeKey. The usual call order is
' importTerrainFromPoints, Triangulate, then getAffectedEdges and flipAffectedEdges, then
' calculateIso followed by generateIsoPoly. Any method that changes model data sets cacheDirty, so
' the next drawTriangles rebuilds the entity cache through render.
Imports System.Drawing.Drawing2D

Class classDTM
    Implements vertexProvider

    'FIELDS
    Friend delaunyTriangulator As New classDelaunay
    ''' <summary>
    ''' Vertices keyed by point id; every triangle, edge and breakline refers to points by these
    ''' keys.
    ''' </summary>
    Friend terrainIsoPoints As New Dictionary(Of Int32, sIsoVertex)
    ''' <summary>
    ''' Triangles keyed by their id; flipAffectedEdges adds new ids above the current maximum and
    ''' removes the replaced ones.
    ''' </summary>
    Friend triangleDictionary As New Dictionary(Of Int32, dtmTriangle)
    ''' <summary>
    ''' One entry per distinct triangle side, holding the ids of the one or two triangles that share
    ''' it.
    ''' </summary>
    Friend edgeDictionary As New Dictionary(Of edgeKey, dtmEdge)
    ''' <summary>
    ''' Spatial lookup over the points this class exposes through vertexProvider; its lists must be
    ''' regenerated after the points change.
    ''' </summary>
    Friend sorted As New vertex3DBinarySearch(Me)
    Private flagDTMInitialized As Boolean = False
    Friend breaklineEntitiesSource As New List(Of sPolylineType)
    Friend breaklinePairsSource As New List(Of dtmEdge)
    ''' <summary>
    ''' Breakline edges actually enforced, rebuilt from both source lists by
    ''' generateBreakLinesFromSource.
    ''' </summary>
    Friend breakLines As New Dictionary(Of edgeKey, dtmEdge)
    Friend boundary As sPolylineType
    Friend isoSeg As List(Of sIsoSegment)
    Friend isoVertex As List(Of sIsoVertex)
    Friend maxIsoSeg As Int64
    Friend maxIsoVer As Int64
    ''' <summary>
    ''' Contour interval used by calculateIso.
    ''' </summary>
    Friend isodiastash As Double = 0.5
    Friend fl_fillTri As Boolean
    Friend fl_drawTri As Boolean
    Friend fl_drawIso As Boolean
    Friend fl_DTMcalculated As Boolean

    Const epsilon As Double = 0.0000001
    'The drawing flag
    Friend cacheDirty As Boolean = True
    Protected boundBox As RectangleF
    Friend triangleEntities As sSimpleBlock
    Friend contourEntities As sSimpleBlock
    Friend dtmBlock As classEntitiesCollection

    'FUNCTIONS
    Friend Function getMaxTriangleID() As Int32
        ' Starts at 0, so an empty dictionary gives 0 and the first flipped triangle gets id 1.
        Dim tr As Integer = 0

        For Each kvp As KeyValuePair(Of Int32, dtmTriangle) In triangleDictionary
            If tr < kvp.Key Then tr = kvp.Key
        Next

        Return tr
    End Function

    ''' <summary>
    ''' Rebuilds the model directly from a saved lite structure, skipping triangulation; dictionary
    ''' keys come from the stored ids, so duplicate ids make Add throw.
    ''' </summary>
    Friend Sub importFromDTMlite(ByRef dtmLite As obbeNia.sDtmLite)
        terrainIsoPoints.Clear()
        For Each l As obbeNia.sDtmVertexL In dtmLite.vertexList
            Dim j As New obbeNia.classDTM.sIsoVertex
            j.id = l.id
            j.name = l.name
            j.x = l.x
            j.y = l.y
            j.z = l.z
            terrainIsoPoints.Add(j.id, j)
        Next
        triangleDictionary.Clear()
        For Each lt As sDtmTriangleL In dtmLite.triangleList

            Dim t As New obbeNia.classDTM.dtmTriangle(CInt(lt.v0), CInt(lt.v1), CInt(lt.v2), lt.id)
            t.isActive = True
            ' Type 2 marks imported triangles; render draws them with their own colour.
            t.type = 2
            ' calculateIso needs v0.z <= v1.z <= v2.z, as Triangulate leaves them.
            t.sortTriangleVectors(terrainIsoPoints)
            triangleDictionary.Add(t.id, t)
        Next
        Call populateEdgeDictionary()
        ' Only marks breaklines that already exist as edges and flags crossing edges; breakLines
        ' itself is not rebuilt here, so it still holds whatever was generated before.
        Call Me.getAffectedEdges()
        flagDTMInitialized = True
        fl_DTMcalculated = True
        fl_drawTri = True
        cacheDirty = True
        Call render()

    End Sub

    ''' <summary>
    ''' IDs continue after the points already held, so an appended batch gets new keys. Clearing
    ''' flagDTMInitialized makes the next Triangulate renumber, re-sort and rebuild breaklines.
    ''' </summary>
    Friend Sub importTerrainFromPoints(ByVal pointArray As List(Of sTopoPointType), ByVal append As Boolean)
        If Not append Then terrainIsoPoints.Clear()

        ' New keys run from the current count upward; this only avoids collisions while the
        ' existing keys are exactly 0 to Count-1, because Dictionary.Add throws on a repeated key.
        Dim k As Integer = terrainIsoPoints.Count
        For Each l As sTopoPointType In pointArray
            Dim j As New sIsoVertex(l)
            j.id = k
            terrainIsoPoints.Add(j.id, j)
            k += 1
        Next
        flagDTMInitialized = False
        cacheDirty = True
    End Sub

    ''' <summary>
    ''' Renumbers the id property in dictionary order but leaves the dictionary keys as they are;
    ''' this works because sIsoVertex is a class, so j is the stored object.
    ''' </summary>
    Friend Function pointIDandSort()
        Dim l As Integer = 0
        For Each kvp As KeyValuePair(Of Int32, classDTM.sIsoVertex) In terrainIsoPoints
            Dim j As classDTM.sIsoVertex = kvp.Value
            j.id = l
            l += 1
        Next
        'sort points
        Call sorted.generateSortedLists()
    End Function

    Friend Function addBreaklineSource(ByRef poly As sPolylineType) As Boolean
        breaklineEntitiesSource.Add(poly)
        cacheDirty = True
    End Function

    ''' <summary>
    ''' Splits the segment p1–p2 at every terrain point lying on it, so a breakline passing through
    ''' intermediate points becomes a chain of short edges that can each match a triangle side.
    ''' </summary>
    Friend Function getEdgesBetween(ByVal p1 As Int32, ByVal p2 As Int32) As List(Of dtmEdge)
        Dim pt1 As sVertexType = terrainIsoPoints(p1)
        Dim pt2 As sVertexType = terrainIsoPoints(p2)
        Dim l As List(Of Int32) = sorted.findPointsInRange(pt1, pt2, False)
        Dim line As New slineType(pt1, pt2, "0", "ByLayer")
        Dim depthLine As New List(Of Tuple(Of Integer, Double))
        Dim lineLenght = pt1.distanceToVertex(pt2)
        For Each i As Integer In l
            ' A side test of 0 with tolerance 0.001 treats the candidate as lying on the line; the
            ' distance test then keeps only points strictly between the endpoints.
            If line.pointOnWhichSide(terrainIsoPoints(i), 0.001) = 0 Then
                Dim dpt As Double = pt1.distanceToVertex(terrainIsoPoints(i))
                If dpt > 0 And dpt < lineLenght Then
                    Dim t As Tuple(Of Integer, Double) = New Tuple(Of Integer, Double)(i, dpt)
                    depthLine.Add(t)
                End If
            End If
        Next
        ' Ordering by distance from p1 gives the chain order. Example: points a and b at distances
        ' 3 and 7 on a 10-long segment produce the edges p1–a, a–b and b–p2.
        depthLine.Sort(Function(t1, t2) t1.Item2.CompareTo(t2.Item2))
        Dim outDtmEdge As New List(Of dtmEdge)
        If depthLine.Count > 0 Then
            outDtmEdge.Add(New dtmEdge(p1, depthLine(0).Item1))
            For i = 0 To depthLine.Count - 2
                outDtmEdge.Add(New dtmEdge(depthLine(i).Item1, depthLine(i + 1).Item1))
            Next
            outDtmEdge.Add(New dtmEdge(depthLine(depthLine.Count - 1).Item1, p2))
        Else
            ' No intermediate points, so the breakline stays one edge.
            outDtmEdge.Add(New dtmEdge(p1, p2))
        End If
        cacheDirty = True
        Return outDtmEdge
    End Function

    ''' <summary>
    ''' Rebuilds breakLines from scratch out of the source polylines and the explicit vertex pairs,
    ''' so earlier isSatisfied flags are discarded.
    ''' </summary>
    Friend Function generateBreakLinesFromSource(ByVal flagIncludePointsBetween As Boolean)
        breakLines.Clear()
        'assign points from breakline vertices
        For Each poly As sPolylineType In breaklineEntitiesSource
            Dim l As New List(Of Int32)
            For Each v0 As sPolylineVertexType In poly.vertex
                ' Each polyline vertex is snapped to a terrain point within 0.01 in plan; a vertex
                ' with no match gives a negative id and every segment touching it is skipped.
                Dim pi As Int32 = sorted.findPointID(v0.x, v0.y, 0, False, 0.01)
                l.Add(pi)
            Next
            'add closing point
            If poly.closed And (poly.vertex.Count > 0) Then
                ' Repeating the first id makes the loop below also emit the closing segment.
                l.Add(l(0))
            End If

            'generate edges
            For i = 0 To l.Count - 2
                If ((l(i) > -1) And (l(i + 1) > -1)) Then
                    If flagIncludePointsBetween Then
                        For Each line As dtmEdge In Me.getEdgesBetween(l(i), l(i + 1))
                            Dim k0 As edgeKey = line.getKey
                            ' edgeKey orders its two ids, so A–B and B–A map to the same key and a
                            ' segment shared by two polylines is stored once.
                            If Not breakLines.ContainsKey(k0) Then breakLines.Add(k0, line)
                        Next
                    Else
                        Dim newLine As New obbeNia.classDTM.dtmEdge(l(i), l(i + 1))
                        Dim k0 As edgeKey = newLine.getKey()
                        If Not breakLines.ContainsKey(k0) Then breakLines.Add(k0, newLine)
                    End If
                End If
            Next
        Next

        ' add breaklinePairsSource
        For Each pr As dtmEdge In breaklinePairsSource
            ' A new edge is created rather than reusing pr, so flags set on the source pair are
            ' not carried over.
            Dim pairEdge As New dtmEdge(pr.v0, pr.v1)
            Dim k0 As edgeKey = pairEdge.getKey
            If Not breakLines.ContainsKey(k0) Then breakLines.Add(k0, pairEdge)
        Next
        cacheDirty = True
        Return True

    End Function

    ''' <summary>
    ''' Order matters: ids and sorted lists first, then breaklines, which look points up through the
    ''' sorted lists.
    ''' </summary>
    Friend Function initialize() As Boolean
        Call pointIDandSort()
        Call generateBreakLinesFromSource(True)
        flagDTMInitialized = True
        cacheDirty = True
    End Function

    Friend Function Triangulate() As Int32
        ' A fresh triangulator each call, so no triangles remain from an earlier run.
        delaunyTriangulator = New classDelaunay()
        If Not flagDTMInitialized Then Me.initialize()
        delaunyTriangulator.importTerrainFromPoints(terrainIsoPoints)
        delaunyTriangulator.Triangulate()
        triangleDictionary.Clear()
        Dim maxid = terrainIsoPoints.Count - 1
        Dim counter As Integer = 0
        For i As Integer = 0 To delaunyTriangulator.maxTriangles
            ' Triangles using any vertex index above the last terrain point do not belong to the
            ' terrain and are dropped; this relies on point keys running 0 to Count-1.
            If ((delaunyTriangulator.triangles(i).v0 > maxid) Or (delaunyTriangulator.triangles(i).v1 > maxid) Or (delaunyTriangulator.triangles(i).v2 > maxid)) Then
                Continue For
            End If
            ' Ids come from counter, so the kept triangles are numbered consecutively from 0
            ' whatever their index in the triangulator.
            Dim trigg As New dtmTriangle(delaunyTriangulator.triangles(i), counter)
            trigg.sortTriangleVectors(terrainIsoPoints)
            Dim cen As sVertexType = trigg.getTrianglePoly(terrainIsoPoints).getCentroid
            If boundary IsNot Nothing Then
                ' A triangle whose plan centroid falls outside the boundary stays in the model but
                ' is marked inactive, so generateDTMlite leaves it out.
                If Not boundary.containsVertex(cen, True) Then
                    trigg.isActive = False
                End If
            End If
            triangleDictionary.Add(trigg.id, trigg)
            counter += 1
        Next

        Call populateEdgeDictionary()
        Call getAffectedEdges()
        fl_DTMcalculated = True
        cacheDirty = True
    End Function

    ''' <summary>
    ''' Each triangle registers its three sides; a side shared by two triangles ends up with both
    ''' ids, and a hull side keeps -1 in its second slot.
    ''' </summary>
    Friend Sub populateEdgeDictionary()
        edgeDictionary.Clear()
        For Each kvp As KeyValuePair(Of Int32, dtmTriangle) In triangleDictionary
            Dim trig As dtmTriangle = kvp.Value
            trig.registerEdges(edgeDictionary)
        Next
    End Sub

    ''' <summary>
    ''' Returns the keys of triangulation edges that cross an unmet breakline. An edge crossing two
    ''' breaklines is listed twice.
    ''' </summary>
    Friend Function getAffectedEdges() As List(Of edgeKey)
        Dim outlist As New List(Of edgeKey)
        For Each kvp As KeyValuePair(Of edgeKey, dtmEdge) In breakLines
            Dim e As dtmEdge = kvp.Value
            ' A breakline that already coincides with a triangle side needs no flip and is left
            ' out of the crossing test.
            If edgeDictionary.ContainsKey(New edgeKey(e.v0, e.v1)) Then
                e.isSatisfied = True
            End If
        Next

        For Each kvp As KeyValuePair(Of edgeKey, dtmEdge) In edgeDictionary
            Dim trigEdgeLine As slineType = kvp.Value.getEdgeLine(terrainIsoPoints)
            For Each bker As KeyValuePair(Of edgeKey, dtmEdge) In breakLines
                Dim e As dtmEdge = bker.Value
                If e.isSatisfied Then Continue For
                Dim bkerGeometry As slineType = e.getEdgeLine(terrainIsoPoints)
                ' getEdgeLine gives Nothing for negative ids, so such breaklines are never tested.
                If (bkerGeometry IsNot Nothing) AndAlso bkerGeometry.calcIntersectionWithLineContained(trigEdgeLine, True, slineType.INCLUDE_NONE) IsNot Nothing Then
                    kvp.Value.isAffected = True
                    outlist.Add(kvp.Key)
                End If
            Next
        Next

        Return outlist
    End Function

    ''' <summary>
    ''' Swaps the diagonal of the quadrilateral formed by the two triangles on each listed edge and
    ''' returns how many swaps were rejected; edges that are missing or lie on the hull are neither
    ''' swapped nor counted.
    ''' </summary>
    Friend Function flipAffectedEdges(ByRef edgelist As List(Of edgeKey)) As Int32
        Dim idsToBeForgotten As New List(Of Int32)
        Dim failCount As Integer = 0
        For Each k0 As edgeKey In edgelist
            If edgeDictionary.ContainsKey(k0) Then
                Dim edg As dtmEdge = edgeDictionary(k0)
                Dim tr0 As Int32 = edg.trig(0)
                Dim tr1 As Int32 = edg.trig(1)
                If tr0 >= 0 AndAlso tr1 >= 0 Then
                    ' Area of the two current triangles; the swap is only kept if the new pair
                    ' covers the same area.
                    Dim a0 As Double = triangleDictionary(tr0).getArea(terrainIsoPoints) + triangleDictionary(tr1).getArea(terrainIsoPoints)
                    ' Recomputed on each pass, so ids stay unique even though replaced triangles
                    ' are only removed after the loop.
                    Dim mid As Int32 = getMaxTriangleID() + 1
                    Dim v0 As Int32 = triangleDictionary(tr0).getOppositeVertex(edg)
                    Dim v1 As Int32 = triangleDictionary(tr1).getOppositeVertex(edg)
                    ' The new diagonal joins the two vertices opposite the shared edge, and each
                    ' new triangle takes one end of the old edge. Example: a unit square split
                    ' along one diagonal has two triangles of 0.5 each; swapping gives two more of
                    ' 0.5, total 1.0, so the swap is kept.
                    Dim newtrig0 As New dtmTriangle(v0, edg.v0, v1, mid)
                    newtrig0.type = 1
                    Dim newtrig1 As New dtmTriangle(v0, edg.v1, v1, mid + 1)
                    newtrig1.type = 1
                    Dim newarea0 As Double = newtrig0.getArea(Me.terrainIsoPoints)
                    Dim newarea1 As Double = newtrig1.getArea(Me.terrainIsoPoints)

                    Dim a1 As Double = newarea0 + newarea1
                    ' A new triangle under 0.01 in area is treated as degenerate and the swap is
                    ' refused.
                    If (newarea0 < 0.01) Or (newarea1 < 0.01) Then
                        failCount += 1
                    ElseIf (Math.Abs(a1 - a0)) < 0.01 Then
                        newtrig0.sortTriangleVectors(Me.terrainIsoPoints)
                        newtrig1.sortTriangleVectors(Me.terrainIsoPoints)
                        newtrig0.setInBoundary(Me.terrainIsoPoints, Me.boundary)
                        newtrig1.setInBoundary(Me.terrainIsoPoints, Me.boundary)
                        'triggers unregister edges
                        triangleDictionary(tr0).unregisterEdges(Me.edgeDictionary)
                        triangleDictionary(tr1).unregisterEdges(Me.edgeDictionary)

                        idsToBeForgotten.Add(triangleDictionary(tr0).id)
                        idsToBeForgotten.Add(triangleDictionary(tr1).id)

                        'triggers actual flipping
                        triangleDictionary.Add(newtrig0.id, newtrig0)
                        triangleDictionary.Add(newtrig1.id, newtrig1)

                        newtrig0.registerEdges(Me.edgeDictionary)
                        newtrig1.registerEdges(Me.edgeDictionary)
                        edg.tagged = True
                    Else
                        failCount += 1
                    End If
                End If
            End If
        Next
        ' Removal waits until every listed edge has been handled, so triangleDictionary is not
        ' changed while edge lookups still refer to the old ids.
        For Each trgid As Int32 In idsToBeForgotten
            triangleDictionary.Remove(trgid)
        Next
        ' Rebuilding from the final triangles drops edge entries left with no triangle and resets
        ' isAffected on every edge.
        Call populateEdgeDictionary()
        cacheDirty = True
        Return failCount
    End Function

    ''' <summary>
    ''' Exports only active triangles but every vertex, so the result can still hold points used by
    ''' no exported triangle.
    ''' </summary>
    Friend Function generateDTMlite() As sDtmLite
        Dim dtmOutput As New sDtmLite
        For Each ktrig As KeyValuePair(Of Int32, dtmTriangle) In triangleDictionary
            Dim t As dtmTriangle = ktrig.Value
            If Not t.isActive Then Continue For
            Dim l As sDtmTriangleL = t.getLiteTriangle
            dtmOutput.triangleList.Add(l)
        Next
        For Each k As KeyValuePair(Of Int32, sIsoVertex) In terrainIsoPoints
            Dim v As sIsoVertex = k.Value
            Dim b As New sDtmVertexL
            b.id = v.id
            b.name = v.name
            b.x = v.x
            b.y = v.y
            b.z = v.z
            dtmOutput.vertexList.Add(b)
        Next
        dtmOutput.initialize()
        Return dtmOutput
    End Function

    ''' <summary>
    ''' Computes a straight contour segment for each contour level that crosses each triangle; it
    ''' needs each triangle's vertices sorted by height, which Triangulate and importFromDTMlite
    ''' ensure.
    ''' </summary>
    Friend Sub calculateIso()
        If Not fl_DTMcalculated Then Exit Sub
        Dim iso As Double = isodiastash

        Dim l As New List(Of sIsoSegment)
        Dim l2 As New List(Of sIsoVertex)
        Dim lastverno As Int64 = 0
        For Each item As KeyValuePair(Of Int32, dtmTriangle) In triangleDictionary
            Dim triang As dtmTriangle = item.Value
            ' The first level strictly above the lowest vertex.
            Dim lowestLevel As Double = Me.getAboveIsoHt(terrainIsoPoints(triang.v0).z, iso)
            ' The small allowance keeps a level equal to highestLevel inside the Double loop
            ' despite rounding. Example: heights 10, 11.2 and 12.3 with interval 0.5 give the
            ' levels 10.5, 11.0, 11.5 and 12.0.
            Dim highestLevel As Double = Me.getBelowIsoHt(terrainIsoPoints(triang.v2).z, iso) + (iso * 0.001)

            For ht As Double = lowestLevel To highestLevel Step iso
                Dim is1 As New sIsoSegment
                ' The long edge v0–v2 spans every level of the triangle, so one end of each
                ' segment is always on it.
                Dim pt0 As sIsoVertex = getHtpt(terrainIsoPoints(triang.v0), terrainIsoPoints(triang.v2), ht)
                l2.Add(pt0)
                ' Each segment adds two vertices to l2, and lastverno matches their positions
                ' there, so v0 and v1 index isoVertex directly.
                is1.v0 = lastverno
                lastverno += 1

                ' Below v1 the other end lies on v0–v1, otherwise on v1–v2; in the example, 10.5
                ' and 11.0 use v0–v1 while 11.5 and 12.0 use v1–v2.
                If ht < terrainIsoPoints(triang.v1).z Then
                    Dim ptv As sIsoVertex = getHtpt(terrainIsoPoints(triang.v0), terrainIsoPoints(triang.v1), ht)
                    l2.Add(ptv)
                    is1.fillP = triang.v0
                    is1.v1 = lastverno
                Else
                    Dim ptv As sIsoVertex = getHtpt(terrainIsoPoints(triang.v1), terrainIsoPoints(triang.v2), ht)
                    l2.Add(ptv)
                    is1.fillP = triang.v2
                    is1.v1 = lastverno
                End If
                is1.parentTri = triang.id
                lastverno += 1
                l.Add(is1)
            Next

        Next
        maxIsoSeg = l.Count
        maxIsoVer = lastverno
        isoSeg = l
        isoVertex = l2
        fl_drawIso = True
        cacheDirty = True
    End Sub

    ''' <summary>
    ''' Links contour segments whose end points coincide by setting prevSeg and nextSeg to indices
    ''' in isoSeg, comparing every pair, so the cost grows with the square of the segment count.
    ''' </summary>
    Public Function generateIsoPoly()
        Dim taggedVertexArray() As Int16 = New Int16(Me.maxIsoVer) {}
        Dim outlist As New List(Of sPolylineType)
        ' This reset works through For Each only because sIsoSegment is a class; with a Structure
        ' the writes would go to copies.
        For Each t As sIsoSegment In Me.isoSeg
            t.nextSeg = -1
            t.prevSeg = -1
            t.tagged = 0
        Next

        For i As Integer = 0 To Me.isoSeg.Count - 1
            For j As Integer = 0 To Me.isoSeg.Count - 1
                ' tagged counts the links a segment already has; one with two links takes no more.
                If (Me.isoSeg(j).tagged > 1) Then Continue For
                If (Me.isoSeg(i) Is Me.isoSeg(j)) Then Continue For
                If (Me.isoSeg(i).prevSeg < 0) Then
                    ' Two segments that start at the same point each record the other as prevSeg,
                    ' so linked chains are not consistently oriented.
                    If (isSamePoint(Me.isoSeg(i).v0, Me.isoSeg(j).v0)) Then
                        Me.isoSeg(i).prevSeg = j
                        Me.isoSeg(j).prevSeg = i
                        Me.isoSeg(i).tagged += 1
                        Me.isoSeg(j).tagged += 1

                    ElseIf (isSamePoint(Me.isoSeg(i).v0, Me.isoSeg(j).v1)) Then
                        Me.isoSeg(i).prevSeg = j
                        Me.isoSeg(j).nextSeg = i
                        Me.isoSeg(i).tagged += 1
                        Me.isoSeg(j).tagged += 1
                    End If
                End If
                If (Me.isoSeg(i).nextSeg < 0) Then
                    If (isSamePoint(Me.isoSeg(i).v1, Me.isoSeg(j).v0)) Then
                        Me.isoSeg(i).nextSeg = j
                        Me.isoSeg(j).prevSeg = i
                        Me.isoSeg(i).tagged += 1
                        Me.isoSeg(j).tagged += 1
                    ElseIf (isSamePoint(Me.isoSeg(i).v1, Me.isoSeg(j).v1)) Then
                        Me.isoSeg(i).nextSeg = j
                        Me.isoSeg(j).nextSeg = i
                        Me.isoSeg(i).tagged += 1
                        Me.isoSeg(j).tagged += 1
                    End If
                End If
            Next
        Next
        cacheDirty = True
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the entity cache only when something changed since the last render.
    ''' </summary>
    Public Sub drawTriangles(ByRef surf As Graphics, ByRef state As classDisplayState)
        If cacheDirty Then Me.render()
        dtmBlock.drawGDI(surf, state)

    End Sub

    Public Sub drawIso(ByRef surf As Graphics, ByRef state As classDisplayState)
        ' A width of 0 makes GDI+ draw one pixel wide at any zoom.
        Dim isoPen = New Pen(Color.OrangeRed, 0.0)
        If Not IsNothing(isoSeg) Then
            For Each ln As sIsoSegment In isoSeg

                surf.DrawLine(isoPen, isoVertex(ln.v0).convert2screenPointF(), isoVertex(ln.v1).convert2screenPointF())
            Next
        End If
        isoPen.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds dtmBlock from scratch: source breakline polylines, then triangle edges and
    ''' triangles when a model exists, then breakline edges, the boundary and finally the block
    ''' holding the triangle entities.
    ''' </summary>
    Public Sub render()
        dtmBlock = New classEntitiesCollection

        triangleEntities = New sSimpleBlock("TRIANGLES", "ByLayer")
        For Each lines As sPolylineType In breaklineEntitiesSource
            dtmBlock.addPolyline(lines)
        Next
        If (Me.fl_DTMcalculated) Then
            For Each kvp As KeyValuePair(Of edgeKey, dtmEdge) In edgeDictionary
                Dim lin As slineType = kvp.Value.getEdgeLine(terrainIsoPoints)
                ' A side with an empty triangle slot lies on the hull.
                If ((kvp.Value.trig(0) = -1) Or (kvp.Value.trig(1) = -1)) Then 'for hull edges
                    lin.color = 4 'cyan
                    lin.lineWeight = 30
                Else
                    lin.color = 8 'gray
                    lin.lineType = "DASH"
                End If
                ' Crossing edges found by getAffectedEdges override the hull and interior style.
                If kvp.Value.isAffected Then
                    lin.color = 3
                    lin.lineType = "CONTINUOUS"
                    lin.lineWeight = 40
                End If
                triangleEntities.addEntity(lin, False).layer = "EDGES"
            Next
            If fl_drawTri Then
                For Each item As KeyValuePair(Of Int32, dtmTriangle) In triangleDictionary
                    Dim trgc As dtmTriangle = item.Value
                    Dim polytrig As sPolylineType = trgc.getTrianglePoly(terrainIsoPoints)
                    ' Inactive triangles get a style but are not added to triangleEntities, so
                    ' they are not drawn.
                    If Not trgc.isActive Then
                        polytrig.color = 9
                        polytrig.lineType = "DASH"
                    Else
                        Dim LayerNm As String = "C"
                        If trgc.type = 1 Then
                            polytrig.color = 140
                            LayerNm = "N"
                        ElseIf trgc.type = 2 Then
                            polytrig.color = 197
                            LayerNm = "I"
                        End If

                        triangleEntities.addEntity(polytrig, False)
                    End If
                Next
            End If
        End If
        For Each item1 As KeyValuePair(Of edgeKey, dtmEdge) In breakLines
            Dim bk As obbeNia.classDTM.dtmEdge = item1.Value
            Try
                ' A breakline with a negative id gives Nothing here; the resulting exception is
                ' caught and that breakline is skipped.
                Dim bkLine = bk.getEdgeLine(terrainIsoPoints)
                bkLine.color = 6
                triangleEntities.addEntity(bkLine, False).layer = "BREAKLINES"
                ' A small circle marks the first end of each breakline.
                triangleEntities.addEntity(New sCircleType(bkLine.vertex(0), 0.2), False).layer = "BREAKLINES"
            Catch ex As Exception
            End Try
        Next
        If Me.boundary IsNot Nothing Then
            Dim bndry As New sPolylineType("TRIANGLES", 2)
            bndry.closed = True
            bndry.lineWeight = 50
            bndry.addVertexArray(boundary.vertex)
            dtmBlock.addPolyline(bndry)
        End If
        dtmBlock.addSimpleBlock(triangleEntities)
        cacheDirty = False
    End Sub

    ''' <summary>
    ''' Compares two contour vertices by position within epsilon on all three axes, since segments
    ''' from adjacent triangles compute the shared point separately.
    ''' </summary>
    Public Function isSamePoint(ByVal v0 As Int64, ByVal v1 As Int64)
        If (Math.Abs(isoVertex(v0).x - isoVertex(v1).x) > epsilon) Then Return False
        If (Math.Abs(isoVertex(v0).y - isoVertex(v1).y) > epsilon) Then Return False
        If (Math.Abs(isoVertex(v0).z - isoVertex(v1).z) > epsilon) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Serves the sorted index, which was built with Me as its point provider.
    ''' </summary>
    Public Function getPointByIndex(ByVal index As Integer) As searchableByPosition Implements vertexProvider.getPointByIndex
        Return terrainIsoPoints(index)
    End Function

    Public Function getPointIndicesList() As List(Of Integer) Implements vertexProvider.getPointIndicesList
        Return terrainIsoPoints.Keys.ToList
    End Function

    ''' <summary>
    ''' Linear interpolation along p1–p2 to height ht. Example: p1.z = 10, p2.z = 12, ht = 10.5
    ''' gives h/dz = -0.5 / -2 = 0.25, a point a quarter of the way from p1.
    ''' </summary>
    Public Function getHtpt(ByVal p1 As obbeNia.sVertexType, ByVal p2 As obbeNia.sVertexType, ByVal ht As Double) As sIsoVertex
        Dim ptout As New sIsoVertex
        Dim dz As Double = p1.z - p2.z
        Dim h As Double = p1.z - ht
        ' On a flat edge the fraction is undefined, so p1's plan position is returned with name
        ' "N/A".
        If (Math.Abs(dz) < (0.00000001)) Then
            ptout.name = "N/A"
            ptout.x = p1.x
            ptout.y = p1.y
            ptout.z = ht
            Return ptout
        End If
        ptout.x = p1.x + (h / dz) * (p2.x - p1.x)
        ptout.y = p1.y + (h / dz) * (p2.y - p1.y)
        ptout.z = ht
        Return ptout
    End Function

    ''' <summary>
    ''' Example: 12.3 with interval 0.5 gives 12.0 + 0.5 = 12.5. An exact multiple such as 12.0 also
    ''' gives 12.5. The remainder is taken upward from the multiple below, so -12.3 gives -12.0.
    ''' </summary>
    Public Function getAboveIsoHt(ByVal ht As Double, ByVal isodiastash As Double) As Double
        Return ht - (((ht Mod isodiastash) + isodiastash) Mod isodiastash) + isodiastash
    End Function

    ''' <summary>
    ''' Goes down to the interval and then rounds to two decimals. Example: 13.8 with interval 0.5
    ''' gives 13.5, and -13.8 gives -14.0.
    ''' </summary>
    Public Function getBelowIsoHt(ByVal ht As Double, ByVal isodiastash As Double) As Double
        Return Convert.ToInt32(((ht - (((ht Mod isodiastash) + isodiastash) Mod isodiastash)) * 100)) / 100
    End Function

    ''' <summary>
    ''' Scales ht between htMin and htMax to 0 to 200 and offsets the channels; htMin gives (20, 50,
    ''' 0) and htMax gives (220, 250, 200).
    ''' </summary>
    Public Function getColorBetween(ByVal ht As Double, ByVal htMin As Double, ByVal htMax As Double) As SolidBrush
        Dim clrBase As Integer = CInt(200 * ((ht - htMin) / (htMax - htMin)))
        Return New SolidBrush(Color.FromArgb(255, clrBase + 20, clrBase + 50, clrBase))
    End Function

    ''' <summary>
    ''' True when the 2D cross product of (p1 - p3) and (p2 - p3) is negative, meaning p1 lies on
    ''' one fixed side of the line through p2 and p3.
    ''' </summary>
    Public Function HalfPlaneSign(ByVal p1 As sVertexType, ByVal p2 As sVertexType, ByVal p3 As sVertexType) As Boolean
        If ((p1.x - p3.x) * (p2.y - p3.y) - (p2.x - p3.x) * (p1.y - p3.y)) < 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inside when the point lies on the same side of all three edges. Example: triangle (0,0),
    ''' (1,0), (0,1) and point (0.2, 0.2) give products 0.2, 0.6 and 0.2, all False, so the point is
    ''' inside.
    ''' </summary>
    Public Function pointInTriangle(ByVal pt As sVertexType, ByVal v1 As sVertexType, ByVal v2 As sVertexType, ByVal v3 As sVertexType) As Boolean
        Dim b1 As Boolean = HalfPlaneSign(pt, v1, v2)
        Dim b2 As Boolean = HalfPlaneSign(pt, v2, v3)
        Dim b3 As Boolean = HalfPlaneSign(pt, v3, v1)

        Return ((b1 = b2) And (b2 = b3))
    End Function

    ''' <summary>
    ''' Sign of the cross product of (x2 - x1, y2 - y1) with (xp - x1, yp - y1): -1 for a positive
    ''' value, 0 on the line, 1 otherwise.
    ''' </summary>
    Private Function WhichSide(ByVal xp As Double, ByVal yp As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Integer
        Dim t As Double
        t = (yp - y1) * (x2 - x1) - (y2 - y1) * (xp - x1)
        If t > 0 Then Return -1
        If t = 0 Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' Writes a DXF 3DFACE entity for one triangle of the triangulator's own array, not of
    ''' triangleDictionary; group codes 10–13 with 20–23 and 30–33 give four corners, and the third
    ''' corner is repeated as the fourth to make a triangle.
    ''' </summary>
    Public Function triangleToFaceDXF(ByVal triangleNo) As String
        Dim outstr As String = System.Environment.NewLine
        Dim trigstr As String = ""
        trigstr &= "  0" & outstr
        trigstr &= "3DFACE" & outstr
        trigstr &= "  8" & outstr
        trigstr &= "3D_TRIANGLES" & outstr
        trigstr &= " 10" & outstr
        ' Invariant culture keeps '.' as the decimal separator whatever the machine's locale.
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v0).x.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 20" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v0).y.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 30" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v0).z.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 11" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v1).x.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 21" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v1).y.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 31" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v1).z.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 12" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v2).x.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 22" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v2).y.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 32" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v2).z.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 13" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v2).x.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 23" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v2).y.ToString(CultureInfo.InvariantCulture) & outstr
        trigstr &= " 33" & outstr
        trigstr &= terrainIsoPoints(delaunyTriangulator.triangles(triangleNo).v2).z.ToString(CultureInfo.InvariantCulture) & outstr
        Return trigstr
    End Function

    'DATA STRUCTURES
    Public Class sIsoVertex
        Inherits sVertexType
        Implements searchableByPosition

        Friend Property id As Integer
        Friend Property name As String

        ''' <summary>
        ''' The lists are created per instance; clone below copies references only, so a clone
        ''' shares them with the original.
        ''' </summary>
        Friend Property duplicateOf As Int32
        Friend Property belongsToDtmEdge As New List(Of Int32)
        Friend Property belongsToIsoEdge As New List(Of Int32)
        Friend Property belongsToTriangle As New List(Of Int32)
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Copies position and name only; id is left for the caller to assign.
        ''' </summary>
        Public Sub New(ByVal fromVer As obbeNia.sTopoPointType)
            x = fromVer.position.x
            y = fromVer.position.y
            z = fromVer.position.z
            name = fromVer.name
        End Sub

        ''' <summary>
        ''' With ignoreZ the height becomes 0, which is how getTrianglePoly gets plan-view polygons
        ''' for area, centroid and boundary tests.
        ''' </summary>
        Friend Overloads Function getPositionVertex(ByVal ignoreZ As Boolean) As sVertexType
            If ignoreZ Then
                Return New sVertexType(x, y, 0)
            Else
                Return New sVertexType(x, y, z)
            End If
        End Function

        Friend Overloads Function clone() As sIsoVertex
            Return MemberwiseClone()
        End Function

        ''' <summary>
        ''' Returns the vertex itself, not a copy.
        ''' </summary>
        Public Function getPosition() As sVertexType Implements searchableByPosition.getPosition
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' A contour piece: v0 and v1 index isoVertex, fillP is the triangle vertex on the low or high
    ''' side, and prevSeg, nextSeg and tagged are filled in by generateIsoPoly.
    ''' </summary>
    Friend Class sIsoSegment
        Friend v0 As Int64
        Friend v1 As Int64
        Friend parentTri As Int64
        Friend fillP As Int64
        Friend prevSeg As Int64 = -1
        Friend nextSeg As Int64 = -1
        Friend tagged As Integer = 0
    End Class

    ''' <summary>
    ''' Undirected edge identity: storing the smaller id first makes A–B and B–A equal keys, and
    ''' structure equality compares both fields.
    ''' </summary>
    Public Structure edgeKey
        Private _v0 As Int32
        Public Property v0() As Int32
            Get
                Return _v0
            End Get
            Set(ByVal value As Int32)
                _v0 = value
            End Set
        End Property
        Private _v1 As Int32
        Public Property v1() As Int32
            Get
                Return _v1
            End Get
            Set(ByVal value As Int32)
                _v1 = value
            End Set
        End Property
        'The constructor takes care of the p1<p2 sorting
        Public Sub New(ByVal vv0 As Int32, ByVal vv1 As Int32)
            If vv0 <= vv1 Then
                v0 = vv0
                v1 = vv1
            Else
                v0 = vv1
                v1 = vv0
            End If
        End Sub

    End Structure

    ''' <summary>
    ''' trig holds up to two triangle ids, with -1 for an empty slot; a hull side keeps one slot
    ''' empty.
    ''' </summary>
    Friend Class dtmEdge
        Friend v0 As Int64
        Friend v1 As Int64
        Friend trig() As Int32 = {-1, -1}
        Friend tagged As Boolean = True
        Friend isAffected As Boolean = False
        Friend isSatisfied As Boolean = False
        Public Sub New(ByVal vv0 As Int32, ByVal vv1 As Int32)
            v0 = vv0
            v1 = vv1
        End Sub

        Friend Function getEdgeLine(ByRef terrainPoints As Dictionary(Of Int32, sIsoVertex)) As slineType
            If (v0 < 0) Or (v1 < 0) Then
                Return Nothing
            Else
                Return New slineType(terrainPoints(v0), terrainPoints(v1), "TRIANGLES", 5)
            End If
        End Function


        ''' <summary>
        ''' Refuses a triangle that is already recorded and a third triangle; the first free slot is
        ''' filled in order.
        ''' </summary>
        Friend Function addToTriangle(ByVal index As Int32) As Boolean
            If (trig(0) = index Or trig(1) = index) Then Return False
            If (trig(0) > -1 And trig(1) > -1) Then
                Return False
            End If
            If (trig(0) > -1) Then
                trig(1) = index
            Else
                trig(0) = index
            End If
            Return True
        End Function

        Friend Function getKey() As edgeKey
            Return New edgeKey(v0, v1)
        End Function

        ''' <summary>
        ''' Shifts the second slot forward so occupied slots stay first; if the id is absent nothing
        ''' changes and the function returns False by default.
        ''' </summary>
        Friend Function removeFromTriangle(ByVal index As Int32) As Boolean
            If (trig(0) = index) Then
                trig(0) = trig(1)
                trig(1) = -1
                Return True
            End If
            If (trig(1) = index) Then
                trig(1) = -1
                Return True
            End If
        End Function
    End Class

    Friend Class dtmTriangle
        Friend v0 As Int64
        Friend v1 As Int64
        Friend v2 As Int64
        Friend id As Int32
        Friend type As Integer = 0
        Friend isActive As Boolean = True
        Public Sub New(ByVal vv0 As Int32, ByVal vv1 As Int32, ByVal vv2 As Int32, ByVal trigID As Int32)
            v0 = vv0
            v1 = vv1
            v2 = vv2
            id = trigID
        End Sub

        Public Sub New(ByVal inTrig As classDelaunay.sTriangle, ByVal trigID As Int32)
            v0 = inTrig.v0
            v1 = inTrig.v1
            v2 = inTrig.v2
            id = trigID
        End Sub

        ''' <summary>
        ''' Four compare-and-swap steps order the vertices by height, lowest first. Example: heights
        ''' (5, 3, 4) become (4, 3, 5) after the second step and (3, 4, 5) after the third.
        ''' Reordering can reverse the winding of the triangle.
        ''' </summary>
        Public Sub sortTriangleVectors(ByRef terrainPoints As Dictionary(Of Int32, sIsoVertex))
            Dim t As Int64
            If terrainPoints(v2).z < terrainPoints(v1).z Then
                t = v1
                v1 = v2
                v2 = t
            End If
            If terrainPoints(v2).z < terrainPoints(v0).z Then
                t = v0
                v0 = v2
                v2 = t
            End If
            If terrainPoints(v1).z < terrainPoints(v0).z Then
                t = v0
                v0 = v1
                v1 = t
            End If
            If terrainPoints(v2).z < terrainPoints(v1).z Then
                t = v1
                v1 = v2
                v2 = t
            End If
        End Sub

        ''' <summary>
        ''' Sides 0, 1 and 2 are v0–v1, v1–v2 and v2–v0; any other index gives the key (0, 0).
        ''' </summary>
        Friend Function getEdgeKey(ByVal edgeIndex As Int32) As edgeKey
            If edgeIndex = 0 Then
                Return New edgeKey(v0, v1)
            ElseIf edgeIndex = 1 Then
                Return New edgeKey(v1, v2)
            ElseIf edgeIndex = 2 Then
                Return New edgeKey(v2, v0)
            End If
            Return New edgeKey(0, 0)
        End Function

        Friend Function getEdge(ByVal edgeIndex As Int32) As dtmEdge
            If edgeIndex = 1 Then
                Return New dtmEdge(v1, v2)
            ElseIf edgeIndex = 2 Then
                Return New dtmEdge(v2, v0)
            Else
                Return New dtmEdge(v0, v1)
            End If
        End Function

        ''' <summary>
        ''' The first triangle on a side creates its entry and the second adds its id to it; getEdge
        ''' and getEdgeKey must number the sides the same way.
        ''' </summary>
        Friend Sub registerEdges(ByRef edgeDictionary As Dictionary(Of edgeKey, dtmEdge))
            For ind = 0 To 2
                Dim k As edgeKey = getEdgeKey(ind)
                If edgeDictionary.ContainsKey(k) Then
                    edgeDictionary(k).addToTriangle(id)
                Else
                    Dim ed As dtmEdge = getEdge(ind)
                    ed.addToTriangle(Me.id)
                    edgeDictionary.Add(k, ed)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Frees this triangle's slot on each side but leaves the entries in place, even when both
        ''' slots end up empty.
        ''' </summary>
        Friend Sub unregisterEdges(ByRef edgeDictionary As Dictionary(Of edgeKey, dtmEdge))
            For ind = 0 To 2
                Dim k As edgeKey = getEdgeKey(ind)
                If edgeDictionary.ContainsKey(k) Then
                    edgeDictionary(k).removeFromTriangle(Me.id)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Counts the triangle vertices that match the edge's ends; with fewer than two matches the
        ''' edge is not a side of this triangle and -1 is returned, otherwise the first unmatched
        ''' vertex is returned.
        ''' </summary>
        Friend Function getOppositeVertex(ByRef edge As dtmEdge) As Int32
            Dim trl() As Int32 = {v0, v1, v2}
            Dim tags() As Int32 = {0, 0, 0}
            For j = 0 To 2
                If (trl(j) = edge.v0) Or (trl(j) = edge.v1) Then tags(j) += 1
            Next
            If (tags(0) + tags(1) + tags(2) < 2) Then
                Return -1
            End If
            For k = 0 To 2
                If tags(k) = 0 Then Return trl(k)
            Next
        End Function

        Friend Function getTrianglePoly(ByRef terrainPoints As Dictionary(Of Int32, sIsoVertex)) As sPolylineType
            Dim l As New sPolylineType("TRIANGLES", 5)
            l.addVertex(terrainPoints(v0).getPositionVertex(True))
            l.addVertex(terrainPoints(v1).getPositionVertex(True))
            l.addVertex(terrainPoints(v2).getPositionVertex(True))
            l.closed = True
            Return l
        End Function

        Friend Overloads Function getCentroid(ByRef terrainPoints As Dictionary(Of Int32, sIsoVertex)) As sVertexType
            Return Me.getTrianglePoly(terrainPoints).getCentroid
        End Function

        Friend Overloads Function getArea(ByRef terrainPoints As Dictionary(Of Int32, sIsoVertex)) As Double
            Return Me.getTrianglePoly(terrainPoints).getArea
        End Function

        ''' <summary>
        ''' With no boundary, isActive is left as it was; otherwise the plan centroid decides it.
        ''' </summary>
        Friend Function setInBoundary(ByRef terrainPoints As Dictionary(Of Int32, sIsoVertex), ByVal boundary As sPolylineType) As Boolean
            'returns true if triangle belongs within the boundary, false if not
            If boundary IsNot Nothing Then
                Dim cent As sVertexType = Me.getCentroid(terrainPoints)
                If Not boundary.containsVertex(cent, False) Then
                    Me.isActive = False
                Else
                    Me.isActive = True
                End If
            End If
            Return Me.isActive
        End Function

        Friend Function getLiteTriangle()
            Dim l As New sDtmTriangleL
            l.v0 = v0
            l.v1 = v1
            l.v2 = v2
            l.id = id
            l.isActive = isActive
            Return l
        End Function
    End Class
End Class
