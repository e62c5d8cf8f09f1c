Option Strict Off

Imports System.Drawing.Drawing2D

''' <summary>
'''  Base class for points in a cad application
'''  transform 2D vertex from world to screen and viceversa
'''  offset such in a plan viewport - screen center is 0,0 screen coordinates
''' </summary>
Public Class sVertexType

    ''' <summary>
    ''' X World Coordinate
    ''' </summary>
    Public Property x As Double

    ''' <summary>
    ''' Y World Coordinate
    ''' </summary>
    Public Property y As Double

    ''' <summary>
    ''' Z World Coordinate
    ''' </summary>
    Public Property z As Double

    Public Sub New()
        Me.x = 0
        Me.y = 0
        Me.z = 0
    End Sub

    Public Sub New(pX As Double, pY As Double, Optional pZ As Double = 0.0)
        Me.x = 0
        Me.y = 0
        Me.z = 0
        x = pX
        y = pY
        z = pZ
    End Sub

    ''' <summary>
    ''' Clone this instance
    ''' </summary>
    ''' <returns>A new cloned instance ofthis vertax to a separated memory location</returns>
    Friend Function clone() As sVertexType
        ' x, y and z are all Double, so the memberwise copy holds its own values and changing it
        ' never affects this vertex.
        Dim out As sVertexType = Me.MemberwiseClone
        Return out
    End Function

    ''' <summary>
    ''' Translate this vertex
    ''' </summary>
    ''' <param name="dx">Delta x world - translation along x axis</param>
    ''' <param name="dy">Delta y world - translation along y axis</param>
    ''' <param name="dz">Delta z world - translation along z axis</param>
    Friend Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        x = x + dx
        y = y + dy
        z = z + dz
    End Sub

    ''' <summary>
    ''' Translate this vertex
    ''' </summary>
    ''' <param name="deltaVertex">Moving vector</param>
    Friend Sub move(ByRef deltaVertex As sVertexType)
        move(deltaVertex.x, deltaVertex.y, deltaVertex.z)
    End Sub

    ''' <summary>
    ''' Rotate this vetex by value
    ''' </summary>
    ''' <param name="angleRad">Radiads</param>
    Friend Sub rotateRad(ByVal angleRad As Double)
        ' The angle is negated, so a positive angle turns the point clockwise about the world
        ' origin; z is untouched. Example: (1, 0) rotated by pi/2 gives (0, -1).
        Dim x2 As Double = Math.Cos(-angleRad)
        Dim y2 As Double = Math.Sin(-angleRad)
        Dim Cnx As Double = x * x2 - y * y2
        Dim Cny As Double = x * y2 + y * x2
        x = Cnx
        y = Cny
    End Sub

    Friend Sub rotateDeg(ByVal angleDeg As Double)
        Try
            Me.rotateRad(angleDeg * Math.PI / 180.0)
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' I define a point B knowing this one  and the distance and azimuth from the first point
    ''' </summary>
    Friend Function themA_deg(ByVal az As Double, ByVal dist As Double) As sVertexType
        Return themA_rad(az * Math.PI / 180.0, dist)
    End Function

    Friend Function themA_grad(ByVal az As Double, ByVal dist As Double) As sVertexType
        ' A full turn is 400 grads, so grads * pi / 200 gives radians. Example: 100 grads is pi/2.
        Return themA_rad(az * Math.PI / 200.0, dist)
    End Function

    ''' <summary>
    ''' The azimuth is measured from +y towards +x, so 0 points along +y and pi/2 along +x. Example:
    ''' az = pi/2 with dist = 5 from (1, 1) gives (6, 1). The new point's z is left at 0.
    ''' </summary>
    Friend Function themA_rad(ByVal az As Double, ByVal dist As Double) As sVertexType
        Dim p As New sVertexType
        p.x = x + dist * Math.Sin(az)
        p.y = y + dist * Math.Cos(az)
        Return p
    End Function

    ''' <summary>
    ''' Transform into screen coordinates
    ''' </summary>
    Friend Function convert2screenPointF() As PointF
        Return New PointF(x, -y)
    End Function

    Friend Function convert2offsetScreenPointF(ByVal dx As Double, ByVal dy As Double) As PointF
        Return New PointF(x + dx, -y - dy)
    End Function

    ''' <summary>
    ''' Calculate the distance from this vertex to another
    ''' </summary>
    ''' <param name="p2">targeted vertex</param>
    ''' <returns>Distance between thid and other vertices</returns>
    Friend Function distanceToVertex(ByRef p2 As sVertexType) As Double
        Return Math.Sqrt((p2.x - x) ^ 2 + (p2.y - y) ^ 2)
    End Function


    ''' <summary>
    ''' Calculate the distance and the azimuth (grads) from this point to point SB
    ''' </summary>
    ''' <param name="SB">the target point</param>
    ''' <returns>Returns a Polar object from this point to point SB</returns>
    Function ThemBproper(ByRef SB As sVertexType) As sPolar

        ' The result is in grads, clockwise from +y, and lies in [0, 400). Example: Dx = 1 and Dy
        ' = 1 give gamma = 50 and phi = 50. Dx = -1 and Dy = 1 give phi = 350.
        Dim Dx, Dy, gamma, phi As Double
        Dim r As New sPolar
        Dx = SB.x - x
        Dy = SB.y - y
        r.distance = Math.Sqrt(Dx ^ 2 + Dy ^ 2)
        ' gamma is only computed when Dy is not zero, so Dx / Dy never divides by zero. In every
        ' branch where Dy = 0, gamma is not used.
        If Dy <> 0 Then gamma = Math.Abs(Math.Atan(Dx / Dy) * 200.0 / Math.PI)
        If Dx > 0 Then
            If Dy > 0 Then
                phi = gamma
            ElseIf Dy < 0 Then
                phi = 200 - gamma
            Else
                phi = 100
            End If
        ElseIf Dx < 0 Then
            If Dy > 0 Then
                phi = 400 - gamma
            ElseIf Dy < 0 Then
                phi = 200 + gamma
            Else
                phi = 300
            End If
        Else
            ' Coincident points give a distance of 0 and an angle of 0.
            If Dy = 0 Then phi = 0
            If Dy > 0 Then phi = 0.0
            If Dy < 0 Then phi = 200.0
        End If
        r.setAngleGrad(phi)
        Return r
    End Function

    Friend Function ThemB(ByRef SB As sVertexType) As sPolar
        Dim Dx, Dy, gamma As Double
        Dim r As New sPolar
        Dx = SB.x - x
        Dy = SB.y - y
        r.distance = Math.Sqrt(Dx ^ 2 + Dy ^ 2)
        ' Any Dy within 1e-7 of zero is treated as horizontal, which keeps Dx / Dy away from
        ' near-zero division.
        If Math.Abs(Dy) < 0.0000001 Then
            If Dx = 0 Then r.setAngleRad(0)
            If Dx > 0 Then r.setAngleRad(-Math.PI / 2.0)
            If Dx < 0 Then r.setAngleRad(-3 * Math.PI / 2.0)
        Else
            If Dy > 0 Then
                gamma = Math.Atan(Dx / Dy)
                If Dx >= 0 Then
                    r.setAngleRad(-gamma)
                Else
                    r.setAngleRad(2 * Math.PI - gamma)
                End If
            Else
                gamma = Math.Atan(Dx / Dy)
                If Math.Abs(Dx) < 0.0000001 Then
                    r.setAngleRad(Math.PI)
                Else
                    r.setAngleRad(Math.PI - gamma)
                End If
            End If
        End If
        Return r
    End Function


    ''' <summary>
    ''' Return this vertex projection on a infinite line
    ''' </summary>
    ''' <param name="line">infinite line definition</param>
    ''' <returns>The vertex projected on line</returns>
    Friend Function projectOnLine(ByRef line As slineType) As sVertexType

        ' When eq.V is set, the line is taken as x = eq.a. Otherwise it is y = k * x + a.
        Dim out As New sVertexType
        Dim eq As sLineEquation = line.getEquation

        'y = m * x + q
        Dim m As Double = eq.k
        Dim q As Double = eq.a
        If eq.V Then
            out.y = y
            out.x = eq.a
        Else
            If m <> 0 Then
                ' This is the intercept of the perpendicular through this point, which has slope
                ' -1/m. Example: for the line y = x and the point (2, 0), cY = 2, x = 2 / 2 = 1
                ' and y = 1.
                Dim cY As Double = y + 1 / m * x
                out.x = (cY - q) / (m + 1 / m)
                out.y = eq.k * out.x + q
            Else
                ' A horizontal line needs its own branch because 1 / m is undefined when m = 0.
                out.x = x
                out.y = q
            End If
        End If
        ' Only x and y are projected, and z is copied unchanged.
        out.z = z

        Return out
    End Function

    ''' <summary>
    ''' Check coincidence between two points
    ''' </summary>
    ''' <param name="otherPoint">The other point to be checked</param>
    ''' <param name="check3Dcoincidence">True if we check 3D coincidence, False if we check 2D coincidence</param>
    ''' <param name="precision">Precision withing a range since the point could be considered equal</param>
    ''' <returns>True if the two points are coincident false otherwise</returns>
    Friend Function checkCoincidence(ByRef otherPoint As sVertexType, Optional ByVal check3Dcoincidence As Boolean = False, Optional precision As Double = 0.000001) As Boolean
        Dim dX As Double = Math.Abs(x - otherPoint.x)
        Dim dY As Double = Math.Abs(y - otherPoint.y)
        Dim dZ As Double = Math.Abs(z - otherPoint.z)
        Dim out As Boolean = False
        ' Each axis is tested separately with a strict less-than. This makes the match region a
        ' square, and a difference exactly equal to precision is not coincident.
        If dX < precision And dY < precision Then
            out = True
        End If
        ' z is compared only on request, so 2D checks ignore height differences.
        If check3Dcoincidence Then
            out = out And (dZ < precision)
        End If
        Return out
    End Function


End Class

''' <summary>
''' Specialized to store the polyline vertax bulge
''' </summary>
Public Class sPolylineVertexType
    Inherits sVertexType

    ''' <summary>
    ''' In DXF a bulge of 0 means a straight segment.
    ''' </summary>
    Public Property bulge As Double = 0.0
    Public Property startWidth As Double
    Public Property endWidth As Double

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(pX As Double, pY As Double, Optional pZ As Double = 0.0)
        MyBase.New()
        x = pX
        y = pY
        z = pZ
    End Sub

    ''' <summary>
    ''' Only the coordinates are copied from ver. The bulge comes from the argument, and startWidth
    ''' and endWidth stay at 0.
    ''' </summary>
    Public Sub New(ByRef ver As sVertexType, Optional vBuldge As Double = 0.0)
        MyBase.New()
        MyBase.x = ver.x
        MyBase.y = ver.y
        MyBase.z = ver.z
        bulge = vBuldge
    End Sub

    ''' <summary>
    ''' The bulge and both widths are dropped.
    ''' </summary>
    Friend Function toVertex() As sVertexType
        Return New sVertexType(x, y, z)
    End Function

    ''' <summary>
    ''' Only the coordinates and the bulge are carried into the copy. startWidth and endWidth start
    ''' at 0.
    ''' </summary>
    Friend Function clone() As sPolylineVertexType
        Dim p As New sPolylineVertexType(x, y, z)
        p.bulge = bulge
        Return p
    End Function

End Class
