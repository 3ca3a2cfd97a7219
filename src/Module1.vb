''' <summary>
''' Copies six positional command-line arguments, in order, into an ImageClass and then calls
''' ResizeImage; with fewer than six arguments, indexing args throws.
''' </summary>
Module Module1
    Sub Main(args As String())
        Dim img As New ImageClass
        img.ifname = args(0)
        img.ofname = args(1)
        img.width = args(2)
        img.height = args(3)
        img.type = args(4)
        img.format = args(5)
        img.ResizeImage()
    End Sub
End Module
