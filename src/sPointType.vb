''' <summary>
''' A point entity holding one position vertex. draw shows it as a small cross, and it can be found
''' by position through getPosition from searchableByPosition. move shifts the coordinates, and
''' rotateDeg hands the rotation to the vertex.
''' </summary>
Public Class sPointType
    Inherits sEntityGeneric
    Implements searchableByPosition

    Friend position As sVertexType
    Public Sub New()
        MyBase.New("0", "ByLayer")
        position = New sVertexType
    End Sub

    Friend Overrides Function draw(ByRef surf As Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        Try
            ' The two strokes join the offsets (+pr,+pr) to (-pr,-pr) and (+pr,-pr) to (-pr,+pr),
            ' giving a cross 0.2 wide centred on the point.
            Dim pr As Double = 0.1

            Dim currPen As System.Drawing.Pen = caller.getPenFromAttributes(Me, scale)

            surf.DrawLine(currPen, Me.position.convert2offsetScreenPointF(pr, pr), Me.position.convert2offsetScreenPointF(-pr, -pr))
            surf.DrawLine(currPen, Me.position.convert2offsetScreenPointF(pr, -pr), Me.position.convert2offsetScreenPointF(-pr, pr))
        Catch ex As Exception

        End Try

    End Function
    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        Me.position.x += dx
        Me.position.y += dy
        Me.position.z += dz
    End Sub
    Friend Overrides Sub rotateDeg(angleDeg As Double)
        Me.position.rotateDeg(angleDeg)

    End Sub

    Public Function getPosition() As sVertexType Implements searchableByPosition.getPosition
        ' Returns the stored vertex itself, so changing it moves the point.
        Return Me.position
    End Function
End Class
