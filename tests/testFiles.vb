''' <summary>
''' Paths of the example files copied beside the tests, and of scratch files.
''' </summary>
Module testFiles
    Friend Function example(ByVal name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "examples", name)
    End Function

    Friend Function scratch(ByVal name As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "dxst_" & Guid.NewGuid().ToString("N") & "_" & name)
    End Function

    ''' <summary>
    ''' Paints the form's drawing area the way Windows Forms does, through its Paint event.
    ''' </summary>
    Friend Function paint(ByVal frm As mainForm) As Bitmap
        Dim bmp As New Bitmap(frm.drawing.Width, frm.drawing.Height)
        frm.drawing.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
        Return bmp
    End Function

    ''' <summary>
    ''' Counts the pixels, on every second row and column, that differ from the background.
    ''' </summary>
    Friend Function inkPixels(ByVal bmp As Bitmap, ByVal background As Color) As Integer
        Dim n As Integer = 0
        For y As Integer = 0 To bmp.Height - 1 Step 2
            For x As Integer = 0 To bmp.Width - 1 Step 2
                If bmp.GetPixel(x, y).ToArgb <> background.ToArgb Then n += 1
            Next
        Next
        Return n
    End Function
End Module
