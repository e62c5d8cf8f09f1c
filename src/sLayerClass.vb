''' <summary>
''' Holds a drawing layer's settings: a name, an integer colour acadColor with a System.Drawing
''' colour derived from it, a linetype with a flag for the default linetype, a scale, a weight and
''' visibility flags. Setting acadColor recomputes color through sg_helper.getDXFcolor. Setting
''' linetype recomputes flagDefaultLinetype, so each derived value follows its source whenever the
''' property is assigned. clone copies the settings into a new layer, and toString formats them as
''' one fixed-width row.
''' </summary>
Public Class sLayerClass

    Public Property name As String = "0"
    Public Property linetype As String
        Get
            Return _linetype
        End Get
        Set(value As String)
            _linetype = value
            'correlate with special flag for default linetype
            If value.ToUpper = "CONTINUOUS" Or value.ToUpper = "DEFAULT" Then
                Me.flagDefaultLinetype = True
            Else
                Me.flagDefaultLinetype = False
            End If
        End Set
    End Property
    Public Property acadColor As Integer
        Get
            Return _acadColor
        End Get
        Set(value As Integer)
            _acadColor = value
            ' Keeps color in step with the index. The constructors assign through this property,
            ' so a new layer has the colour for index 7 unless another index is given.
            color = sg_helper.getDXFcolor(value)
        End Set
    End Property

    Public Property lineTypeScale As Double = 1.0R
    Public Property lineWeight As Short = 1
    Public Property handle As Long
    Friend Property color As System.Drawing.Color
        Get
            Return _color
        End Get
        Set(value As System.Drawing.Color)
            _color = value
        End Set
    End Property
    Public Property tag As String
    Public Property isLayerON As Boolean = True
    Public Property isLayerFrozen As Boolean = False
    Public Property isLayerLocked As Boolean = False

    Public Property flagDefaultLinetype As Boolean = True

    Public Sub New()
        name = "0"
        ' These assignments go through the properties rather than the backing fields, so the
        ' setters derive color and flagDefaultLinetype.
        acadColor = 7
        linetype = "Continuous"
    End Sub
    Public Sub New(ByVal paramName As String, Optional ByVal paramColor As Integer = 7, Optional ByVal paramLinetype As String = "Continuous")


        name = paramName
        acadColor = paramColor
        linetype = paramLinetype

    End Sub
    Public Function getColor() As Color
        Dim it_color As Color = Nothing
        Try
            it_color = Me.color
        Catch ex As Exception
            Me.color = sg_helper.getDXFcolor(Me.acadColor)
        End Try
        Return it_color
    End Function
    ''' <summary>
    ''' Copying acadColor runs its setter, so the clone's colour is recomputed from the index rather
    ''' than copied. linetype is assigned after flagDefaultLinetype, so the flag's final value comes
    ''' from the linetype setter.
    ''' </summary>
    Friend Function clone() As sLayerClass
        Dim newLayer As New sLayerClass
        With newLayer
            .acadColor = Me.acadColor
            .flagDefaultLinetype = Me.flagDefaultLinetype
            .isLayerFrozen = Me.isLayerFrozen
            .isLayerLocked = Me.isLayerLocked
            .isLayerON = Me.isLayerON
            .linetype = Me.linetype
            .lineTypeScale = Me.lineTypeScale
            .lineWeight = Me.lineWeight
            .name = Me.name
            .tag = Me.tag
        End With
        Return newLayer
    End Function
    Friend Function toString() As String


        Dim myBuilder As New Text.StringBuilder
        ' Each value and its comma is padded to a fixed width of 22, 25, 5 and 12 so that rows
        ' line up. A longer value pushes the later columns to the right.
        myBuilder.Append((Me.tag & ", ").PadRight(22))
        myBuilder.Append((Me.name & ", ").PadRight(25))
        myBuilder.Append((Me.acadColor.ToString & ", ").PadRight(5))
        myBuilder.Append((Me.linetype & ", ").PadRight(12))
        ' A layer shows as ON only when it is on and not frozen. Every other combination prints
        ' OFF.
        If Not Me.isLayerFrozen And Me.isLayerON Then

            myBuilder.Append(" ON, ")
        Else
            myBuilder.Append("OFF, ")
        End If

        If Me.lineWeight = 1 Then
            myBuilder.Append("1")
        Else
            myBuilder.Append(Me.lineWeight.ToString)
        End If
        toString = myBuilder.ToString

    End Function
    Private _linetype As String
    Private _acadColor As Integer = 7
    Private _color As System.Drawing.Color

End Class
