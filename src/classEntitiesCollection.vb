' Holds a drawing's entities in one typed list per kind, together with a name-keyed collection of
' layers, and renders, moves, rotates and measures them. Entities enter through the add methods,
' and each add first makes sure the entity's layer exists, so later getLayer lookups find it.
' drawGDI calls the per-kind draw routines in a fixed order and hands this collection to each
' entity's draw method along with the text scale. When isBlock is set, colour, weight and linetype
' marked ByLayer resolve through blockLayer instead of each entity's own layer. Layers can also be
' cloned, imported from lists or collections, or read from a comma- or tab-separated text file.
Imports System.Drawing.Text
Imports System.Math
Public Class classEntitiesCollection

    ''' <summary>
    ''' When True, the pen, brush and linetype lookups take their ByLayer attributes from
    ''' blockLayer, while shouldDraw still tests each entity's own layer.
    ''' </summary>
    Friend isBlock As Boolean = False
    ''' <summary>
    ''' Layer name used for ByLayer resolution while isBlock is set; the constructor always creates
    ''' layer "0", so the default value resolves without adding a layer.
    ''' </summary>
    Friend blockLayer As String = "0"

    ''' <summary>
    ''' Each add method appends to exactly one of these lists. Block references are moved and
    ''' rotated with the rest, but drawGDI does not draw them and getBoundBox does not measure them.
    ''' </summary>
    Friend topoPoints As List(Of sTopoPointType) = New List(Of sTopoPointType)
    Friend points As List(Of sPointType) = New List(Of sPointType)
    Friend lines As List(Of slineType) = New List(Of slineType)
    Friend polylines As List(Of sPolylineType) = New List(Of sPolylineType)
    Friend hatches As List(Of sHatchType) = New List(Of sHatchType)
    Friend labels As List(Of sTextType) = New List(Of sTextType)
    Friend arcs As List(Of sArcType) = New List(Of sArcType)
    Friend blockRefs As List(Of sBlockReference) = New List(Of sBlockReference)
    Friend circles As List(Of sCircleType) = New List(Of sCircleType)
    Friend linearDimensions As List(Of sLinearDimension) = New List(Of sLinearDimension)
    Friend angularDimensions As List(Of sAngularDimension) = New List(Of sAngularDimension)
    Friend tables As List(Of sTable) = New List(Of sTable)
    Friend simpleBlocks As List(Of sSimpleBlock) = New List(Of sSimpleBlock)

    ''' <summary>
    ''' Keyed by layer name, so Contains and Item look up by name. Collection.Add throws on a key
    ''' that is already present, which is why every add path tests Contains first or removes the old
    ''' entry.
    ''' </summary>
    Friend layers As Collection = New Collection

    ''' <summary>
    ''' Only drawPolylines reads this flag, to draw each visible polyline's bounding box after the
    ''' polyline itself.
    ''' </summary>
    Friend f_drawBoundBoxes As Boolean = False

    Friend Property settingDimensionTextInline = True
    Friend Property settingVertTextAutoRotate = True
    Friend Property settingVertTextAlwaysHorizontal = False
    ''' <summary>
    ''' getFont uses this family only while no private font file has loaded.
    ''' </summary>
    Friend Property defaultFontFamily As String = "Arial"
    Friend privateFonts As New PrivateFontCollection()
    ''' <summary>
    ''' Becomes True only after AddFontFile returns without throwing, so a failed load leaves
    ''' getFont on the default family.
    ''' </summary>
    Private usePrivateFonts As Boolean = False

    ''' <summary>
    ''' The two arrays are parallel: the name and the ACI colour at the same index make one layer.
    ''' Here that is layer "0" with colour 8.
    ''' </summary>
    Sub New()
        Dim layerNames = {"0"}
        Dim layerColors = {8}
        For i As Integer = 0 To (layerNames.Length - 1)
            Dim lay As New sLayerClass
            lay.name = layerNames(i)
            lay.acadColor = layerColors(i)
            layers.Add(lay, lay.name)
        Next
    End Sub

    ''' <summary>
    ''' Errors from a missing or unreadable font file are swallowed, and the flag is not set, so the
    ''' call has no effect on failure.
    ''' </summary>
    Friend Sub addPrivateFont(path As String)
        Try
            privateFonts.AddFontFile(path)
            usePrivateFonts = True
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' With private fonts in use, this always returns the first family loaded, however many files
    ''' were added. ht is untyped and is converted to Single as the em size, so ht = 2.5 gives a
    ''' 2.5-size regular font. Each call creates a new Font, which the caller must dispose.
    ''' </summary>
    Friend Function getFont(ht) As Font
        If usePrivateFonts Then
            Return New Font(privateFonts.Families(0), CSng(ht), FontStyle.Regular)
        Else
            Return New Font(defaultFontFamily, CSng(ht), FontStyle.Regular)
        End If
    End Function

    ''' <summary>
    ''' A lineWeight of -1 takes the layer's weight. Any weight, whether from the layer or the
    ''' entity, becomes weight / 15 / baseScale; for example 50 with baseScale 2 gives a width of
    ''' about 1.67. The layer lookups create the layer if it is missing, and the dash pattern is
    ''' applied last.
    ''' </summary>
    Public Function getPenFromAttributes(ent As sEntityGeneric, baseScale As Double) As Pen
        Dim thecolor As String = ent.color ' color 'n.b. Val('white')=0 : Val('256')=256

        Dim thislineweight As Single
        Const lwFactor As Single = 15

        thislineweight = 0
        If ent.lineWeight = -1 Then
            Dim lay As sLayerClass
            If Not Me.isBlock Then
                lay = getLayer(ent.layer, True)
            Else
                lay = getLayer(Me.blockLayer, True)
            End If
            thislineweight = lay.lineWeight / lwFactor / baseScale
        Else
            ' Entity weights from 0 to 25, and negatives other than -1, leave the width at 0,
            ' which GDI+ draws as the thinnest line the device allows.
            If ent.lineWeight > 25 Then
                thislineweight = ent.lineWeight / lwFactor / baseScale
            End If
        End If

        Dim thispen As Pen
        ' An empty string, "256" and "ByLayer" all mean the colour comes from the layer. Any other
        ' value is read as an ACI index through CInt, which throws for text that is not numeric.
        If thecolor = "" Or thecolor = "256" Or thecolor = "ByLayer" Then
            Dim lay As sLayerClass
            If Not isBlock Then
                lay = getLayer(ent.layer, True)
            Else
                lay = getLayer(blockLayer, True)
            End If
            thispen = New Pen(lay.getColor, thislineweight)
        Else
            thispen = New Pen(sg_helper.getDXFcolor(CInt(thecolor)), thislineweight)
        End If

        applyDashPattern(thispen, ent)

        Return thispen
    End Function

    ''' <summary>
    ''' Returns True when a dash was set and False when the pen is left solid. Every linetype name
    ''' other than "Continuous" gets the same dash. The pattern values are multiples of the pen
    ''' width, so a width of 3 draws dashes 0.9 long with gaps of 0.6.
    ''' </summary>
    Public Function applyDashPattern(drPen As Pen, ent As sEntityGeneric) As Boolean
        'This sub applies Autocad linetypes to the pen

        Dim thislinetype As String
        ' For "ByLayer" this looks up the block's layer when isBlock is set, as colour and weight
        ' do. A layer flagged with the default linetype gets no dash.
        If ent.lineType = "ByLayer" Then
            Dim lay As sLayerClass = getLayer(If(isBlock, blockLayer, ent.layer), True)
            If lay.flagDefaultLinetype Then
                Return False
            End If
            thislinetype = lay.linetype
        Else
            thislinetype = ent.lineType
        End If

        Select Case thislinetype
            Case "Continuous"
                Return False
            Case Else
                drPen.DashPattern = New Single() {0.3F, 0.2F}
                drPen.DashStyle = Drawing2D.DashStyle.Custom
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Uses the same ByLayer rule as the pen, but reads layers.Item directly instead of calling
    ''' getLayer. The layer name must therefore already be in the collection, because Item throws
    ''' for a missing key. alpha must lie between 0 and 255, or Color.FromArgb throws.
    ''' </summary>
    Public Function getBrushFromColor(col As String, lyr As String, Optional alpha As Integer = 255) As Brush
        If col = "" Or col = "256" Or col = "ByLayer" Then
            Dim lay As sLayerClass
            If Not isBlock Then
                lay = layers.Item(lyr)
            Else
                lay = layers.Item(blockLayer)
            End If
            Return New SolidBrush(Color.FromArgb(alpha, lay.getColor))
        Else
            Return New SolidBrush(Color.FromArgb(alpha, sg_helper.getDXFcolor(CInt(col))))
        End If
    End Function

    ''' <summary>
    ''' Paints a 20 by 20 tile in the hatch's fill colour and alpha, wraps it in a brush, and scales
    ''' the brush. With fixedScale set, the scale is divided by baseScale; for example, textureScale
    ''' 2 and baseScale 4 give 0.5. Otherwise textureScale is used unchanged.
    ''' </summary>
    Public Function getTextureBrushFromAttributes(ent As sHatchType, Optional baseScale As Double = 1.0) As TextureBrush
        Dim dpen As New Pen(Color.FromArgb(ent.fillAlpha, sg_helper.getDXFcolor(CInt(ent.fillColor))))
        Dim tile As Bitmap = getTextureFromName(ent.pattern, dpen)
        ' The brush keeps its own copy of the tile.
        Dim tb As New TextureBrush(tile)
        tile.Dispose()
        dpen.Dispose()
        Dim scale As Double
        If ent.fixedScale Then
            scale = ent.textureScale / baseScale
        Else
            scale = ent.textureScale
        End If
        tb.ScaleTransform(scale, scale)
        Return tb
    End Function

    ''' <summary>
    ''' ANSI31 draws one diagonal from corner to corner, so neighbouring tiles join into continuous
    ''' lines. AR-CONC draws a small triangle and a short stroke, and any other name draws an X.
    ''' Pixels that are not drawn stay transparent, and the caller must dispose the returned bitmap.
    ''' </summary>
    Public Function getTextureFromName(name As String, drPen As Pen) As Bitmap
        Dim tx As New Bitmap(20, 20)
        Dim g = Graphics.FromImage(tx)
        Select Case name
            Case "ANSI31" : g.DrawLine(drPen, 20, 20, 0, 0)
            Case "AR-CONC"
                g.DrawPolygon(drPen, {New Point(13, 3), New Point(16, 4), New Point(14, 6)})
                g.DrawLine(drPen, New Point(3, 13), New Point(4, 15))
            Case Else
                g.DrawLine(drPen, 5, 5, 15, 15)
                g.DrawLine(drPen, 15, 5, 5, 15)
        End Select
        g.Dispose()
        Return tx
    End Function

    ''' <summary>
    ''' Returns the union of the boxes of lines, polylines, hatches, topo points and circles only.
    ''' For example, line boxes (0,0,10,5) and (20,-3,4,4) give minx 0, maxx 24, miny -3 and maxy 5,
    ''' so the result is (0,-3,24,8).
    ''' </summary>
    Friend Function getBoundBox() As RectangleF
        Dim isinitbound As Boolean = False
        Dim tempbound As RectangleF

        ' The sentinels of plus and minus ten million make the first real box replace all four
        ' extents.
        Const initval As Integer = 10000000
        Dim minx As Double = initval
        Dim maxx As Double = -initval
        Dim miny As Double = initval
        Dim maxy As Double = -initval

        For Each ent As slineType In lines
            tempbound = ent.getBoundBox
            recalcBound(minx, maxx, miny, maxy, tempbound)
            isinitbound = True
        Next

        For Each ent As sPolylineType In polylines
            tempbound = ent.getBoundBox
            recalcBound(minx, maxx, miny, maxy, tempbound)
            isinitbound = True
        Next
        For Each ent As sHatchType In hatches
            tempbound = ent.getBoundBox
            recalcBound(minx, maxx, miny, maxy, tempbound)
            isinitbound = True
        Next

        For Each ent As sTopoPointType In topoPoints
            tempbound = ent.getBoundBox
            recalcBound(minx, maxx, miny, maxy, tempbound)
            isinitbound = True
        Next

        For Each ent As sCircleType In circles
            tempbound = ent.getBoundBox
            recalcBound(minx, maxx, miny, maxy, tempbound)
            isinitbound = True
        Next

        ' The flag separates an empty collection from real coordinates. With no measured entities,
        ' a fixed box 1000 wide and 1000 high at (-50,-50) is returned.
        If isinitbound Then
            Return New RectangleF(CSng(minx), CSng(miny), CSng(maxx - minx), CSng(maxy - miny))
        Else
            Return New RectangleF(-50, -50, 1000, 1000)
        End If
    End Function

    ''' <summary>
    ''' Widens the caller's running extents in place through ByRef, treating each rectangle as
    ''' spanning X to X+Width and Y to Y+Height.
    ''' </summary>
    Private Sub recalcBound(ByRef minX As Double, ByRef maxX As Double, ByRef minY As Double, ByRef maxY As Double, tempbound As RectangleF)
        minX = Min(minX, tempbound.X)
        maxX = Max(maxX, tempbound.X + tempbound.Width)
        minY = Min(minY, tempbound.Y)
        maxY = Max(maxY, tempbound.Y + tempbound.Height)
    End Sub

    ''' <summary>
    ''' Returns False for Nothing. An entity is drawable only when its layer is on and not frozen.
    ''' The entity's own layer is checked even when isBlock is set, and a missing layer is created
    ''' by the lookup.
    ''' </summary>
    Public Function shouldDraw(ent As sEntityGeneric) As Boolean
        Dim flagIsVisible As Boolean = False
        If Not IsNothing(ent) Then
            Dim lay As sLayerClass = Me.getLayer(ent.layer, True)
            If lay.isLayerON And Not lay.isLayerFrozen Then flagIsVisible = True
        End If
        Return flagIsVisible
    End Function

    ''' <summary>
    ''' Translates every entity kind, including block references. Layers are not changed.
    ''' </summary>
    Friend Sub moveAll(dx As Double, dy As Double, dz As Double)
        For Each ent As slineType In lines
            ent.move(dx, dy, dz)
        Next
        For Each ent As sPolylineType In polylines
            ent.move(dx, dy, dz)
        Next
        For Each ent As sBlockReference In blockRefs
            ent.move(dx, dy, dz)
        Next
        For Each ent As sTextType In labels
            ent.move(dx, dy, dz)
        Next
        For Each ent As sPointType In points
            ent.move(dx, dy, dz)
        Next
        For Each ent As sArcType In arcs
            ent.move(dx, dy, dz)
        Next
        For Each ent As sCircleType In circles
            ent.move(dx, dy, dz)
        Next
        For Each ent As sTopoPointType In topoPoints
            ent.move(dx, dy, dz)
        Next
        For Each ent As sHatchType In hatches
            ent.move(dx, dy, dz)
        Next
        For Each ent As sSimpleBlock In simpleBlocks
            ent.move(dx, dy, dz)
            ' Each simple block gets both its own move and its moveAll call, the same pairing that
            ' rotateAll uses.
            ent.moveAll(dx, dy, dz)
        Next
        For Each ent As sLinearDimension In linearDimensions
            ent.move(dx, dy, dz)
        Next
        For Each ent As sAngularDimension In angularDimensions
            ent.move(dx, dy, dz)
        Next
        For Each ent As sTable In tables
            ent.move(dx, dy, dz)
        Next
    End Sub

    ''' <summary>
    ''' deltaVertex is only read; its x, y and z become the offsets.
    ''' </summary>
    Friend Sub moveAll(ByRef deltaVertex As sVertexType)
        moveAll(deltaVertex.x, deltaVertex.y, deltaVertex.z)
    End Sub

    ''' <summary>
    ''' Passes the angle in degrees to each entity's rotateDeg, and each entity rotates itself.
    ''' Simple blocks get both rotateDeg and rotateAll.
    ''' </summary>
    Friend Sub rotateAll(angleDeg As Double)
        For Each ent As slineType In lines
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sPolylineType In polylines
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sBlockReference In blockRefs
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sTextType In labels
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sPointType In points
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sArcType In arcs
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sCircleType In circles
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sTopoPointType In topoPoints
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sHatchType In hatches
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sSimpleBlock In simpleBlocks
            ent.rotateDeg(angleDeg)
            ent.rotateAll(angleDeg)
        Next
        For Each ent As sLinearDimension In linearDimensions
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sAngularDimension In angularDimensions
            ent.rotateDeg(angleDeg)
        Next
        For Each ent As sTable In tables
            ent.rotateDeg(angleDeg)
        Next
    End Sub

    ''' <summary>
    ''' The draw order decides stacking: hatches are drawn first so fills lie under outlines, and
    ''' text is drawn last. Text is skipped entirely while state.flag_onPan is set.
    ''' </summary>
    Public Sub drawGDI(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        drawHatches(surf, state)
        drawPolylines(surf, state)
        If state.flagDrawTopoPoints Then
            ' Topo points are drawn with their numbers, with heights if the state asks for them,
            ' and never with their codes.
            drawTopoPoints(surf, state.textscale, True, state.flagDrawTopoPointsHT, False)
        End If
        drawLines(surf, state)
        drawArcs(surf, state)
        drawPoints(surf, state)
        drawCircles(surf, state)
        drawLinearDimensions(surf, state)
        drawAngularDimensions(surf, state)
        drawTables(surf, state)
        drawSimpleBlocks(surf, state)
        If Not state.flag_onPan Then
            drawText(surf)
        End If
    End Sub

    Public Sub drawPoints(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sPointType In points
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Text height is 9 / textscale, with a floor of 0.005. Below 3 the method draws full labels
    ''' and crosses; otherwise it draws only ticks. For example, textscale 6 gives 1.5 and full
    ''' labels, while textscale 2 gives 4.5 and ticks. A textscale of 0 gives an infinite height and
    ''' therefore ticks.
    ''' </summary>
    Public Sub drawTopoPoints(ByRef surf As System.Drawing.Graphics, Optional textscale As Double = 1, Optional f_drawPtNum As Boolean = True, Optional f_drawPtHt As Boolean = True, Optional f_drawPtCode As Boolean = True)
        If f_drawPtNum Then
            Dim thehtconv As Single = Max(0.005, 9 / textscale)
            If thehtconv < 3 Then
                Dim ptPen As New Pen(Color.Yellow, 0)
                Dim slen As Double = 0.1
                Dim dfont As New Font("Arial", thehtconv, FontStyle.Regular)
                For Each ent As sTopoPointType In topoPoints
                    ' Y is negated because stored points grow upward while the surface grows
                    ' downward. IsVisible skips points outside the clip region.
                    If surf.IsVisible(CSng(ent.position.x), -CSng(ent.position.y)) Then
                        ' Stations always show their name and height in red, whatever the flags
                        ' say. Other points follow f_drawPtHt and f_drawPtCode, with the name
                        ' placed 12 / textscale above the point and the code 12 / textscale below
                        ' it.
                        If ent.is_Station Then
                            surf.DrawString(ent.name, dfont, Brushes.Red, CSng(ent.position.x), CSng(-ent.position.y - 12 / textscale))
                            surf.DrawString(ent.position.z.ToString, dfont, Brushes.Red, CSng(ent.position.x), -CSng(ent.position.y))
                        Else
                            surf.DrawString(ent.name, dfont, Brushes.GreenYellow, CSng(ent.position.x), CSng(-ent.position.y - 12 / textscale))
                            If f_drawPtHt Then surf.DrawString(ent.position.z.ToString, dfont, Brushes.Orange, CSng(ent.position.x), -CSng(ent.position.y))
                            If f_drawPtCode Then surf.DrawString(ent.pcode, dfont, Brushes.Blue, CSng(ent.position.x), CSng(-ent.position.y + 12 / textscale))
                        End If
                        ' Two diagonals with arms of slen in each direction form a small yellow X
                        ' at the point.
                        surf.DrawLine(ptPen, ent.position.convert2offsetScreenPointF(slen, slen), ent.position.convert2offsetScreenPointF(-slen, -slen))
                        surf.DrawLine(ptPen, ent.position.convert2offsetScreenPointF(slen, -slen), ent.position.convert2offsetScreenPointF(-slen, slen))
                    End If
                Next
                ptPen.Dispose()
                dfont.Dispose()
            Else
                ' This low-detail branch draws a horizontal tick 5 units long for every point,
                ' with no visibility test and no text.
                For i = 0 To topoPoints.Count - 1

                    Dim pt1 = topoPoints(i).position.convert2screenPointF
                    Dim pt2 As PointF = pt1
                    pt2.X += 5
                    If topoPoints(i).is_Station Then
                        surf.DrawLine(Pens.Red, pt1, pt2)
                    Else
                        surf.DrawLine(Pens.GreenYellow, pt1, pt2)
                    End If

                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Every per-kind draw routine follows this pattern: it filters through shouldDraw and passes
    ''' this collection and the state's text scale to the entity.
    ''' </summary>
    Public Sub drawLines(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As slineType In lines
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
            End If
        Next
    End Sub

    Public Sub drawLinearDimensions(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sLinearDimension In linearDimensions
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
            End If
        Next
    End Sub

    Public Sub drawAngularDimensions(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sAngularDimension In angularDimensions
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
            End If
        Next
    End Sub

    Public Sub drawTables(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sTable In tables
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
            End If
        Next
    End Sub

    Public Sub drawSimpleBlocks(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sSimpleBlock In simpleBlocks
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
            End If
        Next
    End Sub

    Public Sub drawPolylines(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sPolylineType In polylines
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
                If Me.f_drawBoundBoxes Then ent.drawBoundBox(surf, Me, state.textscale)
            End If
        Next
    End Sub

    Public Sub drawHatches(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sHatchType In hatches
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
            End If
        Next
    End Sub

    Public Sub drawArcs(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sArcType In arcs
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
            End If
        Next
    End Sub

    Public Sub drawCircles(ByRef surf As System.Drawing.Graphics, ByRef state As classDisplayState)
        For Each ent As sCircleType In circles
            If shouldDraw(ent) Then
                ent.draw(surf, Me, state.textscale)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The ClearType hint stays set on the Graphics after this returns. Labels get a scale of 1.0
    ''' instead of the state's text scale.
    ''' </summary>
    Public Sub drawText(ByRef surf As System.Drawing.Graphics)
        surf.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        For Each ent As sTextType In labels
            If shouldDraw(ent) Then
                ent.draw(surf, Me, 1.0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each add method registers the entity's layer first, creating a default layer if the name is
    ''' new, then appends the entity and returns the same object. Nothing stops one entity from
    ''' being added twice, and an entity added twice is drawn twice.
    ''' </summary>
    Public Function addArc(ByRef ent As sArcType) As sArcType
        addLayer(ent.layer)
        arcs.Add(ent)
        Return ent
    End Function

    Public Function addBlockRef(ByRef ent As sBlockReference) As sBlockReference
        addLayer(ent.layer)
        blockRefs.Add(ent)
        Return ent
    End Function

    Public Function addCircle(ByRef ent As sCircleType) As sCircleType
        addLayer(ent.layer)
        circles.Add(ent)
        Return ent
    End Function

    Public Function addLine(ByRef ent As slineType) As slineType
        addLayer(ent.layer)
        lines.Add(ent)
        Return ent
    End Function

    Public Function addPolyline(ByRef ent As sPolylineType) As sPolylineType
        addLayer(ent.layer)
        polylines.Add(ent)
        Return ent
    End Function

    Public Function addLinearDimension(ByRef ent As sLinearDimension) As sLinearDimension
        addLayer(ent.layer)
        linearDimensions.Add(ent)
        Return ent
    End Function

    Public Function addAngularDimension(ByRef ent As sAngularDimension) As sAngularDimension
        addLayer(ent.layer)
        angularDimensions.Add(ent)
        Return ent
    End Function

    Public Function addTable(ByRef ent As sTable) As sTable
        addLayer(ent.layer)
        tables.Add(ent)
        Return ent
    End Function

    Public Function addSimpleBlock(ByRef ent As sSimpleBlock) As sSimpleBlock
        addLayer(ent.layer)
        simpleBlocks.Add(ent)
        Return ent
    End Function

    ''' <summary>
    ''' Skips a Nothing list and any Nothing items, adding the rest through addSimpleBlock.
    ''' </summary>
    Public Function importSimpleblocksFromList(ByRef sbList As List(Of sSimpleBlock)) As List(Of sSimpleBlock)
        If sbList IsNot Nothing Then
            For Each sb As sSimpleBlock In sbList
                If sb IsNot Nothing Then addSimpleBlock(sb)
            Next
        End If
    End Function

    Public Function addHatch(ByRef ent As sHatchType) As sHatchType
        addLayer(ent.layer)
        hatches.Add(ent)
        Return ent
    End Function

    Public Function addLabel(ByRef ent As sTextType) As sTextType
        addLayer(ent.layer)
        labels.Add(ent)
        Return ent
    End Function

    Public Function addTopoPoint(ByRef ent As sTopoPointType) As sTopoPointType
        addLayer(ent.layer)
        topoPoints.Add(ent)
        Return ent
    End Function

    Public Function addPoint(ByRef ent As sPointType) As sPointType
        addLayer(ent.layer)
        points.Add(ent)
        Return ent
    End Function

    ''' <summary>
    ''' Vertices run (x,y), (x+w,y), (x+w,y+h), (x,y+h), and closed adds the final edge. For
    ''' example, x=1, y=2, w=3, h=4 gives (1,2), (4,2), (4,6), (1,6).
    ''' </summary>
    Public Function addRectangle(x As Double, y As Double, width As Double, height As Double, Optional layerName As String = "0") As sPolylineType
        Dim rect As New sPolylineType(layerName, "ByLayer")
        rect.addVertex(New sVertexType(x, y, 0))
        rect.addVertex(New sVertexType(x + width, y, 0))
        rect.addVertex(New sVertexType(x + width, y + height, 0))
        rect.addVertex(New sVertexType(x, y + height, 0))
        rect.closed = True
        addLayer(rect.layer)
        polylines.Add(rect)
        Return rect
    End Function

    ''' <summary>
    ''' Uses the same four corners as addRectangle, but builds a hatch and stores it in the hatches
    ''' list.
    ''' </summary>
    Public Function addFilledRectangle(x As Double, y As Double, width As Double, height As Double, Optional layerName As String = "0") As sPolylineType
        Dim rect As New sHatchType(layerName, "ByLayer")
        rect.addVertex(New sVertexType(x, y, 0))
        rect.addVertex(New sVertexType(x + width, y, 0))
        rect.addVertex(New sVertexType(x + width, y + height, 0))
        rect.addVertex(New sVertexType(x, y + height, 0))
        rect.closed = True
        addLayer(rect.layer)
        hatches.Add(rect)
        Return rect
    End Function

    ''' <summary>
    ''' If a layer with the same name already exists, the stored one wins and the passed object is
    ''' discarded. Callers should use the returned instance.
    ''' </summary>
    Public Function addLayer(ByRef lay As sLayerClass) As sLayerClass
        If Not layers.Contains(lay.name) Then
            layers.Add(lay, lay.name)
        End If
        Return layers.Item(lay.name)
    End Function

    ''' <summary>
    ''' A new layer gets colour 7 and the Continuous linetype.
    ''' </summary>
    Public Function addLayer(name As String) As sLayerClass
        If Not layers.Contains(name) Then
            layers.Add(New sLayerClass(name, 7, "Continuous"), name)
        End If
        Return layers.Item(name)
    End Function
    ''' <summary>
    ''' The list holds the same layer objects, not copies. Changing the list leaves the collection
    ''' alone, but editing a layer in it changes the stored layer.
    ''' </summary>
    Friend Function getLayersList(ByRef layerCollection As Collection) As List(Of sLayerClass)
        Dim reslist As New List(Of sLayerClass)
        For Each lay As sLayerClass In layerCollection
            reslist.Add(lay)
        Next
        Return reslist
    End Function

    ''' <summary>
    ''' Returns Nothing only when the name is missing and add_if_missing is False.
    ''' </summary>
    Friend Function getLayer(name As String, add_if_missing As Boolean) As sLayerClass
        If layers.Contains(name) Then
            Return layers.Item(name)
        Else
            If add_if_missing Then Return addLayer(name)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Each layer is cloned and keyed by name, so edits to the result do not touch this collection.
    ''' </summary>
    Friend Function cloneLayerCollection() As Collection
        Dim outcoll As New Collection
        For Each lay As sLayerClass In layers
            outcoll.Add(lay.clone, lay.name)
        Next
        Return outcoll
    End Function

    ''' <summary>
    ''' Layers are cloned into a keyed Collection first, so two layers with the same name make Add
    ''' throw.
    ''' </summary>
    Friend Function importLayersList(ByRef importLayers As List(Of sLayerClass), replaceAll As Boolean, updateExisting As Boolean) As Collection
        Dim outcoll As New Collection

        For Each lay As sLayerClass In importLayers
            outcoll.Add(lay.clone, lay.name)
        Next

        Return importLayerCollection(outcoll, replaceAll, updateExisting)
    End Function

    ''' <summary>
    ''' replaceAll also clears the seeded layer "0". Without updateExisting, layers that already
    ''' exist are kept unchanged. Imported layers are always cloned, and the live layers collection
    ''' is returned, not a copy.
    ''' </summary>
    Friend Function importLayerCollection(ByRef importLayers As Collection, replaceAll As Boolean, updateExisting As Boolean) As Collection

        If replaceAll Then layers.Clear()

        For Each lay As sLayerClass In importLayers
            Dim lay2 = getLayer(lay.name, False)
            If lay2 IsNot Nothing Then
                If updateExisting Then
                    ' The old entry must be removed first because Add throws on a duplicate key.
                    ' Entities find layers by name, so they pick up the replacement.
                    layers.Remove(lay.name)
                    addLayer(lay.clone)
                End If
            Else
                addLayer(lay.clone)
            End If
        Next

        Return layers
    End Function

    ''' <summary>
    ''' Each line holds tag, name, colour, linetype, on/off and weight, and lines starting with #
    ''' are skipped. Fields are split on commas, or on tabs when no comma is present. The file is
    ''' read into a new collection, and this object's layers are left untouched. Any exception
    ''' closes the reader and returns Nothing.
    ''' </summary>
    Friend Function importLayersFromFileToCollection(filename As String) As Collection

        Dim cmdFile As IO.StreamReader = Nothing
        Try
            Dim outcoll As New Collection

            Dim tempStr() As String
            Dim stLine As String
            cmdFile = New IO.StreamReader(filename)

            Dim n As Integer

            While Not cmdFile.EndOfStream

                stLine = cmdFile.ReadLine
                If Left$(stLine, 1) = "#" Then Continue While 'jump comments

                tempStr = stLine.Split(",")
                If tempStr.Length = 1 Then
                    tempStr = stLine.Split(vbTab)
                End If
                ' A blank or short line holds no layer and is skipped.
                If tempStr.Length < 6 Then Continue While
                For count = 0 To tempStr.Length - 1
                    tempStr(count) = tempStr(count).Trim
                Next

                'create a new layer object
                Dim lay As New sLayerClass(tempStr(1), CInt(Val(tempStr(2))), tempStr(3))
                lay.tag = tempStr(0)
                ' Any value other than ON, in any letter case, sets the layer off.
                If tempStr(4).ToUpper <> "ON" Then lay.isLayerON = False
                n = CInt(Val(tempStr(5)))
                ' A weight of zero or less keeps the layer's default. A weight above 32767
                ' overflows CShort, and the catch then makes the whole read return Nothing.
                If n > 0 Then lay.lineWeight = CShort(n)
                ' When two lines share a name, the first one wins.
                If Not outcoll.Contains(lay.name) Then
                    outcoll.Add(lay, lay.name)
                End If
            End While
            cmdFile.Close()
            Return outcoll
        Catch ex As Exception
            If cmdFile IsNot Nothing Then cmdFile.Close()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' With no break point, the leader is one line from start to end. With a break point, it is a
    ''' polyline from start through the break to the end. The arrow head is always taken from the
    ''' last leg. The block is returned without being added to this collection.
    ''' </summary>
    Friend Function renderLeaderLine(ByRef startPnt As sVertexType, ByRef endPnt As sVertexType, ByRef breakPnt As sVertexType, scale As Double, style As Integer, layerName As String) As sSimpleBlock
        Dim line As slineType
        Dim reslb As New sSimpleBlock(layerName, "ByLayer")
        If breakPnt Is Nothing Then 'no 2nd leg
            line = New slineType(startPnt, endPnt, layerName, "ByLayer")
            reslb.addEntity(line, False)
        Else 'render 2-legged leader
            Dim pline As New sPolylineType(layerName, "ByLayer")
            pline.addVertex(startPnt)
            pline.addVertex(breakPnt)
            pline.addVertex(endPnt)
            reslb.addEntity(pline, False)
            ' In the two-leg case this line is only used to compute the arrow and is not added to
            ' the block.
            line = New slineType(breakPnt, endPnt, layerName, "ByLayer")
        End If
        'render arrow
        reslb.addEntity(line.getArrowHead(scale, 30, False), False)
        Return reslb
    End Function

    ''' <summary>
    ''' Scans the topo points, shrinking min_distance at each hit so that the nearest point wins;
    ''' ties keep the earlier point. For example, with a limit of 1.0 and points at 0.8, then 0.5,
    ''' then 0.6, the point at 0.5 is chosen. The returned vertex has that point's x and y with z 0.
    ''' A distance exactly equal to the limit does not snap, and no match returns Nothing.
    ''' </summary>
    Public Function snap_to_point(sX As Double, sY As Double, min_distance As Double, snapMode As Integer) As sVertexType
        Dim ptsnap As New sVertexType(sX, sY, 0)
        Dim resvrx As New sVertexType(sX, sY, 0)
        Dim ptdist As Double
        Dim found As Boolean = False
        For Each tpt As sTopoPointType In topoPoints
            ptdist = ptsnap.distanceToVertex(tpt.position)
            If ptdist < min_distance Then
                resvrx.x = tpt.position.x : resvrx.y = tpt.position.y : found = True : min_distance = ptdist
            End If
        Next
        If found Then Return resvrx Else Return Nothing

    End Function

End Class
