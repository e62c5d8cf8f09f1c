' Lays out a grid table with an optional header. render turns insertionPt, width, columnCount and
' the tableContents rows into cached line and text entities, and draw fills an optional background
' rectangle before drawing the cached lines and texts. move sets cacheDirty so the next draw
' rebuilds the grid. renderToBlock renders at another origin, copies the result into a
' classEntitiesCollection and then sets cacheDirty, so the next draw rebuilds at insertionPt.
Imports System.Drawing
Imports System.Drawing.Graphics


Public Class sTable
    Inherits sEntityGeneric


    Friend lines As New List(Of slineType)
    Friend texts As New List(Of sTextType)

    'table properties
    Friend insertionPt As New sVertexType
    Friend textHt As Double = 0.5
    ''' <summary>
    ''' Set to 1.5 × the text height in the constructor: a textHeight of 0.5 gives rows 0.75 high.
    ''' </summary>
    Friend rowHt As Double
    Friend width As Double = 40
    Friend columnCount As Int32 = 2
    Friend rowCount As Int32 = 1
    Friend scale As Double = 1
    Friend headerText As String
    Friend clearBack As Boolean = True
    ''' <summary>
    ''' backColor and backAlpha are passed to caller.getBrushFromColor when clearBack is set.
    ''' </summary>
    Friend backColor As Int32 = 7
    Friend backAlpha As Int32 = 50
    Friend alignCenter As Boolean = True
    Friend drawLines As Boolean = True

    'cells contents
    Friend tableContents As New List(Of String())


    Sub New(ByVal insertionPoint As sVertexType, _
            ByVal textHeight As Double, _
            ByVal totalWidth As Double, _
            ByVal columns As Int32, _
            Optional ByVal header As String = Nothing, _
            Optional ByVal lay As String = "0", _
            Optional ByVal col As String = "ByLayer")

        MyBase.New("0", "ByLayer")

        Me.insertionPt = insertionPoint
        Me.textHt = textHeight
        Me.rowHt = Me.textHt * 1.5
        Me.width = totalWidth
        Me.columnCount = columns
        If Not header Is Nothing Then Me.headerText = header
        Me.layer = lay
        Me.color = col

    End Sub

    ''' <summary>
    ''' The array itself is stored, so later changes to it show in the next render.
    ''' </summary>
    Friend Sub addRow(ByVal stringArray As String())

        tableContents.Add(stringArray)

    End Sub

    ''' <summary>
    ''' For example, 4 rows with rowHt 0.75 plus a header give 3 + 0.9 = 3.9.
    ''' </summary>
    Friend Function getHeight() As Double

        Dim totalheight = Me.tableContents.Count * Me.rowHt
        If Not headerText Is Nothing Then totalheight += Me.rowHt * 1.2

        Return totalheight

    End Function

    Friend Overrides Function draw(ByRef surf As System.Drawing.Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean

        Try
            If Me.cacheDirty Then render()

            If Me.clearBack Then
                Dim totalheight = Me.getHeight()
                ' The rectangle starts at -insertionPt.y and is getHeight tall in surface
                ' coordinates.
                surf.FillRectangle(caller.getBrushFromColor(Me.backColor, "0", Me.backAlpha), New RectangleF(Me.insertionPt.x, -Me.insertionPt.y, Me.width, totalheight))
            End If

            If Me.drawLines Then
                For Each linha In lines
                    linha.draw(surf, caller, scale)
                Next
            End If

            For Each tx In texts
                tx.draw(surf, caller, scale)
            Next
        Catch ex As Exception

            ' On failure the cache is rebuilt so a later draw can succeed.
            render()
        End Try

    End Function

    ''' <summary>
    ''' renders the table
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub render(Optional ByVal customOrigin As sVertexType = Nothing)

        Dim origin As sVertexType
        ' renderToBlock passes customOrigin; draw renders at insertionPt.
        If customOrigin Is Nothing Then origin = Me.insertionPt Else origin = customOrigin

        lines.Clear()   'remove previous graphics
        texts.Clear()   'remove previous graphics


        'calc columns offsets
        Dim offsets(Me.columnCount + 1) As Object
        Dim columnwidth = width / columnCount
        For i = 0 To columnCount
            offsets(i) = columnwidth * i
        Next

        'table base data
        Dim baseVertex = New sVertexType(origin.x, origin.y, 0)


        'process header (if any)
        If Not headerText Is Nothing Then
            Me.lines.Add(New sLineType(origin.x, origin.y, origin.x + width, origin.y, Me.layer, Me.color))
            ' The header takes 1.2 rows, and the body starts below it.
            baseVertex = New sVertexType(origin.x, origin.y - Me.rowHt * 1.2, 0)
            ' The same alignment is used below for centered cell text.
            texts.Add(New sTextType(headerText, origin.x + width / 2, origin.y - textHt * 1.4, Me.textHt * 1.2, 0, Me.layer, Me.color) With {.alignment = sTextType.ALIGN_BOTTOM_CENTER})

        End If
        ' The lower edge of the last row.
        Dim bottomVertex = New sVertexType(baseVertex.x, baseVertex.y - (Me.tableContents.Count * Me.rowHt), 0)

        Dim horizontalLine = New sLineType(baseVertex.x, baseVertex.y, baseVertex.x + width, baseVertex.y, Me.layer, Me.color)
        ' The left edge runs from origin, so it spans the header too.
        Dim baseColumnLine = New sLineType(origin, bottomVertex, Me.layer, Me.color)

        lines.Add(horizontalLine)
        lines.Add(baseColumnLine)

        'calc horizontalLines
        For i = 1 To Me.tableContents.Count
            ' One line per row, offset by rowHt × i, giving each row's lower border.
            lines.Add(horizontalLine.calcOffset(rowHt * i))
        Next


        'calc verticalLines
        For k = 1 To Me.columnCount
            ' The first vertex of each inner line is moved to baseVertex.y so it starts below the
            ' header; the last line keeps full height as the right edge.
            Dim newColumnLine = baseColumnLine.calcOffset(-offsets(k))
            If k <> columnCount Then newColumnLine.vertex(0).y = baseVertex.y
            Me.lines.Add(newColumnLine)
        Next

        'add Texts
        For i = 0 To Me.tableContents.Count - 1
            Dim rowstring = tableContents(i)
            For k = 0 To tableContents(i).GetLength(0) - 1
                ' Left-aligned default: column start plus one rowHt of padding, and 1.2 text
                ' heights below the row top.
                Dim newT As New sTextType(rowstring(k),
                                          baseVertex.x + offsets(k) + rowHt, _
                                          baseVertex.y - rowHt * i - Me.textHt * 1.2, Me.textHt, 0, Me.layer, Me.color)

                ' An error while centering leaves the text at its left-aligned position.
                Try
                    If Me.alignCenter Then
                        ' Column midpoint: with offsets 20 and 40 the text sits 30 from the
                        ' origin.
                        newT.insertP.x = baseVertex.x + offsets(k) + (offsets(k + 1) - offsets(k)) / 2
                        newT.alignment = sTextType.ALIGN_BOTTOM_CENTER
                    End If
                Catch ex As Exception

                End Try
                texts.Add(newT)
            Next
        Next
        cacheDirty = False

    End Sub

    ''' <summary>
    ''' renders TABLE into a block using an insertion origin point.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function renderToBlock(ByRef block As classEntitiesCollection, ByVal origin As sVertexType) As classEntitiesCollection

        ' The lines and texts go to the block as the same objects; the cache is marked dirty so
        ' draw later rebuilds them at insertionPt.
        Me.render(origin)
        Me.cacheDirty = True

        For Each l In Me.lines
            block.addLine(l)
        Next

        For Each t In Me.texts
            block.addLabel(t)
        Next

        Return block

    End Function

    ''' <summary>
    ''' Only the insertion point moves; render places everything relative to it.
    ''' </summary>
    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        insertionPt.move(dx, dy, dz)
        cacheDirty = True
    End Sub

End Class
