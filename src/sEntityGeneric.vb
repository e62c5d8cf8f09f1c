''' <summary>
''' Base class for all cad plottable whitin a plan or 3D viewport
''' for now only section line is plottable
''' </summary>
Public Class sEntityGeneric

    ''' <summary>
    ''' Entity Layer
    ''' </summary>
    ''' <remarks>Every cad  with DXF support define layers. 
    ''' Layers form a logical grouping of objects. Usually layers are grouped by object type, such as dimensions or structures. Many of the properties of a layer such as color and state of visibility are global to all objects residing within the layer. 
    ''' By convention, every drawing is created with one layer named 0 (zero). Most drawing solutions solutions will use a multitude of layers; however, a drawing never contain more than 255 layers
    '''</remarks>
    Public Property layer As String = "0"

    ''' <summary>
    ''' Entity colour
    ''' </summary>
    ''' <remarks>Every entity can have a colour explicitly set, 
    ''' if it does not commonly referred to as "varying with layer", "by layer", or "bylayer" then the colour of the current layer for the object applies. 
    ''' Entities can also vary with block (not to be explained in this FAQ), in which case they take the appearance of the block instance within which they are grouped. The value of -1 means a specific colour is not set and we can say that it is varying with layer (approx). 
    ''' A value of 0 means that all properties are determined from the current block insert, or that the value is defaulted 
    ''' Each layer has a unique colour which is stored as an integer (-255 to 255). The sign of the integer indicates the visibility of the layer at the moment the drawing was saved (negative is invisible). The absolute value correspond to colour numbers that will be stored in the color element in the entity itself as an 8-bit unsigned integer (0 to 255).
    ''' As an alternative to storing an 8-bit integer Acad allows for a 24-bit integer full colour value, for older versions the default value if not explicitly set is -1, not set. Setting this field makes the value in color irrelevant. While using the truecolor property it is still supported to set the 8 bit colour property IN ADDITION in which case importand must be the 'color' property as this is used for backward compatibility. 
    ''' In a rare variant of the AutoCAD DXF file format the 24-bit true colour entity attribute is stored in the 8-bit colour number attribute via an integer value below -255. The first byte (least significant) is used to signify how the 24-bit true colour value should be interpreted, 194 = value stored in EED, 193 = value is as stored in the next three bytes: green, red, blue (least to most significant), for any other value, the object should be viewed as if the 24-bit attribute was not set.
    ''' </remarks>
    Public Property color As String = "ByLayer"

    ''' <summary>
    ''' Gets or sets the vbs color corrensonding to the oject "color" or the layer if color = -1
    ''' </summary>
    Public Property vbsColor As Drawing.Color

    ''' <summary>
    ''' Entity line Type name
    ''' </summary>
    Public Property lineType As String = "ByLayer"


    ''' <summary>
    ''' Entity line type scale
    ''' </summary>
    Public Property lineTypeScale As Double = 1.0

    ''' <summary>
    ''' Entity line weight
    ''' </summary>
    Public Property lineWeight As Short = -1

    ''' <summary>
    ''' Entity unique handle
    ''' </summary>
    Public Property handle As Long

    ''' <summary>
    ''' The entity ha been marked for deletion. Usually trasform operations should be completed as soon as a bunch of entity are selected and the erased values put to true. This value shuld be kept fo history tracking purposes. 
    ''' </summary>
    Public Property deleted As Boolean = False

    ''' <summary>
    ''' The entity has to be exported into the dxf/dwg output
    ''' </summary>
    Public Property exportToDXF As Boolean = True


    Friend cacheDirty As Boolean = True
    ''' <summary>
    ''' getBoundBox returns this field unless a derived class overrides it. It stays an empty
    ''' rectangle at 0,0 until something assigns it.
    ''' </summary>
    Protected boundBox As RectangleF

    ''' <summary>
    ''' The defaults are layer "0" and colour "ByLayer".
    ''' </summary>
    Public Sub New(Optional _layer As String = "0", Optional _color As String = "ByLayer")
        Me.layer = _layer
        Me.color = _color
    End Sub

    ''' <summary>
    ''' Debug only
    ''' </summary>
    Public Sub drawBoundBox(ByVal surf As Drawing.Graphics, ByVal caller As classEntitiesCollection, ByVal scale As Double)
        ' Any exception is swallowed, so this debug overlay cannot abort the caller's drawing.
        Try
            Dim bbR As RectangleF = getBoundBox()
            Dim p As Pen = caller.getPenFromAttributes(Me, scale)
            ' Y is negated in the same way as convert2screenPointF, so bbR.Y is taken as the top
            ' edge in world y-up coordinates.
            surf.DrawRectangle(p, bbR.X, -bbR.Y, bbR.Width, bbR.Height)
        Catch ex As Exception
        End Try
        
    End Sub

    Public Overridable Function getBoundBox() As RectangleF
        Return boundBox
    End Function

    ''' <summary>
    ''' The base entity draws nothing and returns the Boolean default, False. Plottable entities
    ''' override this.
    ''' </summary>
    Friend Overridable Function draw(ByRef surf As Drawing.Graphics, ByRef caller As classEntitiesCollection, ByRef baseScale As Double) As Boolean

    End Function

    ''' <summary>
    ''' Only style attributes are copied. handle, deleted and exportToDXF keep their current values.
    ''' </summary>
    Friend Function replicateCommonFrom(ByRef oldEntity As sEntityGeneric)
        layer = oldEntity.layer
        color = oldEntity.color
        vbsColor = oldEntity.vbsColor
        lineType = oldEntity.lineType
        lineTypeScale = oldEntity.lineTypeScale
        lineWeight = oldEntity.lineWeight
    End Function

    ''' <summary>
    ''' This does nothing in the base class. Derived entities override this three-value form.
    ''' </summary>
    Friend Overridable Sub move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
    End Sub

    ''' <summary>
    ''' This overload is not overridable and forwards to the overridable one, so derived classes
    ''' only need to override one move.
    ''' </summary>
    Friend Sub move(ByRef deltaVertex As sVertexType)
        move(deltaVertex.x, deltaVertex.y, deltaVertex.z)
    End Sub

    Friend Overridable Sub rotateDeg(ByVal angleDeg As Double)
    End Sub

    ''' <summary>
    ''' Check if the passed point is contained whitin entity bounding box, useful as a first selection
    ''' </summary>
    ''' <param name="tx">X coordinate of the point</param>
    ''' <param name="ty">Y coordinate of the point</param>
    ''' <returns>True if the point is inside the bounding box</returns>
    Public Function isInBounds(ByRef tx As Single, ty As Single)
        ' RectangleF.Contains includes the left and top edges and excludes the right and bottom
        ' ones. tx and ty must be in the same coordinate space as the bound box.
        If Me.getBoundBox.Contains(tx, ty) Then
            Return True
        End If
        Return False
    End Function

End Class
