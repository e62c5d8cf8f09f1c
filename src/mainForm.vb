''' <summary>
''' The main window: a PictureBox filling it is the drawing area of a classdrawingUI working on a
''' classProject.
''' </summary>
Public Class mainForm
    Inherits Form

    Friend drawing As New PictureBox With {.Dock = DockStyle.Fill, .BackColor = Color.Black}
    Friend project As New classProject
    Friend drawingUI As classdrawingUI

    ''' <summary>
    ''' A section file given here is opened as with "Open section...".
    ''' </summary>
    Public Sub New(Optional ByVal sectionFile As String = "")
        Me.Text = "dxSectionTriangulator"
        Me.ClientSize = New Size(1000, 700)
        ' The key handlers sit on the form, so it must see the keys before the controls.
        Me.KeyPreview = True
        Me.Controls.Add(drawing)
        drawingUI = New classdrawingUI(project, "drawing")
        drawingUI.init(drawing)
        drawingUI.initKeyHandlers(Me)
        If sectionFile <> "" Then drawingUI.openSection(sectionFile)
    End Sub

    <STAThread>
    Shared Sub Main(ByVal args As String())
        Application.Run(New mainForm(If(args.Length > 0, args(0), "")))
    End Sub
End Class
