' A single-window image cropper. On load it asks for an image file. Each time the window is
' activated it reloads that file, shrinks it and shows it as the form background at the top-left.
' A press-and-drag builds a selection clamped to the bitmap, and Paint draws it as a translucent
' overlay with its size. Releasing after a real drag crops the bitmap to the selection, saves it
' as PNG beside the source and closes the form. The mouse handlers share the selection, anchor and
' drag flag, so MouseDown must come before MouseMove and MouseUp.
Imports System.Drawing.Drawing2D
Public Class Form1
    ''' <summary>
    ''' The selection is in client pixels, which match bitmap pixels because the background is drawn
    ''' unscaled at the origin.
    ''' </summary>
    Dim selection As Rectangle
    Dim down As Boolean

    Dim filedialog As New OpenFileDialog
    Private imageBitmap As Bitmap
    Dim selectionColour As Color = Color.Black
    Dim bordersize As Integer = 2 'ketebalan border
    Private landscape As Boolean
    ''' <summary>
    ''' True only once the current press has produced a selection with positive width and height;
    ''' MouseUp saves only then.
    ''' </summary>
    Dim sudahpernahdrag As Boolean = False
    Dim panjangbaru As Integer
    Dim tinggibaru As Integer
    Dim namafile As String
    Dim titikawal As Point

    Public Sub New()
        InitializeComponent()
        AddHandler Me.MouseDown, AddressOf Form1_MouseDown
        AddHandler Me.MouseMove, AddressOf Form1_MouseMove
        AddHandler Me.KeyDown, AddressOf Form1_KeyDown
        AddHandler Me.Load, AddressOf Form1_Load
    End Sub

    ''' <summary>
    ''' With the aspect ratio preserved, it uses the smaller of the two scale factors. For example,
    ''' 800x600 into 400x400 gives factors 0.5 and 0.667, so the result is 400x300. The caller owns
    ''' the new bitmap, and the source is not disposed here.
    ''' </summary>
    Shared Function ResizeImage(image As Image, size As Size, Optional preserveAspectRatio As Boolean = True) As Image
        Dim newWidth As Int32
        Dim newHeight As Int32
        If preserveAspectRatio Then
            Dim originalWidth As Int32 = image.Width
            Dim originalHeight As Int32 = image.Height
            Dim percentWidth As Single = CSng(size.Width) / CSng(originalWidth)
            Dim percentHeight As Single = CSng(size.Height) / CSng(originalHeight)
            Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
            newWidth = CInt(originalWidth * percent)
            newHeight = CInt(originalHeight * percent)
        Else
            newWidth = size.Width
            newHeight = size.Height
        End If
        Dim newImage As Image = New Bitmap(newWidth, newHeight)
        Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
            graphicsHandle.InterpolationMode = InterpolationMode.HighQualityBicubic
            graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
        End Using
        Return newImage
    End Function

    Public Function ChangeAlfa(ByVal Colour As Color, ByVal value As Integer) As Color
        ' FromArgb keeps the colour's RGB and replaces only its alpha, which must be 0 to 255.
        Return System.Drawing.Color.FromArgb(value, Colour)
    End Function

    Public Function CropImage(ByVal image As Bitmap) As Bitmap
        ' Clone needs a rectangle inside the bitmap; the intersection in MouseMove keeps the
        ' selection there.
        Return image.Clone(selection, image.PixelFormat)

    End Function

    Private Sub Form1_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' This runs on every activation, so the file is reloaded and the background rebuilt
        ' whenever the window regains focus.
        Dim img As Drawing.Image = Drawing.Image.FromFile(namafile)

        Dim width As Integer = img.Width
        Dim height As Integer = img.Height

        Dim resizedImage As Image
        ' The other dimension comes out very large, so ResizeImage is bounded by the fixed side.
        ' An 800x600 image gives height 270 and width 3,600,000, so the factor is 0.45 and the
        ' result is 360x270. A 600x800 image gives width 211 and factor 211/600, so the result is
        ' 211x281.
        If (width > height) Then
            tinggibaru = 270
            Dim ratioheight As Double = tinggibaru / height * 100
            panjangbaru = ratioheight * width * 100
            landscape = True
        Else
            panjangbaru = 211
            Dim ratiowidth As Double = panjangbaru / width * 100
            tinggibaru = ratiowidth * height * 100
            landscape = False
        End If

        resizedImage = ResizeImage(img, New Size(panjangbaru, tinggibaru))
        img.Dispose()

        If imageBitmap IsNot Nothing Then imageBitmap.Dispose()
        imageBitmap = CType(resizedImage, Bitmap)

        Me.BackgroundImage = imageBitmap
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Invalidate()

        Me.Width = imageBitmap.Width + 20
        Me.Height = imageBitmap.Height + 45
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs)
        If filedialog.ShowDialog() = DialogResult.OK Then
            namafile = filedialog.FileName
        Else
            Me.Close()
        End If
    End Sub

    Private Sub Form1_MouseDown(sender As Object, e As MouseEventArgs)
        down = True
        titikawal = e.Location
        ' Anchors a zero-size selection at the press point and clears the drag flag, so a click
        ' without movement saves nothing.
        selection = New Rectangle(titikawal, Size.Empty)
        sudahpernahdrag = False
    End Sub

    Private Sub Form1_MouseMove(sender As Object, e As MouseEventArgs)
        If down Then
            ' Builds the rectangle from the anchor and cursor whatever the drag direction, then
            ' clips it to the bitmap so dragging outside the image cannot enlarge it.
            selection = Rectangle.Intersect(New Rectangle(Math.Min(titikawal.X, e.X), Math.Min(titikawal.Y, e.Y), Math.Abs(e.X - titikawal.X), Math.Abs(e.Y - titikawal.Y)), New Rectangle(Point.Empty, imageBitmap.Size))
            sudahpernahdrag = selection.Width > 0 AndAlso selection.Height > 0
            Invalidate()
        End If
    End Sub

    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub Form1_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        down = False
        ' The output goes beside the source with _r added, so cat.jpg becomes cat_r.jpg.
        Dim namafileresize As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(namafile), System.IO.Path.GetFileNameWithoutExtension(namafile) & "_r" & System.IO.Path.GetExtension(namafile))

        If sudahpernahdrag = True Then
            ' Writes PNG data whatever the extension is, then renames the file to end in .png.
            CropImage(imageBitmap).Save(namafileresize, System.Drawing.Imaging.ImageFormat.Png)

            Dim [new] As String
            [new] = System.IO.Path.ChangeExtension(namafileresize, "png")

            ' If the move fails, the destination is deleted and the move is tried once more; a
            ' second failure is not caught.
            Try
                System.IO.File.Move(namafileresize, [new])
            Catch ex As Exception
                System.IO.File.Delete([new])
                System.IO.File.Move(namafileresize, [new])

            End Try
            Me.Close()
        End If
    End Sub


    Private Sub Form1_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' The fill uses the selection colour at alpha 100. Before any press the selection is empty
        ' at the origin, so the label there reads 0x0.
        Using fill As New SolidBrush(Me.ChangeAlfa(selectionColour, 100)), border As New Pen(selectionColour, bordersize), label As New Font("Arial", 10, FontStyle.Regular)
            e.Graphics.FillRectangle(fill, selection)
            e.Graphics.DrawRectangle(border, selection)
            e.Graphics.DrawString(selection.Width & "x" & selection.Height, label, Brushes.White, selection.X, selection.Y)
        End Using
    End Sub
End Class
