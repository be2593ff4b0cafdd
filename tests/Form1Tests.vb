' Drives Form1 through the handlers it wires itself; the open-file dialog is answered by a timer.
Public Class Form1Tests
    ''' <summary>
    ''' TestForm subclasses Form1 so the tests can call its protected On* handlers directly and
    ''' raise mouse, key and activation events without real input.
    ''' </summary>
    Class TestForm
        Inherits WindowsApplication1.Form1

        ' Opens the form as the program does, answering the dialog with picture (Nothing cancels it).
        Sub Open(picture As String)
            Dim timer As New Timer With {.Interval = 100}
            ' Each tick looks for an open window that is not a Form1. It keeps polling until one
            ' appears, then stops so the dialog is answered only once.
            AddHandler timer.Tick, Sub()
                                       Dim dialog As Form = Application.OpenForms.OfType(Of Form).FirstOrDefault(Function(f) TypeOf f IsNot WindowsApplication1.Form1)
                                       If dialog Is Nothing Then Return
                                       timer.Stop()
                                       ' The file-name box is found as the combo box whose style
                                       ' is DropDown.
                                       If picture IsNot Nothing Then dialog.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = picture
                                       ' Ampersands are stripped because button captions may carry
                                       ' mnemonic markers, such as "&Open".
                                       dialog.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = If(picture Is Nothing, "Cancel", "Open")).PerformClick()
                                   End Sub
            timer.Start()
            Show()
            ' Activated is raised only when a picture was chosen; after Cancel the form is already
            ' disposed, as CancellingTheDialogClosesTheForm checks.
            If picture IsNot Nothing Then OnActivated(EventArgs.Empty)
        End Sub

        ' Presses at (x1, y1) and moves to (x2, y2), releasing there unless told not to.
        Sub Drag(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, Optional release As Boolean = True)
            ' The press reports one click and the move reports none; both use the left button.
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
            OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
            If release Then OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
        End Sub

        Sub Key(k As Keys)
            OnKeyDown(New KeyEventArgs(k))
        End Sub
    End Class

    ''' <summary>
    ''' Each test-class instance gets its own fresh random folder, so checks on pic_r.png never see
    ''' another test's file.
    ''' </summary>
    ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ' Writes a picture whose every pixel differs from its neighbours, so a crop's place shows.
    Function Picture(name As String, width As Integer, height As Integer) As String
        Dim file As String = Path.Combine(folder, name)
        Using bmp As New Bitmap(width, height)
            For x As Integer = 0 To width - 1
                For y As Integer = 0 To height - 1
                    ' Red and green follow x and y, and blue mixes both. For example, pixel (10,
                    ' 20) gets (10, 20, (70+260) Mod 256 = 74).
                    bmp.SetPixel(x, y, Color.FromArgb(x Mod 256, y Mod 256, (x * 7 + y * 13) Mod 256))
                Next
            Next
            bmp.Save(file)
        End Using
        Return file
    End Function

    Function Shown(name As String, width As Integer, height As Integer) As TestForm
        Dim form As New TestForm()
        form.Open(Picture(name, width, height))
        Return form
    End Function

    ' The saved crop has the given size and the pixels of the shown picture at (x, y).
    Sub AssertCrop(form As TestForm, x As Integer, y As Integer, width As Integer, height As Integer)
        ' The crop is expected as pic_r.png in the folder, whether the source was pic.jpg or
        ' pic.png.
        Using saved As New Bitmap(Path.Combine(folder, "pic_r.png"))
            Assert.Equal(New Size(width, height), saved.Size)
            ' Pixels are compared against the scaled BackgroundImage, so (x, y) are coordinates in
            ' the shown picture, not the file.
            Dim shownPicture As Bitmap = form.BackgroundImage
            For i As Integer = 0 To width - 1
                For j As Integer = 0 To height - 1
                    Assert.Equal(shownPicture.GetPixel(x + i, y + j).ToArgb(), saved.GetPixel(i, j).ToArgb())
                Next
            Next
        End Using
    End Sub

    <Fact>
    Sub ChosenPictureIsShownScaled()
        ' 400×300 shows at 0.9 scale as 360×270, while 200×400 grows to 211×422.
        Assert.Equal(New Size(360, 270), Shown("wide.jpg", 400, 300).BackgroundImage.Size)
        Assert.Equal(New Size(211, 422), Shown("tall.jpg", 200, 400).BackgroundImage.Size)
    End Sub

    <Fact>
    Sub CancellingTheDialogClosesTheForm()
        Dim form As New TestForm()
        form.Open(Nothing)
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Sub DragSavesTheCropAndCloses()
        Dim form As TestForm = Shown("pic.jpg", 400, 300)
        form.Drag(50, 40, 150, 100)
        AssertCrop(form, 50, 40, 100, 60)
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Sub OlderCropOfAPngIsReplaced()
        ' A stale 10×10 pic_r.png exists first; the size check in AssertCrop proves the new crop
        ' replaced it.
        Picture("pic_r.png", 10, 10)
        Dim form As TestForm = Shown("pic.png", 400, 300)
        form.Drag(20, 30, 100, 80)
        AssertCrop(form, 20, 30, 80, 50)
    End Sub

    <Fact>
    Sub DragUpLeftOrPastTheEdgeSavesWhatItCovers()
        Dim form As TestForm = Shown("pic.jpg", 400, 300)
        ' Dragging from the bottom-right corner to the top-left gives the same 100×60 rectangle as
        ' the forward drag.
        form.Drag(150, 100, 50, 40)
        AssertCrop(form, 50, 40, 100, 60)
        form = Shown("pic.jpg", 400, 300)
        form.Drag(300, 200, 500, 400)
        ' The shown picture is 360×270, so the drag is clipped to 360−300 = 60 by 270−200 = 70.
        AssertCrop(form, 300, 200, 60, 70)
    End Sub

    <Fact>
    Sub ClickWithoutDragSavesNothing()
        Dim form As TestForm = Shown("pic.jpg", 400, 300)
        ' A press and release at the same point spans zero pixels.
        form.Drag(50, 40, 50, 40)
        Assert.False(File.Exists(Path.Combine(folder, "pic_r.png")))
        Assert.False(form.IsDisposed)
    End Sub

    <Fact>
    Sub EscapeClosesWithoutSaving()
        Dim form As TestForm = Shown("pic.jpg", 400, 300)
        ' The button is not released, so the selection stays pending; the A key must leave the
        ' form open.
        form.Drag(50, 40, 150, 100, False)
        form.Key(Keys.A)
        Assert.False(form.IsDisposed)
        form.Key(Keys.Escape)
        Assert.True(form.IsDisposed)
        Assert.False(File.Exists(Path.Combine(folder, "pic_r.png")))
    End Sub
End Class
