''' <summary>
''' A text entity: a string placed at insertP with height ht, a rotation in degrees and an alignment
''' code. draw moves and rotates the Graphics transform to the insertion point, measures the string
''' to apply the alignment offset, draws the string and then restores the saved transform. move and
''' rotateDeg update insertP and rotation.
''' </summary>
Public Class sTextType
    Inherits sEntityGeneric

    Friend text As String
    Friend insertP As sVertexType
    Friend rotation As Single
    Friend ht As Single
    Friend alignment As Integer

    Friend Const ALIGN_BOTTOM_CENTER As Integer = 10
    Friend Const ALIGN_BOTTOM_RIGHT As Integer = 11
    Public Sub New()

        MyBase.New("0", "ByLayer")
        Me.insertP = New sVertexType
        Me.ht = 1.0
        Me.text = "_text"
        Me.rotation = 0.0


    End Sub
    Public Sub New(_text As String, _X As Double, _Y As Double, _ht As Single, _rotation As Single, Optional _layer As String = "0", Optional _color As String = "ByLayer")
        MyBase.New("0", "ByLayer")
        Me.insertP = New sVertexType
        Me.text = _text
        Me.ht = _ht
        Me.rotation = _rotation
        Me.layer = _layer
        Me.color = _color
        Me.insertP.x = _X
        Me.insertP.y = _Y

    End Sub
    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        ' Text whose insertion point is outside the visible clip is skipped, even if part of the
        ' string would reach into view.
        If Not surf.IsVisible(CSng(Me.insertP.x), -CSng(Me.insertP.y)) Then Return Nothing




        ' The transform is saved so that the translate and rotate below can be undone at the end.
        ' The negated y matches the flipped surface.
        Dim origTrans As System.Drawing.Drawing2D.Matrix = surf.Transform
        Dim font_new As System.Drawing.Font = caller.getFont(Me.ht * 1.0F)
        surf.TranslateTransform(Me.insertP.x, -Me.insertP.y)
        If Me.rotation <> 0 Then surf.RotateTransform(-Me.rotation)
        Dim mybrush As SolidBrush = caller.getBrushFromColor(Me.color, Me.layer, 255)
        Dim containerSize As SizeF = surf.MeasureString(Me.text, _
                font_new, New PointF(0.0F, 0.0F), StringFormat.GenericTypographic)

        Dim deltaX As Single = 0.0R
        ' Only the two ALIGN_ codes shift the text, and any other value leaves it starting at the
        ' insertion point. A measured width of 4 gives -2 for centre and -4.4 for right.
        If Me.alignment = ALIGN_BOTTOM_CENTER Then
            deltaX = -containerSize.Width / 2.0F
        ElseIf Me.alignment = ALIGN_BOTTOM_RIGHT Then
            deltaX = -containerSize.Width * 1.1R
        End If

        Try
            ' The string is drawn at -0.815 times its measured height, which places it above the
            ' insertion point in screen y.
            surf.DrawString(Me.text, font_new, mybrush, _
                             deltaX, CSng(-containerSize.Height * 0.815))
        Catch ex As Exception
        End Try
        ' This runs even when DrawString fails, because that exception is caught above.
        surf.Transform = origTrans


    End Function

    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        Me.insertP.x += dx
        Me.insertP.y += dy
        Me.insertP.z += dz
    End Sub
    Friend Overrides Sub rotateDeg(angleDeg As Double)
        Me.insertP.rotateDeg(angleDeg)
        ' The rotation drops by the angle, in the same sense as sArcType.rotateDeg.
        Me.rotation -= angleDeg

    End Sub

End Class
