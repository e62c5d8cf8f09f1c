' Builds a scrollable column of checkboxes, one per layer in the given collection, docked to the
' left of the parent control. Each box takes its layer's color, with white text on dark colors,
' and starts checked when the layer is on and not frozen. The box text is the layer name and also
' its key in the collection, so layerToggle and getLayerVisibility both find the layer through it.
' Ticking or unticking a box switches that layer's state and refreshes the parent so the drawing
' repaints. Dispose tears the panel down.
Imports System
Imports System.Drawing, System.Collections, System.Windows.Forms, System.ComponentModel
Imports Microsoft.VisualBasic

''' <summary>
''' This class provides a embedded layers-checklist control panel to use within the program. It imports layers from the Map Layers Collection. Appears on the left size-side, at horizontal coordinate loc_X
''' </summary>
''' <remarks>To use it, use: myform.layerspanel = new auxLayerPanel()</remarks>
Friend Class auxLayerPanel
    Implements IDisposable
    ''' <summary>
    ''' Holds the checkboxes; it is set to Nothing after Dispose.
    ''' </summary>
    Private layersPanel As FlowLayoutPanel
    ''' <summary>
    ''' Layers are looked up by name, so each layer's name must be its key in this collection.
    ''' </summary>
    Private layersCol As Collection


    Sub New(ByVal parentObject As Object, ByVal layerCollection As Collection, Optional ByVal loc_X As Integer = 0, Optional ByVal loc_Y As Integer = 0, Optional ByVal width As Integer = 220, Optional ByVal height As Integer = 400)

        ' The panel is built only while this field is still empty; otherwise the existing panel is
        ' disposed.
        If IsNothing(Me.layersPanel) Then
            Me.layersPanel = New FlowLayoutPanel
            Me.layersCol = layerCollection
            Me.layersPanel.BackColor = Color.DarkGray
            Me.layersPanel.Location = New Point(loc_X, loc_Y)
            Me.layersPanel.Height = height
            ' The panel is 30 wider than each checkbox, leaving room for the vertical scrollbar
            ' that AutoScroll adds when the list is taller than height.
            Me.layersPanel.Width = width + 30
            Me.layersPanel.FlowDirection = FlowDirection.TopDown
            Me.layersPanel.Padding = New Padding(2, 0, 2, 0)
            Me.layersPanel.AutoScroll = True
            ' TopDown flow with no wrapping keeps a single column, so extra layers scroll instead
            ' of starting a new column.
            Me.layersPanel.WrapContents = False

            Me.layersPanel.Dock = DockStyle.Left
            ' parentObject is typed Object, so it is converted to a Control at run time, and a
            ' value of any other kind fails here.
            Me.layersPanel.Parent = parentObject
            Dim tempCheckBox As CheckBox
            ' Every item must be an sLayerClass, or the cast fails.
            For Each l As sLayerClass In layerCollection
                tempCheckBox = New CheckBox
                tempCheckBox.Padding = New Padding(2, 0, 2, 0)
                tempCheckBox.Width = width
                tempCheckBox.BackColor = l.getColor
                ' One minus the weighted RGB luma. Pure blue gives 1 - 0.114 = 0.886, so its text is
                ' white.
                Dim perceivedDarkness As Double = 1 - (0.299 * tempCheckBox.BackColor.R + 0.587 * tempCheckBox.BackColor.G + 0.114 * tempCheckBox.BackColor.B) / 255
                If perceivedDarkness > 0.5 Then tempCheckBox.ForeColor = Color.White
                tempCheckBox.Text = l.name
                ' Checked is set before the handlers attach below, so this initial value does not
                ' fire layerToggle.
                tempCheckBox.Checked = getLayerVisibility(l.name)
                Me.layersPanel.Controls.Add(tempCheckBox)
                AddHandler tempCheckBox.CheckedChanged, AddressOf layerToggle
                AddHandler tempCheckBox.MouseEnter, AddressOf layerPanelFocus
            Next
            'on Last add a dummy to avoid auto resizing the checkboxes
            Me.layersPanel.Controls.Add(New CheckBox)
            Me.layersPanel.Visible = True
        Else
            Me.layersPanel.Dispose()
            Me.layersPanel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Disposing the panel also disposes the checkboxes it contains.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Me.layersPanel.Dispose()
        Me.layersPanel = Nothing
    End Sub

    Public Sub layerPanelFocus(ByVal sender As Object, ByVal e As EventArgs)

        Me.layersPanel.Focus()

    End Sub

    ''' <summary>
    ''' An on, unfrozen layer becomes off and frozen; every other state, such as off and unfrozen,
    ''' becomes on and unfrozen.
    ''' </summary>
    Public Sub layerToggle(ByVal sender As Object, ByVal e As EventArgs)

        'cast sender back to checkbox
        Dim currLayer As CheckBox = CType(sender, CheckBox)
        Dim l As sLayerClass = Me.layersCol.Item(currLayer.Text)
        If l.isLayerON And l.isLayerFrozen = False Then
            l.isLayerON = False
            l.isLayerFrozen = True
        Else
            l.isLayerON = True
            l.isLayerFrozen = False
        End If
        ' Parent and refresh are resolved at run time, and refresh repaints the parent control.
        Me.layersPanel.Parent.refresh()

    End Sub

    ''' <summary>
    ''' Returns True only when the named layer is on and not frozen, the same test layerToggle uses.
    ''' </summary>
    Private Function getLayerVisibility(ByVal name As String) As Boolean

        getLayerVisibility = False
        Dim l As sLayerClass = Me.layersCol.Item(name)
        If l.isLayerON And l.isLayerFrozen = False Then
            getLayerVisibility = True
        End If

    End Function

End Class
