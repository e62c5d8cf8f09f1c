''' <summary>
''' Holds the state of one interactive command (its number, its accessory and its click flags) and
''' routes mouse clicks either to that accessory or, when no command is active, to overridable
''' handlers. A left click that completes the accessory calls nextstep, which calls commit, which
''' reports through broadcastResult by raising commandExited. A right click commits or cancels.
''' exitCommand clears the state and records the command for repeatLastCommand. drawAuxObjects
''' refreshes the snap point before drawing the preview and the pointer.
''' </summary>
Class baseClassCLI
    Public Class EventArgsCLI
        Inherits EventArgs
        Public Property commandID As Integer
        Public Property message As String
        Public Property commandCompleted As Boolean

    End Class

    Friend command_stack As New List(Of String)
    Friend parentProject As baseClassProject
    Friend drState As obbeNia.baseclassDrawingUI
    ''' <summary>
    ''' When True, a right click during a command commits it instead of cancelling. exitCommand
    ''' restores this flag and the next one to their defaults.
    ''' </summary>
    Friend flag_RightClickCommits As Boolean = False
    Friend flag_AddVertexAdvances As Boolean = True
    Friend LastCommand As Integer = sCommand.NO_COMMAND
    Friend activeCommand As Integer = sCommand.NO_COMMAND
    Friend activeAccessory As accessory
    ''' <summary>
    ''' broadcastResult passes this as the sender of commandExited, so handlers receive it rather
    ''' than the controller.
    ''' </summary>
    Friend eventReceiver As Object

    Public Event commandExited As EventHandler  'identyficator zdarzenia na nadajniku

    Public Sub New()

    End Sub
    Public Sub New(_pr As obbeNia.classProject, _drUI As obbeNia.baseclassDrawingUI)
        parentProject = _pr
        drState = _drUI
    End Sub

    Public Overridable Function getPointer() As obbeNia.sPointerType
        Return drState.pointer
    End Function
    Friend Function getLastCommand() As Long
        Return LastCommand
    End Function
    Public Function tokenize(command_line As String) As String()
        Return command_line.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Sub repeatLastCommand()
        initCommand(LastCommand)
    End Sub
    ''' <summary>
    ''' LastCommand is recorded before clearing so that repeatLastCommand can restart it. With
    ''' repeat True the command, accessory, flags and pointer style survive and only the collected
    ''' vertices are cleared. The snap flag is cleared in both cases.
    ''' </summary>
    Public Sub exitCommand(Optional repeat As Boolean = False)
        LastCommand = activeCommand
        If Not IsNothing(activeAccessory) Then
            activeAccessory.reset()
        End If
        If repeat = False Then
            activeCommand = sCommand.NO_COMMAND
            activeAccessory = Nothing
            flag_RightClickCommits = False
            flag_AddVertexAdvances = True
            getPointer().pointerType = sPointerType.sPointerWidget.NORMAL
            getPointer().snapType = sPointerType.sSnapType.OFF
        End If
        getPointer().snapped = False
    End Sub
    Public Function clickManager(sender As Object, e As MouseEventArgs, drstate As baseclassDrawingUI, doubleClick As Boolean) As Boolean 'inky func below as object
        Dim retval As Boolean = False
        Dim localV As sVertexType

        Dim localPoint As PointF = drstate.translateScreenCoord(e.X, e.Y)
        ' A snapped pointer replaces the clicked position, so vertices land exactly on the snap
        ' target.
        If getPointer().snapped Then
            localV = New sVertexType(getPointer().snapX, getPointer().snapY, 0)
        Else
            localV = New sVertexType(localPoint.X, localPoint.Y, 0)
        End If
        If doubleClick Then
            ' If the double-click hook does not consume the event, it is handled below as an
            ' ordinary click.
            If doubleClickManager(sender, e, drstate) Then
                Return True
            End If
        End If
        If e.Button = MouseButtons.Left Then
            If inCommand() Then
                ' Only a completing vertex calls nextstep with repeat True and marks the click as
                ' consumed.
                If activeAccessory.addVertex(localV, flag_AddVertexAdvances) Then
                    nextstep(True)
                    retval = True
                End If
            Else
                If noCommandClickManager(sender, e, drstate) Then
                    Return True
                End If
            End If
        End If
        If e.Button = MouseButtons.Right Then
            If Not inCommand() Then
                contextMenuShow()
            Else
                If flag_RightClickCommits Then
                    commit(False)
                Else
                    exitCommand(False)
                End If
                retval = True
            End If
        End If
        Return retval
    End Function

    Friend Function inCommand() As Boolean
        If activeCommand = sCommand.NO_COMMAND Then
            Return False
        Else
            Return True
        End If
    End Function
    Friend Sub contextMenuShow()
        drState.contextMenuShow()
    End Sub
    Public Overridable Sub drawAuxObjects(surf As Graphics)
        ' The snap point is recomputed on every redraw, and the base getSnapPoint returns Nothing,
        ' which clears snapped. The pointer is drawn last so it stays above the preview.
        getPointer().setSnapPoint(getSnapPoint(getPointer().snapType))
        If Not IsNothing(activeAccessory) Then
            activeAccessory.draw(surf, drState)
        End If
        getPointer().draw(surf)
    End Sub

    Public Overridable Function dispatcher(ByVal command_line As String) As Boolean
        ' The base implementation only rejects an empty line.
        If command_line = "" Then
            Return False
        End If
        Return True
    End Function
    Public Overridable Function initCommand(ByVal com As Long) As Boolean
        ' Sets only the command number and redraws. activeAccessory is left as it is.
        activeCommand = com
        drState.updateView()
        Return True


    End Function
    Public Overridable Function doubleClickManager(sender As Object, e As MouseEventArgs, drstate As baseclassDrawingUI) As Boolean
        Return False
    End Function
    Public Overridable Function noCommandClickManager(sender As Object, e As MouseEventArgs, drstate As baseclassDrawingUI) As Boolean
        Return False

    End Function
    Public Overridable Function nextstep(Optional repeat As Boolean = False) As Boolean
        Return commit(repeat)
    End Function
    Public Overridable Function commit(Optional repeat As Boolean = False) As Boolean
        ' The base commit reports a fixed message with commandCompleted True and leaves the
        ' command active.
        broadcastResult(Me.activeCommand, "Callback test", True)
        Return True
    End Function

    Friend Overridable Function getSnapPoint(type As Long) As sVertexType
        Return Nothing
    End Function

    Private Sub OnReceive(e As EventArgs)
        RaiseEvent commandExited(Me, e)
    End Sub

    Public Overridable Function broadcastResult(commandID As Integer, msg As String, commandCompleted As Boolean) As Boolean
        ' Packs the command number, message and completion flag for commandExited handlers.
        Dim eventSignal As New EventArgsCLI With {
                .commandID = commandID,
                .message = msg,
                .commandCompleted = commandCompleted
            }
        RaiseEvent commandExited(eventReceiver, eventSignal)
    End Function
End Class
