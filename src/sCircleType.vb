Imports System.Drawing.Drawing2D

Public Class sCircleType
    Inherits sEntityGeneric

    ''' <summary>
    ''' Device or world units centerpoint
    ''' </summary>
    Friend center As New sVertexType

    ''' <summary>
    ''' Device or world units radius
    ''' </summary>
    Friend radius As Double

    Friend isFilled As Boolean = False
    ''' <summary>
    ''' When isFilled is set and this is greater than 0, draw fills a ring whose inner radius is
    ''' this value.
    ''' </summary>
    Friend isFilledInsideRadius = 0

    ''' <summary>
    ''' move and rotateDeg set this field.
    ''' </summary>
    Friend cacheDirty As Boolean = True

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>
    ''' Only x and y are taken from centerPt, so center.z stays 0.
    ''' </summary>
    Public Sub New(centerPt As sVertexType, radiusCir As Double)
        MyBase.new()
        center.x = centerPt.x
        center.y = centerPt.y
        radius = radiusCir
    End Sub

    ''' <summary>
    ''' This returns Nothing, not an empty list, when there is no intersection or infinitely many,
    ''' so callers must check for Nothing.
    ''' </summary>
    Friend Function intersectWithCircle(ByRef interCircle As sCircleType) As List(Of sVertexType)
        Dim x0, y0, x1, y1, d, a, h, x2, y2, xi, yi, xi_ As Double
        Dim Pi, Pi_ As sVertexType
        Dim Output As New List(Of sVertexType)
        x0 = center.x
        y0 = center.y
        x1 = interCircle.center.x
        y1 = interCircle.center.y

        Dim deltaX As Double = center.x - interCircle.center.x
        Dim deltaY As Double = center.y - interCircle.center.y
        d = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)

        'no intersection since they don't intersect
        If d > radius + interCircle.radius Then Return Nothing

        'no intersection since one circle is contained into the other
        If d < Math.Abs(radius - interCircle.radius) Then Return Nothing

        'no single intersection if the circles are coincident
        If d = 0 AndAlso radius = interCircle.radius Then Return Nothing

        ' 'd' is the distance between the centers
        ' 'r0' is the radius of the first circle
        ' 'r1' is the radius of the second circle

        ' 'd > r0 + r1' when circles are so far away from each other, 
        ' they don't intersect

        ' 'd < Abs(r0 - r1)' - when one circle is within the other

        ' 'd = 0 and r0 = r1' when the two circles have the same center 
        ' (overlapping), and so have infinite number of intersecting points.

        ' 'd = r0 + r1' when the two circles have one common 
        ' tangent and so have one intersecting point and

        '  'd = Abs(r0 - r1)' when one circle is inside the other
        ' (tagent must be cheked)

        ' 'a' is a distance from (x0, y0) to (x_, y_) where:
        ' x_ It's X coordinate of the intersection line through the 
        ' intersecting points on a line - joining the centers of the 
        ' of the two circles

        ' y_ - is Y coordinate of the intersection line

        a = (radius ^ 2 - interCircle.radius ^ 2 + d ^ 2) / (2.0 * d)

        ' 'h' is a distance from (x_,y_) to either of of the intersecting
        ' points. (xi, yi) and (xi_,yi_)
        h = Math.Sqrt(radius ^ 2 - a * a)

        'Finding the point (x_, y_)
        x2 = x0 + a * (x1 - x0) / d
        ' Example: centres (0, 0) and (8, 0), both with radius 5. Then d = 8, a = 4, h = 3 and
        ' (x2, y2) = (4, 0), giving the points (4, -3) and (4, 3).
        y2 = y0 + a * (y1 - y0) / d

        'Finding the intersecting points
        xi = x2 + h * (y1 - y0) / d
        yi = y2 - h * (x1 - x0) / d
        Pi = New sVertexType(xi, yi)

        xi_ = x2 - h * (y1 - y0) / d
        ' yi is reused here. Pi has already been built from the first value, so this line must
        ' stay after Pi is constructed.
        yi = y2 + h * (x1 - x0) / d
        Pi_ = New sVertexType(xi_, yi)

        Output.Add(Pi)
        ' Only exact external tangency gives a single point. Internal tangency still returns two
        ' equal points.
        If d <> radius + interCircle.radius Then
            Output.Add(Pi_)
        End If
        Return Output
    End Function

    ''' <summary>
    ''' The square of side 2 * radius around the centre. Y is its top edge, y + radius, which draw
    ''' negates to the top edge on screen.
    ''' </summary>
    Public Overrides Function getBoundBox() As RectangleF
        Return New RectangleF(center.x - radius, center.y + radius, 2 * radius, 2 * radius)
    End Function

    Friend Overrides Function draw(ByRef surf As System.Drawing.Graphics, ByRef caller As classEntitiesCollection, ByRef scale As Double) As Boolean
        Dim bbR As RectangleF = getBoundBox()
        If isFilled Then
            Dim cBrush As SolidBrush = caller.getBrushFromColor(color, layer, 255)
            If isFilledInsideRadius > 0 Then
                Dim smallRadius As Single = CSng(isFilledInsideRadius)
                ' GraphicsPath fills in Alternate mode by default, so the inner ellipse is left
                ' unfilled and a ring results.
                Dim myPath As New GraphicsPath()
                myPath.AddEllipse(bbR.X, -bbR.Y, bbR.Width, bbR.Height)
                ' The top-left corner in screen coordinates is (x - r, -(y + r)) because y is
                ' flipped.
                myPath.AddEllipse(CSng(center.x - smallRadius), -CSng(center.y + smallRadius), smallRadius * 2, smallRadius * 2)
                surf.FillPath(cBrush, myPath)
                myPath.Dispose()
            Else
                surf.FillEllipse(cBrush, bbR.X, -bbR.Y, bbR.Width, bbR.Height)
            End If
        Else
            Dim cPen As Drawing.Pen = caller.getPenFromAttributes(Me, scale)
            surf.DrawEllipse(cPen, bbR.X, -bbR.Y, bbR.Width, bbR.Height)
        End If

    End Function

    ''' <summary>
    ''' Only the centre moves, and the radius is unchanged.
    ''' </summary>
    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        center.move(dx, dy, dz)
        cacheDirty = True
    End Sub

    ''' <summary>
    ''' The centre is rotated about the world origin, not about itself.
    ''' </summary>
    Friend Overrides Sub rotateDeg(ByVal angleDeg As Double)
        center.rotateDeg(angleDeg)
        cacheDirty = True
    End Sub

End Class
