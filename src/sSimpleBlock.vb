' Groups entities into a block that draws as one: draw asks the caller collection whether each
' member should be drawn and draws those at the given scale. addEntity and importFromSimpleBlock
' append entities and move them to the block's layer unless keepLayer is set, while addRectangle
' builds a closed four-vertex polyline and adds it. move shifts only the block position, while
' moveAll and rotateAll change every member entity.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Graphics

''' <summary>
''' Basic Block entity. Contains a list of entities.
''' Block Entities Constructors MUST be excecuted outside sBlocks classes structures, in order to avoid buildin units troubles.
''' </summary>
''' <remarks></remarks>
Public Class sSimpleBlock

    Inherits sEntityGeneric


    Friend Const SB_type_LEVEL_INTICATOR As Integer = 5

    'Base Features
    Friend blockName As String
    ''' <summary>
    ''' draw does not read position; moveAll is what shifts the drawn geometry.
    ''' </summary>
    Friend position As sVertexType = New sVertexType(0, 0, 0)

    'Features
    Friend scale As sVertexType = New sVertexType(1, 1, 1)
    Friend rotation As Double = 0
    Friend entities As New List(Of sEntityGeneric)
    Friend insertionPt As New sVertexType

    ''' <summary>
    ''' The base is given layer "0" and ByLayer, which lay and col overwrite.
    ''' </summary>
    Sub New(Optional ByVal lay As String = "0", Optional ByVal col As String = "ByLayer")

        MyBase.New("0", "ByLayer")
        Me.layer = lay
        Me.color = col

    End Sub

    ''' <summary>
    ''' The caller's object itself is stored and returned, so its layer changes here and later edits
    ''' to it show in the block. Adding the same entity twice draws it twice.
    ''' </summary>
    Friend Function addEntity(ByRef ent As sEntityGeneric,
                              Optional ByVal keepLayer As Boolean = False) As sEntityGeneric

        If Not keepLayer Then
            ent.layer = Me.layer
        End If

        entities.Add(ent)
        Return ent

    End Function

    ''' <summary>
    ''' Members are shared, not copied: the same objects end up in both blocks, and when keepLayer
    ''' is False their layer also changes inside blck. Returns Me so calls can chain.
    ''' </summary>
    Friend Function importFromSimpleBlock(ByRef blck As sSimpleBlock,
                                          Optional ByVal keepLayer As Boolean = False) As sSimpleBlock

        For Each ent In blck.entities
            If Not keepLayer Then
                ent.layer = Me.layer
            End If
            entities.Add(ent)
        Next

        Return Me

    End Function


    ''' <summary>
    ''' An exception from any member ends the loop and is swallowed, so the members after it are
    ''' skipped for this draw.
    ''' </summary>
    Friend Overrides Function draw(ByRef surf As System.Drawing.Graphics, ByRef caller As classEntitiesCollection, ByRef entScale As Double) As Boolean

        Try
            For Each ent In entities
                If caller.shouldDraw(ent) Then ent.draw(surf, caller, entScale)
            Next
        Catch ex As Exception
            'block needs to be regenerated (level indicators)
        End Try

    End Function


    Public Function addRectangle(ByVal x As Double,
                                  ByVal y As Double,
                                  ByVal width As Double,
                                  ByVal height As Double,
                                  Optional ByVal layerName As String = "0") As sPolylineType

        Dim rect As New sPolylineType(layerName, "ByLayer")
        rect.addVertex(New sVertexType(x, y, 0))
        rect.addVertex(New sVertexType(x + width, y, 0))
        rect.addVertex(New sVertexType(x + width, y + height, 0))
        rect.addVertex(New sVertexType(x, y + height, 0))
        rect.closed = True

        ' keepLayer is passed, so the rectangle stays on layerName.
        Me.addEntity(rect, True)

        Return rect

    End Function

    ''' <summary>
    ''' Widens the four running limits to include tempbound: maxX 5 and a bound with X 3 and Width 4
    ''' give maxX 7.
    ''' </summary>
    Private Sub recalcBound(ByRef minX As Double,
                           ByRef maxX As Double,
                           ByRef minY As Double,
                           ByRef maxY As Double,
                           ByVal tempbound As RectangleF)
        minX = Math.Min(minX, tempbound.X)
        maxX = Math.Max(maxX, tempbound.X + tempbound.Width)
        minY = Math.Min(minY, tempbound.Y)
        maxY = Math.Max(maxY, tempbound.Y + tempbound.Height)
    End Sub

    Friend Overrides Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)

        position.move(dx, dy, dz)

    End Sub

    ''' <summary>
    ''' Each member moves through its own move, unlike move above, which only shifts position.
    ''' </summary>
    Friend Sub moveAll(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)

        For Each ent As sEntityGeneric In entities
            ent.move(dx, dy, dz)
        Next

    End Sub

    ''' <summary>
    ''' Each member turns through its own rotateDeg.
    ''' </summary>
    Friend Sub rotateAll(ByVal angleDeg As Double)

        For Each ent As sEntityGeneric In entities
            ent.rotateDeg(angleDeg)
        Next

    End Sub


End Class
