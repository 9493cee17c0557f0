''' <summary>Showing, saving and hovering over a listed file.</summary>
Public Class ViewTests

    <Fact>
    Public Sub AWindowsIconIsShown()
        ' Every pixel of the single 16x16 image is red, so (3, 3) serves as any pixel.
        Dim filePath As String = WriteFile(NewFolder(), "one.ico", WindowsIcon(1, {Color.Red}, 16))
        Using f = OpenForm()
            Pick(f, filePath)
            Assert.Equal(New Size(16, 16), f.PictureBox1.Image.Size)
            Assert.Equal(Color.Red.ToArgb(), Pixel(f, 3, 3))
            Assert.Equal("Image: 1/1", f.Label1.Text)
            ' The status line is expected to hold the path, a semicolon and two spaces, then the
            ' file size in bytes.
            Assert.Equal(filePath & ";  " & New FileInfo(filePath).Length, f.ToolStripStatusLabel1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ABitmapSavedAsIcoIsShown()
        Dim filePath As String = Path.Combine(NewFolder(), "bitmap.ico")
        ' A BMP is saved under an .ico name. The one blue pixel at (2, 1) shows that the image
        ' content is read, not only its size.
        Using bmp As New Bitmap(3, 2)
            bmp.SetPixel(2, 1, Color.Blue)
            bmp.Save(filePath, Imaging.ImageFormat.Bmp)
        End Using
        Using f = OpenForm()
            Pick(f, filePath)
            Assert.Equal(New Size(3, 2), f.PictureBox1.Image.Size)
            Assert.Equal(Color.Blue.ToArgb(), Pixel(f, 2, 1))
        End Using
    End Sub

    <Fact>
    Public Sub RawSixteenColourIconsAreDrawnInQBColors()
        ' The file holds 625 bytes, one QBColor index per pixel of a 25 by 25 grid. The asserts
        ' expect byte n at x = 4 + n \ 25 and y = 4 + n Mod 25, so raw(1) sits below raw(0) and
        ' raw(25) beside it.
        Dim raw(624) As Byte
        raw(0) = 9
        raw(1) = 12
        raw(25) = 10
        ' This file starts with a 20-byte "20 x 20" line, then 20 rows of 20 colour bytes each
        ' plus CRLF. sized(20) and sized(42) open the first two rows and are expected at (5, 5)
        ' and (5, 6).
        Dim sized As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("20 x 20".PadRight(18) & vbCrLf))
        For row As Integer = 1 To 20
            sized.AddRange(New Byte(19) {})
            sized.AddRange({13, 10})
        Next
        sized(20) = 12
        sized(20 + 22) = 9
        Dim folder As String = NewFolder()
        Using f = OpenForm()
            Pick(f, WriteFile(folder, "raw.ico", raw))
            Assert.Equal(New Size(500, 500), f.PictureBox1.Image.Size)
            Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), Pixel(f, 4, 4))
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), Pixel(f, 4, 5))
            Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb(), Pixel(f, 5, 4))

            ' The file is padded with zeros to 629 bytes in all, and a zero byte is expected to
            ' draw black, as at (6, 5).
            Pick(f, WriteFile(folder, "sized.ico", sized.Concat(New Byte(628 - sized.Count) {}).ToArray()))
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), Pixel(f, 5, 5))
            Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), Pixel(f, 5, 6))
            Assert.Equal(Color.Black.ToArgb(), Pixel(f, 6, 5))
        End Using
    End Sub

    <Fact>
    Public Sub TextArtIconsAreBlackOnTransparent()
        Dim folder As String = NewFolder()
        Dim black As Integer = Color.Black.ToArgb()
        Using f = OpenForm()
            ' Text art is drawn one pixel per character from (5, 5), with X expected as black and
            ' a space as transparent.
            Pick(f, WriteFile(folder, "Kamera.ico", Text.Encoding.ASCII.GetBytes("X " & vbCrLf & " X" & vbCrLf)))
            Assert.Equal({black, 0, 0, black}, {Pixel(f, 5, 5), Pixel(f, 6, 5), Pixel(f, 5, 6), Pixel(f, 6, 6)})

            ' In this file o is expected as ink, while # and . stay transparent.
            Pick(f, WriteFile(folder, "sample2.ico", Text.Encoding.ASCII.GetBytes("#o" & vbCrLf & ".o" & vbCrLf)))
            Assert.Equal({0, black, 0, black}, {Pixel(f, 5, 5), Pixel(f, 6, 5), Pixel(f, 5, 6), Pixel(f, 6, 6)})

            ' Only the DATA rows are expected to be drawn, and the MASK row adds no third row at
            ' (5, 7).
            Pick(f, WriteFile(folder, "sprite.ico", Text.Encoding.ASCII.GetBytes("DATA" & vbCrLf & " X" & vbCrLf & "X " & vbCrLf & "MASK" & vbCrLf & "XX" & vbCrLf)))
            Assert.Equal({0, black, black, 0, 0}, {Pixel(f, 5, 5), Pixel(f, 6, 5), Pixel(f, 5, 6), Pixel(f, 6, 6), Pixel(f, 5, 7)})

            ' A DATA section without a MASK section is expected to show no picture.
            Pick(f, WriteFile(folder, "nomask.ico", Text.Encoding.ASCII.GetBytes("DATA" & vbCrLf & "X" & vbCrLf & "DATA" & vbCrLf)))
            Assert.Null(f.PictureBox1.Image)
        End Using
    End Sub

    <Fact>
    Public Sub OtherFilesAndFaultsShowNoPicture()
        Dim folder As String = NewFolder()
        ' This text starts with BM but is not a bitmap, so no picture is shown, yet the status
        ' line still gives its 16 bytes.
        Dim filePath As String = WriteFile(folder, "notes.txt", Text.Encoding.ASCII.GetBytes("BM not a picture"))
        Dim gone As String = WriteFile(folder, "gone.ico", WindowsIcon(1, {Color.Red}, 16))
        Using f = OpenForm()
            Pick(f, filePath)
            Assert.Null(f.PictureBox1.Image)
            Assert.Equal(filePath & ";  16", f.ToolStripStatusLabel1.Text)

            File.Delete(gone)
            ' A deleted file raises one error dialog and leaves the status line as it was.
            Assert.Equal(1, Answering("OK", Sub() Pick(f, gone)))
            Assert.Equal(filePath & ";  16", f.ToolStripStatusLabel1.Text)

            ' This icon directory claims one image but stops inside its entry, which is expected
            ' to give one error dialog, no picture and a status line with 8 bytes.
            Dim broken As String = WriteFile(folder, "broken.ico", New Byte() {0, 0, 1, 0, 1, 0, 9, 9})
            Assert.Equal(1, Answering("OK", Sub() Pick(f, broken)))
            Assert.Null(f.PictureBox1.Image)
            Assert.Equal(broken & ";  8", f.ToolStripStatusLabel1.Text)

            Dim empty As String = WriteFile(folder, "empty.ico", New Byte() {})
            Pick(f, empty)
            Assert.Equal(empty & ";  0", f.ToolStripStatusLabel1.Text)

            ' A fault that ends the view leaves the list usable.
            Assert.ThrowsAny(Of Exception)(Sub() Pick(f, WriteFile(folder, "bad.ico", Text.Encoding.ASCII.GetBytes("30 x 30".PadRight(629)))))
            f.lstFiles.SelectedIndex = f.lstFiles.Items.IndexOf("empty.ico")
            Assert.Equal(empty & ";  0", f.ToolStripStatusLabel1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ThePictureIsSavedInTheChosenType()
        Dim target As String = Path.Combine(NewFolder(), "saved.bmp")
        Using f = OpenForm()
            Pick(f, WriteFile(NewFolder(), "one.ico", WindowsIcon(1, {Color.Red}, 16)))
            ' Filter index 3 is expected to save a bitmap. The target name is typed into the save
            ' dialog before Save is clicked.
            f.SaveFileDialog1.FilterIndex = 3
            f.SaveFileDialog1.InitialDirectory = Path.GetDirectoryName(target)
            Answering("Save", Sub() f.ToolStripMenuItem5.PerformClick(), target)
        End Using
        ' The file is read back after the form is disposed, and RawFormat's Guid tells the saved
        ' format regardless of the file's extension.
        Using saved As Image = Image.FromFile(target)
            Assert.Equal(Imaging.ImageFormat.Bmp.Guid, saved.RawFormat.Guid)
            Assert.Equal(New Size(16, 16), saved.Size)
        End Using
    End Sub

    <Fact>
    Public Sub HoveringAnItemShowsItsFolder()
        Dim folder As String = NewFolder()
        Using f = OpenForm()
            Run(f, "addFiles", CObj(New String() {WriteFile(folder, "a.ico", New Byte() {1})}))
            Dim item As Rectangle = f.lstFiles.GetItemRectangle(0)
            ' A mouse move just inside the first item's rectangle is expected to set the list's
            ' tooltip to that item's folder.
            Run(f, "lstFiles_MouseMove", f.lstFiles, New MouseEventArgs(MouseButtons.None, 0, item.X + 1, item.Y + 1, 0))
            Assert.Equal(folder, f.ToolTip1.GetToolTip(f.lstFiles))
        End Using
    End Sub
End Class
