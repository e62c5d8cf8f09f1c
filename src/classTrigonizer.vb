''' <summary>
'''  Classe in grado di generare triangolazioni da punti random rispetto ad una sezione
''' </summary>
Public Class classTrigonizer

    '---------------------------------------------------------------------------------------------------------
    ' PROPRIETA' CLASSE
    '---------------------------------------------------------------------------------------------------------
    Friend pointArray As List(Of sTopoPointType) = New List(Of sTopoPointType)()

    ''' <summary>
    ''' Outline of the section. Its vertices are appended to pointArray on import, and its bounding
    ''' box frames every grid and scan line, so it must be set before generate or densifyPointGrid.
    ''' </summary>
    Friend outerBound As sPolylineType = New sPolylineType()

    ''' <summary>
    ''' Running name for points made by testPointListPopulate. It keeps rising across calls until
    ''' renum resets the numbering.
    ''' </summary>
    Friend counter As Integer = 0

    ''' <summary>
    ''' Polylines crossed by the vertical scan lines in generate. On import they are also appended
    ''' to breaklineEntitiesSource.
    ''' </summary>
    Friend generatorSurfaces As List(Of sPolylineType) = New List(Of sPolylineType)()

    ''' <summary>
    ''' Lines crossed by the horizontal scan lines in generate. Each scan line yields at most one
    ''' point per line.
    ''' </summary>
    Friend generatorSurfacesVertical As List(Of slineType) = New List(Of slineType)()

    'classe di generazione da cui deriva la triangolazione
    Friend deepXgen As deepSectionGenerator

    'oggetti grafici (breaklines) al cui interno vengono creati dei punti anche in corrispondenza delle loro intersezioni
    Friend breaklineEntitiesSource As List(Of sPolylineType) = New List(Of sPolylineType)()

    ''' <summary>
    '''  Genera triangolazione sulla base delle proprietà caricate
    ''' </summary>
    Friend Function generate(ByRef deepGenerator As deepSectionGenerator)

        'step verticale
        Dim stepV = deepGenerator.stepHorizontal
        ' stepV spaces the vertical scan lines along x and stepZ spaces the horizontal ones along
        ' y. A zero step never ends the For loops below.
        Dim stepZ = deepGenerator.stepVertical
        ' Collects every derived point. Nothing here removes coincident points;
        ' checkDuplicatePoints does that separately.
        Dim breakPointsGrid As List(Of sTopoPointType) = New List(Of sTopoPointType)()

        'calcoli su breaklines interne in cui vengono fatti intersecare tra loro i singoli lati
        For Each obj As sPolylineType In breaklineEntitiesSource

            'punti vertice iniziali
            For Each vtx As sVertexType In obj.vertex
                ' Every vertex of every breakline is kept, so a vertex shared by two breaklines is
                ' added twice.
                Dim newPt As sTopoPointType = New sTopoPointType(vtx)
                breakPointsGrid.Add(newPt)
            Next

            ' Each pair of breaklines is visited in both orders, so the same crossing can be added
            ' twice.
            For Each breakSurface As sPolylineType In breaklineEntitiesSource

                ' Reference test, so a polyline is never intersected with itself.
                If obj Is breakSurface Then
                    Continue For
                End If

                'ricerca delle intersezioni
                Dim limSeg As Integer = obj.maxVertex - 1
                ' A closed polyline has one more segment, the one joining the last vertex back to
                ' the first.
                If obj.closed Then
                    limSeg += 1
                End If
                For si = 0 To limSeg
                    Dim si1 = obj.getSegmentFromIndex(si)
                    Dim limB As Integer = breakSurface.maxVertex - 1
                    If breakSurface.closed Then
                        limB += 1
                    End If

                    For i = 0 To limB
                        Dim si2 = breakSurface.getSegmentFromIndex(i)
                        Dim pint = si1.calcIntersectionWithLineContained(si2, True, slineType.INCLUDE_NONE)
                        ' Nothing means the two segments do not meet; only real crossings become
                        ' points.
                        If Not pint Is Nothing Then
                            Dim topPt As sTopoPointType = New sTopoPointType(pint)
                            breakPointsGrid.Add(topPt)
                        End If
                    Next
                Next

            Next

        Next

        ' Scan lines span the bounding box of the outer boundary, not the boundary itself.
        Dim rectBound As Drawing.RectangleF = outerBound.getBoundBox()

        '================================================================================================================================
        'calcoli con risoluzioni
        '================================================================================================================================

        '----------------------------------------------------------------------------------------------------------------
        ' ATTENZIONE SI PUO' EVITARE DI INSERIRE IL GRID SE E' STATO FATTO ALTROVE IL DENSIFICA AREE APERTE
        '----------------------------------------------------------------------------------------------------------------


        '..............................................................
        'Calcolo intersezione con superfici verticali
        '..............................................................

        For Each gsurface As sPolylineType In generatorSurfaces
            ' The last line falls on the right edge only when the width is a multiple of the step:
            ' Left 0, Width 10 and stepV 3 give x = 0, 3, 6, 9.
            For x = rectBound.Left To rectBound.Left + rectBound.Width Step stepV
                Dim vertSE As slineType = New slineType(x, rectBound.Top, x, rectBound.Bottom, "0", "ByLayer")

                'intersezioni tra poliilinea e segmento verticale
                Dim pointsInt As List(Of sVertexType) = gsurface.calcIntersectPointsWithLine(vertSE)
                ' A surface can cross one scan line several times; every crossing is kept.
                For Each vtx In pointsInt
                    breakPointsGrid.Add(New sTopoPointType(vtx))
                Next

            Next
        Next

        '..............................................................
        'Calcolo intersezione con superfici orizzontali
        '..............................................................
        For Each vsurface As slineType In generatorSurfacesVertical
            For y = rectBound.Y To rectBound.Y + rectBound.Height Step stepZ

                Dim horSE As slineType = New slineType(rectBound.X, y, rectBound.X + rectBound.Width, y, "0", "ByLayer")
                ' A single line meets a scan line at most once; Nothing means no crossing.
                Dim vInt = vsurface.calcIntersectionWithLineContained(horSE, False, slineType.INCLUDE_NONE)
                If Not vInt Is Nothing Then
                    breakPointsGrid.Add(New sTopoPointType(vInt))
                End If

            Next
        Next

        '..............................................................
        'Calcolo intersezione con base orizzontale inferiore
        '..............................................................

        Dim botSE As slineType = New slineType(deepGenerator.piLeft, deepGenerator.piBottom, deepGenerator.piRight, deepGenerator.piBottom, "0", "ByLayer")
        ' Uses the same x positions as the surface scan, so the base gets points aligned with the
        ' grid columns above it.
        For x = rectBound.Left To rectBound.Left + rectBound.Width Step stepV

            Dim vertSE As slineType = New slineType(x, rectBound.Bottom, x, rectBound.Bottom + rectBound.Height, "0", "ByLayer")
            Dim pint = botSE.calcIntersectionWithLine(vertSE)
            breakPointsGrid.Add(New sTopoPointType(pint))

        Next

        '..............................................................
        'Riporto nell'array di inserimento finale
        '..............................................................
        For Each pt In breakPointsGrid
            ' Appended after the points already present, without a coincidence check.
            pointArray.Add(pt)
        Next


    End Function


    ''' <summary>
    '''  Importings
    ''' </summary>
    Friend Function importFromDeepX(ByRef deepgen As deepSectionGenerator) As Boolean

        'aggiornamento proprietà di importazione
        If deepgen.generateSimpleDTM = False Then

            ' Rebuilds the deepgen lists from its properties before they are read. With
            ' generateSimpleDTM set, outerBound and the surface lists keep whatever they held
            ' before.
            deepgen.generateFromProperties()

            outerBound = deepgen.outerBound
            generatorSurfaces = deepgen.generatorSurfaces
            generatorSurfacesVertical = deepgen.generatorSurfacesVertical

            'importazione breaklines all'interno
            breaklineEntitiesSource = deepgen.generatorBreaklines

            'per risolvere problemi su breaklines orizzontali
            breaklineEntitiesSource.AddRange(deepgen.generatorSurfaces)

        End If

        'aggiornamento vettori punti DeepX sopra-ottenuto
        pointArray = deepgen.pointArray

        'inserimento limiti esterni

        For Each bvtx As sVertexType In outerBound.vertex

            ' Boundary vertices go in after the deepgen points, so the triangulation reaches out
            ' to the section outline.
            Dim newM As sTopoPointType = New sTopoPointType(bvtx)
            pointArray.Add(newM)

        Next

        ' Kept so later steps can reach the generator used for this import.
        Me.deepXgen = deepgen

    End Function


    ''' <summary>
    ''' Crea un insieme di punti all'interno del dominio della superficie attraverso una griglia regolare
    ''' </summary>
    ''' <param name="deepGenerator">deepGenerator system</param>
    ''' <param name="flagCheckInsideBoundary">se verificare che i punti aggiunti siano interni alla sezione di argine; in alternative mantiene comunque quelli esterni se posti ad un apposita distanza dalla sezione</param>
    Friend Function densifyPointGrid(ByRef deepGenerator As deepSectionGenerator, flagCheckInsideBoundary As Boolean, flagCheckOutsideBounds As Boolean)

        'altri punti di dettaglio
        Dim stepH = deepGenerator.stepDensifyHorizontal
        ' Spacing separate from the scan steps used in generate.
        Dim stepV = deepGenerator.stepDensifyVertical

        'calcolo box e inserimento punti dettaglio
        Dim rectBound = outerBound.getBoundBox()
        Dim densPtList As List(Of sTopoPointType) = New List(Of sTopoPointType)

        ' Starts one step inside each edge so no grid point sits on the box border: Left 0, Width
        ' 10 and stepH 2 give x = 2, 4, 6, 8.
        For x = rectBound.Left + stepH To rectBound.Left + rectBound.Width - stepH Step stepH
            For y = rectBound.Y + stepV To rectBound.Y + rectBound.Height - stepV Step stepV

                Dim vtxN As sVertexType = New sVertexType(x, y, 0.0)
                Dim vtxIn As Boolean = True

                If flagCheckInsideBoundary Then
                    If Not outerBound.containsVertex(vtxN, True) Then
                        vtxIn = False
                    End If
                End If

                'controllo se sia fuori dai breaks

                If flagCheckOutsideBounds And vtxIn = True Then
                    ' Drops points falling in any breakline polygon. These include wall outlines
                    ' from testWallListPopulate and, after import, the generator surfaces.
                    For Each brek In breaklineEntitiesSource
                        If brek.containsVertex(vtxN, False) Then
                            vtxIn = False

                        End If
                    Next
                End If


                If vtxIn Then

                    densPtList.Add(New sTopoPointType(vtxN))

                End If
            Next
        Next


        ' Must run before the append. Grid points within 1e-6 of an existing point are removed
        ' from densPtList only, so existing points are kept.
        checkDuplicatePointsTwoArrays(pointArray, densPtList)
        For Each pt In densPtList
            pointArray.Add(pt)
        Next


    End Function

    '---------------------------------------------------------------------
    'procedura check punti coincidenti
    ''' <summary>
    '''  Elimina vertici resi coincidenti dalla conversione su precisione minore in un array
    ''' </summary>
    ''' <returns></returns>
    '''
    Friend Function checkDuplicatePoints() As Boolean

        ' Indexes to remove are collected first because removing inside the loops would shift
        ' them. The scan is quadratic in the point count.
        Dim toDel As List(Of Integer) = New List(Of Integer)

        For i = 0 To pointArray.Count - 1

            ' A point already marked is not used as a reference, so of each coincident group the
            ' first one in list order is kept.
            If toDel.Contains(i) Then
                Continue For
            End If

            For j = 0 To pointArray.Count - 1

                ' The same object listed twice is never treated as a duplicate.
                If pointArray(i) Is pointArray(j) Then
                    Continue For
                End If

                'verifica se il nuovo punto sia coincidente con uno presente in precedente
                If pointArray(i).position.checkCoincidence(pointArray(j).position, False, 0.000001) Then

                    toDel.Add(j)

                End If

            Next

        Next

        ' Removing from the highest index down keeps the remaining indexes valid: with marks 2 and
        ' 5, removing 2 first would shift the point at 5 to 4.
        toDel.Sort()
        toDel.Reverse()

        For Each i In toDel

            pointArray.RemoveAt(i)

        Next

    End Function
    '----------------------------------------------------------------------------------------------------
    ' FUNZIONE PER IDENTIFICARE E RIMUOVERE PUNTI COINCIDENTI IN 2 ARRAY SENZA CHE SIA POSSIBILE
    ' CHE SI SVUOTINO GLI ELEMENTI PRESENTI A LIVELLO DI ARRAY A SE STESSO
    ' USATA PER UNIFORMARE PUNTI DELL ARRAY DEI VERTICI DELLA POLILINEA ESTERNAA CON QUELLA INTERNA DI DETTAGLIO
    ' E QUELLA DELLA GRIGLIA IN OGGETTO
    '----------------------------------------------------------------------------------------------------
    ''' <summary>
    '''  Elimina vertici resi coincidenti dalla conversione su precisione minore in un array
    ''' </summary>
    ''' <returns></returns>
    '''
    Friend Function checkDuplicatePointsTwoArrays(ByRef firstArray As List(Of sTopoPointType), ByRef secondArray As List(Of sTopoPointType)) As Boolean

        Dim toDel As List(Of Integer) = New List(Of Integer)
        ' Returns True when at least one coincident pair was found.
        checkDuplicatePointsTwoArrays = False

        For i = 0 To firstArray.Count - 1


            For j = 0 To secondArray.Count - 1

                'controllo che non sia sullo stesso indice, nel caso salta all'indice successivo
                If firstArray(i) Is secondArray(j) Then
                    Continue For
                End If

                'verifica se il nuovo punto sia coincidente con uno presente in precedente
                If firstArray(i).position.checkCoincidence(secondArray(j).position, False, 0.000001) Then

                    ' Only the second list loses elements; firstArray is never changed.
                    If Not toDel.Contains(j) Then toDel.Add(j)
                    checkDuplicatePointsTwoArrays = True

                End If

            Next

        Next

        ' Descending order, for the same reason as in checkDuplicatePoints.
        toDel.Sort()
        toDel.Reverse()

        For Each i In toDel

            'rimozione dell'elemento coincidente dalla seconda lista
            secondArray.RemoveAt(i)

        Next

    End Function

    ''' <summary>
    '''  test di popolamento
    ''' </summary>
    ''' <returns></returns>
    Friend Function testPointListPopulate(ByRef bottomLeft As sVertexType, ByRef topRight As sVertexType, ByVal resolutionDist As Double) As List(Of sTopoPointType)

        Dim popObj As List(Of sTopoPointType) = New List(Of sTopoPointType)
        Dim offsV As Double = 0.0

        'metodo punticelli
        'popolamento in punti
        For x = bottomLeft.x To topRight.x Step resolutionDist * 0.6
            ' Columns are 0.6 resolutionDist apart and every other column starts half a step
            ' higher, giving a staggered layout. With resolutionDist 1, columns at x 0, 0.6 and
            ' 1.2 start at y offsets 0, 0.5 and 0.
            For y = bottomLeft.y + offsV To topRight.y Step resolutionDist
                Dim newPt As sTopoPointType = New sTopoPointType()
                newPt.position = New sVertexType(x, y, 0.0)
                ' Names continue from counter, so repeated calls never reuse a name until renum.
                newPt.name = counter
                newPt.isHT = True
                popObj.Add(newPt)
                counter += 1
            Next

            If offsV > 0.0 Then
                offsV = 0.0
            Else
                offsV = resolutionDist / 2
            End If

        Next

        'inserimento punti nella lista vera e propria
        For Each pt In popObj
            ' The same objects are added to pointArray and returned.
            pointArray.Add(pt)
        Next

        'risultato array punti ins
        Return popObj

    End Function

    ''' <summary>
    '''  test di popolamento dati muri
    ''' </summary>
    ''' <returns></returns>
    Friend Function testWallListPopulate(ByRef bottom As sVertexType, ByRef top As sVertexType, ByVal width As Double, ByVal resolutionDist As Double) As List(Of sTopoPointType)

        Dim popObj As List(Of sTopoPointType) = New List(Of sTopoPointType)
        Dim offsV As Double = 0.0

        'metodo punticelli
        'popolamento in punti

        Dim botL As slineType = New slineType(bottom, top, "0", "ByLayer")

        ' Offsetting by half the width to each side gives a strip of total width width around the
        ' bottom-top axis.
        Dim leftLine = botL.calcOffset(-width / 2)
        Dim rightLine = botL.calcOffset(width / 2)

        ' The top ends are added explicitly because the loop below stops at the last whole step:
        ' length 10 with resolutionDist 3 gives x = 0, 3, 6, 9.
        popObj.Add(New sTopoPointType(leftLine.vertex(1)))
        popObj.Add(New sTopoPointType(botL.vertex(1)))
        popObj.Add(New sTopoPointType(rightLine.vertex(1)))

        ' Axis length, used to turn each distance into a 0-1 fraction. Bottom and top must differ,
        ' since a zero length makes every fraction 0/0.
        Dim wallWidth = botL.length

        For x = 0.0 To botL.length Step resolutionDist

            Dim p1 = leftLine.getPointAtDistanceFraction(x / wallWidth)
            Dim p2 = botL.getPointAtDistanceFraction(x / wallWidth)
            Dim p3 = rightLine.getPointAtDistanceFraction(x / wallWidth)

            popObj.Add(New sTopoPointType(p1))
            popObj.Add(New sTopoPointType(p2))
            popObj.Add(New sTopoPointType(p3))

        Next

        'inserimento punti nella lista vera e propria
        For Each pt In popObj
            pointArray.Add(pt)
        Next

        ' Closed outline of the strip, taken as left bottom, left top, right top, right bottom so
        ' its sides do not cross. As a breakline it is intersected in generate and keeps densify
        ' points out of the wall when flagCheckOutsideBounds is set.
        Dim brL As sPolylineType = New sPolylineType()
        brL.closed = True
        brL.color = 122

        brL.addVertex(leftLine.vertex(0))

        brL.addVertex(leftLine.vertex(1))
        brL.addVertex(rightLine.vertex(1))


        brL.addVertex(rightLine.vertex(0))

        ' Affects only densifyPointGrid and generate calls made after this one.
        breaklineEntitiesSource.Add(brL)

        'risultato array punti ins
        Return popObj

    End Function


    '---------------------------------------------------------------------
    'renumeration
    ''' <summary>
    ''' Renumerate objects for displaying
    ''' </summary>
    '''
    Friend Sub renum()

        ' Numbering here starts at 1 and leaves counter at Count + 1, so points populated
        ' afterwards continue the sequence.
        counter = 1

        For Each pt In pointArray
            pt.name = counter
            counter += 1
        Next

    End Sub


End Class
