''' <summary>OS/2 icons and bitmap arrays through the converter.</summary>
Public Class Os2Tests

    ''' <summary>
    ''' The headers of a square OS/2 colour icon (1.x headers; a 1-bit mask, then 24-bit colour)
    ''' whose pixel bits are to stand at bitsAt, and those bits: every pixel is colour but the
    ''' top-left one, which the AND mask makes transparent.
    ''' </summary>
    Private Shared Function ColourIcon(size As Integer, colour As Color, bitsAt As Integer) As (Headers As Byte(), Bits As Byte())
        ' Rows are padded to whole 4-byte words. For size 8, a mask row is ((8 + 31) \ 32) * 4 = 4
        ' bytes and a 24-bit row is ((192 + 31) \ 32) * 4 = 24 bytes.
        Dim maskRow As Integer = ((size + 31) \ 32) * 4
        Dim colourRow As Integer = ((size * 24 + 31) \ 32) * 4
        Dim headers As New MemoryStream()
        Dim w As New BinaryWriter(headers)
        ' The mask block is twice as tall, holding its XOR half and then its AND half. The colour
        ' bits start right after all of the mask's bits.
        For Each block In {(Bpp:=1, Height:=2 * size, Bits:=bitsAt), (Bpp:=24, Height:=size, Bits:=bitsAt + maskRow * 2 * size)}
            w.Write(Text.Encoding.ASCII.GetBytes("CI"))
            w.Write(0) : w.Write(0) : w.Write(block.Bits)
            w.Write(12) : w.Write(CShort(size)) : w.Write(CShort(block.Height)) : w.Write(CShort(1)) : w.Write(CShort(block.Bpp))
            If block.Bpp = 1 Then
                ' Only the mask gets a palette: two 3-byte entries, black and white. The headers
                ' therefore take 14 + 12 + 6 = 32 bytes for the mask and 26 for the colour block.
                w.Write(New Byte() {0, 0, 0, 255, 255, 255})
            End If
        Next
        Dim bits(maskRow * 2 * size + colourRow * size - 1) As Byte
        ' Rows are stored bottom-up, so the last stored row is the top row of the AND half.
        ' Setting its first bit while every XOR bit stays clear leaves pixel (0, 0) undrawn; for
        ' size 8 this is byte 4 * 15 = 60.
        bits(maskRow * (2 * size - 1)) = &H80
        For y As Integer = 0 To size - 1
            For x As Integer = 0 To size - 1
                Dim at As Integer = maskRow * 2 * size + y * colourRow + 3 * x
                bits(at) = colour.B : bits(at + 1) = colour.G : bits(at + 2) = colour.R
            Next
        Next
        Return (headers.ToArray(), bits)
    End Function

    Private Shared Function IconFile(size As Integer, colour As Color) As Byte()
        ' 58 is the 32 + 26 bytes of headers, so the bits follow the headers directly.
        Dim icon = ColourIcon(size, colour, 58)
        Return icon.Headers.Concat(icon.Bits).ToArray()
    End Function

    ''' <summary>A bitmap array of square colour icons: every header first, then their bits.</summary>
    Private Shared Function ArrayFile(ParamArray members() As (Size As Integer, Colour As Color)) As Byte()
        Dim data As New MemoryStream()
        Dim w As New BinaryWriter(data)
        Dim bits As New List(Of Byte)
        For n As Integer = 0 To members.Length - 1
            ' Each member adds 72 header bytes, a 14-byte array header plus its own 58. All bits
            ' come after every header, so a member's bits start at 72 times the member count plus
            ' the bits gathered so far.
            Dim icon = ColourIcon(members(n).Size, members(n).Colour, 72 * members.Length + bits.Count)
            w.Write(Text.Encoding.ASCII.GetBytes("BA"))
            ' The next-header offset is 0 for the last member. This ends the chain, because the
            ' converter's Split stops on an offset that is not past the current header.
            w.Write(14) : w.Write(If(n = members.Length - 1, 0, 72 * (n + 1))) : w.Write(0)
            w.Write(icon.Headers)
            bits.AddRange(icon.Bits)
        Next
        w.Write(bits.ToArray())
        Return data.ToArray()
    End Function

    Private Shared Sub AssertShown(f As ICOView.Form1, size As Integer, colour As Color)
        Assert.Equal(New Size(size, size), f.PictureBox1.Image.Size)
        ' The bottom-right pixel must carry the colour, while the top-left pixel stays at ARGB 0
        ' because the AND mask leaves it undrawn.
        Assert.Equal(colour.ToArgb(), Pixel(f, size - 1, size - 1))
        Assert.Equal(0, Pixel(f, 0, 0))
    End Sub

    <Fact>
    Public Sub AColourIconIsShownThroughTheConverter()
        Using f = OpenForm()
            Pick(f, WriteFile(NewFolder(), "os2.ico", IconFile(8, Color.Lime)))
            AssertShown(f, 8, Color.Lime)
        End Using
    End Sub

    <Fact>
    Public Sub ABitmapArrayShowsEachPartWithNext()
        Using f = OpenForm()
            Pick(f, WriteFile(NewFolder(), "array.ico", ArrayFile((8, Color.Red), (16, Color.Blue))))
            Assert.Equal("Image: 1/2", f.Label1.Text)
            AssertShown(f, 8, Color.Red)
            f.Button1.PerformClick()
            Assert.Equal("Image: 2/2", f.Label1.Text)
            AssertShown(f, 16, Color.Blue)

            ' An array of the same name from another folder shows its own parts.
            Pick(f, WriteFile(NewFolder(), "array.ico", ArrayFile((8, Color.Lime))))
            Assert.Equal("Image: 1/1", f.Label1.Text)
            AssertShown(f, 8, Color.Lime)
        End Using
    End Sub

    <Fact>
    Public Sub BatchSaveWritesEachFirstPartAsPng()
        Dim folder As String = NewFolder()
        Using f = OpenForm()
            ' Two of these files share the name batch-icon.ico but sit in different folders. Each
            ' listed file is expected to yield its own PNG, named with the source name after the
            ' first dash.
            Run(f, "addFiles", CObj(New String() {WriteFile(folder, "batch-array.ico", ArrayFile((8, Color.Red), (16, Color.Blue))), WriteFile(folder, "batch-icon.ico", IconFile(8, Color.Lime)), WriteFile(NewFolder(), "batch-icon.ico", IconFile(8, Color.Blue))}))
            f.Button3.PerformClick()
            Dim saved = Directory.GetFiles(Path.Combine(Application.StartupPath, "temp-icoview"), "batch-*.png").Select(Function(p) Path.GetFileName(p).Split("-"c)(1)).ToArray()
            Assert.Equal({"array.ico", "icon.ico", "icon.ico"}, saved.OrderBy(Function(n) n).ToArray())
            ' The last file shares its name with one listed before it.
            AssertShown(f, 8, Color.Blue)
        End Using
    End Sub

    <Fact>
    Public Sub AFileTheConverterCannotReadEndsInError()
        ' The CI type passes the converter's check, but these nine bytes end before its pixel
        ' offset at byte 10 is read. The converter then exits with 1, and one error dialog is
        ' expected.
        Dim filePath As String = WriteFile(NewFolder(), "broken.ico", Text.Encoding.ASCII.GetBytes("CI broken"))
        Using f = OpenForm()
            Assert.Equal(1, Answering("OK", Sub() Pick(f, filePath)))
            Assert.Null(f.PictureBox1.Image)
        End Using
    End Sub
End Class
