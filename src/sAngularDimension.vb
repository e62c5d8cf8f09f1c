' Draws an angular dimension: an arc between two rays from a vertex, a degree label, marks along
' each ray and arrowheads, all kept as cached line, arc and text entities. draw rebuilds this
' cache through render when cacheDirty is set, then draws each cached entity. move and rotateDeg
' change the three vertices and set cacheDirty, so the next draw rebuilds the geometry. render
' clears the lists first, so repeated renders replace the geometry instead of adding to it.
Imports System.Drawing
Imports System.Drawing.Graphics

Public Class sAngularDimension
    Inherits sEntityGeneric

    Public Sub New(ByVal angleVert As sVertexType, ByVal startRayPt As sVertexType, ByVal endRayPt As sVertexType, ByVal orient As Integer, ByVal offset As Double, _
                   Optional ByVal lay As String = "0", Optional ByVal col As String = "ByLayer")
        ' The base is given layer "0" and ByLayer, which lay and col overwrite below.
        MyBase.New("0", "ByLayer")
        Me.angleVertex = angleVert
        Me.ray1Vertex = startRayPt
        Me.ray2Vertex = endRayPt
        Me.layer = lay
        Me.color = col
        ' Any other orientation falls back to clockwise.
        If orient > AD_orientation_COUNTERCLOCKWISE Or orient < AD_orientation_CLOCKWISE Then orient = AD_orientation_CLOCKWISE
        Me.orientation = orient
        Me.dimOffset = offset
    End Sub

    ''' <summary>
    ''' The LD end types only supply arrowStyle's default; render draws the same two-stroke
    ''' arrowheads whatever arrowStyle holds.
    ''' </summary>
    Friend Const LD_endType_NONE As Integer = 0
    Friend Const LD_endType_ARROW As Integer = 1
    Friend Const LD_endType_TICK As Integer = 2
    Friend Const LD_endType_CIRCLE As Integer = 3
    Friend Const AD_orientation_CLOCKWISE As Integer = 0
    Friend Const AD_orientation_COUNTERCLOCKWISE As Integer = 1

    Friend angleVertex As sVertexType
    Friend ray1Vertex As sVertexType
    Friend ray2Vertex As sVertexType
    ''' <summary>
    ''' Radius of the arc around angleVertex; the label and the ray marks are placed relative to it.
    ''' </summary>
    Friend dimOffset As Double = 1
    Friend textHeight As Double = 0.5
    Friend textOverride As String
    Friend textRotation As Double = 0
    Friend textAlligned As Boolean = True
    Friend textDecimals As Int32 = 2
    Friend unit As Int32 = 0
    Friend orientation As Integer = AD_orientation_CLOCKWISE
    Friend arrowStyle As Integer = LD_endType_ARROW
    Friend arrowSize As Double = 0.5
    Friend useExtLines As Boolean = True

    Friend lines As New List(Of slineType)
    Friend arcs As New List(Of sArcType)
    Friend textEnt As sTextType

    ''' <summary>
    ''' If anything fails, for example textEnt still being Nothing, the catch renders again so a
    ''' later draw can succeed.
    ''' </summary>
    Friend Overrides Function draw(ByRef surf As System.Drawing.Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean

        Try
            ' The geometry is rebuilt only after an edit has set cacheDirty.
            If Me.cacheDirty Then Me.render()

            For Each e In Me.lines
                e.draw(surf, caller, scale)
            Next

            For Each e In Me.arcs
                e.draw(surf, caller, scale)
            Next

            Me.textEnt.draw(surf, caller, scale)
        Catch ex As Exception
            render()
        End Try

    End Function


    Private Sub render()

        lines.Clear()
        arcs.Clear()

        'base data for dimensions:
        Dim textRot As Double 'text (final) rotation
        Dim side As sArcType = New sArcType()
        With side
            .color = Me.color
            .layer = Me.layer
            ' The arc is centered on the vertex, with radius dimOffset, between the two rays. It
            ' runs clockwise from the first ray, or from the second when counterclockwise.
            .definebyCenterAndPoints(Me.angleVertex, dimOffset, If(orientation = AD_orientation_COUNTERCLOCKWISE, Me.ray2Vertex, Me.ray1Vertex), If(orientation = AD_orientation_COUNTERCLOCKWISE, Me.ray1Vertex, Me.ray2Vertex), True)
        End With

        arcs.Add(side)

        ' The sweep of the arc in degrees, wrapped when negative: a start of 350 and an end of 20
        ' give -330 + 360 = 30.
        Dim dimAngle = side.endAngle - side.startAngle
        If dimAngle < 0 Then dimAngle += 360 'just in case extra care....

        Dim textvalue As String
        If Me.textOverride IsNot Nothing Then
            textvalue = Me.textOverride
        Else
            ' Shows textDecimals decimals. For example, 30.456 with 2 decimals is shown as
            ' "30.46°".
            textvalue = String.Format("{0:F" & Me.textDecimals & "}°", Math.Round(dimAngle, Me.textDecimals))
        End If

        If side.startAngle < side.endAngle Then
            textRot = (90 + side.startAngle + dimAngle) Mod 360
        Else
            textRot = (90 + side.startAngle + dimAngle / 2) Mod 360
        End If

        Dim textStart As sVertexType = Me.angleVertex.themA_deg(textRot, Me.dimOffset + Me.textHeight)

        ' Directions of the two rays from the vertex, in degrees.
        Dim a1 As Double = Me.angleVertex.ThemBproper(Me.ray1Vertex).getAngleDeg
        Dim a2 As Double = Me.angleVertex.ThemBproper(Me.ray2Vertex).getAngleDeg

        ' delta is the direction of the middle of the measured arc, whose start is at 270 -
        ' startAngle. For example, a1 10 and a2 70 give 40, and a1 350 with a2 10 give 0.
        Dim delta As Double = (630 - side.startAngle + dimAngle / 2) Mod 360
        ' The text rotation follows the bisector: a delta of 40 gives 320.
        Dim trot As Double = 360 - delta

        Dim tempOff = Me.dimOffset + 0.3 * Me.textHeight

        ' When the bisector points into the left half, the text is turned 180 degrees so it reads
        ' upright and is pushed out one more textHeight: a delta of 120 gives 240 - 180 = 60.
        If delta > 90 And delta < 270 Then
            trot -= 180
            tempOff += Me.textHeight
        End If
        textStart = Me.angleVertex.themA_deg(delta, tempOff)

        ' Points where the arc meets each ray.
        Dim v1 = Me.angleVertex.themA_deg(a1, Me.dimOffset)
        Dim v2 = Me.angleVertex.themA_deg(a2, Me.dimOffset)

        Dim s = Me.textHeight
        ' Segments along each ray, centered on the arc end, 3 × textHeight long.
        Dim l1 = New sLineType(v1.themA_deg(a1 - 180, s * 1.5), v1.themA_deg(a1, s * 1.5), "DIMENSIONS", "ByLayer")
        Dim l2 = New sLineType(v2.themA_deg(a2 - 180, s * 1.5), v2.themA_deg(a2, s * 1.5), "DIMENSIONS", "ByLayer")
        lines.Add(l1)
        lines.Add(l2)

        ' Short segments along each ray, centered on the vertex, one textHeight long.
        Dim r1 = New sLineType(Me.angleVertex.themA_deg(a1 - 180, s / 2),
                               Me.angleVertex.themA_deg(a1, s / 2), "DIMENSIONS", "ByLayer")
        Dim r2 = New sLineType(Me.angleVertex.themA_deg(a2 - 180, s / 2),
                               Me.angleVertex.themA_deg(a2, s / 2), "DIMENSIONS", "ByLayer")
        lines.Add(r1)
        lines.Add(r2)

        ' The chord is only measured to test whether the label fits; it is never added to lines.
        Dim chord As New sLineType(v1, v2, "0", "ByLayer")

        'black magic constants to export as variables
        Dim arrowAngle As Double = 45
        Dim textAlignment As Integer = sTextType.ALIGN_BOTTOM_CENTER
        Dim backOffset As Double = 0
        Dim framedBackOffset As Double = 0

        'increase 
        If chord.length() < textvalue.Length * Me.textHeight * 0.7 Then
            textAlignment = 1
            backOffset = Me.textHeight / 2
            If delta > 180 Then framedBackOffset = textvalue.Length * Me.textHeight * 0.7
            trot = 0
            arrowAngle = -arrowAngle
        End If
        Me.textEnt = New sTextType(textvalue, textStart.x - framedBackOffset, textStart.y - backOffset, Me.textHeight, trot, Me.layer, Me.color)
        ' The label is centred normally, and takes alignment 1 when it does not fit.
        Me.textEnt.alignment = textAlignment

        ' Each arrowhead is two strokes of length textHeight from the arc end, arrowAngle degrees
        ' off the ray line.
        Dim arrowL1 = New sLineType(v1, v1.themA_deg(a1 - 180 - arrowAngle, s), "DIMENSIONS", "ByLayer")
        Dim arrowL2 = New sLineType(v1, v1.themA_deg(a1 + arrowAngle, s), "DIMENSIONS", "ByLayer")
        lines.Add(arrowL1)
        lines.Add(arrowL2)

        Dim arrowL3 = New sLineType(v2, v2.themA_deg(a2 - 180 + arrowAngle, s), "DIMENSIONS", "ByLayer")
        Dim arrowL4 = New sLineType(v2, v2.themA_deg(a2 - arrowAngle, s), "DIMENSIONS", "ByLayer")
        lines.Add(arrowL3)
        lines.Add(arrowL4)


        ' Cleared last, so if any step above throws, the flag stays set and the next draw tries
        ' again.
        Me.cacheDirty = False

    End Sub

    ''' <summary>
    ''' The vertices change in place; the cached geometry stays stale until the next draw.
    ''' </summary>
    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)

        Me.ray1Vertex.move(dx, dy, dz)
        Me.ray2Vertex.move(dx, dy, dz)
        Me.angleVertex.move(dx, dy, dz)
        Me.cacheDirty = True

    End Sub

    ''' <summary>
    ''' Each vertex turns through its own rotateDeg, so the center of rotation is whatever
    ''' sVertexType uses.
    ''' </summary>
    Friend Overrides Sub rotateDeg(ByVal angleDeg As Double)

        Me.ray1Vertex.rotateDeg(angleDeg)
        Me.ray2Vertex.rotateDeg(angleDeg)
        Me.angleVertex.rotateDeg(angleDeg)
        Me.cacheDirty = True

    End Sub

End Class
