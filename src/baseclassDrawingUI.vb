' Connects a PictureBox to a view transform of scale, rotation and offset, so the project's
' drawing can be panned, zoomed and fitted to its extents, while mouse clicks go to a command-line
' object. init must run first: it stores the control, attaches the mouse, resize, paint and
' preview-key handlers, and sets the scale to 1. initKeyHandlers adds the form-level key handlers.
' Input handlers only change draw_transform or state flags and then call updateView, which
' invalidates the control. The Paint that follows applies the transform and asks the project, then
' the CLI, to draw.
Option Explicit On

Imports System.Drawing.Drawing2D

''' <summary>
''' 1. рисовать в поле PictureBox
''' 2. отлавливать (и стараться обрабатывать) события мыши
''' 3. управлять viewпортом через преобразование перед рисованием
''' 4. ZoomTOEXTENDS
''' </summary>
''' <remarks></remarks>
Public MustInherit Class baseclassDrawingUI
    ''' <summary>
    ''' Maximum gap in milliseconds between two successive mouse releases for the second one to be
    ''' passed to the CLI as a double click.
    ''' </summary>
    Friend Const DOUBLE_CLICK_INTERVAL As Long = 400
    Friend name As String
    Friend parentProject As ObbeNia.baseClassProject
    ''' <summary>
    ''' draw_transform is the live view mapping. delta_transform only keeps the dx and dy captured
    ''' at mouse down, so panning is computed from that snapshot rather than accumulated move by
    ''' move.
    ''' </summary>
    Friend draw_transform, delta_transform As New sTransform
    Friend last_button_time As Date
    Friend startX, startY As Integer
    Friend pointer As New sPointerType
    Friend w_width, w_height As Integer
    Friend picBoxRef As PictureBox
    Friend contextMenuMan As classContextMenuManager
    Friend layersPanel As auxLayerPanel
    ''' <summary>
    ''' Set when the pointer enters the picture box and cleared when it leaves; the form-level key
    ''' handlers do nothing while it is False.
    ''' </summary>
    Friend gotFocus As Boolean = False
    Friend flagKeyDownCTRL As Boolean = False
    Friend flagAllowPan As Boolean = True
    Friend flagAllowZoom As Boolean = True

    Friend CLI As baseClassCLI

#Region "Constructor"
    Public Sub New()

    End Sub
    Public Sub New(ByVal pr As baseClassProject, ByVal _name As String)
        Me.parentProject = pr
        Me.name = _name
        Me.CLI = New baseClassCLI(pr, Me)
    End Sub
#End Region

#Region "Drawing & Mouse Handlers"
    Friend Sub drawing_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The matrix is built in Append order, so a point is rotated about the pointer's screen
        ' position, then scaled, then shifted by dx and dy.
        Dim m As New Matrix

        m.RotateAt(Me.draw_transform.rot, New Point(Me.pointer.screenX, Me.pointer.screenY), MatrixOrder.Append)
        m.Scale(Me.draw_transform.scale, Me.draw_transform.scale, MatrixOrder.Append)
        m.Translate(Me.draw_transform.dx, Me.draw_transform.dy, MatrixOrder.Append)

        e.Graphics.Transform = m
        Me.parentProject.draw(e.Graphics)
        drawing_ExtraPaint(e.Graphics)
        m.Dispose()
    End Sub
    Private Sub drawing_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.w_height = Me.picBoxRef.Height
        Me.w_width = Me.picBoxRef.Width
    End Sub
    Friend Sub drawing_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        startX = e.X
        startY = e.Y
        delta_transform.dx = draw_transform.dx
        delta_transform.dy = draw_transform.dy
        ' And binds tighter than Or, so panning starts on the middle button alone, or on the left
        ' button while Ctrl is held.
        If e.Button = Windows.Forms.MouseButtons.Middle Or e.Button = Windows.Forms.MouseButtons.Left And flagKeyDownCTRL Then
            Me.parentProject.prState.flag_onPan = True
        End If
    End Sub
    Friend Sub drawing_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Me.parentProject.prState.flag_onPan Then
            Me.parentProject.prState.flag_onPan = False
            Me.updateView()
        End If
        Dim flag_doubleclick As Boolean = False
        ' The time is measured from the previous release of any button. last_button_time starts at
        ' its default Date, so the first release is never a double click.
        Dim dt As TimeSpan = Now.Subtract(last_button_time)
        If dt.TotalMilliseconds < DOUBLE_CLICK_INTERVAL Then
            flag_doubleclick = True
        End If
        ' clickManager returns True when the click needs a repaint.
        If Me.CLI.clickManager(sender, e, Me, flag_doubleclick) Then
            Me.updateView()
        End If
        last_button_time = Now
    End Sub
    Friend Sub drawing_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Taking focus on every move lets the picture box receive keys, which PreviewKeyDown uses
        ' to track Ctrl.
        Me.picBoxRef.Focus()
        Me.pointer.setCoordsByMouse(e, Me.draw_transform)
        Dim flag_update As Boolean = False
        ' While a CLI command runs, the view is repainted on each move so its auxiliary objects
        ' follow the pointer.
        If Me.CLI.inCommand Then flag_update = True
        If Me.parentProject.prState.flag_onPan And Me.flagAllowPan Then
            ' Offset is the snapshot plus mouse travel since mouse down; e.g. snapshot dx 10,
            ' start x 50 and current x 80 give dx 40.
            draw_transform.dx = delta_transform.dx + e.X - startX
            draw_transform.dy = delta_transform.dy + e.Y - startY
            flag_update = True
        End If
        'контролы
        flag_update = flag_update Or drawing_ExtraActions_MouseMove(sender, e)

        updateStatusBar(sender, e)
        If flag_update Then
            updateView()
        End If
    End Sub
    Friend Sub drawing_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        picBoxRef.Focus()
        gotFocus = True
    End Sub
    Friend Sub drawing_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If flagAllowZoom Then
            ' Each offset becomes k*d + X*(1 - k), which keeps the world point under the cursor
            ' fixed on screen; e.g. dx 0, cursor x 100 and k 1.2 give dx -20. One notch in and one
            ' out leaves the scale at 1.2*0.8 = 0.96 of its start.
            If e.Delta > 0 Then
                draw_transform.scale *= 1.2
                draw_transform.dx = draw_transform.dx * 1.2 - (e.X * 1.2 - e.X)
                draw_transform.dy = draw_transform.dy * 1.2 - (e.Y * 1.2 - e.Y)
            ElseIf e.Delta < 0 Then
                draw_transform.scale *= 0.8
                draw_transform.dx = draw_transform.dx * 0.8 - (e.X * 0.8 - e.X)
                draw_transform.dy = draw_transform.dy * 0.8 - (e.Y * 0.8 - e.Y)
            End If
            Me.parentProject.prState.textscale = draw_transform.scale
            ' Recomputed because the same screen position now maps to a different world point.
            pointer.setCoordsByMouse(e, draw_transform)
            updateView()
        End If
    End Sub
    Private Sub drawingForm_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Not gotFocus Then Return
        If Char.IsControl(e.KeyChar) Then
        End If
    End Sub
    Private Sub drawingForm_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If Not gotFocus Then Return
        ' Ctrl state is refreshed on release, so the Ctrl-left-button pan trigger reflects whether
        ' Ctrl was still held.
        flagKeyDownCTRL = e.Control
        Dim pan_step As Double = 5
        Select Case e.KeyCode
            Case Keys.Space
                updateView()
            Case Keys.OemMinus, Keys.Subtract
                ' Scaling dx and dy by the same factor as the scale keeps the top-left screen
                ' corner fixed, whereas the wheel zooms about the cursor.
                draw_transform.scale *= 0.8
                draw_transform.dx *= 0.8
                draw_transform.dy *= 0.8
                Me.parentProject.prState.textscale = draw_transform.scale
                updateView()
            Case Keys.Oemplus, Keys.Add
                draw_transform.scale *= 1.2
                draw_transform.dx *= 1.2
                draw_transform.dy *= 1.2
                Me.parentProject.prState.textscale = draw_transform.scale
                updateView()
            Case Keys.Left
                ' The step is 5 world units in pixels, e.g. 10 pixels at scale 2; Left and Up
                ' increase the offset, moving the drawing right and down.
                draw_transform.dx += pan_step * draw_transform.scale
                updateView()
            Case Keys.Right
                draw_transform.dx -= pan_step * draw_transform.scale
                updateView()
            Case Keys.Up
                draw_transform.dy += pan_step * draw_transform.scale
                updateView()
            Case Keys.Down
                draw_transform.dy -= pan_step * draw_transform.scale
                updateView()
        End Select
    End Sub
    Private Sub drawing_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.gotFocus = False
    End Sub
    Private Sub drawing_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        If e.Control Then
            Me.flagKeyDownCTRL = True
        Else
            Me.flagKeyDownCTRL = False
        End If
    End Sub
#End Region

#Region "Обычные Функции"
    ''' <summary>
    ''' Inverts only scale and offset, not rot, with Y flipped: world x = (x - dx)/scale, world y =
    ''' (dy - y)/scale; e.g. dx 100, dy 600 and scale 2 map screen (300, 200) to (100, 200).
    ''' </summary>
    Public Function translateScreenCoord(ByVal x As Integer, ByVal y As Integer) As PointF
        Dim res As New PointF
        res.X = (x - draw_transform.dx) / draw_transform.scale
        res.Y = (-y + draw_transform.dy) / draw_transform.scale
        Return res
    End Function
    Friend Sub toggleLayerPanel()
        If IsNothing(Me.layersPanel) Then
            ' Placed at the left edge, 220 pixels wide and as tall as the client area; a second
            ' call disposes it.
            Me.layersPanel = New auxLayerPanel(Me.picBoxRef, parentProject.entities.layers, 0, 0, 220, Me.picBoxRef.ClientSize.Height)
        Else
            Me.layersPanel.Dispose()
            Me.layersPanel = Nothing
        End If
    End Sub
    Friend Sub updateView()
        ' Errors are suppressed, so a call before init, while picBoxRef is still Nothing, does
        ' nothing.
        On Error Resume Next
        Me.picBoxRef.Invalidate()
    End Sub
    Friend Sub initCommand(ByVal cmd As Long)
        Me.CLI.initCommand(cmd)
    End Sub
    Friend Sub initCommandVerbose(ByVal cmd As String)
        Me.CLI.dispatcher(cmd)
    End Sub
    Friend Sub zoomToDrawingExtends(Optional ByVal padding As Double = 0)
        ' Any error from the bound box or the fit is discarded without repainting.
        Try
            zoomToExtend(parentProject.getDrawingBoundBox(), padding)
            updateView()
        Catch ex As Exception

        End Try
    End Sub
    Friend Sub zoomToExtend(ByVal extend As Drawing.RectangleF, Optional ByVal padding As Double = 0)
        ' A zero width or height would make the fit undefined, so such extents leave the view
        ' unchanged.
        If IsNothing(extend) Or extend.Width = 0 Or extend.Height = 0 Then Exit Sub
        Dim extW As Double = extend.Width
        Dim extH As Double = extend.Height
        Dim new_scale As Double
        Dim Sx, Sy, ddx, ddy As Double
        ' padding is added in world units to the extent. The smaller ratio is kept so both
        ' dimensions fit.
        Sx = Me.w_width / (extW + padding)
        Sy = Me.w_height / (extH + padding)
        ddx = 0
        ddy = 0
        If Sx < Sy Then
            draw_transform.scale = Sx
        Else
            draw_transform.scale = Sy
        End If
        new_scale = draw_transform.scale

        ' ddx and ddy are the spare world width and height on each side, centring the extent, with
        ' Y flipped as in translateScreenCoord. E.g. window 800x600 and extent (0,0,400,100) give
        ' scale 2, ddx 0, ddy 100, dx 0 and dy 400, so y 0..100 shows at screen 400..200.
        ddx = ((w_width / new_scale) - extW) / 2
        ddy = ((w_height / new_scale) - extH) / 2
        draw_transform.dx = -(extend.X - ddx) * new_scale
        draw_transform.dy = ((extend.Y) - ddy) * new_scale + w_height
        Me.parentProject.prState.textscale = draw_transform.scale
    End Sub

#End Region

#Region "Virtual Procedures"
    ''' <summary>
    ''' Subclasses return True to have the move handler repaint; the base returns False.
    ''' </summary>
    Friend Overridable Function drawing_ExtraActions_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        'в этом месте можно обрабатывать некоторые действия при перемещении мыши
        'в случае перерисовки окна - метод должен возвращать TRUE (помимо мгновенной перерисовки боксера!)
        Return False
    End Function
    Friend Overridable Sub init(ByVal picBox As System.Windows.Forms.PictureBox)
        Me.picBoxRef = picBox
        'обработка необходимых событий
        AddHandler picBox.MouseDown, AddressOf drawing_MouseDown
        AddHandler picBox.MouseMove, AddressOf drawing_MouseMove
        AddHandler picBox.MouseWheel, AddressOf drawing_MouseWheel
        AddHandler picBox.MouseUp, AddressOf drawing_MouseUp
        AddHandler picBox.Resize, AddressOf drawing_Resize
        AddHandler picBox.MouseEnter, AddressOf drawing_MouseEnter
        AddHandler picBox.Paint, AddressOf drawing_Paint
        AddHandler picBox.MouseLeave, AddressOf drawing_MouseLeave
        AddHandler picBox.PreviewKeyDown, AddressOf drawing_PreviewKeyDown
        Me.w_height = picBoxRef.Height
        Me.w_width = picBoxRef.Width
        ' Starts with one world unit per pixel.
        Me.draw_transform.scale = 1
    End Sub
    Friend Overridable Sub initKeyHandlers(ByVal frm As Form)
        ' Gated by gotFocus, so these act only while the pointer is over the picture box.
        AddHandler frm.KeyUp, AddressOf drawingForm_KeyUp
        AddHandler frm.KeyPress, AddressOf drawingForm_KeyPress
    End Sub
    Friend Overridable Sub contextMenuShow()
        ' Shown at the mouse position in screen coordinates, and skipped when no menu manager is
        ' set.
        If Not IsNothing(Me.contextMenuMan) Then
            Me.contextMenuMan.showContextMenu(Control.MousePosition, True)
        End If
    End Sub
    Friend Overridable Sub contextMenuHandler()
        Dim command As String = Me.contextMenuMan.getMenuCommand
        Select Case command
            Case "COMMAND"

            Case Else
                Beep()
        End Select
    End Sub
    ''' <summary>
    ''' Runs after the project has drawn, under the same transform, so the CLI's auxiliary objects
    ''' are painted over the drawing.
    ''' </summary>
    Friend Overridable Sub drawing_ExtraPaint(ByVal surf As Graphics)
        'рисуем аксессуары
        Me.CLI.drawAuxObjects(surf)
    End Sub
    ''' <summary>
    ''' Called on every mouse move with the raw event; the base does nothing.
    ''' </summary>
    Friend Overridable Sub updateStatusBar(ByVal sender As Object, _
                                           ByVal e As System.Windows.Forms.MouseEventArgs)

    End Sub
#End Region
End Class
