' Collects the vertices clicked during one interactive drawing command, counts completed steps in
' cmdStep, and reports when the count is enough for the accessory type. While the command runs,
' draw renders a dashed preview from the collected vertices to the current pointer position.
' Callers add vertices until addVertex returns True, then read them back through getVertexList or
' getVertexListAsPointF. reset or repeatWithLast prepare the same instance for the next use.
Imports System.Runtime.InteropServices.Marshal
Class accessory
    Friend type As Long
    Friend tempVertexList As New List(Of sVertexType)
    Friend size As New sVertexType
    Friend offset As New sVertexType
    ''' <summary>
    ''' cmdStep counts steps, not vertices. A vertex added with advanceOnAdd False is stored without
    ''' advancing it, so the list can hold more entries than cmdStep.
    ''' </summary>
    Friend cmdStep As Integer = 0
    Friend name As String
    Public Sub New(_type As Long)
        type = _type
    End Sub

    ''' <summary>
    ''' Returns isCompleted after adding, so the caller learns on the same call whether the command
    ''' has enough steps. With advanceOnAdd False the answer cannot change from the previous call.
    ''' </summary>
    Friend Function addVertex(vert As sVertexType, Optional advanceOnAdd As Boolean = True) As Boolean
        tempVertexList.Add(vert)
        If advanceOnAdd Then
            cmdStep += 1
        End If

        Return isCompleted()
    End Function
    ''' <summary>
    ''' These overloads place the point at z = 0 and discard the completion result.
    ''' </summary>
    Public Sub addVertex(pointF As System.Drawing.PointF)
        addVertex(New sVertexType(pointF.X, pointF.Y, 0))
    End Sub
    Public Sub addVertex(_x As Double, _y As Double)
        addVertex(New sVertexType(_x, _y, 0))
    End Sub

    Friend Function getAccessoryType() As Long
        Return type
    End Function

    Public Function getVertexListAsPointF() As PointF()
        Dim i As Integer

        ' The upper bound Count - 1 yields a zero-length array for an empty list. Y is negated
        ' because the surface's Y axis points down while stored vertices use Y up, so vertex (4,
        ' 7) becomes PointF(4, -7).
        Dim retlist(tempVertexList.Count - 1) As PointF
        Dim value As PointF

        For i = 0 To tempVertexList.Count - 1
            value = New PointF(tempVertexList(i).x, -tempVertexList(i).y)
            retlist(i) = value
        Next i
        Return retlist

    End Function

    ''' <summary>
    ''' Returns the list itself, so the caller's changes alter this accessory's vertices and later
    ''' previews.
    ''' </summary>
    Friend Function getVertexList() As List(Of sVertexType)
        Return tempVertexList
    End Function
    ''' <summary>
    ''' Pos -1 selects the last vertex. Removal happens only while cmdStep is above zero, and a bad
    ''' index throws inside the Try, leaving cmdStep unchanged. Returns the remaining step count.
    ''' </summary>
    Friend Function removeVertex(Optional pos As Long = -1) As Long
        Dim loc_pos As Long
        If pos = -1 Then
            loc_pos = tempVertexList.Count - 1
        Else : loc_pos = pos
        End If
        If cmdStep > 0 Then
            Try
                tempVertexList.RemoveAt(loc_pos)
                cmdStep -= 1
            Catch ex As Exception
            End Try
        End If
        Return cmdStep
    End Function
    Friend Function repeatWithLast() As Long
        Try
            ' Keeps only the final vertex, so three vertices shrink to the third and a repeated
            ' command starts with one step done. On an empty list the negative count throws and
            ' cmdStep is left as it was.
            tempVertexList.RemoveRange(0, tempVertexList.Count - 1)
            cmdStep = 1
        Catch ex As Exception

        End Try

    End Function
    Friend Sub reset()
        tempVertexList.Clear()
        cmdStep = 0
    End Sub
    Friend Overridable Function isCompleted() As Boolean
        Dim retFlag As Boolean = False
        ' Steps needed per type: POINT, RECTANGLE_FIXED and INFO need one, and the other listed types
        ' need two.
        ' An unlisted type never completes.
        Select Case type
            Case sAccesoryType.POINT
                If cmdStep >= 1 Then retFlag = True
            Case sAccesoryType.LINE
                If cmdStep >= 2 Then retFlag = True
            Case sAccesoryType.RECTANGLE
                If cmdStep >= 2 Then retFlag = True
            Case sAccesoryType.RECTANGLE_FIXED
                If cmdStep >= 1 Then retFlag = True
            Case sAccesoryType.POLYLINE
                If cmdStep >= 2 Then retFlag = True
            Case sAccesoryType.CIRCLE
                If cmdStep >= 2 Then retFlag = True
            Case sAccesoryType.INCLINOMETER_MOVE
                If cmdStep >= 2 Then retFlag = True
            Case sAccesoryType.INFO
                If cmdStep >= 1 Then retFlag = True
        End Select


        Return retFlag
    End Function
    Friend Sub draw(surf As Graphics, state As obbeNia.baseclassDrawingUI)
        Dim mousevertex As New sVertexType(state.pointer.X, state.pointer.Y)
        Dim pen As New Pen(Brushes.DarkCyan)
        pen.DashStyle = Drawing2D.DashStyle.Custom
        ' Dash lengths are divided by the zoom scale so the dashes stay five pixels long after the
        ' surface transform scales them.
        pen.DashPattern = {5 / state.draw_transform.scale, 5 / state.draw_transform.scale}


        Select Case type
            Case sAccesoryType.POINT
            Case sAccesoryType.LINE  'czyli nieprzerwana polilinia

                ' Before the first click tempVertexList(0) throws, and the empty Catch skips the
                ' preview.
                Try
                    surf.DrawLines(pen, {tempVertexList(0).convert2screenPointF,
                                               mousevertex.convert2screenPointF})
                Catch ex As Exception

                End Try
            Case sAccesoryType.RECTANGLE
                If cmdStep = 1 Then
                    ' Works for either drag direction. With corner (2, 3) and pointer (5, 1), minX
                    ' 2, minY 1, w 3 and h 2 give RectangleF(2, -3, 3, 2), which is the box in
                    ' flipped Y.
                    Dim minX As Double = Math.Min(tempVertexList(0).x, mousevertex.x)
                    Dim minY As Double = Math.Min(tempVertexList(0).y, mousevertex.y)
                    Dim w As Double = Math.Abs(mousevertex.x - tempVertexList(0).x)
                    Dim h As Double = Math.Abs(mousevertex.y - tempVertexList(0).y)
                    Try
                        surf.DrawRectangles(pen, {New RectangleF(minX, -minY - h, w, h)})
                    Catch ex As Exception

                    End Try
                End If
            Case sAccesoryType.RECTANGLE_FIXED
                Dim basex As Double = mousevertex.x
                Dim basey As Double = mousevertex.y
                ' A fixed-size box anchored at the mouse: size.x is the width and size.y the
                ' height.
                Dim w As Double = size.x
                Dim h As Double = size.y

                Try
                    surf.DrawRectangles(pen, {New RectangleF(basex, -basey - h, w, h)})
                Catch ex As Exception

                End Try

            Case sAccesoryType.POLYLINE
                Dim plyLine() As PointF = getVertexListAsPointF()
                ' DrawLines needs at least two points, so a single vertex draws only the segment
                ' to the pointer.
                If plyLine.Length > 1 Then
                    surf.DrawLines(pen, plyLine)
                End If
                Try
                    surf.DrawLine(pen, tempVertexList(tempVertexList.Count - 1).convert2screenPointF, mousevertex.convert2screenPointF)
                Catch ex As Exception
                End Try

            Case sAccesoryType.CIRCLE
                Dim d As Double
                Try
                    ' The radius runs from the first vertex to the pointer, and the bounding box
                    ' is centred on that vertex in flipped Y.
                    d = tempVertexList(0).distanceToVertex(mousevertex)
                    surf.DrawEllipse(pen, New RectangleF(tempVertexList(0).x - d, -tempVertexList(0).y - d, 2 * d, 2 * d))


                Catch ex As Exception

                End Try

            Case sAccesoryType.INCLINOMETER_MOVE
                Try
                    surf.DrawLines(pen, {tempVertexList(0).convert2screenPointF,
                                               mousevertex.convert2screenPointF})
                    ' Marks the pointer with a circle five world units across. It is not divided
                    ' by scale, so its on-screen size follows the zoom.
                    surf.DrawEllipse(pen, New RectangleF(mousevertex.x - 2.5, -mousevertex.y - 2.5, 5, 5))


                Catch ex As Exception

                End Try

        End Select
        pen.Dispose()
    End Sub

End Class
