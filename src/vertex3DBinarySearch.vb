''' <summary>
''' Keeps three lists of point ids, each ordered by one coordinate, for binary search. Positions
''' are read live from the provider. Run generateSortedLists again after points are added,
''' removed or moved, or the sort order no longer holds.
''' </summary>
Class vertex3DBinarySearch
    Private pointRef As vertexProvider

    Friend sortedX As New List(Of Integer)
    Friend sortedY As New List(Of Integer)
    Friend sortedZ As New List(Of Integer)

    Public Sub New(ByRef vertexProviderReference As vertexProvider)
        pointRef = vertexProviderReference
    End Sub

    ''' <summary>
    ''' Example: id 5 at (2, 1, 0) and id 7 at (1, 3, 0) give sortedX = [7, 5] and sortedY = [5,
    ''' 7]. List.Sort is not stable, so ids with equal coordinates may come out in any order.
    ''' </summary>
    Friend Function generateSortedLists()
        'create an indexedVertex list with pointIndexes
        Dim indexedVertices = New List(Of indexedVertex)
        Dim pointIndices = pointRef.getPointIndicesList
        For Each index In pointIndices
            Dim idxpt As New indexedVertex(pointRef.getPointByIndex(index), index)
            'For each vertex3D in pointRef.pointlist: create a new indexedVertex
            indexedVertices.Add(idxpt)
        Next

        Dim sortedXList As New List(Of Integer)
        Dim sortedYList As New List(Of Integer)
        Dim sortedZList As New List(Of Integer)

        'sort indexedvertices by .x property
        indexedVertices.Sort(Function(p1, p2) p1.x.CompareTo(p2.x))
        'add points sorted by .x to the xsorted list
        For Each ixVer In indexedVertices
            sortedXList.Add(ixVer.id)
        Next

        'sort indexedvertices by .y property
        indexedVertices.Sort(Function(p1, p2) p1.y.CompareTo(p2.y))
        'add points sorted by .y to the ysorted list
        For Each ixVer In indexedVertices
            sortedYList.Add(ixVer.id)
        Next

        'sort indexedvertices by .z property
        indexedVertices.Sort(Function(p1, p2) p1.z.CompareTo(p2.z))
        'add points sorted by .z to the zsorted list
        For Each ixVer In indexedVertices
            sortedZList.Add(ixVer.id)
        Next

        'set properties of this instance
        sortedX = sortedXList
        ' The fields are replaced only after all three lists are built, and flagInitialized is
        ' set last.
        sortedY = sortedYList
        sortedZ = sortedZList

        flagInitialized = True
    End Function

    Friend flagInitialized As Boolean = False

    ''' <summary>
    ''' coordindex must be 0, 1 or 2 for x, y or z; any other value returns 0. index is a
    ''' position in the sorted list, not a point id.
    ''' </summary>
    Public Function getXYZsortedVal(index As Integer, coordindex As Integer) As Double
        Select Case coordindex
            Case 0
                Return pointRef.getPointByIndex(sortedX.Item(index)).getPosition().x
            Case 1
                Return pointRef.getPointByIndex(sortedY.Item(index)).getPosition().y
            Case 2
                Return pointRef.getPointByIndex(sortedZ.Item(index)).getPosition().z

        End Select

    End Function

    ''' <summary>
    ''' Maps a sorted position back to a point id. Any coordindex other than 0, 1 or 2 returns
    ''' 0.
    ''' </summary>
    Friend Function getXYZsortedIndex(index As Integer, coordindex As Integer) As Integer
        Select Case coordindex
            Case 0
                Return sortedX.Item(index)
            Case 1
                Return sortedY.Item(index)
            Case 2
                Return sortedZ.Item(index)

        End Select
    End Function

    ''' <summary>
    ''' Returns a position in the list sorted by coordindex, or -1 if nothing matches. A value
    ''' matches when it lies strictly within tolerance of target. For example, target 2 with
    ''' tolerance 0.0001 accepts 1.99995.
    ''' </summary>
    Public Function findFirstMatchingIndex(target As Double, coordindex As Integer, Optional tolerance As Double = 0.0001) As Integer
        Dim hitIndex = -1

        'use binary search to find the first matching point
        Dim lo = 0
        ' All three lists hold the same ids, so sortedX.Count is the length for every
        ' coordinate.
        Dim hi = sortedX.Count - 1

        Dim mid As Integer
        Do While lo <= hi
            ' "/" gives a Double, which is rounded to the nearest even Integer. For example,
            ' (1 + 2) / 2 = 1.5 becomes 2. The result stays within lo..hi, so the range
            ' shrinks each pass.
            mid = (lo + hi) / 2

            Dim value = getXYZsortedVal(mid, coordindex)
            Dim diff = Math.Abs(target - value)

            If diff < tolerance Then
                'set the hitIndex
                hitIndex = mid
                Exit Do
            ElseIf target < value Then
                hi = mid - 1
            Else
                lo = mid + 1
            End If
        Loop

        If hitIndex > 0 Then
            'we've an initial hit, but we can't assume we have the first matching value in the list
            '(e.g. if search terms are "2" and sortedList is "1112222234")

            'search backwards and move the hitIndex if possible
            For i = mid - 1 To 0 Step -1
                Dim value = getXYZsortedVal(i, coordindex)
                Dim diff = Math.Abs(target - value)

                If diff < tolerance Then
                    'set the new hitIndex
                    hitIndex = i
                Else
                    Exit For
                End If
            Next
        End If

        Return hitIndex

    End Function

    ''' <summary>
    ''' Returns point ids in sorted order, from the first match of startTarget (or the first value
    ''' above it) up to endTarget + tolerance. A hitList of Nothing means no filter, while an
    ''' empty hitList filters out every point. hitList is only read.
    ''' </summary>
    Friend Function findAllMatchingIndexRange(startTarget As Double, endTarget As Double, coordindex As Integer, ByRef hitList As List(Of Integer), Optional tolerance As Double = 0.0001) As List(Of Integer)
        'use binary search to find the first matching point index on the given coordinate
        Dim hitListRange As New List(Of Integer)
        Dim firstIndex = findFirstMatchingIndex(startTarget, coordindex, tolerance)
        ' With no value at startTarget the range starts at the first value above it, if that is
        ' still within endTarget.
        If firstIndex = -1 Then firstIndex = Enumerable.Range(0, sortedX.Count).Where(Function(i) getXYZsortedVal(i, coordindex) > startTarget And getXYZsortedVal(i, coordindex) <= endTarget + tolerance).DefaultIfEmpty(-1).First()

        If firstIndex > -1 Then
            'check if the found firstIndex is within the last available hitList values
            If hitList IsNot Nothing Then
                If hitList.Contains(getXYZsortedIndex(firstIndex, coordindex)) Then
                    'add the index of the point with the matching coordinate
                    hitListRange.Add(getXYZsortedIndex(firstIndex, coordindex))
                End If
            Else
                'existing hitList is empty, add the point
                hitListRange.Add(getXYZsortedIndex(firstIndex, coordindex))
            End If

            'then loop upwards until the coordinate exceeds the end target
            Dim upIndex = firstIndex + 1
            While upIndex < sortedX.Count
                Dim value = getXYZsortedVal(upIndex, coordindex)
                ' The upper bound is inclusive and widened by tolerance. For example,
                ' endTarget 5 with tolerance 0.01 accepts values up to 5.01.
                If value <= endTarget + tolerance Then
                    'check if the found upIndex is within the last available hitList values
                    Dim foundIndex = getXYZsortedIndex(upIndex, coordindex)
                    'add point if hitlist empty or contains foundindex
                    If hitList IsNot Nothing Then
                        ' Contains is a linear scan, so each step costs the length of hitList.
                        If hitList.Contains(foundIndex) Then
                            hitListRange.Add(foundIndex)
                        End If
                    Else
                        hitListRange.Add(foundIndex)
                    End If

                    'up index hit: increment
                    upIndex += 1
                Else
                    Exit While
                End If
            End While
        End If
        Return hitListRange
    End Function

    ''' <summary>
    ''' Tolerance applies to each axis separately, so a match lies in a box of side 2 ×
    ''' tolerance around the point. Returns the first id in the order of the last filtered axis,
    ''' or -1. With flag3Dsearch False, Z is ignored.
    ''' </summary>
    Friend Function findPointID(X As Double, Y As Double, Z As Double, flag3Dsearch As Boolean, Optional tolerance As Double = 0.0001) As Integer
        'find a matching point for the 3 coordinates specified, within tolerance

        'create subset of .x coordinate matches
        Dim candidateX = findAllMatchingIndexRange(X, X, 0, Nothing, tolerance)
        'create subset of .y coordinate matches from the X-subset
        Dim candidateXY = findAllMatchingIndexRange(Y, Y, 1, candidateX, tolerance)
        'create subset of .z coordinate matches from the XY-subset
        Dim candidateXYZ As List(Of Integer)

        If flag3Dsearch Then
            candidateXYZ = findAllMatchingIndexRange(Z, Z, 2, candidateXY, tolerance)
        Else
            candidateXYZ = candidateXY
        End If

        'if 1 or more candidates found, set the first candidate as the hit
        If candidateXYZ.Count > 0 Then
            Return candidateXYZ.Item(0)
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Min and Max normalise the corners, so p1 and p2 may be given in any order. The X and Y
    ''' bounds use a tolerance of 0.01, and Z uses 0.0001.
    ''' </summary>
    Friend Function findPointsInRange(ByRef p1 As sVertexType, p2 As sVertexType, flag3Dsearch As Boolean) As List(Of Integer)
        'use binary search to find all points in the "rectangular box" delineated by p1 and p2
        'box boundaries on X-coordinate
        Dim p1X = Math.Min(p1.x, p2.x)
        Dim p2X = Math.Max(p1.x, p2.x)
        'box boundaries on Y-coordinate
        Dim p1Y = Math.Min(p1.y, p2.y)
        Dim p2Y = Math.Max(p1.y, p2.y)
        'box boundaries on Z-coordinate
        Dim p1Z = Math.Min(p1.z, p2.z)
        Dim p2Z = Math.Max(p1.z, p2.z)


        'use binary search to find points that fulfill the X-specs
        Dim ptListXrange = findAllMatchingIndexRange(p1X, p2X, 0, Nothing, 0.01)

        'use binary search to find points that fulfill the Y-specs
        Dim ptListYrange = findAllMatchingIndexRange(p1Y, p2Y, 1, ptListXrange, 0.01)

        'use binary search to find points that fulfill the Z-specs
        Dim ptListZrange As List(Of Integer)

        If flag3Dsearch Then
            ptListZrange = findAllMatchingIndexRange(p1Z, p2Z, 2, ptListYrange, 0.0001)
        Else
            ptListZrange = ptListYrange
        End If

        Return ptListZrange

    End Function

    ''' <summary>
    ''' id keeps the provider index, so sorted positions map back to the provider's points.
    ''' </summary>
    Friend Class indexedVertex
        Inherits sVertexType

        Public Property id As Integer
        Public Sub New(ByRef ver As sVertexType, index As Integer)
            x = ver.x
            y = ver.y
            z = ver.z
            id = index
        End Sub
    End Class
End Class
