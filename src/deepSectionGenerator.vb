''' <summary>
''' Collects the surfaces, walls and supports, and generateFromProperties turns them into
''' outerBound, generatorSurfaces, generatorSurfacesVertical and generatorBreaklines. XmlSerializer
''' writes only public members, so the Friend lists are not saved and have to be rebuilt by calling
''' generateFromProperties again.
''' </summary>
Public Class deepSectionGenerator
    Public Class generatorWall
        Public Property x As Double
        Public Property top As Double
        Public Property L As Double
        Public Property W As Double
    End Class

    Public Class generatorSupport
        Public Property type As Integer
        Public Property x As Double
        Public Property y As Double
        Public Property angle As Double

        ''' <summary>
        ''' Οριζόντια απόσταση του ελεύθερου άκρου (ως προς το σημείο υποστύλωσης)
        ''' </summary>
        ''' <returns></returns>
        Public Property Lfree As Double

        ''' <summary>
        ''' Οριζόντια απόσταση της "πάκας" (ως προς το σημείο υποστύλωσης)
        ''' </summary>
        ''' <returns></returns>
        Public Property Lfix As Double

        ''' <summary>
        ''' Υποστύλωση: Το πλάτος του υποστυλώματος εν σχέσει με την στάθμη του εδάφους
        ''' </summary>
        ''' <returns></returns>
        Public Property w As Double
    End Class

    ''' <summary>
    ''' Παρέχει πρόσβαση σε μια λίστα σημείων μέσω των δεικτών τους.
    ''' </summary>
    Friend Class sorterContainer
        Implements vertexProvider

        ''' <summary>
        ''' Holds the list that was passed in, not a copy, so later changes to that list show
        ''' through here.
        ''' </summary>
        Dim points As List(Of sTopoPointType)

        Public Sub New(ByRef inplist As List(Of sTopoPointType))
            points = inplist
        End Sub

        Public Function getPointByIndex(ByVal index As Integer) As searchableByPosition Implements vertexProvider.getPointByIndex

            Return points(index)
        End Function

        ''' <summary>
        ''' Returns 0 to Count - 1, built anew on each call. It is empty when the list is empty.
        ''' </summary>
        Public Function getPointIndicesList() As List(Of Integer) Implements vertexProvider.getPointIndicesList

            Dim indexList As New List(Of Integer)

            For index As Integer = 0 To points.Count - 1
                indexList.Add(index)
            Next

            Return indexList
        End Function
    End Class

    Public Property pointArray As List(Of sTopoPointType) = New List(Of sTopoPointType)

    Public Property outerBound As sPolylineType = New sPolylineType
    Public Property surfacesLeft As List(Of sPolylineType) = New List(Of sPolylineType)
    Public Property surfacesMid As List(Of sPolylineType) = New List(Of sPolylineType)
    Public Property surfacesRight As List(Of sPolylineType) = New List(Of sPolylineType)
    Public Property waterSurfaces As List(Of sPolylineType) = New List(Of sPolylineType)
    Public Property supports As List(Of generatorSupport) = New List(Of generatorSupport)

    Public Property piLeft As Double
    Public Property piRight As Double
    Public Property piTop As Double
    Public Property piBottom As Double

    Public Property Wall0 As generatorWall
    Public Property Wall1 As generatorWall
    Public Property useRightWall As Boolean

    Public Property stepHorizontal As Double = 2.5
    Public Property stepVertical As Double = 2.5

    Public Property stepDensifyHorizontal As Double = 2.5
    Public Property stepDensifyVertical As Double = 2.5

    ''' <summary>
    ''' Υποδεικνύει αν υπολογίζεται απλό DTM
    ''' </summary>
    ''' <returns></returns>
    Public Property generateSimpleDTM As Boolean = False

    ''' <summary>
    ''' Όλες οι πολυγραμμές των επιφανειών
    ''' </summary>
    Friend generatorSurfaces As List(Of sPolylineType) = New List(Of sPolylineType)

    Friend generatorSurfacesVertical As List(Of slineType) = New List(Of slineType)

    Friend generatorBreaklines As List(Of sPolylineType) = New List(Of sPolylineType)

    ''' <summary>
    ''' Κρατάει τις entities που περιέχουν breaklines
    ''' </summary>
    Friend breaklineEntitiesSource As List(Of sPolylineType) = New List(Of sPolylineType)

    ''' <summary>
    ''' Υπολογίζει το άνω περίγραμμα ενός συνόλου πολυγραμμών από τους κόμβους τους και τις μεταξύ τους τομές
    ''' </summary>
    ''' <param name="polyList"></param>
    ''' <returns></returns>
    Friend Function generateEnvelope(ByRef polyList As List(Of sPolylineType)) As List(Of sVertexType)

        Dim sourceX, sourceY As Double
        Dim expectedVertexList As List(Of sTopoPointType)
        Dim expectedVertexListIndices As List(Of Integer)
        Dim indVertexList As List(Of vertex3DBinarySearch.indexedVertex)

        Dim expectedResult As List(Of sVertexType)

        expectedVertexList = New List(Of sTopoPointType)

        ' Every pair of polylines is visited in both orders, so each crossing is added twice. The
        ' duplicates collapse later because points with equal x merge.
        For Each pl0 As sPolylineType In polyList
            ' a) προσθήκη όλων των κόμβων
            For Each va As sVertexType In pl0.vertex
                Dim srcVertex As New sTopoPointType(va)

                expectedVertexList.Add(srcVertex)
            Next

            ' β) σύγκριση με κάθε άλλη πολυγραμμή
            For Each pl1 As sPolylineType In polyList
                ' ελέγχουμε ότι οι πολυγραμμές pl1 και pl0 δεν ταυτίζονται
                If pl0 Is pl1 Then Continue For

                ' γ) επεξεργασία κάθε segment της pl0
                For i As Integer = 0 To pl0.maxVertex - 1
                    Dim s0 = pl0.getSegmentFromIndex(i)

                    ' δ) με κάθε segment της pl1
                    For j As Integer = 0 To pl1.maxVertex - 1
                        Dim s1 = pl1.getSegmentFromIndex(j)

                        ' ε) υπολογισμός της τομής τους
                        Dim vert = s0.calcIntersectionWithLineContained(s1, True, slineType.INCLUDE_NONE)

                        If vert IsNot Nothing Then
                            expectedVertexList.Add(New sTopoPointType(vert))
                        End If
                    Next
                Next
            Next
        Next

        ' δεικτοδότηση όλων των σημείων του συνόλου
        indVertexList = New List(Of vertex3DBinarySearch.indexedVertex)

        ' id keeps the position in expectedVertexList, so each point can still be found after
        ' sorting.
        For i = 0 To expectedVertexList.Count - 1
            indVertexList.Add(New vertex3DBinarySearch.indexedVertex(expectedVertexList(i).position, i))
        Next

        ' List.Sort is not stable, so points with equal x come out in any order. The maximum taken
        ' below does not depend on that order.
        expectedVertexListIndices = New List(Of Integer)

        ' ταξινόμηση κατά x
        indVertexList.Sort(Function(ia1, ia2) ia1.x.CompareTo(ia2.x))

        ' a) οι δείκτες με τη σειρά της ταξινόμησης
        For Each ia0 In indVertexList
            expectedVertexListIndices.Add(ia0.id)
        Next

        ' β) κράτηση του ψηλότερου σημείου για κάθε x
        expectedResult = New List(Of sVertexType)

        sourceX = 0
        sourceY = 0

        ' αρχή του περιγράμματος το πρώτο σημείο της λίστας
        ' ****************************************
        If expectedVertexList.Count > 0 Then
            ' The walk starts from the leftmost point. Sorted points whose x is not greater than
            ' the current x only raise its height.
            sourceX = expectedVertexList(expectedVertexListIndices(0)).position.x
            sourceY = expectedVertexList(expectedVertexListIndices(0)).position.y
        End If
        ' ****************************************

        For Each indVertex As Integer In expectedVertexListIndices

            Dim expectedVertex As sVertexType = expectedVertexList(indVertex).position

            ' Points merge only when their x values are exactly equal. For example, take (0,1),
            ' (0,3) and (2,2), with (0,1) listed first. The two points at x = 0 merge to (0,3),
            ' which is emitted when x = 2 appears, and (2,2) is added after the loop.
            If expectedVertex.x > sourceX Then

                Dim v_subs As New sVertexType(sourceX, sourceY)

                expectedResult.Add(v_subs)
                sourceX = expectedVertex.x
                sourceY = expectedVertex.y
            Else
                sourceY = Math.Max(sourceY, expectedVertex.y)
            End If
        Next

        ' γ) προσθήκη του τελευταίου σημείου
        If (expectedResult.Count > 0) AndAlso (sourceX > expectedResult(expectedResult.Count - 1).x) Then
            Dim v_subs As New sVertexType(sourceX, sourceY)

            expectedResult.Add(v_subs)
        End If

        ' The result is empty when there are no points or when all points share one x, because the
        ' last group is only added after an earlier one.
        Return expectedResult
    End Function

    ''' <summary>
    ''' Δημιουργεί τα περιγράμματα, τις επιφάνειες και τα breaklines της τομής από τις ιδιότητες
    ''' </summary>
    Friend Sub generateFromProperties()

        ' This appends to the generator lists without clearing them, so each call adds another set
        ' of entries. Wall0 must be set, and Wall1 must be set when useRightWall is true.
        Dim mybound0, myboundL, myboundP, myboundR As sPolylineType
        Dim myVBoundary0, myVBoundaryR As slineType

        ' η στάθμη του δεξιού κατακόρυφου ορίου
        Dim expanded_top As Double

        ' σημεία υποστύλωσης
        Dim tr, bl As sVertexType
        Dim angle_deg As Double
        Dim anch As sVertexType

        mybound0 = New sPolylineType() With {.color = 9, .lineWeight = 30}

        mybound0.addVertexArray(generateEnvelope(surfacesLeft))

        myboundL = New sPolylineType() With {.color = 9, .lineWeight = 30}
        myboundL.addVertexArray(generateEnvelope(surfacesMid))

        myboundR = New sPolylineType() With {.color = 9, .lineWeight = 30}
        myboundR.addVertexArray(generateEnvelope(surfacesRight))

        For Each gp In surfacesLeft
            gp.color = 3
            generatorSurfaces.Add(gp)
        Next


        For Each gp In surfacesMid
            gp.color = 132
            generatorSurfaces.Add(gp)
        Next

        For Each gp In surfacesRight
            gp.color = 30
            generatorSurfaces.Add(gp)
        Next

        ' τυχόν νερά
        For Each gp In waterSurfaces
            gp.color = 5
            generatorSurfaces.Add(gp)
        Next

        ' mybound0.vertex(0) needs a non-empty left envelope, so surfacesLeft must span at least
        ' two distinct x values.
        myVBoundary0 = New slineType(piLeft, piBottom, piLeft, mybound0.vertex(0).y)

        ' The right edge rises to the end of the last envelope that outerBound uses: the right
        ' envelope with the right wall, otherwise the mid envelope.
        If useRightWall Then
            expanded_top = myboundR.vertex(myboundR.maxVertex).y
        Else
            expanded_top = myboundL.vertex(myboundL.maxVertex).y
        End If

        myVBoundaryR = New slineType(piRight, piBottom, piRight, expanded_top)

        generatorSurfacesVertical.Add(myVBoundary0)
        generatorSurfacesVertical.Add(myVBoundaryR)

        ' Vertices are appended left to right: the bottom-left corner, the left surface, the top
        ' of wall 0, the mid surface, optionally wall 1 and the right surface, then the
        ' bottom-right corner. Closing the polyline supplies the bottom edge back to piLeft.
        myboundP = New sPolylineType
        myboundP.addVertex(piLeft, piBottom)
        myboundP.addVertexArray(mybound0.vertex)

        myboundP.addVertex(Wall0.x, Wall0.top)
        myboundP.addVertex(Wall0.x + Wall0.W, Wall0.top)
        myboundP.addVertexArray(myboundL.vertex)

        ' Ο τοίχος της δεξιάς πλευράς
        If useRightWall Then
            myboundP.addVertex(Wall1.x, Wall1.top)
            myboundP.addVertex(Wall1.x + Wall1.W, Wall1.top)
            myboundP.addVertexArray(myboundR.vertex)
        End If

        myboundP.addVertex(piRight, piBottom)

        myboundP.closed = True
        myboundP.color = 122

        outerBound = myboundP


        ' στα breaklines προστίθενται
        ' ο τοίχος0
        ' ο δεξιός τοίχος1

        Dim pline As sPolylineType = New sPolylineType("WALLS")

        ' τοίχος 0
        pline.addVertex(Wall0.x, Wall0.top, 0)
        pline.addVertex(Wall0.x + Wall0.W, Wall0.top, 0)
        pline.addVertex(Wall0.x + Wall0.W, Wall0.top - Wall0.L, 0)
        pline.addVertex(Wall0.x, Wall0.top - Wall0.L, 0)
        pline.closed = True

        ' Each wall adds a closed rectangle at z = 0, of width W, from top down to top - L. With
        ' top 0 and L 12, the lower corners are at -12.
        generatorBreaklines.Add(pline)

        If useRightWall Then

            Dim pline2 As sPolylineType = New sPolylineType("WALLS")

            ' τοίχος 1
            pline2.addVertex(Wall1.x, Wall1.top, 0)
            pline2.addVertex(Wall1.x + Wall1.W, Wall1.top, 0)
            pline2.addVertex(Wall1.x + Wall1.W, Wall1.top - Wall1.L, 0)
            pline2.addVertex(Wall1.x, Wall1.top - Wall1.L, 0)
            pline2.closed = True

            ' Δεξιά πλευρά
            generatorBreaklines.Add(pline2)
        End If



        ' υποστυλώσεις
        For Each gt As deepSectionGenerator.generatorSupport In supports
            ' The value is 360 - (angle + 90). For example, angle 0 gives 270 and angle 30 gives
            ' 240.
            angle_deg = 360 - (gt.angle + 90)

            anch = New sVertexType(gt.x, gt.y)
            ' tr and bl use the same angle and differ only in the distance argument. With Lfree 2
            ' and Lfix 3, they pass 2 and 5.
            tr = anch.themA_deg(angle_deg, gt.Lfree)
            bl = anch.themA_deg(angle_deg, gt.Lfree + gt.Lfix)

            ' A support is the three-point line anch, tr, bl, and it goes into generatorSurfaces,
            ' not into the breaklines.
            Dim spline As New sPolylineType() With {.layer = "SUPPORTS", .color = 8}
            spline.addVertex(anch)
            spline.addVertex(tr)
            spline.addVertex(bl)

            generatorSurfaces.Add(spline)
        Next
    End Sub

    ' αποθέτει την ανάλυση της τομής ως Xml
    Friend Function exportToXML(ByVal filename As String) As Boolean
        Try
            Dim writer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(Me.GetType)

            Using file As New System.IO.StreamWriter(filename)
                writer.Serialize(file, Me)
            End Using

            Return True

        Catch ex As Exception
            Beep()

            ' Any error, including a path that cannot be opened, beeps and returns False.
            Return False

        End Try
    End Function

    ' εισάγει την ανάλυση της τομής ως Xml
    Friend Shared Function importFromXML(ByVal filename As String) As deepSectionGenerator
        Try
            ' Returns Nothing on any error, so callers have to check the result before using it.
            Dim reader As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(deepSectionGenerator))

            Using file As New System.IO.StreamReader(filename)
                Return CType(reader.Deserialize(file), deepSectionGenerator)
            End Using

        Catch ex As Exception
            Beep()

            Return Nothing

        End Try
    End Function

End Class
