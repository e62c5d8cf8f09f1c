''' <summary>
''' The program's project: the loaded section, the trigonizer that generated its points and the DTM
''' triangulated from them. Each file method takes a path, so the dialogs and the tests call the
''' same code.
''' </summary>
Public Class classProject
    Inherits baseClassProject

    ''' <summary>
    ''' The section as read from its file, kept unchanged for saving; triangulation works on a
    ''' second reading because importFromDeepX appends to the section's lists.
    ''' </summary>
    Friend section As deepSectionGenerator
    Friend trigonizer As classTrigonizer
    Friend dtm As New classDTM

    Public Overrides Sub draw(ByRef surf As Graphics)
        If Me.flag.drawDTM And dtm.fl_DTMcalculated Then
            ' A new render makes a new dtmBlock, whose layers are merged into the project and
            ' shared with it, so the layers panel and layer files reach them.
            If dtm.cacheDirty Then
                dtm.render()
                Me.updateBlockDefinition("DTM", dtm.dtmBlock)
            End If
            dtm.drawTriangles(surf, Me.prState)
        End If
        If Me.flag.drawIso Then dtm.drawIso(surf, Me.prState)
        MyBase.draw(surf)
    End Sub

    ''' <summary>
    ''' Returns False and leaves the drawing as it was when the file is not a section.
    ''' </summary>
    Friend Function openSection(ByVal filename As String) As Boolean
        Dim read As deepSectionGenerator = deepSectionGenerator.importFromXML(filename)
        If read Is Nothing Then Return False
        section = read
        Dim work As deepSectionGenerator = deepSectionGenerator.importFromXML(filename)

        trigonizer = New classTrigonizer
        trigonizer.importFromDeepX(work)
        If Not work.generateSimpleDTM Then
            trigonizer.generate(work)
            trigonizer.densifyPointGrid(work, True, True)
            trigonizer.checkDuplicatePoints()
            trigonizer.renum()
        End If

        dtm = New classDTM
        dtm.importTerrainFromPoints(trigonizer.pointArray, False)
        For Each poly As sPolylineType In trigonizer.breaklineEntitiesSource
            dtm.addBreaklineSource(poly)
        Next
        If trigonizer.outerBound.vertex.Count > 0 Then dtm.boundary = trigonizer.outerBound
        dtm.Triangulate()
        ' Flipping goes on while each pass leaves fewer edges crossing a breakline.
        Dim affected As List(Of classDTM.edgeKey) = dtm.getAffectedEdges()
        Dim lastCount As Integer
        Do
            lastCount = affected.Count
            dtm.flipAffectedEdges(affected)
            affected = dtm.getAffectedEdges()
        Loop While affected.Count < lastCount

        setTopoPoints(trigonizer.pointArray)
        Return True
    End Function

    ''' <summary>
    ''' Returns False and leaves the drawing as it was when the file is not a terrain model.
    ''' </summary>
    Friend Function openDTM(ByVal filename As String) As Boolean
        Dim lite As New sDtmLite
        If Not lite.importFromXML(filename) Then Return False
        lite.initialize()
        trigonizer = Nothing
        dtm = New classDTM
        dtm.importFromDTMlite(lite)

        Dim pts As New List(Of sTopoPointType)
        For Each v As classDTM.sIsoVertex In dtm.terrainIsoPoints.Values
            pts.Add(New sTopoPointType(v) With {.name = v.name})
        Next
        setTopoPoints(pts)
        Return True
    End Function

    Private Sub setTopoPoints(ByVal pts As List(Of sTopoPointType))
        entities.topoPoints.Clear()
        For Each pt As sTopoPointType In pts
            entities.addTopoPoint(pt)
        Next
    End Sub

    Friend Sub calculateContours()
        dtm.calculateIso()
        dtm.generateIsoPoly()
    End Sub

    Friend Function saveSection(ByVal filename As String) As Boolean
        If section Is Nothing Then Return False
        Return section.exportToXML(filename)
    End Function

    Friend Function saveDTM(ByVal filename As String) As Boolean
        Return dtm.generateDTMlite().exportToXML(filename)
    End Function

    ''' <summary>
    ''' One 3DFACE per triangle of the last triangulation, then the topo points' labels. A model
    ''' opened from a file has no triangulation, so only its points are written.
    ''' </summary>
    Friend Sub exportDXF(ByVal filename As String)
        Dim nl As String = Environment.NewLine
        Dim dxf As New Text.StringBuilder("  0" & nl & "SECTION" & nl & "  2" & nl & "ENTITIES" & nl)
        If dtm.delaunyTriangulator.triangles IsNot Nothing Then
            For i As Integer = 0 To dtm.delaunyTriangulator.maxTriangles
                dxf.Append(dtm.triangleToFaceDXF(i))
            Next
        End If
        For Each pt As sTopoPointType In entities.topoPoints
            dxf.Append(pt.toDXF())
        Next
        dxf.Append("  0" & nl & "ENDSEC" & nl & "  0" & nl & "EOF" & nl)
        IO.File.WriteAllText(filename, dxf.ToString)
    End Sub
End Class
