''' <summary>Windows icons and cursors with several images.</summary>
Public Class IconTests

    ''' <summary>
    ''' Image n of every test icon is filled with Colours(n), so red, lime and blue tell the first,
    ''' second and third image apart.
    ''' </summary>
    Private Shared ReadOnly Colours() As Color = {Color.Red, Color.Lime, Color.Blue}

    ''' <summary>
    ''' Checks the counter label, that the picture is a size-by-size square, and its centre pixel.
    ''' WindowsIcon fills each image with a single colour, so one sample, e.g. (8, 8) for size 16,
    ''' names the image shown.
    ''' </summary>
    Private Shared Sub AssertShown(f As ICOView.Form1, label As String, size As Integer, colour As Color)
        Assert.Equal(label, f.Label1.Text)
        Assert.Equal(New Size(size, size), f.PictureBox1.Image.Size)
        Assert.Equal(colour.ToArgb(), Pixel(f, size \ 2, size \ 2))
    End Sub

    <Fact>
    Public Sub NextStepsThroughEveryImageAndWraps()
        Dim filePath As String = WriteFile(NewFolder(), "three.ico", WindowsIcon(1, Colours, 16, 32, 48))
        Using f = OpenForm()
            Pick(f, filePath)
            AssertShown(f, "Image: 1/3", 16, Color.Red)
            f.Button1.PerformClick()
            AssertShown(f, "Image: 2/3", 32, Color.Lime)
            f.Button1.PerformClick()
            AssertShown(f, "Image: 3/3", 48, Color.Blue)
            ' A click past the last image is expected to wrap back to the first.
            f.Button1.PerformClick()
            AssertShown(f, "Image: 1/3", 16, Color.Red)
        End Using
    End Sub

    <Fact>
    Public Sub CursorsAreShownAndSteppedLikeIcons()
        Dim folder As String = NewFolder()
        Using f = OpenForm()
            Pick(f, WriteFile(folder, "one.ico", WindowsIcon(2, Colours, 32)))
            AssertShown(f, "Image: 1/1", 32, Color.Red)
            ' Picking a second file restarts the count at that file's first image.
            Pick(f, WriteFile(folder, "two.ico", WindowsIcon(2, Colours, 16, 24)))
            AssertShown(f, "Image: 1/2", 16, Color.Red)
            f.Button1.PerformClick()
            AssertShown(f, "Image: 2/2", 24, Color.Lime)
        End Using
    End Sub

    <Fact>
    Public Sub TechnicalIsOfferedForWindowsIconsAndCursorsOnly()
        Dim folder As String = NewFolder()
        ' This is a BMP under an .ico name, for which Button2 is expected to be disabled.
        Dim bitmapPath As String = Path.Combine(folder, "bitmap.ico")
        Using bmp As New Bitmap(2, 2)
            bmp.Save(bitmapPath, Imaging.ImageFormat.Bmp)
        End Using
        Using f = OpenForm()
            Pick(f, WriteFile(folder, "icon.ico", WindowsIcon(1, Colours, 16)))
            Assert.True(f.Button2.Enabled)
            ' Button2 is expected to open exactly one modal dialog, closed here with OK.
            Assert.Equal(1, Answering("OK", Sub() f.Button2.PerformClick()))
            Pick(f, bitmapPath)
            Assert.False(f.Button2.Enabled)
            Pick(f, WriteFile(folder, "cursor.ico", WindowsIcon(2, Colours, 16)))
            Assert.True(f.Button2.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ClearListEmptiesTheViewAndNextReturnsWithAddedFiles()
        Dim filePath As String = WriteFile(NewFolder(), "two.ico", WindowsIcon(1, Colours, 16, 24))
        Using f = OpenForm()
            Pick(f, filePath)
            Answering("Yes", Sub() f.btnClearfiles.PerformClick())
            Assert.Empty(f.lstFiles.Items)
            Assert.Null(f.PictureBox1.Image)
            Assert.Equal("", f.ToolStripStatusLabel1.Text)
            Assert.Equal("Add files!", f.Label3.Text)

            ' With the file name preset, answering the add dialog with Open lists the file again
            ' after the clear, and Next must still reach its second image.
            f.OpenFileDialog1.FileName = filePath
            Answering("Open", Sub() f.btnAddfile.PerformClick())
            f.lstFiles.SelectedIndex = 0
            f.Button1.PerformClick()
            AssertShown(f, "Image: 2/2", 24, Color.Lime)
        End Using
    End Sub
End Class
