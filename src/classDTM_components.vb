Imports System.Math

''' <summary>
''' Classe di triangolazione Delaunay su punto sorgente interno
''' </summary>
Friend Class classDelaunay

#Region "Variables"


    ''' <summary>
    ''' Input points occupy indexes 0 to vertexCount; the three slots after them hold the enclosing
    ''' triangle built by Triangulate.
    ''' </summary>
    Friend terrainPoints() As sVertexType    'array dinamico punti ordinati per eseguire la triangolazione
    Friend maxPoints As Long
    Friend triangles() As sTriangle         'array dinamico triangoli risultanti dalla triangolazione
    ''' <summary>
    ''' Sizes the work buffers before Triangulate. Afterwards it holds the index of the last kept
    ''' triangle, so the count is maxTriangles + 1.
    ''' </summary>
    Friend maxTriangles As Long         'indice puntamento array triangoli
    Private nvert As Integer         'numero di punti nell'array sorgente
    ''' <summary>
    ''' Index of the last input point, not a count.
    ''' </summary>
    Friend vertexCount As Integer     'dimensionamento eventuale per array di dimensione maggiore


#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Struttura dati che identifica un triangolo topologico, costituito da tre punto del DTM ed un area poligonale
    ''' </summary>
    Friend Structure sTriangle
        ''' <summary>
        ''' Indexes into terrainPoints.
        ''' </summary>
        Friend v0 As Long
        Friend v1 As Long
        Friend v2 As Long
    End Structure

    ''' <summary>
    '''  Importazione punti base
    ''' </summary>
    ''' <param name="pointArray">pointarray punti di import</param>
    Friend Sub importTerrainFromPoints(ByRef pointArray As Dictionary(Of Integer, classDTM.sIsoVertex))

        ' With 10 input points: vertexCount 9, maxPoints 12 and slots 0 to 12, with inputs in 0 to
        ' 9 and the enclosing triangle in 10 to 12.
        vertexCount = pointArray.Count - 1
        maxPoints = pointArray.Count + 2
        ' With maxPoints 12, Triangulate gets an edge buffer of 109 slots per row and a triangle
        ' buffer of 73.
        maxTriangles = maxPoints * 3

        ' Every slot is created up front so the enclosing-triangle slots exist when Triangulate
        ' writes to them.
        Dim terrainPts(0 To maxPoints) As sVertexType

        For m = 0 To maxPoints
            terrainPts(m) = New sVertexType()
        Next

        ' Reads keys 0 to Count - 1, so the keys must be exactly those; a missing key throws
        ' KeyNotFoundException.
        For i As Integer = 0 To maxPoints - 3

            terrainPts(i).x = pointArray(i).x
            terrainPts(i).y = pointArray(i).y
            terrainPts(i).z = pointArray(i).z

        Next

        'aggiorna numero punti sorgente nell'array
        nvert = maxPoints
        terrainPoints = terrainPts

    End Sub

    ''' <summary>
    ''' Same layout as the dictionary overload, reading positions in list order.
    ''' </summary>
    Friend Sub importTerrainFromPoints(ByVal pointArray As List(Of sTopoPointType))

        vertexCount = pointArray.Count - 1
        maxPoints = pointArray.Count + 2
        maxTriangles = maxPoints * 3

        Dim terrainPts(0 To maxPoints) As sVertexType

        For m = 0 To maxPoints
            terrainPts(m) = New sVertexType()
        Next

        For i As Integer = 0 To maxPoints - 3

            terrainPts(i).x = pointArray(i).position.x
            terrainPts(i).y = pointArray(i).position.y
            terrainPts(i).z = pointArray(i).position.z

        Next

        'aggiorna numero punti sorgente nell'array
        nvert = maxPoints
        terrainPoints = terrainPts

    End Sub

    '-------------------------------------------------------------------------------
    'Delaunay Triangulation Routine
    ''' <summary>
    ''' Calcola la triangolazione, escludendo il triangolo esterno
    ''' </summary>
    Public Function Triangulate() As Integer

        Dim xd As Double
        Dim yd As Double
        Dim rmax As Double
        Dim xmid As Double
        Dim ymid As Double
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim nedge As Long
        Dim nt As Integer
        Dim xc As Double
        Dim yc As Double
        Dim r As Double

        Dim complete As Boolean

        ' The local triangles hides the field until it is stored at the end. Each removed triangle
        ' adds up to three entries to the edge buffer.
        Dim tedges(0 To 1, 0 To maxTriangles * 3) As Long, triangles(0 To maxTriangles * 2) As sTriangle

        '===============================================================================================================================
        ' CALBOX DATA

        Dim minx As Double
        Dim miny As Double
        Dim maxx As Double
        Dim maxy As Double

        minx = terrainPoints(0).x
        miny = terrainPoints(0).y
        maxx = minx
        maxy = miny

        For i = 1 To vertexCount
            If terrainPoints(i).x < minx Then minx = terrainPoints(i).x
            If terrainPoints(i).x > maxx Then maxx = terrainPoints(i).x
            If terrainPoints(i).y < miny Then miny = terrainPoints(i).y
            If terrainPoints(i).y > maxy Then maxy = terrainPoints(i).y
        Next

        '================================================================================================================================
        'calcoli con risoluzioni

        ''calcolo dimensioni e centroidi
        xd = maxx - minx
        yd = maxy - miny

        'verifica se la larghezza sia maggiore della larghezza e viceversa
        If xd > yd Then
            ' The larger extent sizes the enclosing triangle so it covers the bounding box in both
            ' directions.
            rmax = xd
        Else
            rmax = yd
        End If

        xmid = (maxx + minx) / 2.0
        ymid = (maxy + miny) / 2.0

        ' For a box 0 to 10 by 0 to 4: rmax 10, centre (5, 2), corners (-15, -8), (5, 22) and (25,
        ' -8), which contain the whole box.
        terrainPoints(vertexCount + 1).x = xmid - 2 * rmax
        terrainPoints(vertexCount + 1).y = ymid - rmax
        terrainPoints(vertexCount + 2).x = xmid
        terrainPoints(vertexCount + 2).y = ymid + 2 * rmax
        terrainPoints(vertexCount + 3).x = xmid + 2 * rmax
        terrainPoints(vertexCount + 3).y = ymid - rmax

        ' Triangle 0 starts as the enclosing one. nt is the index of the last triangle, so nt = 0
        ' means one triangle.
        triangles(0).v0 = vertexCount + 1
        triangles(0).v1 = vertexCount + 2
        triangles(0).v2 = vertexCount + 3

        '================================================================================================================================

        'dimensionamento array dei triangoli esterni (3)
        nt = 0

        ' Points are inserted one at a time; the three enclosing vertices are never inserted.
        For i = 0 To vertexCount

            '================================================================================================================================
            'VARIABILE
            'Include all points in said triangles buffer and remove them from triangles to retriangulate.  This
            'is achive by only selecting those triangles from triangles that do not include the pointed to by
            'terrainPoints()

            nedge = 0
            ' Starts at -1 so the first increment tests triangle 0.
            j = -1    '===>>>

            '================================================================================================================================
            'CICLO FTO
            Do
                j += 1
                '-------------------------------------------------------------------------------------------------------------------------------

                '================================================================================================================================
                'CALL incicle
                complete = InCircle(terrainPoints(i).x, terrainPoints(i).y,
                                    terrainPoints(triangles(j).v0).x, terrainPoints(triangles(j).v0).y,
                                    terrainPoints(triangles(j).v1).x, terrainPoints(triangles(j).v1).y,
                                    terrainPoints(triangles(j).v2).x, terrainPoints(triangles(j).v2).y,
                                    xc, yc, r)

                '================================================================================================================================
                'VARIABILE

                If complete Then

                    '============================================================================================================================
                    'VARIABILE
                    tedges(0, nedge) = triangles(j).v0
                    tedges(1, nedge) = triangles(j).v1
                    tedges(0, nedge + 1) = triangles(j).v1
                    tedges(1, nedge + 1) = triangles(j).v2
                    tedges(0, nedge + 2) = triangles(j).v2
                    tedges(1, nedge + 2) = triangles(j).v0
                    ' Each removed triangle contributes its three edges in its own vertex order.
                    nedge = nedge + 3 '<<<----------------------------------------------------

                    '============================================================================================================================
                    'VARIABILE-copy all triangles after j down ont top of j then get rid of the last triangles(), reducing it by 1.
                    triangles(j).v0 = triangles(nt).v0
                    triangles(j).v1 = triangles(nt).v1
                    triangles(j).v2 = triangles(nt).v2

                    ' The last triangle was moved into slot j, so j steps back to test it, and nt
                    ' drops because the last slot is now a copy.
                    j -= 1
                    nt -= 1

                End If

            Loop While (j < nt)
            '-------------------------------------------------------------------------------------------------------------------------------

            'Tag multiple edges
            ' Note: if all triangles are specified anticlockwise then all interior edges are opposite pointing in 
            '       direction.
            For j = 0 To nedge - 2

                ' An edge shared by two removed triangles appears twice, once in each direction.
                ' Both copies are marked -1, which is no valid index, so only the outline of the
                ' removed area remains. Removed (a, b, c) and (c, b, d) share b-c and c-b.
                If Not (tedges(0, j) = -1) And Not (tedges(1, j) = -1) Then
                    For k = j + 1 To nedge - 1
                        If Not (tedges(0, k) = -1) And Not (tedges(1, k) = -1) Then
                            If tedges(0, j) = tedges(1, k) Then
                                If tedges(1, j) = tedges(0, k) Then
                                    tedges(0, j) = -1
                                    tedges(1, j) = -1
                                    tedges(0, k) = -1
                                    tedges(1, k) = -1
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' Form new triangles for the current point
            ' Skipping over any tagged edges.
            ' All edges are arranged in clockwise order.

            For j = 0 To nedge - 1
                ' Each outline edge joined to point i forms a new triangle, placed after the
                ' surviving ones.
                If Not (tedges(0, j) = -1) And Not (tedges(1, j) = -1) Then
                    nt += 1
                    triangles(nt).v0 = tedges(0, j)
                    triangles(nt).v1 = tedges(1, j)
                    triangles(nt).v2 = i
                End If
            Next

            '================================================================================================================================
        Next

        '===========================================================================================================================================

        'limita aree triangoli
        i = -1
        Do
            i += 1
            ' Drops every triangle touching an enclosing vertex (index above vertexCount), using
            ' the same move-last-into-slot removal.
            If triangles(i).v0 > vertexCount Or triangles(i).v1 > vertexCount Or triangles(i).v2 > vertexCount Then
                '------------------------------------------------------
                triangles(i).v0 = triangles(nt).v0
                triangles(i).v1 = triangles(nt).v1
                triangles(i).v2 = triangles(nt).v2

                i -= 1
                nt -= 1
            End If
        Loop While (i < nt)


        'aggiornamento triangolazione
        Me.triangles = triangles
        ' Entries after nt are leftovers and not part of the result.
        maxTriangles = nt


    End Function
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' A point exactly on the circle counts as inside.
    ''' </summary>
    Private Function InCircle(xp As Double, yp As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, ByRef xc As Double, ByRef yc As Double, ByRef r As Double) As Boolean
        ' Return TRUE if the point (xp,yp) lies inside the circumcircle
        ' made up by points (x1,y1) (x2,y2) (x3,y3)
        ' The circumcircle centre is returned in (xc,yc) and
        ' the radius r
        ' NOTE: A point on the edge is inside the circumcircle

        Dim m1 As Double
        Dim m2 As Double
        Dim mx1 As Double
        Dim mx2 As Double
        Dim my1 As Double
        Dim my2 As Double
        Dim dx As Double
        Dim dy As Double
        Dim rsqr As Double
        Dim drsqr As Double
        Dim EPSILON As Double = 0.000001
        InCircle = False

        ' Check for coincident points
        If Abs(y1 - y2) < EPSILON And Abs(y2 - y3) < EPSILON Then
            ' Three points on one horizontal line have no circumcircle, so this returns False and
            ' leaves xc, yc and r as passed in.
            Exit Function

        End If

        ' A horizontal side 1-2 has a vertical bisector, so xc is its midpoint and only the
        ' bisector of side 2-3 is needed for yc.
        If Abs(y2 - y1) < EPSILON Then
            m2 = -(x3 - x2) / (y3 - y2)
            mx2 = (x2 + x3) / 2
            my2 = (y2 + y3) / 2
            xc = (x2 + x1) / 2
            yc = m2 * (xc - mx2) + my2

        ElseIf Abs(y3 - y2) < EPSILON Then
            ' Same for a horizontal side 2-3, using the bisector of side 1-2.
            m1 = -(x2 - x1) / (y2 - y1)
            mx1 = (x1 + x2) / 2
            my1 = (y1 + y2) / 2
            xc = (x3 + x2) / 2
            yc = m1 * (xc - mx1) + my1

        Else
            m1 = -(x2 - x1) / (y2 - y1)
            m2 = -(x3 - x2) / (y3 - y2)
            mx1 = (x1 + x2) / 2
            mx2 = (x2 + x3) / 2
            my1 = (y1 + y2) / 2
            my2 = (y2 + y3) / 2
            ' Meeting point of the two perpendicular bisectors, whose slopes are m1 and m2.
            xc = (m1 * mx1 - m2 * mx2 + my2 - my1) / (m1 - m2)
            yc = m1 * (xc - mx1) + my1

        End If

        dx = x2 - xc
        dy = y2 - yc
        rsqr = dx * dx + dy * dy
        r = Sqrt(rsqr)
        dx = xp - xc
        dy = yp - yc
        drsqr = dx * dx + dy * dy

        ' Squared distances are compared, so no square root is needed for the test: centre (0, 0),
        ' rsqr 25 and point (3, 4) give drsqr 25, which counts as inside.
        If drsqr <= rsqr Then InCircle = True


    End Function

#End Region

End Class

''' <summary>
''' Classe che permette di eseguire la gestione delle triangolazioni esterne (esempio: Triangle)
''' </summary>
Public Class sDtmVertexL
    Inherits sVertexType

#Region "Proprietà"

    Public Property id As Integer

    Public Property name As String

#End Region

    ''' <summary>
    ''' MemberwiseClone copies field by field; reference-type fields are shared with the original.
    ''' </summary>
    Public Function clone() As sDtmVertexL
        Return DirectCast(Me.MemberwiseClone(), sDtmVertexL)
    End Function
End Class

''' <summary>
''' Struttura dati che identifica un triangolo esterno
''' </summary>
Public Class sDtmTriangleL


    Public Property v0 As Long

    Public Property v1 As Long

    Public Property v2 As Long

    Public Property id As Integer

    Public Property isActive As Boolean = True

    ''' <summary>
    ''' Crea una polilinea chiusa contenente i vertici della poligonale
    ''' </summary>
    ''' <returns></returns>
    Friend Function getTrianglePoly(ByRef terrainPoints As List(Of sDtmVertexL)) As sPolylineType

        Dim triPoly As sPolylineType = New sPolylineType("TRIANGLES", 5)

        ' v0, v1 and v2 must be valid indexes into terrainPoints.
        triPoly.addVertex(terrainPoints(v0))
        triPoly.addVertex(terrainPoints(v1))
        triPoly.addVertex(terrainPoints(v2))
        triPoly.closed = True

        'ritorno oggetto creato
        Return triPoly

    End Function

    ''' <summary>
    ''' Restituisce un vertice all'interno del triangolo
    ''' </summary>
    ''' <returns></returns>
    Friend Function getVertex(ByVal triangleVertexIndex As Integer, ByRef terrainPoints As List(Of sDtmVertexL)) As sDtmVertexL

        Dim ptInd As Integer

        ' Any index outside 0-2, or a point index outside the list, returns Nothing.
        If triangleVertexIndex >= 0 And triangleVertexIndex < 3 Then

            Select Case triangleVertexIndex
                Case 0
                    ptInd = v0
                Case 1
                    ptInd = v1
                Case 2
                    ptInd = v2
            End Select


            If ptInd >= 0 And ptInd < terrainPoints.Count Then
                Return terrainPoints(ptInd)
            End If
        End If


    End Function


    ''' <summary>
    ''' Restituisce il baricentro del triangolo
    ''' </summary>
    ''' <returns></returns>
    Friend Function getCentroid(ByRef terrainPoints As List(Of sDtmVertexL)) As sVertexType

        ' Builds a temporary polyline on each call; results are not cached.
        Return getTrianglePoly(terrainPoints).getCentroid

    End Function

    ''' <summary>
    ''' Restituisce l'area del triangolo
    ''' </summary>
    ''' <returns></returns>
    Friend Function getArea(ByRef terrainPoints As List(Of sDtmVertexL)) As Double

        Return getTrianglePoly(terrainPoints).getArea


    End Function

    Public Sub New()

    End Sub

End Class
