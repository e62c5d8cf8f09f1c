''' <summary>
''' The program's drawing area: the context menu is its command surface, and each row's command
''' is run by contextMenuHandler.
''' </summary>
Public Class classdrawingUI
    Inherits baseclassDrawingUI

    ''' <summary>
    ''' Caption, command, visible ("OFF" hides) and enabled ("DISABLED" disables).
    ''' </summary>
    Friend Shared ReadOnly menuTable As String(,) = {
        {"Open section...", "OPEN_SECTION", "", ""},
        {"Open DTM...", "OPEN_DTM", "", ""},
        {"Contours", "CONTOURS", "", ""},
        {"Save section...", "SAVE_SECTION", "", ""},
        {"Save DTM...", "SAVE_DTM", "", ""},
        {"Export DXF...", "EXPORT_DXF", "", ""},
        {"Export picture...", "EXPORT_PICTURE", "", ""},
        {"Zoom extents", "ZOOM_EXTENTS", "", ""},
        {"Layers", "LAYERS", "", ""},
        {"Load layers...", "LOAD_LAYERS", "", ""},
        {"Point", "POINT", "", ""},
        {"Line", "LINE", "", ""},
        {"Polyline", "POLYLINE", "", ""},
        {"Circle", "CIRCLE", "", ""},
        {"Rectangle", "RECTANGLE", "", ""},
        {"Repeat last command", "REPEAT", "", ""}}

    ''' <summary>
    ''' Each drawing area gets its own classCLI bound to it, so both menu commands and mouse clicks
    ''' reach the same command state.
    ''' </summary>
    Public Sub New(ByVal pr As classProject, ByVal _name As String)
        MyBase.New(pr, _name)
        Me.CLI = New classCLI(pr, Me)
    End Sub

    ''' <summary>
    ''' Gives the handler the project as classProject, where openSection, saveDTM and the other file
    ''' methods are declared.
    ''' </summary>
    Friend ReadOnly Property project As classProject
        Get
            Return Me.parentProject
        End Get
    End Property

    ''' <summary>
    ''' The base initialisation runs first, then the menu is built from menuTable with
    ''' contextMenuHandler as its callback. The second column of each row is the string that
    ''' getMenuCommand later returns.
    ''' </summary>
    Friend Overrides Sub init(ByVal picBox As PictureBox)
        MyBase.init(picBox)
        Me.contextMenuMan = New classContextMenuManager
        Me.contextMenuMan.initContextMenu(AddressOf contextMenuHandler, menuTable)
    End Sub

    ''' <summary>
    ''' Zooms only when the project accepted the file, so a rejected file leaves both the drawing
    ''' and the view as they were.
    ''' </summary>
    Friend Sub openSection(ByVal filename As String)
        If project.openSection(filename) Then zoomToDrawingExtends()
    End Sub

    Friend Sub openDTM(ByVal filename As String)
        If project.openDTM(filename) Then zoomToDrawingExtends()
    End Sub

    ''' <summary>
    ''' Runs the command string of the clicked row. File rows ask for a path first, and a cancelled
    ''' dialog gives "", which skips the action. An unknown string matches no case. The view is
    ''' refreshed after every row, including cancelled ones.
    ''' </summary>
    Friend Overrides Sub contextMenuHandler()
        Select Case Me.contextMenuMan.getMenuCommand
            Case "OPEN_SECTION"
                Dim f As String = askFile(New OpenFileDialog, "Section (*.xml)|*.xml|All files|*.*")
                If f <> "" Then openSection(f)
            Case "OPEN_DTM"
                Dim f As String = askFile(New OpenFileDialog, "DTM (*.xml)|*.xml|All files|*.*")
                If f <> "" Then openDTM(f)
            Case "CONTOURS"
                project.calculateContours()
            Case "SAVE_SECTION"
                Dim f As String = askFile(New SaveFileDialog, "Section (*.xml)|*.xml")
                If f <> "" Then project.saveSection(f)
            Case "SAVE_DTM"
                Dim f As String = askFile(New SaveFileDialog, "DTM (*.xml)|*.xml")
                If f <> "" Then project.saveDTM(f)
            Case "EXPORT_DXF"
                Dim f As String = askFile(New SaveFileDialog, "DXF (*.dxf)|*.dxf")
                If f <> "" Then project.exportDXF(f)
            Case "EXPORT_PICTURE"
                Dim f As String = askFile(New SaveFileDialog, "PNG (*.png)|*.png|JPEG (*.jpg)|*.jpg")
                ' The picture is the project's current viewport for this drawing area, rendered at
                ' the area's own pixel size.
                If f <> "" Then project.exportViewportAsBitmap(f, project.getCurrentViewport(Me), Me.w_width, Me.w_height)
            Case "ZOOM_EXTENTS"
                zoomToDrawingExtends()
            Case "LAYERS"
                toggleLayerPanel()
            Case "LOAD_LAYERS"
                Dim f As String = askFile(New OpenFileDialog, "Layers (*.txt;*.csv)|*.txt;*.csv|All files|*.*")
                ' Layers from the file are applied to the project's entities; the layer test shows
                ' that a missing file changes no layer.
                If f <> "" Then project.initLayersFromFile(project.entities, f)
            Case "POINT"
                initCommand(sCommand.INSERT_POINT)
            Case "LINE"
                initCommand(sCommand.INSERT_LINE)
            Case "POLYLINE"
                initCommand(sCommand.INSERT_POLYLINE)
            Case "CIRCLE"
                initCommand(sCommand.INSERT_CIRCLE)
            Case "RECTANGLE"
                initCommand(sCommand.INSERT_RECTANGLE)
            Case "REPEAT"
                ' Restarts the command the CLI ran last, including one left by a right-click
                ' cancel.
                Me.CLI.repeatLastCommand()
        End Select
        updateView()
    End Sub

    ''' <summary>
    ''' Returns the chosen path, or "" when the dialog is cancelled.
    ''' </summary>
    Private Function askFile(ByVal dialog As FileDialog, ByVal filter As String) As String
        ' The filter uses the dialog's "description|pattern" pairs, one pair per file type.
        dialog.Filter = filter
        If dialog.ShowDialog() = DialogResult.OK Then Return dialog.FileName
        Return ""
    End Function
End Class
