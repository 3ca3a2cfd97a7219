' All cases share one class, so they run one after another on the one Form1 that ImageClass uses.
Public Class ImageClassTests
    Implements IDisposable

    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ' A w x h PNG whose first half is red and the rest blue: the left half, or the top half with rows.
    Private Function Halves(w As Integer, h As Integer, Optional rows As Boolean = False) As String
        Dim name = Path.Combine(dir, Path.GetRandomFileName() & ".png")
        Using b As New Bitmap(w, h), g = Graphics.FromImage(b)
            g.Clear(Color.Blue)
            g.FillRectangle(Brushes.Red, 0, 0, If(rows, w, w \ 2), If(rows, h \ 2, h))
            b.Save(name, ImageFormat.Png)
        End Using
        Return name
    End Function

    Private Function Resize(src As String, w As Integer, h As Integer, type As Integer, Optional format As String = ".png") As String
        Dim img As New ImageClass With {.ifname = src, .ofname = Path.Combine(dir, Path.GetRandomFileName() & format),
            .width = w, .height = h, .type = type, .format = format}
        img.ResizeImage()
        Return img.ofname
    End Function

    Private Function SizeOf(file As String) As Size
        Using b As New Bitmap(file)
            Return b.Size
        End Using
    End Function

    <Fact>
    Public Sub Type0FitsInsideTheBox()
        Assert.Equal(New Size(100, 50), SizeOf(Resize(Halves(400, 200), 100, 100, 0)))
        Assert.Equal(New Size(50, 100), SizeOf(Resize(Halves(200, 400), 100, 100, 0)))
        Assert.Equal(New Size(40, 20), SizeOf(Resize(Halves(400, 200), 100, 20, 0)))
    End Sub

    <Fact>
    Public Sub Types1To3CropThenStretch()
        ' Whether the top-left and bottom-right pixels are red: type 1 keeps the right or bottom
        ' (blue) half, type 2 the left or top (red) half, type 3 the centre.
        Dim expected = {(False, False), (True, True), (True, False)}
        For Each src In {Halves(400, 200), Halves(200, 400, True)}
            For type = 1 To 3
                Using b As New Bitmap(Resize(src, 100, 100, type))
                    Assert.Equal(New Size(100, 100), b.Size)
                    Assert.Equal(expected(type - 1), (b.GetPixel(1, 1).R > 128, b.GetPixel(98, 98).R > 128))
                End Using
            Next
        Next
    End Sub

    <Fact>
    Public Sub Type4Stretches()
        Assert.Equal(New Size(300, 70), SizeOf(Resize(Halves(400, 200), 300, 70, 4)))
    End Sub

    <Fact>
    Public Sub SavesTheNamedFormatOnly()
        Dim src = Halves(40, 20)
        For Each f In {(".jpg", ImageFormat.Jpeg), (".bmp", ImageFormat.Bmp), (".gif", ImageFormat.Gif),
                       (".tif", ImageFormat.Tiff), (".png", ImageFormat.Png)}
            Using b As New Bitmap(Resize(src, 20, 10, 4, f.Item1))
                Assert.Equal(f.Item2.Guid, b.RawFormat.Guid)
            End Using
        Next
        ' libgdiplus has no EMF or WMF encoder and writes PNG data, so only the file is checked.
        Assert.True(File.Exists(Resize(src, 20, 10, 4, ".emf")))
        Assert.True(File.Exists(Resize(src, 20, 10, 4, ".wmf")))
        Assert.False(File.Exists(Resize(src, 20, 10, 4, ".xyz")))
        Assert.False(File.Exists(Resize(src, 20, 10, 4, ".PNG")))
    End Sub

    ' The program runs as a child here, as a user starts it.
    Private Function Start(src As String, out As String) As Integer
        Dim exe = GetType(ImageClass).Assembly.Location
        Using p = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" ""{src}"" ""{out}"" 100 100 0 .png") With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(60000))
            Return p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub StartsFromTheCommandLineAndFailsOnAMissingInput()
        Dim out = Path.Combine(dir, "start.png")
        Assert.Equal(0, Start(Halves(400, 200), out))
        Assert.Equal(New Size(100, 50), SizeOf(out))
        out = Path.Combine(dir, "missing.png")
        Assert.NotEqual(0, Start(Path.Combine(dir, "none.png"), out))
        Assert.False(File.Exists(out))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub
End Class
