' Stand-in for the outside converter deark.exe, which no package registry serves: a small
' replacement that does the two conversions Form1 asks for, on OS/2 icons, pointers and bitmap
' arrays (layouts in the OS/2 icon format notes), and nothing else.
'   deark.exe "<in>" -opt char:output=image -t "<out.png>"   the icon as a PNG
'   deark.exe "<in>" -k     each image as a standalone OS/2 icon <in>.000.os2.ico, .001, ...
' On a file it can't read it writes nothing and exits with 1.
Module Program

    ''' <summary>One block of an icon: file header, info header and palette.</summary>
    Private Class Block
        Public Start As Integer
        Public Type As String
        Public HeaderLength As Integer
        Public Width As Integer
        Public Height As Integer
        Public BitsPerPixel As Integer
        Public Palette As New List(Of Color)
        Public Bits As Integer

        Public Function RowLength() As Integer
            Return ((Width * BitsPerPixel + 31) \ 32) * 4
        End Function
    End Class

    Function Main(args() As String) As Integer
        Try
            Dim data() As Byte = File.ReadAllBytes(args(0))
            If args.Contains("-k") Then
                Split(data, args(0))
            Else
                Using picture As Bitmap = Decode(data, 0), output As FileStream = File.Create(args(Array.IndexOf(args, "-t") + 1))
                    picture.Save(output, Imaging.ImageFormat.Png)
                End Using
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("deark: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Function ReadBlock(data() As Byte, start As Integer) As Block
        Dim b As New Block With {.Start = start, .Type = Text.Encoding.ASCII.GetString(data, start, 2), .Bits = BitConverter.ToInt32(data, start + 10)}
        If Not {"IC", "PT", "CI", "CP"}.Contains(b.Type) Then
            Throw New InvalidDataException("not an OS/2 icon or pointer: " & b.Type)
        End If
        Dim infoLength As Integer = BitConverter.ToInt32(data, start + 14)
        If infoLength = 12 Then
            b.Width = BitConverter.ToUInt16(data, start + 18)
            b.Height = BitConverter.ToUInt16(data, start + 20)
            b.BitsPerPixel = BitConverter.ToUInt16(data, start + 24)
        ElseIf infoLength >= 16 And infoLength <= 64 Then
            b.Width = BitConverter.ToInt32(data, start + 18)
            b.Height = BitConverter.ToInt32(data, start + 22)
            b.BitsPerPixel = BitConverter.ToUInt16(data, start + 28)
            If infoLength >= 20 AndAlso BitConverter.ToInt32(data, start + 30) <> 0 Then
                Throw New InvalidDataException("compressed bitmaps are not read")
            End If
        Else
            Throw New InvalidDataException("unknown info header length " & infoLength)
        End If
        If Not {1, 4, 8, 24}.Contains(b.BitsPerPixel) Then
            Throw New InvalidDataException("unsupported bits per pixel " & b.BitsPerPixel)
        End If
        ' Palette entries are blue, green, red, padded to 4 bytes after a 2.x info header.
        Dim entryLength As Integer = If(infoLength = 12, 3, 4)
        Dim entry As Integer = start + 14 + infoLength
        For n As Integer = 1 To If(b.BitsPerPixel = 24, 0, 1 << b.BitsPerPixel)
            b.Palette.Add(Color.FromArgb(data(entry + 2), data(entry + 1), data(entry)))
            entry += entryLength
        Next
        b.HeaderLength = entry - start
        If b.Bits < 0 Or b.Bits + b.RowLength() * b.Height > data.Length Then
            Throw New InvalidDataException("pixel bits beyond the end of the file")
        End If
        Return b
    End Function

    ''' <summary>The icon's blocks: the mask, and for a colour icon or pointer the colour bitmap.</summary>
    Private Function ReadBlocks(data() As Byte, start As Integer) As List(Of Block)
        Dim blocks As New List(Of Block) From {ReadBlock(data, start)}
        If blocks(0).Type = "CI" Or blocks(0).Type = "CP" Then
            blocks.Add(ReadBlock(data, start + blocks(0).HeaderLength))
        End If
        Return blocks
    End Function

    ''' <summary>The value of pixel x in stored row (rows are stored bottom-up).</summary>
    Private Function Sample(data() As Byte, b As Block, x As Integer, row As Integer) As Integer
        Dim at As Integer = b.Bits + row * b.RowLength() + (x * b.BitsPerPixel) \ 8
        If b.BitsPerPixel = 24 Then
            Return Color.FromArgb(data(at + 2), data(at + 1), data(at)).ToArgb()
        End If
        Dim shift As Integer = 8 - b.BitsPerPixel - (x * b.BitsPerPixel) Mod 8
        Return (data(at) >> shift) And ((1 << b.BitsPerPixel) - 1)
    End Function

    Private Function Decode(data() As Byte, start As Integer) As Bitmap
        Dim blocks As List(Of Block) = ReadBlocks(data, start)
        Dim mask As Block = blocks(0)
        Dim height As Integer = mask.Height \ 2
        Dim picture As New Bitmap(mask.Width, height)
        For y As Integer = 0 To height - 1
            For x As Integer = 0 To mask.Width - 1
                ' The mask is twice as tall: its XOR half is stored first, then the AND half.
                Dim andBit As Integer = Sample(data, mask, x, 2 * height - 1 - y)
                Dim xorBit As Integer = Sample(data, mask, x, height - 1 - y)
                If andBit = 0 And blocks.Count = 2 Then
                    Dim colour As Block = blocks(1)
                    Dim value As Integer = Sample(data, colour, x, colour.Height - 1 - y)
                    picture.SetPixel(x, y, If(colour.BitsPerPixel = 24, Color.FromArgb(value), colour.Palette(value)))
                ElseIf andBit = 0 Or xorBit = 1 Then
                    ' Black or white; where both bits are set the screen is inverted, shown here
                    ' as over a white background.
                    picture.SetPixel(x, y, If(andBit = 0 And xorBit = 1, Color.White, Color.Black))
                End If
            Next
        Next
        Return picture
    End Function

    ''' <summary>
    ''' Writes each image of a bitmap array, or the one icon of a lone icon or pointer, as a
    ''' standalone icon whose offsets count from its own start.
    ''' </summary>
    Private Sub Split(data() As Byte, name As String)
        Dim parts As New List(Of Byte())
        If Text.Encoding.ASCII.GetString(data, 0, 2) = "BA" Then
            Dim header As Integer = 0
            Do
                parts.Add(Extract(data, header + 14))
                Dim nextHeader As Integer = BitConverter.ToInt32(data, header + 6)
                If nextHeader <= header Then
                    Exit Do
                End If
                header = nextHeader
            Loop
        Else
            parts.Add(Extract(data, 0))
        End If
        For n As Integer = 0 To parts.Count - 1
            File.WriteAllBytes(name & "." & n.ToString("000") & ".os2.ico", parts(n))
        Next
    End Sub

    Private Function Extract(data() As Byte, start As Integer) As Byte()
        Dim blocks As List(Of Block) = ReadBlocks(data, start)
        Dim headers As Integer = blocks.Sum(Function(b) b.HeaderLength)
        Dim part(headers + blocks.Sum(Function(b) b.RowLength() * b.Height) - 1) As Byte
        Array.Copy(data, start, part, 0, headers)
        Dim at As Integer = headers
        For Each b As Block In blocks
            BitConverter.GetBytes(at).CopyTo(part, b.Start - start + 10)
            Array.Copy(data, b.Bits, part, at, b.RowLength() * b.Height)
            at += b.RowLength() * b.Height
        Next
        Return part
    End Function
End Module
