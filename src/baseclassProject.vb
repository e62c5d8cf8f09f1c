' Holds a drawing project: its entity collection with its layers, named block definitions, overlay
' collections, named viewports, display state and drawing switches. Both constructors register a
' viewport named "exportViewport" before calling the overridable init hook, and resetViewports and
' exportViewport restore it when it is missing. draw paints overlays and viewport frames, then
' entities, then block references, each drawn with the definition stored under its block name.
' getViewportBitmap reuses draw on an offscreen bitmap with overlays switched off, and
' exportViewportAsBitmap saves that bitmap to a file.
Option Explicit On

Public MustInherit Class baseClassProject
    Friend name As String = "project"
    ''' <summary>
    ''' текущая коллекция объектов проекта
    ''' </summary>
    ''' <remarks></remarks>
    Friend entities As New classEntitiesCollection
    ''' <summary>
    ''' области вывода в бумажном пространстве!!!
    ''' </summary>
    ''' <remarks></remarks>
    Friend viewports As New Dictionary(Of String, sViewport)
    ''' <summary>
    ''' "плоская" коллекция определений блоков
    ''' </summary>
    ''' <remarks></remarks>
    Friend blockDefinitions As New Dictionary(Of String, classEntitiesCollection)
    ''' <summary>
    ''' контейнер слоев или подчиненных проектов, которые просто отрисовываются, но они отдельные и их можно добавлять и удалять
    ''' </summary>
    ''' <remarks></remarks>
    Friend overlays As New List(Of classEntitiesCollection)
    Friend prState As New classDisplayState
    Friend flag As New _drawflags
    ''' <summary>
    ''' Drawing switches; drawOverlays is checked by the drawOverlays method and cleared while a
    ''' viewport is rendered to a bitmap.
    ''' </summary>
    Friend Class _drawflags
        Inherits Object
        Friend drawDTM As Boolean = True
        Friend drawPoints As Boolean = True
        Friend drawPtNum As Boolean = True
        Friend drawPtHt As Boolean = True
        Friend drawStationHT As Boolean = True
        Friend drawPtCode As Boolean = True
        Friend exportPt3D As Boolean = False
        Friend drawIso As Boolean = True
        Friend drawLines As Boolean = True
        Friend drawPoly As Boolean = True
        Friend drawLabels As Boolean = True
        Friend drawBounds As Boolean = True
        Friend drawOverlays As Boolean = True
    End Class
    Public Sub New()
        Me.addViewport(New sViewport("exportViewport"))
        Me.init()
    End Sub
    Sub New(ByVal _name As String)
        Me.name = _name
        Me.addViewport(New sViewport("exportViewport"))
        Me.init()
    End Sub
    '=========sub
    Friend Sub addBlockDefinition(ByVal name As String, ByRef ent As classEntitiesCollection)
        ' A name already present is ignored, so the first definition stays; updateBlockDefinition
        ' replaces one.
        If Not Me.blockDefinitions.ContainsKey(name) Then
            Me.blockDefinitions.Add(name, ent)
            ' Layers are merged before the block's layers reference is replaced by the project's,
            ' so the block's own layer entries are not lost and the block then shares the
            ' project's layer collection.
            Me.mergeLayersFromBlock(ent)
            'линкуем слои
            ent.layers = Me.entities.layers

        End If
    End Sub
    Friend Sub updateBlockDefinition(ByVal name As String, ByRef ent As classEntitiesCollection)
        If Me.blockDefinitions.ContainsKey(name) Then
            ' Removing first means the following add stores the new collection.
            Me.blockDefinitions.Remove(name)
        End If
        Me.addBlockDefinition(name, ent)
    End Sub
    Friend Sub mergeLayersFromBlock(ByVal blck As classEntitiesCollection)
        For Each lr As sLayerClass In blck.layers
            Me.entities.addLayer(lr)
        Next
    End Sub
    Friend Sub addViewport(ByVal vPort As sViewport)
        Try
            ' Dictionary.Add throws on a duplicate name, and the error is swallowed, so the first
            ' viewport under a name is kept.
            viewports.Add(vPort.name, vPort)
        Catch ex As Exception
        End Try
    End Sub
    '============ function

    Public Function getDrawingBoundBox() As RectangleF
        Return entities.getBoundBox()
    End Function
    Public Sub drawBlocks(ByRef surf As Graphics)
        For Each lines As sBlockReference In entities.blockRefs
            If Me.entities.shouldDraw(lines) Then
                ' Each drawn reference's blockName must be a key of blockDefinitions, or the
                ' indexer throws.
                lines.draw(surf, prState, Me.blockDefinitions(lines.blockName))
            End If
        Next
    End Sub
    Public Sub drawOverlays(ByRef surf As Graphics)
        If Not Me.flag.drawOverlays Then Return
        'сначала слои
        For Each lyr As classEntitiesCollection In Me.overlays
            lyr.drawGDI(surf, Me.prState)
        Next
        'теперь viewports (просто рамки)
        For Each vprt As KeyValuePair(Of String, sViewport) In Me.viewports
            vprt.Value.draw(surf, Me.entities, Me.prState.textscale)
        Next
    End Sub
    Friend Function exportViewport() As sViewport
        Try
            ' A missing entry throws, and the handler then creates and registers a fresh export
            ' viewport.
            Return Me.viewports.Item("exportViewport")
        Catch ex As Exception
            Dim vp As New sViewport("exportViewport")
            Me.addViewport(vp)
            Return vp
        End Try
    End Function
    Friend Sub resetViewports()
        Me.viewports.Clear()
        Dim vp As New sViewport("exportViewport")
        Me.addViewport(vp)
    End Sub
    Friend Function getViewportByName(ByVal viewportName As String) As sViewport
        Try
            Return Me.viewports.Item(viewportName)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' "виртуальный" viewport по текущим размерам в окошке drawing
    ''' </summary>
    ''' <param name="drstate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function getCurrentViewport(ByVal drstate As classdrawingUI) As sViewport
        ' Window corners (0,0) and (w_width, w_height) become world points. With Y flipped, the
        ' bottom corner gives the smaller Y, used as origin. E.g. dx 0, dy 600, scale 2 and an
        ' 800x600 window give origin (0,0), width 400 and height 300.
        Dim p0, p1 As PointF
        Dim rx As New sViewport("currentViewport")
        p0 = drstate.translateScreenCoord(0, 0)
        p1 = drstate.translateScreenCoord(drstate.w_width, drstate.w_height)
        rx.origin.x = p0.X
        rx.width = Math.Abs(p1.X - p0.X)
        rx.height = Math.Abs(p1.Y - p0.Y)
        rx.origin.y = p1.Y
        Return rx
    End Function
    Friend Function getViewportBitmap(ByVal vport As sViewport, ByVal pixelWidth As Integer, ByVal pixelHeight As Integer) As Bitmap
        Dim rx As New Bitmap(pixelWidth, pixelHeight)
        Dim flag_oldOverlayFlag As Boolean
        Dim g As Graphics = Graphics.FromImage(rx)
        ' The previous setting is restored afterwards, even if rendering fails. With a null
        ' viewport the bitmap is returned uncleared.
        flag_oldOverlayFlag = Me.flag.drawOverlays
        Me.flag.drawOverlays = False
        If Not IsNothing(vport) Then
            Try
                Dim cscale As Double = vport.getScale(pixelWidth, pixelHeight)
                g.ScaleTransform(cscale, cscale)
                ' The translation is prepended, so it applies in world units before scaling. It
                ' moves the viewport origin to the bitmap edge and centres any size difference.
                ' E.g. an 800x600 bitmap, a 400x300 viewport at (0,0) and scale 2 give xx 0 and yy
                ' 300.
                Dim xx As Double = -vport.origin.x - (vport.width - pixelWidth / cscale) / 2
                Dim yy As Double = vport.origin.y + (pixelHeight / 1 / cscale) + (vport.height - pixelHeight / cscale) / 2
                g.TranslateTransform(xx, yy, Drawing2D.MatrixOrder.Prepend)
                g.Clear(Color.White)
                ' Rendering errors are swallowed, leaving a partly drawn image.
                Me.draw(g)
            Catch ex As Exception

            End Try
        End If
        Me.flag.drawOverlays = flag_oldOverlayFlag
        g.Dispose()
        Return rx
    End Function
    Friend Function exportViewportAsBitmap(ByVal fname As String, ByVal vport As sViewport, ByVal pixelWidth As Integer, ByVal pixelHeight As Integer) As Boolean
        Dim btm As Bitmap = Me.getViewportBitmap(vport, pixelWidth, pixelHeight)
        ' Format comes from the last four characters, case-insensitively; any other ending saves
        ' nothing, and True is returned in every case.
        Select Case Right(fname, 4).ToLower
            Case ".jpg"
                btm.Save(fname, System.Drawing.Imaging.ImageFormat.Jpeg)
            Case ".png"
                btm.Save(fname, System.Drawing.Imaging.ImageFormat.Png)
        End Select
        btm.Dispose()
        Return True
    End Function
#Region "Virtual functions"
    Public Overridable Sub draw(ByRef surf As Graphics)
        ' Later calls paint over earlier ones, so block references lie above entities, which lie
        ' above overlays.
        Me.drawOverlays(surf)
        Me.entities.drawGDI(surf, Me.prState)
        Me.drawBlocks(surf)
    End Sub
    Public Overridable Sub init()

    End Sub
#End Region
#Region "IO"

    Friend Sub initLayersFromFile(ByVal pr As classEntitiesCollection, ByVal filename As String)
        Dim coll As Microsoft.VisualBasic.Collection
        coll = pr.importLayersFromFileToCollection(filename)
        ' A Nothing result leaves the collection's layers as they were.
        If Not coll Is Nothing Then
            pr.importLayerCollection(coll, True, True)
        End If
    End Sub
#End Region
End Class
