''' <summary>
''' Tracks the mouse pointer in both screen pixels and drawing units, remembers any snap target, and
''' paints the pointer widget and snap marker. setCoordsByMouse converts a mouse event through the
''' current draw transform and keeps that transform. setSnapPoint records or clears the snap target.
''' draw then sizes every widget from the kept scale. pointerType and snapType take their values
''' from the nested constant groups.
''' </summary>
Class sPointerType
    Friend screenX As Integer
    Friend screenY As Integer
    Friend X As Double
    Friend Y As Double
    Private mouseArgs As MouseEventArgs
    Private transform As New sTransform
    Friend snapped As Boolean
    Friend snapX As Double
    Friend snapY As Double
    Friend snapType As Integer
    Friend pointerType As Integer
    Structure sPointerWidget
        Const OFF As Integer = 0
        Const NORMAL As Integer = 1
        Const CROSS As Integer = 2
        Const PICKBOX As Integer = 3
    End Structure
    Structure sSnapType
        Const OFF As Integer = 0
        Const POINT As Integer = 1
        Const ENDPOINT As Integer = 3
        Const PERPENTICULAR As Integer = 4
        Const NEAREST As Integer = 5
        Const ALL As Integer = 100
        Const TOPOPOINT As Integer = 101
        Const INCLINOMETER As Integer = 102    '- pomiar inclinacji addition
        Const SNAPTABLE As Integer = 255
    End Structure
    ''' <summary>
    ''' Inverts the screen mapping with Y flipped. With scale 2, dx 100 and dy 300, a click at (140,
    ''' 200) gives X = (140 - 100) / 2 = 20 and Y = (300 - 200) / 2 = 50.
    ''' </summary>
    Friend Sub setCoordsByMouse(e As MouseEventArgs, ByRef draw_transform As sTransform)
        mouseArgs = e
        screenX = e.X
        screenY = e.Y
        transform = draw_transform
        X = (screenX - draw_transform.dx) / draw_transform.scale
        Y = (-screenY + draw_transform.dy) / draw_transform.scale

    End Sub

    Friend Sub setSnapPoint(pt As sVertexType)
        ' Nothing clears only the flag. snapX and snapY keep their old values and are ignored
        ' until the next snap.
        If Not IsNothing(pt) Then
            snapped = True
            snapX = pt.x
            snapY = pt.y
        Else
            snapped = False

        End If
    End Sub

    Friend Sub draw(surf As Graphics)


        ' Lengths are divided by the stored scale so widgets keep a fixed pixel size: at scale 2
        ' the cross arms are 25 units, drawn as 50 pixels. Y is negated to match the surface's
        ' downward axis.
        Select Case pointerType
            Case sPointerWidget.CROSS
                ' In GDI+ a pen of width 0 draws a one-pixel line regardless of the transform.
                Dim pen As New Pen(Brushes.Wheat, 0)
                Dim l As Double = 50 / transform.scale
                surf.DrawLine(pen, New PointF(X - l, -Y), New PointF(X + l, -Y))
                surf.DrawLine(pen, New PointF(X, -Y - l), New PointF(X, -Y + l))
                pen.Dispose()
            Case sPointerWidget.PICKBOX
                Dim pen As New Pen(Brushes.Cyan, 1 / transform.scale)
                Dim l As Double = 17 / transform.scale
                surf.DrawRectangles(pen, {New RectangleF(X - l / 2, -Y - l / 2, l, l)})
                pen.Dispose()
        End Select

        If snapped Then
            ' Only ENDPOINT, POINT and INCLINOMETER have markers. Other snap types draw nothing,
            ' even when snapped.
            Select Case snapType
                Case sPointerType.sSnapType.OFF
                Case sPointerType.sSnapType.ENDPOINT
                    Dim pen As New Pen(Brushes.Blue, 2 / transform.scale)
                    Dim l As Double = 15 / transform.scale
                    Try
                        surf.DrawRectangles(pen, {New RectangleF(snapX - l / 2, -snapY - l / 2, l, l)})
                    Catch ex As Exception

                    End Try
                    pen.Dispose()
                Case sPointerType.sSnapType.POINT
                    Dim pen As New Pen(Brushes.Blue, 2 / transform.scale)
                    Dim l As Double = 5 / transform.scale
                    Try
                        surf.DrawEllipse(pen, New RectangleF(snapX - l, -snapY - l, 2 * l, 2 * l))

                    Catch ex As Exception

                    End Try
                    pen.Dispose()
                Case sPointerType.sSnapType.INCLINOMETER    '- pomiar inclinacji addition
                    Dim pen As New Pen(Brushes.Blue, 2 / transform.scale)
                    Dim l As Double = 15 / transform.scale
                    Try
                        ' Two concentric circles of fixed world size, so unlike the other markers
                        ' they grow and shrink with the zoom.
                        surf.DrawEllipse(pen, New RectangleF(snapX - 2, -snapY - 2, 4, 4))
                        surf.DrawEllipse(pen, New RectangleF(snapX - 2.5, -snapY - 2.5, 5, 5))

                    Catch ex As Exception

                    End Try
                    pen.Dispose()
            End Select
        End If

    End Sub

End Class
