' Loads an image file, fits, crops or stretches it to a target size set by the public fields, and
' saves the result in a format chosen by extension. ResizeImage is the only method. It reads
' ifname and passes the bitmap through Form1.PictureBox1, whose Width and Height hold the output
' size and whose Image holds the current stage. It then writes that image to ofname. Callers must
' set every field first, and each bitmap created along the way is disposed in the Finally block.
Imports System.Drawing
Imports System.Drawing.Image
Imports System.Drawing.Imaging

Public Class ImageClass
    ''' <summary>
    ''' width and height are the target box in pixels. type picks the mode: 0 fits the image inside
    ''' the box keeping its aspect ratio, 1 to 3 crop to the box's ratio and then scale, and 4
    ''' stretches. format is the output extension with its leading dot, compared case-sensitively.
    ''' </summary>
    Public width As Integer
    Public height As Integer
    Public format As String
    Public type As Integer
    Public ifname As String
    Public ofname As String

    Sub ResizeImage()
        Dim btm As Bitmap = Nothing
        Dim btm1 As Bitmap = Nothing
        Dim btm2 As Bitmap = Nothing
        Dim btm3 As Bitmap = Nothing
        Dim g As Graphics = Nothing


        Try
            ' The True argument asks GDI+ to apply the file's embedded colour management.
            btm = New Bitmap(ifname, True)
            Form1.PictureBox1.Image = btm

            Dim x, y As Integer


            If type = 0 Then
                Dim factor As Double

                ' Scales along the longer side first. Example: a 400x200 image into 100x40 gives
                ' factor 0.5 and a 100x50 box, which is too tall, so the next block redoes it from
                ' the other side.
                If btm.Width >= btm.Height Then

                    factor = btm.Height / btm.Width
                    Form1.PictureBox1.Width = width
                    Form1.PictureBox1.Height = width * factor
                Else
                    factor = btm.Width / btm.Height
                    Form1.PictureBox1.Height = height
                    Form1.PictureBox1.Width = height * factor
                End If

                ' Redoes the size with the other side pinned. Continuing the example, 40 high
                ' times factor 2 gives an 80x40 box that fits. Rounding the Double products to
                ' Integer can leave the box a pixel off the exact ratio.
                If Form1.PictureBox1.Width > width Or Form1.PictureBox1.Height > height Then


                    If btm.Width < btm.Height Then

                        factor = btm.Height / btm.Width
                        Form1.PictureBox1.Width = width
                        Form1.PictureBox1.Height = width * factor
                    Else
                        factor = btm.Width / btm.Height
                        Form1.PictureBox1.Height = height
                        Form1.PictureBox1.Width = height * factor

                    End If
                End If

                ' Centring offsets for the free side: for an 80x40 box in 100x40, x is 10 and y
                ' stays 0.
                If Form1.PictureBox1.Height = height Then
                    x = ((width - Form1.PictureBox1.Width) / 2)
                End If

                If Form1.PictureBox1.Width = width Then
                    y = ((height - Form1.PictureBox1.Height) / 2)
                End If


            End If

            If type = 1 Or type = 2 Or type = 3 Then

                Dim dr, drwh As Double
                Dim rectangle As Boolean
                Dim deltadr As Integer

                ' dr is the target ratio and drwh the source ratio. deltadr counts the columns
                ' (rectangle True) or rows (False) to drop so the source matches dr. Example:
                ' 400x200 into 100x100 drops 400 - 200 = 200 columns.
                dr = width / height

                drwh = btm.Width / btm.Height
                If drwh < 1 Then
                    deltadr = ((dr * btm.Height - btm.Width) / dr)
                    rectangle = False
                Else
                    deltadr = btm.Width - dr * btm.Height
                    rectangle = True
                End If

                ' A negative count means the first guess cut the wrong axis, so the other axis is
                ' used. Example: 400x200 into 300x100 gives -200 columns, then (600 - 400) / 3,
                ' rounded to 67 rows.
                If deltadr < 0 Then
                    If drwh >= 1 Then
                        deltadr = ((dr * btm.Height - btm.Width) / dr)
                        rectangle = False
                    Else
                        deltadr = btm.Width - dr * btm.Height
                        rectangle = True

                    End If
                End If

                ' This compares Doubles exactly, so ratios that differ only slightly still go
                ' through a crop that may remove nothing.
                If dr = drwh Then GoTo SkipCrop

                Dim pixelRectS As New Rectangle

                ' Type 1 keeps the right or bottom part, type 2 the left or top, and type 3 the
                ' centre. In the 200-column example the kept strip starts at X 200, 0 or 100.
                If type = 1 Then

                    If rectangle = True Then
                        pixelRectS.X = deltadr
                        pixelRectS.Width = btm.Width - deltadr
                        pixelRectS.Y = 0
                        pixelRectS.Height = btm.Height
                    Else
                        pixelRectS.Y = deltadr
                        pixelRectS.Height = btm.Height - deltadr
                        pixelRectS.X = 0
                        pixelRectS.Width = btm.Width
                    End If
                End If
                If type = 2 Then

                    If rectangle = True Then
                        pixelRectS.X = 0
                        pixelRectS.Width = btm.Width - deltadr
                        pixelRectS.Y = 0
                        pixelRectS.Height = btm.Height
                    Else
                        pixelRectS.Y = 0
                        pixelRectS.Height = btm.Height - deltadr
                        pixelRectS.X = 0
                        pixelRectS.Width = btm.Width
                    End If
                End If
                If type = 3 Then

                    If rectangle = True Then
                        pixelRectS.X = deltadr / 2
                        pixelRectS.Width = btm.Width - deltadr / 2 - deltadr / 2
                        pixelRectS.Y = 0
                        pixelRectS.Height = btm.Height
                    Else
                        pixelRectS.Y = deltadr / 2
                        pixelRectS.Height = btm.Height - deltadr / 2 - deltadr / 2
                        pixelRectS.X = 0
                        pixelRectS.Width = btm.Width
                    End If
                End If


                ' The source rectangle is copied from btm1 onto a canvas of its own size, giving
                ' the cropped image at its original scale.
                btm1 = New Bitmap(btm, btm.Width, btm.Height)
                btm2 = New Bitmap(pixelRectS.Width, pixelRectS.Height)
                g = Graphics.FromImage(btm2)
                g.DrawImage(btm1, 0, 0, pixelRectS, GraphicsUnit.Pixel)
                Form1.PictureBox1.Image = btm2

' Both the crop and skip paths set the box to exactly width by height, so the next step scales the
' crop to the target size.
SkipCrop:
                Form1.PictureBox1.Width = width
                Form1.PictureBox1.Height = height
                x = 0
                y = 0


            End If

            If type = 4 Then
                Form1.PictureBox1.Width = width
                Form1.PictureBox1.Height = height
                x = 0
                y = 0
            End If

            ' Scales whichever image the box now holds to the box size. For a type outside 0 to 4
            ' that is the box's existing size.
            btm3 = New Bitmap(Form1.PictureBox1.Image, Form1.PictureBox1.Width, Form1.PictureBox1.Height)
            Form1.PictureBox1.Image = btm3
            ' An extension not listed here saves nothing and raises no error.
            If format = ".jpg" Then
                Form1.PictureBox1.Image.Save(ofname, Imaging.ImageFormat.Jpeg)


            ElseIf format = ".bmp" Then
                Form1.PictureBox1.Image.Save(ofname, Imaging.ImageFormat.Bmp)
            ElseIf format = ".gif" Then
                Form1.PictureBox1.Image.Save(ofname, Imaging.ImageFormat.Gif)
            ElseIf format = ".tif" Then
                Form1.PictureBox1.Image.Save(ofname, Imaging.ImageFormat.Tiff)
            ElseIf format = ".png" Then
                Form1.PictureBox1.Image.Save(ofname, Imaging.ImageFormat.Png)
            ElseIf format = ".emf" Then
                Form1.PictureBox1.Image.Save(ofname, Imaging.ImageFormat.Emf)
            ElseIf format = ".wmf" Then
                Form1.PictureBox1.Image.Save(ofname, Imaging.ImageFormat.Wmf)
            Else
            End If


        Finally
            ' The cleanup runs whether or not an exception occurred; the exception then goes on to
            ' the caller.
            If Not btm Is Nothing Then btm.Dispose()
            If Not btm1 Is Nothing Then btm1.Dispose()
            If Not btm2 Is Nothing Then btm2.Dispose()
            If Not btm3 Is Nothing Then btm3.Dispose()
            If Not g Is Nothing Then g.Dispose()
            If Not Form1.PictureBox1.Image Is Nothing Then Form1.PictureBox1.Image.Dispose()
        End Try

    End Sub



End Class
