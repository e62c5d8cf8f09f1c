Public Class sTopoPointType
    Inherits sEntityGeneric
    Implements searchableByPosition
    Public Property position As sVertexType
    Public Property name As String
    Public Property pcode As String
    Public Property isHT As Boolean
    Public Property is_Station As Object

    Public Sub New()
        MyBase.New("0", "ByLayer")
        position = New sVertexType()
    End Sub
    Public Sub New(vert As sVertexType)
        MyBase.New("0", "ByLayer")
        position = New sVertexType()
        position.x = vert.x
        position.y = vert.y
        position.z = vert.z
    End Sub
    ''' <summary>
    ''' The clone gets its own copy of position. Layer and color are not copied, so the clone keeps
    ''' the defaults "0" and "ByLayer".
    ''' </summary>
    Public Function clone() As sTopoPointType
        Dim new_pt As New sTopoPointType
        new_pt.position = Me.position.clone
        new_pt.name = Me.name
        new_pt.pcode = Me.pcode
        new_pt.isHT = Me.isHT
        new_pt.is_Station = Me.is_Station
        Return new_pt
    End Function
    ''' <summary>
    ''' Writes two TEXT entities of height 0.5. The first is the name at the point on layer
    ''' ONOM_SHM. The second is the elevation, one unit lower, on layer HT. Coordinates are
    ''' written with a point as decimal separator, whatever the culture.
    ''' </summary>
    Public Overloads Function toDXF() As String
        Dim cc, outS As String
        cc = Environment.NewLine
        outS = ""
        outS = outS & "  0" & cc & "TEXT" & cc
        outS = outS & "  8" & cc & "ONOM_SHM" & cc
        outS = outS & " 10" & cc & Me.position.x.ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & " 20" & cc & Me.position.y.ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & " 30" & cc & Me.position.z.ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & " 40" & cc & "0.5" & cc
        outS = outS & "  1" & cc & " " & Me.name & cc

        outS = outS & "  0" & cc & "TEXT" & cc
        outS = outS & "  8" & cc & "HT" & cc
        outS = outS & " 10" & cc & Me.position.x.ToString(CultureInfo.InvariantCulture) & cc
        ' A point at y = 100 gets its elevation label at y = 99.
        outS = outS & " 20" & cc & (Me.position.y - 1).ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & " 30" & cc & Me.position.z.ToString(CultureInfo.InvariantCulture) & cc
        outS = outS & " 40" & cc & "0.5" & cc
        outS = outS & "  1" & cc & Me.position.z.ToString & cc
        toDXF = outS


    End Function

    ''' <summary>
    ''' Copies the three values only, so pp is not kept. The name is cleared.
    ''' </summary>
    Friend Sub importVertex(ByRef pp As sVertexType)
        Me.name = ""
        Me.position.x = pp.x
        Me.position.y = pp.y
        Me.position.z = pp.z

    End Sub
    Friend Overrides Sub move(dx As Double, dy As Double, dz As Double)
        Me.position.x += dx
        Me.position.y += dy
        Me.position.z += dz
    End Sub
    Friend Overrides Sub rotateDeg(angleDeg As Double)
        Me.position.rotateDeg(angleDeg)
    End Sub
    Public Function getPosition() As sVertexType Implements searchableByPosition.getPosition
        Return position
    End Function
    ''' <summary>
    ''' A point's box has no size, so the drawing's extents reach exactly to it.
    ''' </summary>
    Public Overrides Function getBoundBox() As RectangleF
        Return New RectangleF(position.x, position.y, 0, 0)
    End Function
End Class
