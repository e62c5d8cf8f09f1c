''' <summary>
''' An arc entity kept as a centre, a radius and start and end angles in degrees, drawn onto a
''' Graphics surface whose y axis is flipped. definebyCenterAndPoints derives the two angles from
''' two points around a centre. draw turns the angles into the start and sweep that DrawArc takes,
''' and gets the circle's square from getBoundBox. move shifts the centre, rotateDeg turns the
''' centre and shifts both angles, and both set cacheDirty.
''' </summary>
Public Class sArcType
    Inherits sEntityGeneric

    ''' <summary>
    ''' move and rotateDeg change this vertex in place. definebyCenterAndPoints replaces it with the
    ''' caller's own object, so the arc and the caller then share one vertex.
    ''' </summary>
    Friend center As New sVertexType
    Friend radius As Double
    Friend startAngle As Double
    Friend endAngle As Double
    Friend clockwise As Boolean = True
    Friend cacheDirty As Boolean = True

    Public Sub New()
        MyBase.New("0", "ByLayer")

    End Sub
    ''' <summary>
    ''' Only x and y of the centre are copied, and z stays as the new vertex has it. The layer is 0
    ''' and the colour ByLayer, as in the empty constructor.
    ''' </summary>
    Public Sub New(centerPt As sVertexType, radiusArc As Double, startAng As Double, endAng As Double)
        MyBase.New("0", "ByLayer")
        Me.center.x = centerPt.x
        Me.center.y = centerPt.y
        Me.radius = radiusArc
        Me.startAngle = startAng
        Me.endAngle = endAng

    End Sub

    Friend Sub definebyCenterAndPoints(centerPt As sVertexType, arcRadius As Double, p1 As sVertexType, p2 As sVertexType, keeporder As Boolean)
        Dim OFFSET_STARTANGLE As Integer = -90
        Dim sAngle, eAngle, sweep_angle As Double

        ' The direction from the centre to each point is subtracted from 720, shifted by -90 and
        ' reduced below 360. A direction of 0 gives (720 - 0 - 90) mod 360 = 270.
        sAngle = ((720 - (centerPt.ThemBproper(p1).getAngleDeg)) + OFFSET_STARTANGLE) Mod 360
        eAngle = ((720 - (centerPt.ThemBproper(p2).getAngleDeg)) + OFFSET_STARTANGLE) Mod 360
        ' Unless the order is kept, the smaller angle becomes the start.
        If Not keeporder Then
            If eAngle < sAngle Then
                Dim t1 As Double
                t1 = sAngle
                sAngle = eAngle
                eAngle = t1
            End If
        End If
        sweep_angle = Math.Abs(sAngle - eAngle)
        Me.center = centerPt
        Me.radius = arcRadius
        ' If the end plus the sweep would pass 360, or the order is kept and the end lies past the
        ' start, the sweep runs backwards. s=300, e=350 gives sweep 50 and end 250.
        If eAngle + sweep_angle > 360.0R Or (keeporder And eAngle > sAngle) Then
            Me.startAngle = sAngle
            Me.endAngle = sAngle - sweep_angle
        Else
            Me.startAngle = sAngle
            Me.endAngle = sAngle + sweep_angle
        End If
        ' Adding 360 before Mod wraps a negative end into range. A start of 20 with a backward
        ' sweep of 50 gives -30, which becomes 330.
        Me.startAngle = (360.0R + Me.startAngle) Mod 360.0R
        Me.endAngle = (360.0R + Me.endAngle) Mod 360.0R

    End Sub
    ''' <summary>
    ''' The square of side 2 * radius around the centre. Y is its top edge, y + radius, which draw
    ''' negates to the top edge on screen.
    ''' </summary>
    Public Overrides Function getBoundBox() As RectangleF
        Return New RectangleF(center.x - radius, center.y + radius, 2 * radius, 2 * radius)
    End Function

    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        Dim currPen As System.Drawing.Pen = caller.getPenFromAttributes(Me, scale)

        Dim start_Angle, sweepAngle As Single
        ' The start becomes 180 minus startAngle and the sweep becomes end minus start, and each
        ' is wrapped once by 360 when negative. For start 270 and end 0, start_Angle -90 becomes
        ' 270 and the sweep -270 becomes 90.
        start_Angle = (180.0R - (Me.startAngle))
        sweepAngle = (Me.endAngle - Me.startAngle)
        If start_Angle < 0 Then start_Angle = start_Angle + 360
        If sweepAngle < 0 Then sweepAngle = sweepAngle + 360
        Dim arcRect As RectangleF = Me.getBoundBox
        Try
            ' Y is negated to match the flipped surface. Any exception from DrawArc is caught and
            ' ignored, and the arc is not drawn.
            surf.DrawArc(currPen, arcRect.X, -arcRect.Y, arcRect.Width, arcRect.Height, start_Angle, sweepAngle)
        Catch ex As Exception
        End Try

    End Function
    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        Me.center.move(dx, dy, dz)
        Me.cacheDirty = True
    End Sub
    Friend Overrides Sub rotateDeg(angleDeg As Double)
        Me.center.rotateDeg(angleDeg)
        ' Both angles drop by the rotation and are not brought back into 0 to 360 here.
        Me.startAngle -= angleDeg
        Me.endAngle -= angleDeg
        Me.cacheDirty = True

    End Sub


End Class
