''' <summary>
''' Defines drawable entity types for a Y-up 2D drawing (hatch fills, block references, viewports
''' and linear dimensions), plus small geometry helpers for affine transforms, polar angles, sheet
''' size and straight-line equations. Block references and viewports draw onto a GDI+ Graphics whose
''' Y axis points down, so they negate Y, and for blocks the rotation too, when placing model
''' coordinates on the surface. Hatches and linear dimensions keep derived geometry cached behind a
''' cacheDirty flag, so draw first calls render when the flag is set. A linear dimension's render
''' rebuilds its entities list from line, polyline and text entities, using the sPolar angle of its
''' projected measuring line, and draw then only draws that list. Brushes, pens, fonts and dimension
''' display settings all come from the classEntitiesCollection passed in as caller.
''' </summary>
Public Class sHatchType
    Inherits sPolylineType

    ''' <summary>
    ''' When True, draw strokes the outline through the base polyline draw after the fill, so the
    ''' boundary lies on top of it.
    ''' </summary>
    Friend drawBoundary As Boolean = False
    Friend fillColor As String = "ByLayer"
    ''' <summary>
    ''' Alpha handed to getBrushFromColor for solid fills only; 255 is fully opaque.
    ''' </summary>
    Friend fillAlpha As Integer = 255
    ''' <summary>
    ''' Chooses the fill brush in draw: a SolidBrush from fillColor when True, otherwise the texture
    ''' brush that the caller builds from this whole hatch.
    ''' </summary>
    Friend isSolid As Boolean = True
    Friend pattern As String = "ANSI31"
    Friend textureScale As Double = 1
    Friend fixedScale As Boolean = True

    ''' <summary>
    ''' Layer and color go to the base constructor; closed is forced True so the boundary is always
    ''' treated as a closed region.
    ''' </summary>
    Sub New(Optional ByVal _layer As String = "0", Optional ByVal _color As String = "ByLayer")
        MyBase.New(_layer, _color)
        layer = _layer
        color = _color
        closed = True
    End Sub

    ''' <summary>
    ''' Copies a polyline's color, layer and outline into a new hatch, adding a clone of each vertex
    ''' rather than the source vertex objects, and closes the result even if the source was open.
    ''' </summary>
    Sub New(ByRef poly As sPolylineType)
        MyBase.New()
        color = poly.color
        layer = poly.layer
        For Each v In poly.vertex
            addVertex(v.clone)
        Next
        closed = True
    End Sub

    ''' <summary>
    ''' Fills polylinePath, rebuilding it through render first when cacheDirty is set. An empty
    ''' vertex list draws nothing. Any exception, including a failed cast of the brush to
    ''' SolidBrush, is caught and render is called so the next draw works from a rebuilt path.
    ''' </summary>
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef baseScale As Double) As Boolean

        Try

            If vertex.Count > 0 Then
                If cacheDirty Then render()
                If isSolid Then
                    Dim brush = CType(caller.getBrushFromColor(fillColor, layer, fillAlpha), SolidBrush)
                    surf.FillPath(brush, polylinePath)
                Else
                    Dim brush = caller.getTextureBrushFromAttributes(Me, baseScale)
                    surf.FillPath(brush, polylinePath)
                End If

                If drawBoundary Then
                    MyBase.draw(surf, caller, baseScale)
                End If

            End If

        Catch ex As Exception
            'errore
            render()
        End Try


    End Function

    ''' <summary>
    ''' Draws only the outline through the base polyline draw, without a fill and whatever
    ''' drawBoundary says.
    ''' </summary>
    Friend Function drawAsPolyline(ByRef surf As Graphics, ByVal caller As classEntitiesCollection, ByVal baseScale As Double) As Boolean
        MyBase.draw(surf, caller, baseScale)
    End Function
End Class

Public Class sBlockReference
    Inherits sEntityGeneric

    ''' <summary>
    ''' Only the name is stored; draw is given the block's entity collection directly and does not
    ''' look it up from this name.
    ''' </summary>
    Friend blockName As String
    Friend position As New sVertexType(0, 0, 0)
    Friend scale As New sVertexType(1, 1, 1)
    ''' <summary>
    ''' Degrees, counter-clockwise in drawing terms; draw negates it because the surface's Y axis
    ''' points down.
    ''' </summary>
    Friend rotation As Double = 0

    Sub New()
        MyBase.New("0", "ByLayer")
    End Sub

    ''' <summary>
    ''' Transforms given one after another with GDI+'s default prepend order act on block points in
    ''' reverse: scale first, then rotate, then translate. Example: position (10,5), rotation 90,
    ''' scale 2: block point (1,0) becomes (2,0), then (0,-2) on the surface, then (10,-7), which is
    ''' drawing point (10,7).
    ''' </summary>
    Public Sub draw(ByVal surf As Graphics, ByVal state As classDisplayState, ByVal block As classEntitiesCollection)
        'Salva la matrice dei trasform originale
        Dim origTrans = surf.Transform

        surf.TranslateTransform(CSng(position.x), CSng(-position.y))
        surf.RotateTransform(CSng(-rotation))
        surf.ScaleTransform(CSng(scale.x), CSng(scale.y))

        ' Assigned just before drawGDI, so each reference that draws the shared block collection
        ' sets it for its own pass.
        block.blockLayer = layer
        block.drawGDI(surf, state)

        ' Restoring the saved matrix keeps this reference's placement from piling onto whatever is
        ' drawn next.
        surf.Transform = origTrans 'Ripristina la matrice dei trasform
    End Sub

    ''' <summary>
    ''' Only the insertion point moves; scale and rotation are left alone.
    ''' </summary>
    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        position.x += dx
        position.y += dy
        position.z += dz
    End Sub

    ''' <summary>
    ''' The insertion point is turned by the vertex's own rotateDeg while the angle is subtracted
    ''' from rotation, which draw negates again before RotateTransform.
    ''' </summary>
    Friend Overrides Sub rotateDeg(ByVal angleDeg As Double)
        position.rotateDeg(angleDeg)
        rotation -= angleDeg
    End Sub

    ''' <summary>
    ''' Fills a rectangle given in block-local coordinates, using the same transform chain as draw.
    ''' Flipping Y puts the rectangle's top at -(y + height): x=0, y=2, width 4, height 3 gives
    ''' Rectangle(0, -5, 4, 3), covering local y 2 to 5. CInt rounds every value, so fractional
    ''' extents snap to whole local units.
    ''' </summary>
    Public Sub clearBack(ByVal surf As Graphics, ByVal brush As SolidBrush, ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double)
        'Salva la matrice dei trasform originale
        Dim origTrans = surf.Transform

        surf.TranslateTransform(CSng(position.x), CSng(-position.y))
        surf.RotateTransform(CSng(-rotation))
        surf.ScaleTransform(CSng(scale.x), CSng(scale.y))

        surf.FillRectangle(brush, New Rectangle(CInt(x), CInt(-y - height), CInt(width), CInt(height)))

        surf.Transform = origTrans 'Ripristina la matrice dei trasform
    End Sub
End Class

Public Class sViewport
    Inherits sEntityGeneric

    Public Property name As String
    ''' <summary>
    ''' Lower-left corner of the frame; getDrawRectF, draw and the name label all place from origin,
    ''' not from position.
    ''' </summary>
    Public Property origin As New sVertexType
    Public Property position As New sVertexType
    Public Property width As Double
    Public Property height As Double
    ''' <summary>
    ''' Not used by draw, whose scale parameter hides this property inside that method.
    ''' </summary>
    Public Property scale As Double = 1
    Public Property rotation As Double
    Public Property displayFilled As Boolean = False
    Public Property exportableAsLayout As Boolean = False
    Public Property displayName As Boolean = False

    ''' <summary>
    ''' Width and height stay 0 here, so getRatio and getScale give Infinity or NaN from Double
    ''' division until a size is set.
    ''' </summary>
    Sub New(ByVal vPortName As String)
        MyBase.New("0", "ByLayer")
        name = vPortName
    End Sub

    ''' <summary>
    ''' Sets position and size but not origin, so the frame is drawn from origin (0,0) until
    ''' setViewportByPoints or setViewportByPointAndSize moves it.
    ''' </summary>
    Sub New(ByVal vPortName As String, ByVal Xpos As Double, ByVal Ypos As Double, ByVal vPortWidth As Double, ByVal vPortHeight As Double)
        MyBase.New("0", "ByLayer")
        name = vPortName
        position.x = Xpos
        position.y = Ypos
        width = vPortWidth
        height = vPortHeight
    End Sub

    Public Function getRatio() As Double
        Return height / width
    End Function

    ''' <summary>
    ''' Returns the smaller of the two axis scales so the whole viewport fits the pixel area. With
    ''' width 200 and height 100, pixelWidth 800 and no height gives pixelHeight 400 and scale 4;
    ''' pixelHeight 300 gives scaleX 4, scaleY 3, so 3.
    ''' </summary>
    Public Function getScale(ByVal pixelWidth As Integer, Optional ByVal pixelHeight As Integer = 0) As Double
        Dim ratio As Double = getRatio()
        If pixelHeight = 0 Then pixelHeight = CInt(pixelWidth * ratio)
        Dim scaleX As Double = (pixelWidth / width)
        Dim scaleY As Double = (pixelHeight / height)

        Return If(scaleX < scaleY, scaleX, scaleY)
    End Function

    ''' <summary>
    ''' Flips Y for the surface: origin (10,20) with height 5 gives top -25, covering surface y -25
    ''' to -20, which is drawing y 20 to 25.
    ''' </summary>
    Public Function getDrawRectF() As RectangleF
        Return New RectangleF(CSng(origin.x), CSng(-origin.y - height), CSng(width), CSng(height))
    End Function

    ''' <summary>
    ''' Accepts any two opposite corners: p1 (5,8) and p2 (1,2) give origin (1,2), width 4, height
    ''' 6. position is not changed.
    ''' </summary>
    Public Sub setViewportByPoints(ByVal p1 As sVertexType, ByVal p2 As sVertexType)
        origin.x = Math.Min(p1.x, p2.x)
        origin.y = Math.Min(p1.y, p2.y)
        width = Math.Abs(p2.x - p1.x)
        height = Math.Abs(p2.y - p1.y)

    End Sub

    ''' <summary>
    ''' Visual Basic names are case-insensitive, so Me. is what reaches the properties rather than
    ''' the parameters. p1 is taken as the lower-left corner and the sizes are stored as given.
    ''' </summary>
    Public Sub setViewportByPointAndSize(ByRef p1 As sVertexType, ByVal Width As Double, ByVal Height As Double)
        origin.x = p1.x
        origin.y = p1.y
        Me.width = Width
        Me.height = Height
    End Sub

    ''' <summary>
    ''' The scale parameter is the display scale from the caller, not the viewport's scale property.
    ''' An optional translucent fill (alpha 30) is drawn first, then the outline with the caller's
    ''' pen, then the name.
    ''' </summary>
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean

        If displayFilled Then
            Dim brush = CType(caller.getBrushFromColor(color, layer, 30), SolidBrush)

            surf.FillRectangles(brush, {getDrawRectF()})

        End If

        Dim pen As Pen = caller.getPenFromAttributes(Me, scale)

        surf.DrawRectangles(pen, {getDrawRectF()})


        If displayName Then
            Dim oldTrans = surf.Transform

            ' Dividing by the display scale keeps the label about the same on-screen size: at
            ' scale 2 the font is 6 drawing units.
            Dim fontW As Font = caller.getFont(CSng(12 / scale))
            ' Shifts everything drawn after it one unit toward negative surface Y, that is upward
            ' in drawing terms; the saved transform undoes it afterwards.
            surf.TranslateTransform(0, -1)
            Dim brush = CType(caller.getBrushFromColor(color, layer, 255), SolidBrush)
            Try
                ' The text's top edge sits 18/scale drawing units above origin.y and the text
                ' extends down toward the frame's bottom edge. Drawing errors are swallowed so the
                ' label cannot interrupt the rest of the frame.
                surf.DrawString(name, fontW, brush, CSng(origin.x), CSng(-origin.y - (18 / scale)))
            Catch ex As Exception

            End Try
            surf.Transform = oldTrans

        End If
    End Function

    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        position.x += dx
        position.y += dy
        position.z += dz
        ' The frame is drawn from origin, so it moves as well.
        origin.move(dx, dy, dz)
    End Sub

End Class

Public Class sPaperspace
    ''' <summary>
    ''' Sheet size and orientation only; nothing in this class reads them.
    ''' </summary>
    Friend width As Double
    Friend height As Double
    Friend landscape As Boolean = True
End Class

''' <summary>
''' Maps a point by rotating it, then scaling each axis, then adding dx and dy. The rotation formula
''' turns Y-up points clockwise: rotation 90 sends (1,0) to (0,-1). With scaleX 2 and dx 3, that
''' point ends at (3,-1).
''' </summary>
Friend Class affineTrans
    Friend dx As Double
    Friend dy As Double
    Friend scaleX As Double
    Friend scaleY As Double
    Friend rotation As Double
    ''' <summary>
    ''' Rotations within 0.0000001 degrees count as zero and skip the trigonometry, so coordinates
    ''' pass through unchanged.
    ''' </summary>
    Const epsilon As Double = 0.0000001

    Sub New(ByVal deltaX As Double, ByVal deltaY As Double,
            Optional ByVal scale_X As Double = 1,
            Optional ByVal scale_Y As Double = 1,
            Optional ByVal rotation_p As Double = 0)
        dx = deltaX
        dy = deltaY
        scaleX = scale_X
        scaleY = scale_Y
        rotation = rotation_p
    End Sub

    ''' <summary>
    ''' Returns a three-element array x, y, z; z is passed through without any scaling or rotation.
    ''' </summary>
    Public Function translatePoint2D(ByVal x As Double, ByVal y As Double, Optional ByVal z As Double = 0) As Double()
        Dim Vout(2) As Double
        Dim xx As Double = x
        Dim yy As Double = y

        If Math.Abs(rotation) > epsilon Then
            Dim cosTheta As Double
            Dim sinTheta As Double

            Dim rad As Double = deg2rad(rotation)
            cosTheta = Math.Cos(rad)
            sinTheta = Math.Sin(rad)
            xx = (x * cosTheta + y * sinTheta)
            yy = (-x * sinTheta + y * cosTheta)
        End If

        xx = (xx * scaleX)
        yy = (yy * scaleY)
        Vout(0) = (xx + dx)
        Vout(1) = (yy + dy)
        Vout(2) = z

        Return Vout
    End Function

    ''' <summary>
    ''' Same mapping as translatePoint2D but builds a new vertex; the input is only read, and its z
    ''' is copied across unchanged.
    ''' </summary>
    Public Function translateVertex(ByVal inVert As sVertexType) As sVertexType
        Dim Vout As New sVertexType
        Dim xx As Double = inVert.x
        Dim yy As Double = inVert.y

        If Math.Abs(rotation) > epsilon Then
            Dim cosTheta As Double
            Dim sinTheta As Double

            Dim rad As Double = deg2rad(rotation)
            cosTheta = Math.Cos(rad)
            sinTheta = Math.Sin(rad)
            xx = (inVert.x * cosTheta + inVert.y * sinTheta)
            yy = (-inVert.x * sinTheta + inVert.y * cosTheta)
        End If

        xx = (xx * scaleX)
        yy = (yy * scaleY)
        Vout.x = (xx + dx)
        Vout.y = (yy + dy)
        Vout.z = inVert.z

        Return Vout
    End Function

    Private Function deg2rad(ByVal angle As Double) As Double
        Return angle * Math.PI / 180
    End Function
End Class

''' <summary>
''' Holds translation, rotation and scale values without applying them anywhere.
''' </summary>
Friend Class sTransform
    Private _scale As Double
    Private _dx As Double
    Private _dy As Double
    Private _dz As Double
    Private _rot As Double
    Private _scaleX As Double
    Private _scaleY As Double
    Private _scaleZ As Double

    Public Property dx As Double
        Set(ByVal Value As Double)
            _dx = Value
        End Set
        Get
            Return _dx
        End Get
    End Property

    Public Property dy As Double
        Set(ByVal Value As Double)
            _dy = Value
        End Set
        Get
            Return _dy
        End Get
    End Property

    Public Property dz As Double
        Set(ByVal Value As Double)
            _dz = Value
        End Set
        Get
            Return _dz
        End Get
    End Property

    Public Property rot As Double
        Set(ByVal Value As Double)
            _rot = Value
        End Set
        Get
            Return _rot
        End Get
    End Property

    ''' <summary>
    ''' Setting scale overwrites all three axis scales. Setting one axis afterwards leaves scale
    ''' reporting the old uniform value.
    ''' </summary>
    Public Property scale As Double
        Set(ByVal Value As Double)
            _scale = Value
            scaleX = Value
            scaleY = Value
            scaleZ = Value
        End Set
        Get
            Return _scale
        End Get
    End Property

    Public Property scaleX As Double
        Set(ByVal Value As Double)
            _scaleX = Value
        End Set
        Get
            Return _scaleX
        End Get
    End Property

    Public Property scaleY As Double
        Set(ByVal Value As Double)
            _scaleY = Value
        End Set
        Get
            Return _scaleY
        End Get
    End Property

    Public Property scaleZ As Double
        Set(ByVal Value As Double)
            _scaleZ = Value
        End Set
        Get
            Return _scaleZ
        End Get
    End Property

    ''' <summary>
    ''' scale = 1 also sets scaleX, scaleY and scaleZ to 1; dz keeps the Double default of 0.
    ''' </summary>
    Sub New()
        scale = 1
        rot = 0
        dx = 0
        dy = 0
    End Sub

End Class

''' <summary>
''' The angle is stored only in radians; the degree and grad accessors convert on every call, with
''' pi radians equal to 180 degrees or 200 grads. Example: pi/2 gives 90 degrees and 100 grads.
''' </summary>
Public Class sPolar
    Private _distance As Double
    Private _angleInRad As Double

    Public Property distance As Double
        Set(ByVal Value As Double)
            _distance = Value
        End Set
        Get
            Return _distance
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(dist As Double, angleInRad As Double)
        distance = dist
        _angleInRad = angleInRad
    End Sub

    ''' <summary>
    ''' These getters declare no return type, so they return Object; render wraps getAngleDeg in
    ''' CDbl where it needs a Double.
    ''' </summary>
    Friend Function getAngleRad()
        Return _angleInRad
    End Function

    Friend Function getAngleDeg()
        Return (_angleInRad * 180) / Math.PI
    End Function

    Friend Function getAngleGrad()
        Return (_angleInRad * 200) / Math.PI
    End Function

    Friend Sub setAngleRad(angle As Double)
        _angleInRad = angle
    End Sub

    Friend Sub setAngleDeg(angle As Double)
        _angleInRad = (angle * Math.PI) / 180
    End Sub

    Friend Sub setAngleGrad(angle As Double)
        _angleInRad = (angle * Math.PI) / 200
    End Sub

End Class

''' <summary>
''' Represents a line as y = k*x + a or, when V is True, as the vertical line x = a.
''' </summary>
Friend Class sLineEquation
    Private Const EPSILON As Double = 0.0000001
    Private _k As Double
    Private _a As Double
    Private _V As Boolean

    Public Property k As Double
        Set(ByVal Value As Double)
            _k = Value
        End Set
        Get
            Return _k
        End Get
    End Property

    Public Property a As Double
        Set(ByVal Value As Double)
            _a = Value
        End Set
        Get
            Return _a
        End Get
    End Property

    Public Property V As Boolean
        Set(ByVal Value As Boolean)
            _V = Value
        End Set
        Get
            Return _V
        End Get
    End Property

    ''' <summary>
    ''' A horizontal run below EPSILON marks the line vertical, with a holding its x. Example: (0,1)
    ''' and (2,5) give k = 2, a = 1.
    ''' </summary>
    Sub New(ByRef p1 As sVertexType, ByRef p2 As sVertexType)
        Dim dx As Double
        Dim dy = p2.y - p1.y
        dx = p2.x - p1.x
        If Math.Abs(dx) < EPSILON Then 'linea verticale
            V = True
            k = 0
            a = p1.x
        Else
            V = False
            k = dy / dx
            a = p1.y - k * p1.x
        End If
    End Sub

    Friend Function getY(ByVal x As Double) As Double
        Return k * x + a
    End Function

    ''' <summary>
    ''' For a vertical line the argument is ignored and a is returned. When k is 0 the division
    ''' gives Infinity or NaN rather than an exception.
    ''' </summary>
    Friend Function getX(ByVal y As Double) As Double
        If V Then
            Return a
        Else
            Return (y - a) / k
        End If
    End Function

    ''' <summary>
    ''' Trova il punto di intersezione nel piano XY tra due rette
    ''' </summary>
    Friend Function intersectXY(ByRef line2 As sLineEquation) As sVertexType

        Dim l1 As sLineEquation = Me
        Dim l2 As sLineEquation = line2
        Dim outX, outY As Double

        ' With one vertical line, x comes from that line's a (the argument 1 is ignored) and y
        ' from the other line. Two vertical lines return Nothing even if they coincide.
        If l2.V Then
            If l1.V Then Return Nothing 'le rette sono parallele
            outX = l2.getX(1)
            outY = l1.getY(outX)
            Return New sVertexType(outX, outY, 0)
        End If
        If l1.V Then
            outX = l1.getX(1)
            outY = l2.getY(outX)
            Return New sVertexType(outX, outY, 0)
        End If
        ' Equal slopes, coincident lines included, return Nothing. Otherwise k1*x + a1 = k2*x + a2
        ' is solved: y = 2x + 1 and y = -x + 4 give x = 3/3 = 1, y = 3.
        If Math.Abs(l1.k - l2.k) < EPSILON Then Return Nothing 'le rette sono parallele
        outX = (l2.a - l1.a) / (l1.k - l2.k)
        outY = l1.getY(outX)
        Return New sVertexType(outX, outY, 0)
    End Function
End Class

Public Class sLinearDimension
    Inherits sEntityGeneric

    ''' <summary>
    ''' render draws marks only for ARROW; NONE, TICK and CIRCLE add no end marks.
    ''' </summary>
    Friend Const LD_endType_NONE As Integer = 0
    Friend Const LD_endType_ARROW As Integer = 1
    Friend Const LD_endType_TICK As Integer = 2
    Friend Const LD_endType_CIRCLE As Integer = 3
    ''' <summary>
    ''' ALLIGNED measures the straight span, VERTICAL only the Y span and HORIZONTAL only the X
    ''' span; the constructor turns any other value into ALLIGNED.
    ''' </summary>
    Friend Const LD_orientation_ALLIGNED As Integer = 0
    Friend Const LD_orientation_VERTICAL As Integer = 1
    Friend Const LD_orientation_HORIZONTAL As Integer = 2

    ''' <summary>
    ''' Always two measured points; the constructor stores the one with the smaller y first.
    ''' </summary>
    Friend vertex() As sVertexType = New sVertexType(1) {}
    Friend dimOffset As Double = 1
    Friend textHeight As Double = 0.5
    ''' <summary>
    ''' When Nothing, render shows the measured length instead.
    ''' </summary>
    Friend textOverride As String
    Friend textRotation As Double = 0
    Friend textAlligned As Boolean = True
    ''' <summary>
    ''' Used for rounding only; the format string always prints two decimals, so 12.6 with 0
    ''' decimals shows "13.00" and 12.3456 with 3 shows "12.35".
    ''' </summary>
    Friend textDecimals As Integer = 2
    Friend unit As Integer = 0
    Friend orientation As Integer = 0
    Friend arrowStyle As Integer = 1
    Friend arrowSize As Double = 0.5
    Friend useJagLine As Boolean = False
    Friend useExtLines As Boolean = True
    ''' <summary>
    ''' Line, polyline and text entities rebuilt by render; draw only draws this list.
    ''' </summary>
    Friend entities As New List(Of sEntityGeneric)
    ''' <summary>
    ''' Holds just the zig-zag break; render sets it only when useJagLine is on and the text fits,
    ''' and never adds it to entities.
    ''' </summary>
    Friend jagLine As sPolylineType

    ''' <summary>
    ''' Points are cloned, so later edits to ver1 and ver2 do not reach the dimension. Equal y
    ''' values put ver2 first. arrowSize follows txtHeight: 0.5 gives 0.35.
    ''' </summary>
    Sub New(ByVal ver1 As sVertexType, ByVal ver2 As sVertexType, ByVal orient As Integer, ByVal offset As Double, ByVal txtHeight As Double, Optional ByVal lay As String = "0", Optional ByVal col As String = "ByLayer")
        MyBase.New("0", "ByLayer")
        If ver1.y < ver2.y Then
            vertex(0) = ver1.clone
            vertex(1) = ver2.clone
        Else
            vertex(0) = ver2.clone
            vertex(1) = ver1.clone
        End If
        layer = lay
        color = col
        If orient > sLinearDimension.LD_orientation_HORIZONTAL Or orient < sLinearDimension.LD_orientation_ALLIGNED Then orient = sLinearDimension.LD_orientation_ALLIGNED
        orientation = orient
        dimOffset = offset
        textHeight = txtHeight
        arrowSize = txtHeight * 0.7
    End Sub

    Public Overrides Function getBoundBox() As RectangleF
        Dim x1 As Double = vertex(0).x, y1 As Double = vertex(0).y, x2 As Double = vertex(1).x, y2 As Double = vertex(1).y
        Dim ver1 = New sVertexType
        Dim ver2 = New sVertexType

        Dim jag As slineType
        Dim lineOff As slineType

        Dim midP As sVertexType = getMidPoint()

        ' Projects the measured points the same way render does: for (0,0) and (4,3), ALLIGNED
        ' spans 5, VERTICAL runs along x = 2 and spans 3, HORIZONTAL runs along y = 1.5 and spans
        ' 4.
        Select Case orientation
            Case sLinearDimension.LD_orientation_ALLIGNED
                ver1.x = x1
                ver1.y = y1
                ver2.x = x2
                ver2.y = y2

            Case sLinearDimension.LD_orientation_VERTICAL
                Dim offX As Double = midP.x
                ver1.x = offX
                ver1.y = y1
                ver2.x = offX
                ver2.y = y2

            Case sLinearDimension.LD_orientation_HORIZONTAL
                Dim offY As Double = midP.y
                ver1.x = x1
                ver1.y = offY
                ver2.x = x2
                ver2.y = offY

        End Select

        jag = New slineType(ver1, ver2, layer, "ByLayer")

        lineOff = jag.calcOffset(dimOffset)

        ' The box is cached in boundBox until the dimension is moved or rotated. It covers only
        ' the offset dimension line, not the extension lines or text.
        If boundBox = Nothing Then
            Dim B = New RectangleF
            B.X = CSng(Math.Min(lineOff.vertex(0).x, lineOff.vertex(1).x))
            B.Y = CSng(Math.Min(lineOff.vertex(0).y, lineOff.vertex(1).y))
            B.Width = CSng(Math.Abs(lineOff.vertex(0).x - lineOff.vertex(1).x))
            B.Height = CSng(Math.Abs(lineOff.vertex(0).y - lineOff.vertex(1).y))
            boundBox = B
        End If

        Return MyBase.boundBox

    End Function

    ''' <summary>
    ''' Always the straight distance between the two points, whatever the orientation; render's
    ''' displayed value comes from the projected line instead, so (0,0) to (4,3) measured VERTICAL
    ''' returns 5 here but shows 3.
    ''' </summary>
    Public Function length() As Double
        Return vertex(0).distanceToVertex(vertex(1))
    End Function

    ''' <summary>
    ''' Ritorna il punto medio dell'asse cui il testo dovrebbe riferirsi
    ''' </summary>
    Public Function getMidPoint() As sVertexType
        Return New sVertexType(vertex(0).x + (vertex(1).x - vertex(0).x) / 2, vertex(0).y + (vertex(1).y - vertex(0).y) / 2, 0)
    End Function

    ''' <summary>
    ''' Clearing the caches makes the next draw re-render and the next getBoundBox recompute.
    ''' </summary>
    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        For Each v In vertex
            v.move(dx, dy, dz)
        Next
        cacheDirty = True
        boundBox = Nothing
    End Sub

    ''' <summary>
    ''' orientation is not changed, so a VERTICAL dimension still measures only the Y span of its
    ''' rotated points.
    ''' </summary>
    Friend Overrides Sub rotateDeg(ByVal angleDeg As Double)
        For Each v In vertex
            v.rotateDeg(angleDeg)
        Next
        cacheDirty = True
        boundBox = Nothing
    End Sub

    ''' <summary>
    ''' Sets dimOffset so the dimension line passes through throughVertex plus extraOffset.
    ''' VERTICAL: mid.x 5, through x 8, extra 1 gives -4. HORIZONTAL: mid.y 2, through y 6, extra 1
    ''' gives 5. ALLIGNED leaves off at 0, so dimOffset becomes 0.
    ''' </summary>
    Public Function setOffsetFromThroughPoint(ByRef throughVertex As sVertexType, ByVal extraOffset As Double) As Double
        Dim mid As sVertexType = getMidPoint()
        Dim off As Double
        Select Case orientation
            Case LD_orientation_ALLIGNED
                Exit Select
            Case LD_orientation_VERTICAL
                off = mid.x - throughVertex.x - extraOffset
                Exit Select
            Case LD_orientation_HORIZONTAL
                off = throughVertex.y - mid.y + extraOffset
                Exit Select
        End Select
        dimOffset = off
        Return off
    End Function

    'overrides:
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean

        Try
            If cacheDirty Then render(caller)
            For Each ent As sEntityGeneric In entities
                ent.draw(surf, caller, scale)
            Next


        Catch ex As Exception
            render(caller)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds entities from scratch in order: dimension line segments, extension lines or end
    ''' ticks, arrows, then the text. It clears cacheDirty only when every step succeeds, so a
    ''' failure leaves the next draw to try again.
    ''' </summary>
    Friend Sub render(ByRef caller As classEntitiesCollection)

        Dim x1 As Double = vertex(0).x, y1 As Double = vertex(0).y, x2 As Double = vertex(1).x, y2 As Double = vertex(1).y
        Dim ver1 As New sVertexType, ver2 As New sVertexType
        Dim jag As slineType
        Dim line As slineType
        Dim va As sPolar
        Dim midP As sVertexType
        Dim ang As Double, off As Double
        Dim ln1Off As slineType
        Dim txtWidth As Double
        Dim txtRes As String
        entities.Clear()

        midP = getMidPoint()
        Select Case orientation
            Case sLinearDimension.LD_orientation_ALLIGNED
                ver1.x = x1
                ver1.y = y1
                ver2.x = x2
                ver2.y = y2

            Case sLinearDimension.LD_orientation_VERTICAL
                Dim offX As Double = midP.x
                ver1.x = offX
                ver1.y = y1
                ver2.x = offX
                ver2.y = y2

            Case sLinearDimension.LD_orientation_HORIZONTAL
                Dim offY As Double = midP.y
                ver1.x = x1
                ver1.y = offY
                ver2.x = x2
                ver2.y = offY

        End Select

        ' line joins the real measured points and anchors the extension lines; jag is the
        ' projected measuring line whose length is displayed.
        line = New slineType(x1, y1, x2, y2, layer, "ByLayer")
        jag = New slineType(ver1, ver2, layer, "ByLayer")

        ln1Off = jag.calcOffset(dimOffset)

        ' ang is the direction from jag's start to its end in degrees, used for all the arrows,
        ' ticks and segments below.
        va = jag.vertex(0).ThemBproper(jag.vertex(1))
        ang = CDbl(va.getAngleDeg())

        If textOverride IsNot Nothing Then
            txtRes = textOverride
        Else
            Dim d = jag.length

            txtRes = String.Format("{0:0.00}", System.Math.Round(d, textDecimals))
        End If

        ' Rough text width of 0.7*textHeight per character: "12.35" at height 0.5 is 1.75 wide.
        ' With an offset line of length 5, off = (5 - 1.75)/2 = 1.625, the length of each segment
        ' beside the text.
        txtWidth = (textHeight * txtRes.Length) * 0.7
        off = (ln1Off.length - txtWidth) / 2

        ' A negative off means the text is wider than the line; no dimension line segments are
        ' added then, though extension lines, arrows and text still are.
        If off >= 0 Then
            Dim ln1 As New slineType(ln1Off.vertex(0), ln1Off.vertex(0).themA_deg(ang, off), layer, "ByLayer")
            Dim ln2 As New slineType(ln1Off.vertex(1), ln1Off.vertex(1).themA_deg(ang + 180, off), layer, "ByLayer")

            ' ln2 runs from the far end back toward the start, so with inline text ln1 and ln2
            ' leave a gap of txtWidth in the middle for it.
            If caller.settingDimensionTextInline Then entities.Add(ln2)

            If useJagLine Then
                Dim dimMidPoint As sVertexType = ln1.getMidPoint
                Dim ang2 As Double = ang + 90
                Dim sz As Double = textHeight * 0.8
                ' p1 and p3 lie sz behind and ahead of ln1's midpoint along the line; p2 and p4
                ' step off from them in opposite directions at 60 degrees to the line, giving the
                ' break zig-zag.
                Dim p1 As sVertexType = dimMidPoint.themA_deg(ang2 + 90, sz)
                Dim p2 As sVertexType = p1.themA_deg(ang2 - 30, sz * 0.66)
                Dim p3 As sVertexType = dimMidPoint.themA_deg(ang2 - 90, sz)
                Dim p4 As sVertexType = p3.themA_deg(ang2 + 150, sz * 0.66)
                Dim poly As New sPolylineType(layer, "ByLayer")
                poly.addVertex(ln1.vertex(0))
                poly.addVertex(p1)
                poly.addVertex(p2)
                poly.addVertex(p4)
                poly.addVertex(p3)

                ' Inline text ends the polyline at ln1's end, leaving the text gap; otherwise it
                ' runs to the far end of the offset line.
                If caller.settingDimensionTextInline Then
                    poly.addVertex(ln1.vertex(1))
                Else
                    poly.addVertex(ln2.vertex(0))
                End If

                Dim jj As New sPolylineType(layer, "ByLayer")
                jj.addVertex(p1)
                jj.addVertex(p2)
                jj.addVertex(p4)
                jj.addVertex(p3)
                jagLine = jj
                entities.Add(poly)
            Else
                If caller.settingDimensionTextInline Then
                    entities.Add(ln1)
                Else
                    ' Without inline text, one line covers the whole offset span, since ln2 starts
                    ' at the offset line's far end.
                    entities.Add(New slineType(ln1.vertex(0), ln2.vertex(0), ln1.layer, "ByLayer"))
                End If
            End If
        End If

        ' Dashed extension lines join each measured point to its end of the offset line. Otherwise
        ' short perpendicular ticks are centered on those ends, 3*arrowSize long: 1.05 for an
        ' arrowSize of 0.35.
        If useExtLines Then
            Dim extLine1 As New slineType(line.vertex(0), ln1Off.vertex(0), "0", "ByLayer") With {.lineType = "DASH", .layer = layer}
            Dim extLine2 As New slineType(line.vertex(1), ln1Off.vertex(1), "0", "ByLayer") With {.lineType = "DASH", .layer = layer}

            entities.Add(extLine1)
            entities.Add(extLine2)
        Else
            Dim ver1Line = ln1Off.vertex(0)
            Dim ver2Line = ln1Off.vertex(1)
            Dim l1 = New slineType(ver1Line.themA_deg(ang - 90, arrowSize * 1.5), ver1Line.themA_deg(ang + 90, arrowSize * 1.5), layer, "ByLayer")
            Dim l2 = New slineType(ver2Line.themA_deg(ang - 90, arrowSize * 1.5), ver2Line.themA_deg(ang + 90, arrowSize * 1.5), layer, "ByLayer")
            entities.Add(l1)
            entities.Add(l2)

        End If

        Dim a1 As Double = arrowSize
        Select Case arrowStyle
            Case LD_endType_NONE
                Exit Select
            ' Each end gets two strokes 30 degrees either side of the line, turned 180 degrees at
            ' the far end so both heads open toward the middle of the line.
            Case LD_endType_ARROW
                Dim v1 = ln1Off.vertex(0)
                Dim v2 = ln1Off.vertex(1)
                Dim lar1 = New slineType(v1, v1.themA_deg(ang + 30, a1), layer, "ByLayer")
                Dim lar2 = New slineType(v1, v1.themA_deg(ang - 30, a1), layer, "ByLayer")
                entities.Add(lar1)
                entities.Add(lar2)

                Dim lar3 = New slineType(v2, v2.themA_deg(ang + 180 + 30, a1), layer, "ByLayer")
                Dim lar4 = New slineType(v2, v2.themA_deg(ang + 180 - 30, a1), layer, "ByLayer")
                entities.Add(lar3)
                entities.Add(lar4)
                Exit Select
            Case LD_endType_TICK
                Exit Select
            Case LD_endType_CIRCLE
                Exit Select
        End Select

        Dim txtPos As New sVertexType
        Dim baseLine As slineType

        ' Text that does not fit, or is not inline, goes on a baseline offset by -textHeight/4
        ' when ang is below 270 and by 1.2*textHeight otherwise; inline text uses half the text
        ' height.
        If off < 0 Or Not caller.settingDimensionTextInline Then
            If ang - 90 < 180 Then
                baseLine = ln1Off.calcOffset(-textHeight / 4)
            Else
                baseLine = ln1Off.calcOffset(textHeight * 1.2)
            End If
        Else
            baseLine = ln1Off.calcOffset(textHeight / 2)
        End If
        txtPos = baseLine.getMidPoint
        Dim txtAngle As Double
        If textAlligned Then
            txtAngle = 90 - va.getAngleDeg
        Else
            txtAngle = textRotation
        End If

        Dim txtOffset As Double = 0
        ' Angles past a half turn are folded back by 180, and the text is moved down by its
        ' height: 250 becomes 70 with txtOffset equal to textHeight.
        If txtAngle > 180 Then
            txtAngle -= 180
            txtOffset = textHeight
        ElseIf txtAngle < -180 Then
            txtAngle += 180
            txtOffset = textHeight
        End If

        Dim txtAlignment As Integer = sTextType.ALIGN_BOTTOM_CENTER

        Dim txtOffsX As Double = 0

        Select Case orientation

            Case LD_orientation_VERTICAL
                ' When a VERTICAL text is longer than the span, auto-rotate turns it horizontal,
                ' sets alignment 1 and nudges it half a text height right and down; in either case
                ' a full offset line is added because no segments were drawn earlier.
                If txtWidth > jag.length Then
                    If caller.settingVertTextAutoRotate Then
                        txtAngle = 0
                        txtAlignment = 1
                        txtOffsX = textHeight / 2
                        txtOffset = textHeight / 2
                    End If
                    entities.Add(New slineType(ln1Off.vertex(0), ln1Off.vertex(1), layer, "ByLayer"))
                End If
                ' Without auto-rotate, this overrides any earlier angle: horizontal text when the
                ' setting asks for it, otherwise 90.
                If Not caller.settingVertTextAutoRotate Then
                    If caller.settingVertTextAlwaysHorizontal Then
                        txtAngle = 0
                        If Not caller.settingDimensionTextInline Then
                            txtAlignment = 1
                            txtOffsX = textHeight / 2
                        End If
                    Else
                        txtAngle = 90
                    End If
                End If
                Exit Select
            Case LD_orientation_HORIZONTAL
                Exit Select
            Case LD_orientation_ALLIGNED
                Exit Select
        End Select

        ' txtOffsX and txtOffset shift the anchor right and down from the baseline midpoint,
        ' applying the fold and vertical-text adjustments above.
        Dim txt As New sTextType(txtRes, txtPos.x + txtOffsX, txtPos.y - txtOffset, CSng(textHeight), CSng(txtAngle), layer, "ByLayer") With {
                .alignment = txtAlignment
                }

        entities.Add(txt)

        cacheDirty = False


    End Sub

End Class
