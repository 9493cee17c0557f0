Imports System.IO

Public Class Form1
    ''' <summary>
    ''' Set by Escape, or by closing the form, while isBusy is set; addFiles and LoadFilesFromFolder
    ''' poll it between files and folders so they can stop early.
    ''' </summary>
    Dim isCancelled As Boolean
    ''' <summary>
    ''' Set while files are added or a file is decoded. Handlers that start new work return at once
    ''' while it is set, and closing the form is refused.
    ''' </summary>
    Dim isBusy As Boolean
    ''' <summary>
    ''' One-based parallel arrays: full paths, and in folderNames the folder of each path
    ''' for the tooltip. Both are kept one element longer than the list.
    ''' </summary>
    Dim filePaths() As String = Array.Empty(Of String)()
    Dim folderNames() As String = Array.Empty(Of String)()
    ''' <summary>
    ''' Last folder picked for scanning. It is restored from and saved to My.Settings and is the
    ''' folder dialog's starting path.
    ''' </summary>
    Dim dirName As String
    ''' <summary>
    ''' Name of the file decoded last; Button1 uses it to find the OS/2 part files made for that
    ''' file.
    ''' </summary>
    Dim currentFileName As String
    ''' <summary>
    ''' Search pattern passed to Directory.GetFiles, taken from TextBox2 and persisted with the
    ''' settings.
    ''' </summary>
    Dim filter As String
    ''' <summary>
    ''' Tag set by StartProcessing ("Windows", "OS2", "OS2 Bitmap Array" or "Bitmap") that decides
    ''' what Button1 and Button2 do. The raw and text layouts leave the previous value in place.
    ''' </summary>
    Dim iconFormat As String
    ''' <summary>
    ''' One-based number of the image shown from a multi-image Windows icon or cursor; it is reset
    ''' to 1 on a new selection and on wrap-around.
    ''' </summary>
    Dim iconIndex As Integer
    ''' <summary>
    ''' Image count taken from header byte 4; only that low byte of the two-byte count is read.
    ''' </summary>
    Dim totalIconCount As Integer
    ''' <summary>
    ''' Number of part files that deark.exe produced for an OS/2 bitmap array, counted from matching
    ''' file names; os2iconIndex is the one-based part on show.
    ''' </summary>
    Dim os2totalIconCount As Integer
    Dim os2iconIndex As Integer
    ''' <summary>
    ''' imageCounter gives each extracted or converted image file a unique name; cursorCounter
    ''' does the same for cursor copies.
    ''' </summary>
    Dim imageCounter As Integer = 0
    Dim cursorCounter As Integer = 0
    ''' <summary>
    ''' Offset, relative to the end of the icon directory, where the image after the last extracted
    ''' one starts. Each extraction builds on it, so the images of a multi-image icon can only be
    ''' reached in the order 1, 2, 3 and so on. It must be zeroed whenever iconIndex returns to 1.
    ''' </summary>
    Dim previousSize As Integer
    ''' <summary>
    ''' Decodes the list's selected file and shows it. The file is read three times: as bytes, as
    ''' text and as lines. The branches test signatures on the text, take pixels from the bytes and
    ''' look for DATA/MASK on the lines. Branches are tried in order, so a file is handled by the
    ''' first test it passes.
    ''' </summary>
    Private Sub StartProcessing()

        Dim filePath As String
        Dim extension As String
        Dim bytes() As Byte
        Dim allLines() As String
        Dim asciiData As String
        Dim fileName As String
        Dim fileSize As Long
        Dim i As Integer


        ' filePaths is one-based, so list index 0 maps to element 1.
        filePath = filePaths(lstFiles.SelectedIndex + 1)

        If My.Computer.FileSystem.FileExists(filePath) = False Then
            MessageBox.Show("File Not Found: " & filePath)
            Exit Sub
        End If

        ' The picture and status are cleared, and DoEvents lets them repaint before a possibly
        ' slow decode or external conversion starts.
        Me.Cursor = Cursors.WaitCursor
        PictureBox1.Image = Nothing
        ToolStripStatusLabel1.Text = ""
        Application.DoEvents()


        ' Extension without the dot and lowercased, so "Icon.ICO" gives "ico".
        extension = New FileInfo(filePath).Extension.ToLower.TrimStart("."c)

        fileName = New FileInfo(filePath).Name

        fileSize = New FileInfo(filePath).Length

        currentFileName = fileName

        bytes = File.ReadAllBytes(filePath)

        asciiData = File.ReadAllText(filePath)

        allLines = File.ReadAllLines(filePath)

        Label1.Text = ""

        ' Everything below applies only to files with the ico extension, whatever their content;
        ' other files only get the status text.
        If extension = "ico" Then


            ' Single-image icons extracted from multi-image files and the PNGs written by
            ' deark.exe go into this folder, which CleanTempFiles removes on the next load.
            If My.Computer.FileSystem.DirectoryExists(Application.StartupPath & "\temp-icoview") = False Then
                My.Computer.FileSystem.CreateDirectory(Application.StartupPath & "\temp-icoview")
            End If

            ' Button2 (header info) stays disabled unless a Windows icon or cursor header is found
            ' below.
            Button2.Enabled = False

            ' Reserved word 0 and type 1 mark a Windows icon; type 2 is handled as a cursor
            ' further down. A file shorter than the 6-byte header is neither.
            If bytes.Length > 5 AndAlso (bytes(0) = &H0 And bytes(1) = &H0 And bytes(2) = &H1 And bytes(3) = &H0) Then 'icon in correct WIndows ICO format


                totalIconCount = bytes(4)

                Button2.Enabled = True
                iconFormat = "Windows"
                ' iconIndex is 1 after a selection and is advanced by Button1, so the label reads,
                ' for example, "Image: 2/3".
                Label1.Text = "Image: " & iconIndex.ToString & "/" & totalIconCount.ToString
                Label1.Visible = True

                Button1.Visible = True

                Try

                    ' A single-image file is passed to Image.FromFile as it is.
                    If totalIconCount = 1 Then
                        Button1.Visible = False
                        PictureBox1.Image = System.Drawing.Image.FromFile(filePath)

                    Else

                        ' A new one-image icon is built. It has a 6-byte header with type 1 and
                        ' count 1, then a copy of the chosen 16-byte directory entry, then the
                        ' image data, for 22 bytes plus the image size.
                        Dim newBytes(21) As Byte
                        Dim j As Integer = 0
                        Dim w As Integer = 0


                        newBytes(0) = &H0
                        newBytes(1) = &H0
                        newBytes(2) = &H1
                        newBytes(3) = &H0
                        newBytes(4) = &H1
                        newBytes(5) = &H0
                        ' Start of the chosen directory entry. Entries follow the 6-byte header at
                        ' 16 bytes each, so iconIndex 1 gives 6 and iconIndex 2 gives 22.
                        w = 16 * iconIndex - 10

                        ' Copies source bytes w to w+15 into newBytes 6 to 21. In the copied
                        ' entry, bytes 14-16 hold the image size and bytes 18-20 hold the image
                        ' offset, each read little-endian from three of its four bytes.
                        For j = 1 To 16
                            newBytes(5 + j) = bytes(w - 1 + j)
                        Next
                        ' Grows the array to 22 bytes plus the image size, because offset plus
                        ' size minus 1 minus offset leaves size minus 1. For a 744-byte image the
                        ' upper bound becomes 765, which is a length of 766.
                        ReDim Preserve newBytes(22 + (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20) + newBytes(14) + 256 * newBytes(15) + 65536 * newBytes(16) - 1) - (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20)))

                        Dim k As Integer = 0

                        ' The loop runs once per image byte, and only k is used. The source
                        ' position ignores the entry's offset: it starts at the directory end plus
                        ' previousSize. So the first image is read right after the directory, and
                        ' each later one right after the previous image.
                        For a As Integer = (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20)) To (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20) + newBytes(14) + 256 * newBytes(15) + 65536 * newBytes(16) - 1)
                            newBytes(22 + k) = bytes(k + previousSize + 16 * totalIconCount + 6)
                            k += 1
                        Next
                        ' Stores where the next image starts, relative to the directory end.
                        ' Example with two images: the directory ends at 38 and the first entry
                        ' has offset 38 and size 744. That gives 38 + 744 - 1 - 32 - 5 = 744, so
                        ' the next read starts at 744 + 32 + 6 = 782.
                        previousSize = (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20) + newBytes(14) + 256 * newBytes(15) + 65536 * newBytes(16)) - 1 - (16 * totalIconCount) - 5
                        ' The offset in the new entry is set to 22 (&H16), where the image now
                        ' sits after the one-entry header; byte 21, the top byte, keeps its copied
                        ' value.
                        newBytes(18) = &H16
                        newBytes(19) = &H0
                        newBytes(20) = &H0
                        imageCounter += 1
                        ' Image.FromFile keeps the file open while the image is shown. Each
                        ' extraction therefore gets a new name through imageCounter instead
                        ' of overwriting the previous file.
                        System.IO.File.WriteAllBytes(Application.StartupPath & "\temp-icoview\temp" & imageCounter.ToString & ".ico", newBytes)
                        PictureBox1.Image = System.Drawing.Image.FromFile(Application.StartupPath & "/temp-icoview/temp" & imageCounter.ToString & ".ico")
                        Button1.Visible = True

                    End If
                Catch
                    ' On failure the path is shown and the picture box gets a fixed size. Because
                    ' the exception is caught, the status and cursor are still set at the end.
                    ToolStripStatusLabel1.Text = filePath
                    MsgBox("Error!")
                    PictureBox1.Size = New Size(827, 542)
                End Try


            ElseIf Mid(asciiData, 1, 2) = "CI" Then 'icon in other format - must use deark.exe to get to PNG image
                ' Files starting with "CI" are shown as a single image, so Button1 is hidden; the
                ' tag "OS2" gives Button1 no action.
                Button1.Visible = False
                iconFormat = "OS2"

                ' A fresh number gives each conversion its own PNG name. This avoids overwriting
                ' the PNG of the previously shown image, which Image.FromFile may still hold open.
                imageCounter += 1

                ' deark.exe in the program folder converts the file. The PNG name in the arguments
                ' is the same one loaded below, and a PNG that was not written ends in that Catch.
                ' The call waits up to 30 seconds, then kills the process.
                Using process As New Process()
                    process.StartInfo.FileName = Application.StartupPath & "\deark.exe"
                    process.StartInfo.CreateNoWindow = True
                    process.StartInfo.UseShellExecute = False
                    process.StartInfo.Arguments = """" & filePath & """ -opt char:output=image -t """ & Application.StartupPath & "\temp-icoview\" & fileName & "-" & imageCounter.ToString & ".png"""
                    If process.Start Then
                        process.WaitForExit(30000)
                        If Not process.HasExited Then
                            process.Kill()
                        End If
                    End If


                End Using


                Try
                    PictureBox1.Image = System.Drawing.Image.FromFile(Application.StartupPath & "/temp-icoview/" & fileName & "-" & imageCounter.ToString & ".png")
                Catch
                    ToolStripStatusLabel1.Text = filePath
                    MsgBox("Error!")
                    PictureBox1.Size = New Size(827, 542)
                End Try


            ElseIf Mid(asciiData, 1, 2) = "BA" Then
                ' OS2 bitmap header
                iconFormat = "OS2 Bitmap Array"
                ' Errors from the copy or the cleanup are ignored, and processing goes on.
                Try
                    ' The copy replaces one of an earlier file of the same name, whose converted
                    ' parts are removed.
                    File.Copy(filePath, Application.StartupPath & "\" & "temp-" & fileName, True)
                    DeleteFilesAndDirectory(Application.StartupPath & "\", New String() {"temp-" & fileName & ".0*.os2.ico"}, False)
                Catch
                End Try


                Using process As New Process()
                    process.StartInfo.FileName = Application.StartupPath & "\deark.exe"
                    process.StartInfo.WorkingDirectory = Application.StartupPath
                    process.StartInfo.CreateNoWindow = True
                    process.StartInfo.UseShellExecute = False
                    process.StartInfo.Arguments = """temp-" & fileName & """ -k"
                    If process.Start Then
                        process.WaitForExit(30000)
                        If Not process.HasExited Then
                            process.Kill()
                        End If
                    End If
                End Using

                Dim partName As String = ""
                i = 0

                ' Dir starts a pattern search, and each Dir() without arguments returns the next
                ' match. The Do loop counts before it tests, so three parts give 3, but no parts
                ' still gives 1.
                partName = Dir(Application.StartupPath & "\temp-" & fileName & ".0*.os2.ico")

                Do
                    i += 1
                    partName = Dir()
                Loop While partName <> ""


                os2totalIconCount = i
                Label1.Text = "Image: " & os2iconIndex.ToString & "/" & os2totalIconCount.ToString

                Label1.Visible = True

                If os2totalIconCount > 1 Then
                    Button1.Visible = True
                Else
                    Button1.Visible = False
                End If

                ' Only the first part, .000, is converted to PNG here; Button1 converts the others
                ' on demand.
                imageCounter += 1

                Using process As New Process()
                    process.StartInfo.FileName = Application.StartupPath & "\deark.exe"
                    process.StartInfo.CreateNoWindow = True
                    process.StartInfo.UseShellExecute = False
                    process.StartInfo.Arguments = """" & Application.StartupPath & "\temp-" & fileName & ".000.os2.ico""" & " -opt char:output=image -t """ & Application.StartupPath & "\temp-icoview\" & fileName & "-" & imageCounter.ToString & ".png"""
                    If process.Start Then
                        process.WaitForExit(30000)
                        If Not process.HasExited Then
                            process.Kill()
                        End If
                    End If

                End Using

                Try
                    PictureBox1.Image = System.Drawing.Image.FromFile(Application.StartupPath & "/temp-icoview/" & fileName & "-" & imageCounter.ToString & ".png")
                Catch
                    ToolStripStatusLabel1.Text = filePath
                    MsgBox("Error!")
                    PictureBox1.Size = New Size(827, 542)
                End Try

            ElseIf Mid(asciiData, 1, 2) = "BM" Then
                'bmp image

                iconFormat = "Bitmap"
                ' BMP files are loaded directly as a single image.
                Try
                    Button1.Visible = False
                    PictureBox1.Image = System.Drawing.Image.FromFile(filePath)
                Catch
                    ToolStripStatusLabel1.Text = filePath
                    MsgBox("Error!")
                    PictureBox1.Size = New Size(827, 542)
                End Try

            ElseIf bytes.Length > 5 AndAlso (bytes(0) = &H0 And bytes(1) = &H0 And bytes(2) = &H2 And bytes(3) = &H0) Then
                'bytes:2 should be 2 (cursor)
                cursorCounter += 1
                ' The cursor is copied to temp<N>.ico in the program folder, and byte 2 of the
                ' copy is changed from 2 to 1 so the copy reads as an icon. Only the single-image
                ' case below loads this copy; the multi-image case works on the original bytes.
                System.IO.File.Copy(filePath, Application.StartupPath & "\temp" & cursorCounter.ToString & ".ico", True)
                Dim fs As New FileStream(Application.StartupPath & "\temp" & cursorCounter.ToString & ".ico", FileMode.Open)
                fs.Seek(2, SeekOrigin.Begin)
                fs.WriteByte(1)
                fs.Close()

                Button2.Enabled = True
                iconFormat = "Windows"
                totalIconCount = bytes(4)

                Label1.Text = "Image: " & iconIndex.ToString & "/" & totalIconCount.ToString


                Label1.Visible = True

                Button1.Visible = True

                Try

                    If totalIconCount = 1 Then
                        Button1.Visible = False
                        PictureBox1.Image = System.Drawing.Image.FromFile(Application.StartupPath & "/temp" & cursorCounter.ToString & ".ico")

                    Else

                        ' From here the steps repeat the icon branch. The new header gets type 1,
                        ' so a cursor image is written and loaded as an icon.
                        Dim newBytes(21) As Byte
                        Dim j As Integer = 0
                        Dim w As Integer = 0


                        newBytes(0) = &H0
                        newBytes(1) = &H0
                        newBytes(2) = &H1
                        newBytes(3) = &H0
                        newBytes(4) = &H1
                        newBytes(5) = &H0
                        w = 16 * iconIndex - 10

                        For j = 1 To 16
                            newBytes(5 + j) = bytes(w - 1 + j)
                        Next
                        ReDim Preserve newBytes(22 + (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20) + newBytes(14) + 256 * newBytes(15) + 65536 * newBytes(16) - 1) - (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20)))

                        Dim k As Integer = 0

                        For a As Integer = (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20)) To (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20) + newBytes(14) + 256 * newBytes(15) + 65536 * newBytes(16) - 1)
                            newBytes(22 + k) = bytes(k + previousSize + 16 * totalIconCount + 6)
                            k += 1
                        Next
                        previousSize = (newBytes(18) + 256 * newBytes(19) + 65536 * newBytes(20) + newBytes(14) + 256 * newBytes(15) + 65536 * newBytes(16)) - 1 - (16 * totalIconCount) - 5
                        newBytes(18) = &H16
                        newBytes(19) = &H0
                        newBytes(20) = &H0
                        imageCounter += 1
                        System.IO.File.WriteAllBytes(Application.StartupPath & "\temp-icoview\temp" & imageCounter.ToString & ".ico", newBytes)
                        PictureBox1.Image = System.Drawing.Image.FromFile(Application.StartupPath & "/temp-icoview/temp" & imageCounter.ToString & ".ico")
                        Button1.Visible = True

                    End If

                Catch
                    ToolStripStatusLabel1.Text = filePath
                    MsgBox("Error!")
                    PictureBox1.Size = New Size(827, 542)
                End Try

            ElseIf fileSize = 625 Then
                'MY ORIGINAL LOGIC
                'ICO 625 bytes in Win98 Icon Editor
                'no header - no empty scanlines

                i = 0

                ' Files of exactly 625 bytes are read as 25 x 25 raw pixels, one byte each. Any
                ' byte above 15 sets i to 1, and then nothing is drawn and the picture stays
                ' empty.
                For j As Integer = 0 To 624
                    If bytes(j) > 15 Then
                        i = 1
                        Exit For
                    End If
                Next


                If i = 0 Then

                    Dim bmp As New System.Drawing.Bitmap(500, 500)

                    For j As Integer = 1 To 625

                        Dim g As Graphics = Graphics.FromImage(bmp)
                        ' QBColor maps a value from 0 to 15 to a color with red in the low byte,
                        ' green in the next and blue in the third; the masks pull these apart.
                        Dim argb As Int32 = (QBColor(bytes(j - 1)))
                        Dim alpha As Integer = &HFF
                        Dim red As Integer = (&HFF& And argb)
                        Dim green As Integer = (&HFF00& And argb) \ 256
                        Dim blue As Integer = (&HFF0000 And argb) \ 65536
                        Dim b As New SolidBrush(System.Drawing.Color.FromArgb(alpha, red, green, blue))
                        ' Pixels are drawn column by column. Byte j-1 gives row iX = (j-1) Mod 25
                        ' and column iY = (j-1) \ 25, drawn at x = iY + 4, y = iX + 4. Byte 26 (j
                        ' = 26) lands at x 5, y 4, the top of the second column.
                        Dim iX As Integer = (j - 1) Mod 25
                        Dim iY As Integer = CInt(Int((j - 1) / 25))
                        g.FillRectangle(b, (iY * 1) + 4, (4 + iX * 1), 1, 1)
                        b.Dispose()
                        g.Dispose()

                    Next

                    PictureBox1.Image = bmp


                End If

            ElseIf fileSize = 629 Then

                'ICO 625 BYTES +4, so 1 byte per scanline (size byte)

                Dim bmp As New System.Drawing.Bitmap(500, 500)

                ' The width comes from the first two characters and the height from characters 6
                ' and 7, both read as numbers by Val; pixel bytes start at index 20.
                Dim w As Integer = Val(Mid$(asciiData, 1, 2)) ' eigenlijk was dit niet nodig want de eerste regel heb ik er zelf in gezet
                Dim h As Integer = Val(Mid$(asciiData, 6, 2))

                i = 20


                For j As Integer = 1 To h
                    For k As Integer = 1 To w
                        ' A CR is taken to be followed by LF, so both bytes are skipped and the
                        ' next byte is the pixel. Only one line break is skipped per pixel. A row
                        ' has w pixels, drawn at x = k + 4, y = j + 4.
                        If bytes(i) = &HD Then
                            i += 2
                        End If


                        Dim g As Graphics = Graphics.FromImage(bmp)
                        Dim argb As Int32 = (QBColor(bytes(i)))
                        Dim alpha As Integer = &HFF
                        Dim red As Integer = (&HFF& And argb)
                        Dim green As Integer = (&HFF00& And argb) \ 256
                        Dim blue As Integer = (&HFF0000 And argb) \ 65536
                        Dim b As New SolidBrush(System.Drawing.Color.FromArgb(alpha, red, green, blue))

                        g.FillRectangle(b, (k * 1) + 4, (4 + j * 1), 1, 1)
                        b.Dispose()
                        g.Dispose()

                        i += 1

                    Next
                Next

                PictureBox1.Image = bmp

            ElseIf fileName.ToLower = "kamera.ico" Then

                'kamera ICON
                Dim bmp As New System.Drawing.Bitmap(500, 500)

                ' Text art: each CR LF pair starts a new row, a space is transparent and any other
                ' byte is black. The loop ends when the index passes the last byte, including
                ' right after a final line break.
                Dim iX As Integer = 1
                Dim iY As Integer = 1


                i = 0

                Do

                    If bytes(i) = &HD Then
                        i += 2
                        If i > (bytes.Length - 1) Then
                            Exit Do
                        End If
                        iY += 1
                        iX = 1
                    End If

                    Dim g As Graphics = Graphics.FromImage(bmp)


                    Dim pixelColor As Color
                    If bytes(i) = &H20 Then
                        pixelColor = Color.Transparent
                    Else
                        pixelColor = Color.Black
                    End If

                    Dim b As New SolidBrush(pixelColor)


                    g.FillRectangle(b, (iX * 1) + 4, (4 + iY * 1), 1, 1)
                    b.Dispose()
                    g.Dispose()

                    i += 1
                    iX += 1

                Loop Until i > (bytes.Length - 1)

                PictureBox1.Image = bmp

            ElseIf fileName.ToLower = "sample1.ico" Or fileName.ToLower = "sample2.ico" Then
                'Sample1.ico
                Dim bmp As New System.Drawing.Bitmap(500, 500)

                Dim iX As Integer = 1
                Dim iY As Integer = 1


                i = 0

                Do


                    If bytes(i) = &HD Then
                        i += 2
                        If i > (bytes.Length - 1) Then
                            Exit Do
                        End If
                        iY += 1
                        iX = 1
                    End If

                    Dim g As Graphics = Graphics.FromImage(bmp)

                    Dim pixelColor As Color
                    ' Same text-art reading as the kamera branch, but '#' (&H23) and '.' (&H2E)
                    ' are transparent and every other byte is black.
                    If bytes(i) = &H23 Or bytes(i) = &H2E Then 'hekje
                        pixelColor = Color.Transparent
                    Else
                        pixelColor = Color.Black
                    End If

                    Dim b As New SolidBrush(pixelColor)

                    g.FillRectangle(b, (iX * 1) + 4, (4 + iY * 1), 1, 1)
                    b.Dispose()
                    g.Dispose()



                    i += 1
                    iX += 1

                Loop Until i > (bytes.Length - 1)


                PictureBox1.Image = bmp

            Else
                'sample1 is het geval: als sprite zowel DATA als MASK heeft...

                i = 0

                ' i reaches 2 only when a "DATA" line comes before the first "MASK" line. Lines
                ' after MASK are not inspected.
                For j As Integer = 0 To allLines.Length - 1
                    If allLines(j) = "DATA" Then
                        i = 1
                    End If
                    If allLines(j) = "MASK" Then
                        i += 1
                        Exit For
                    End If
                Next

                ' Only files with a DATA line before a MASK line are drawn; any other unrecognised
                ' .ico leaves the picture empty.
                If i = 2 Then
                    'dus heb zowel DATA als MASK...

                    Dim q As Integer = 0
                    ' q is the byte index of the first "DATA". Drawing starts at q + 6, past the
                    ' four letters and the CR LF after them.
                    For k As Integer = 0 To bytes.Length - 1
                        If Chr(bytes(k)) = "D" And Chr(bytes(k + 1)) = "A" And Chr(bytes(k + 2)) = "T" And Chr(bytes(k + 3)) = "A" Then
                            q = k
                            Exit For
                        End If
                    Next

                    'Maak icoon op basis van DATA
                    Dim bmp As New System.Drawing.Bitmap(500, 500)

                    Dim iX As Integer = 1
                    Dim iY As Integer = 1

                    i = q + 6

                    Do

                        ' A While rather than an If, so each blank line advances a row. Drawing
                        ' stops at the first "MASK", so the mask rows are not drawn. A space is
                        ' transparent and any other byte is black.
                        While bytes(i) = &HD
                            i += 2
                            iY += 1
                            iX = 1
                        End While
                        If Chr(bytes(i)) = "M" And Chr(bytes(i + 1)) = "A" And Chr(bytes(i + 2)) = "S" And Chr(bytes(i + 3)) = "K" Then
                            Exit Do
                        End If

                        Dim g As Graphics = Graphics.FromImage(bmp)

                        Dim pixelColor As Color
                        If bytes(i) = &H20 Then
                            pixelColor = Color.Transparent
                        Else
                            pixelColor = Color.Black
                        End If

                        Dim b As New SolidBrush(pixelColor)


                        g.FillRectangle(b, (iX * 1) + 4, (4 + iY * 1), 1, 1)
                        b.Dispose()
                        g.Dispose()

                        i += 1
                        iX += 1

                    Loop

                    PictureBox1.Image = bmp

                End If


            End If

        End If


        ' Reached after every branch unless an uncaught exception occurs. It replaces the path
        ' that an error Catch put in the status with the path and size, and it clears the wait
        ' cursor.
        ToolStripStatusLabel1.Text = filePath & ";  " & fileSize.ToString
        Me.Cursor = Cursors.Default

    End Sub


    ''' <summary>
    ''' A close during a scan is refused and turned into a cancel request, so the user must close
    ''' again once the scan stops; otherwise the settings are saved before exit.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If isBusy Then
            isCancelled = True
            e.Cancel = True
        Else
            SaveSettings()
            ' Application.Exit raises FormClosing again under Mono; that call only saves.
            If e.CloseReason <> CloseReason.ApplicationExitCall Then
                System.Windows.Forms.Application.Exit()
            End If

        End If
    End Sub

    ''' <summary>
    ''' The current TextBox2 text is saved even if no scan has used it yet.
    ''' </summary>
    Private Sub SaveSettings()
        My.Settings.dirName = dirName
        filter = TextBox2.Text
        My.Settings.filter = filter
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' isBusy is held while the chosen files are added, so the handlers that check it return.
    ''' </summary>
    Private Sub btnAddfile_Click(sender As Object, e As EventArgs) Handles btnAddfile.Click

        If Not isBusy Then

            OpenFileDialog1.Filter = "Icon files|*.ico|All files|*.*"

            If OpenFileDialog1.ShowDialog = System.Windows.Forms.DialogResult.OK Then

                isBusy = True
                addFiles(OpenFileDialog1.FileNames)
                isBusy = False
                Button1.Enabled = True

            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends new paths to the list and to both one-based arrays, skipping paths already present
    ''' by exact string comparison. The arrays are resized to index + 2, so the new upper bound is
    ''' index + 1. With an empty list, the first file goes to element 1 and list item 0. Any
    ''' exception ends the add silently, keeping the files added so far.
    ''' </summary>
    Private Sub addFiles(ByVal fileNames As String())
        Try

            Dim index As Integer = lstFiles.Items.Count


            For Each filename As String In fileNames
                If filePaths.Contains(filename) = False Then
                    ' DoEvents lets Escape or a close request set isCancelled between files. The
                    ' flag is cleared only at the start of LoadFilesFromFolder, so a cancel left
                    ' from an earlier scan ends a later add after its first new file.
                    System.Windows.Forms.Application.DoEvents()
                    Dim info As New FileInfo(filename)
                    Array.Resize(filePaths, index + 2)
                    Array.Resize(folderNames, index + 2)
                    filePaths(index + 1) = filename
                    folderNames(index + 1) = info.DirectoryName
                    lstFiles.Items.Add(info.Name)
                    index += 1

                    If isCancelled Then
                        Exit For
                    End If
                End If
            Next

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Clearing empties both arrays, so addFiles starts again from element 1.
    ''' </summary>
    Private Sub btnClearfiles_Click(sender As Object, e As EventArgs) Handles btnClearfiles.Click

        If isBusy Then
            Exit Sub
        End If

        If lstFiles.Items.Count > 0 Then
            If MessageBox.Show("Do you want to clear the list?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                lstFiles.Items.Clear()
                filePaths = Array.Empty(Of String)()
                folderNames = Array.Empty(Of String)()
                PictureBox1.Image = Nothing
                ToolStripStatusLabel1.Text = ""
                Label3.Text = "Add files!"
                Button1.Enabled = False

            End If
        End If
    End Sub

    Private Sub btnFromfolder_Click(sender As Object, e As EventArgs) Handles btnFromfolder.Click

        If isBusy Then
            Exit Sub
        End If

        With FolderBrowserDialog1
            .SelectedPath = dirName
            If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                dirName = .SelectedPath
                Label3.Text = "Loading!"
                ' Controls are disabled during the scan; LoadFilesFromFolder sets isBusy and
                ' clears isCancelled at every level of its recursion.
                ConfigControls(False)
                LoadFilesFromFolder(dirName)
                ' The load runs until the whole tree is scanned, not just the first subfolder.
                isBusy = False
                ConfigControls(True)
                System.Threading.Thread.Sleep(500)

                If isCancelled = False Then
                    Label3.Text = "Ready!"
                End If


            End If
        End With
    End Sub

    Private Sub ConfigControls(ByVal enable As Boolean)
        ToolStrip1.Enabled = enable
        Button2.Enabled = enable
        lstFiles.Enabled = enable
        PictureBox1.Enabled = enable
        TextBox2.Enabled = enable
        Button1.Enabled = enable
    End Sub

    ''' <summary>
    ''' Adds the files in folderPath that match the pattern, then recurses depth-first into each
    ''' subfolder. Each level checks isCancelled after DoEvents, so Escape stops the scan before the
    ''' next subfolder. An exception, such as from an unreadable folder, ends only that folder's
    ''' scan, and the caller's loop goes on with the next sibling.
    ''' </summary>
    Private Sub LoadFilesFromFolder(ByVal folderPath As String)
        Try
            isBusy = True
            isCancelled = False

            ' The pattern is read again from TextBox2 at each level; with the controls disabled,
            ' it stays the same throughout a scan.
            filter = TextBox2.Text

            addFiles(Directory.GetFiles(folderPath, filter))
            For Each dir As String In Directory.GetDirectories(folderPath)

                System.Windows.Forms.Application.DoEvents()

                If isCancelled Then
                    Exit For
                End If

                LoadFilesFromFolder(dir)
            Next
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' After saving, Application.Exit raises FormClosing, which saves again when no work is
    ''' running.
    ''' </summary>
    Private Sub btnQuit_Click(sender As Object, e As EventArgs) Handles btnQuit.Click
        If MessageBox.Show("Do you want to exit the application?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            SaveSettings()
            System.Windows.Forms.Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' The Finally clears isBusy even when decoding throws, so an exception does not leave the form
    ''' marked busy.
    ''' </summary>
    Private Sub Start()

        If isBusy Then
            Exit Sub
        End If

        If lstFiles.Items.Count = 0 Then
            MessageBox.Show("Please add files.", "Add files", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If

        isBusy = True
        Try
            ConvertFiles()
        Finally
            isBusy = False
        End Try
    End Sub

    Private Sub ConvertFiles()
        StartProcessing()
    End Sub

    Private Sub lstFiles_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstFiles.MouseDoubleClick
        Dim filePath As String

        If lstFiles.Items.Count = 0 Then
            Exit Sub
        End If

        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            filePath = filePaths(lstFiles.SelectedIndex + 1)
            System.Diagnostics.Process.Start(filePath)
        End If

    End Sub

    ''' <summary>
    ''' Temporary files from an earlier run are removed before the saved folder and search pattern
    ''' are restored.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Show()
        Me.Focus()
        Me.KeyPreview = True ' op dit form eerst kijken naar toetsen en dan pas de buttons afhandelen

        CleanTempFiles()

        dirName = My.Settings.dirName

        filter = My.Settings.filter
        TextBox2.Text = filter

    End Sub

    ''' <summary>
    ''' Deletes every file in directoryPath that matches each pattern, clearing read-only first,
    ''' then optionally deletes the folder itself. directoryPath is joined to names by plain
    ''' concatenation, so it must end with a backslash. The folder is removed only when empty; a
    ''' leftover file makes DeleteDirectory throw.
    ''' </summary>
    Public Sub DeleteFilesAndDirectory(directoryPath As String, filePatterns As String(), deleteDirectory As Boolean)

        ' Loop door elk bestandspatroon
        For Each filePattern As String In filePatterns
            ' Gebruik Dir-functie om bestanden die overeenkomen met het patroon te vinden
            Dim fileName As String = Dir(directoryPath & filePattern)

            ' Controleer of er bestanden zijn die overeenkomen met het patroon
            While fileName <> ""

                ' Controleer de attributen van het bestand
                Dim attributes As FileAttributes = File.GetAttributes(directoryPath & fileName)

                ' Als het bestand alleen-lezen attribuut heeft, verwijder deze
                If (attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    File.SetAttributes(directoryPath & fileName, attributes And Not FileAttributes.ReadOnly)
                End If

                ' Verwijder het bestand
                Kill(directoryPath & fileName)

                ' Ga verder met het volgende bestand dat overeenkomt met het patroon
                fileName = Dir()
            End While
        Next

        ' Verwijder de map zelf

        If deleteDirectory Then
            If My.Computer.FileSystem.DirectoryExists(directoryPath) Then
                My.Computer.FileSystem.DeleteDirectory(directoryPath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The first call empties and removes temp-icoview. The second removes every .ico in the
    ''' program folder, including the cursor copies and the OS/2 part files written there.
    ''' </summary>
    Public Sub CleanTempFiles()

        DeleteFilesAndDirectory(Application.StartupPath & "\temp-icoview\", New String() {"*.ico", "*.png"}, True)
        DeleteFilesAndDirectory(Application.StartupPath & "\", New String() {"*.ico"}, False)

    End Sub
    ''' <summary>
    ''' Shows the folder of the item under the mouse as a tooltip. idx + 1 maps into the one-based
    ''' folderNames, and SetToolTip is called only when the text changes.
    ''' </summary>
    Private Sub lstFiles_MouseMove(sender As Object, e As MouseEventArgs) Handles lstFiles.MouseMove

        Dim idx As Integer

        idx = lstFiles.IndexFromPoint(e.Location)

        ' Check to see if the item is valid
        If idx <> ListBox.NoMatches Then
            ' Check to see if it's the same item as the last tooltip
            If idx < lstFiles.Items.Count Then
                If ToolTip1.GetToolTip(lstFiles) = folderNames(idx + 1) Then
                    ' Nothing has to change
                Else
                    ' Apply the tooltip to the ListBox for the object
                    ToolTip1.SetToolTip(lstFiles, folderNames(idx + 1))
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Each new selection starts at the first image with the extraction offset zeroed, which the
    ''' Windows extraction depends on.
    ''' </summary>
    Private Sub lstFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFiles.SelectedIndexChanged
        iconIndex = 1
        previousSize = 0
        os2iconIndex = 1
        Start()
    End Sub

    ''' <summary>
    ''' For Windows icons, the next index is decoded by running StartProcessing again, which rereads
    ''' the file and continues from previousSize. Going past the last image returns to 1 and zeroes
    ''' previousSize. For OS/2 bitmap arrays, the next part file is converted; other formats do
    ''' nothing.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If iconFormat = "Windows" Then
            iconIndex += 1
            If iconIndex > totalIconCount Then
                iconIndex = 1
                previousSize = 0
            End If
            StartProcessing()

        ElseIf iconFormat = "OS2 Bitmap Array" Then

            ' imageCounter is raised first so that this conversion writes to a new PNG name.
            imageCounter += 1

            os2iconIndex += 1

            If os2iconIndex > os2totalIconCount Then
                os2iconIndex = 1
                previousSize = 0
            End If

            Label1.Text = "Image: " & os2iconIndex.ToString & "/" & os2totalIconCount.ToString


            Using process As New Process()
                process.StartInfo.FileName = Application.StartupPath & "\deark.exe"
                process.StartInfo.CreateNoWindow = True
                process.StartInfo.UseShellExecute = False
                ' Part numbers are zero-based with three digits, so os2iconIndex 2 gives ".001";
                ' currentFileName picks the parts of the file decoded last.
                process.StartInfo.Arguments = """" & Application.StartupPath & "\temp-" & currentFileName & "." & (os2iconIndex - 1).ToString("000") & ".os2.ico""" & " -opt char:output=image -t """ & Application.StartupPath & "\temp-icoview\" & currentFileName & "-" & imageCounter.ToString & ".png"""
                If process.Start Then
                    process.WaitForExit(30000)
                    If Not process.HasExited Then
                        process.Kill()
                    End If
                End If
            End Using

            Try
                PictureBox1.Image = System.Drawing.Image.FromFile(Application.StartupPath & "/temp-icoview/" & currentFileName & "-" & imageCounter.ToString & ".png")
            Catch
                ToolStripStatusLabel1.Text = filePaths(lstFiles.SelectedIndex + 1)
                MsgBox("Error!")
                PictureBox1.Size = New Size(827, 542)
            End Try

        End If

    End Sub


    ''' <summary>
    ''' Shows the reserved word and the image type (1 icon, 2 cursor) read afresh from the file. It
    ''' only works for files decoded as Windows icons or cursors.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim msg As String
        Dim filePath As String
        Dim bytes() As Byte

        If lstFiles.SelectedIndex = -1 Or iconFormat <> "Windows" Then
            Exit Sub
        End If

        filePath = filePaths(lstFiles.SelectedIndex + 1)

        bytes = File.ReadAllBytes(filePath)

        msg = "Reserved: " & bytes(0).ToString & " " & bytes(1).ToString & vbCrLf
        msg = msg & "Image Type: " & bytes(2).ToString & vbCrLf
        MsgBox(msg)

    End Sub

    ''' <summary>
    ''' FilterIndex is one-based and follows the order of the filter entries: 1 JPEG, 2 GIF, 3 BMP,
    ''' 4 PNG, 5 TIFF. Any dialog result other than Cancel saves.
    ''' </summary>
    Private Sub ToolStripMenuItem5_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem5.Click
        If PictureBox1.Image IsNot Nothing Then

            SaveFileDialog1.FileName = ""
            SaveFileDialog1.Filter = "JPEG file|*.jpg"
            SaveFileDialog1.Filter &= "|Graphics Interchange Format|*.gif"
            SaveFileDialog1.Filter &= "|Windows Bitmap|*.bmp"
            SaveFileDialog1.Filter &= "|Portable Network Graphics|*.png"
            SaveFileDialog1.Filter &= "|Tag Image File Format|*.tif"
            If SaveFileDialog1.ShowDialog <> DialogResult.Cancel Then
                Dim FileName As String = SaveFileDialog1.FileName
                Select Case SaveFileDialog1.FilterIndex
                    Case 1
                        PictureBox1.Image.Save(FileName, System.Drawing.Imaging.ImageFormat.Jpeg)
                    Case 2
                        PictureBox1.Image.Save(FileName, System.Drawing.Imaging.ImageFormat.Gif)
                    Case 3
                        PictureBox1.Image.Save(FileName, System.Drawing.Imaging.ImageFormat.Bmp)
                    Case 4
                        PictureBox1.Image.Save(FileName, System.Drawing.Imaging.ImageFormat.Png)
                    Case 5
                        PictureBox1.Image.Save(FileName, System.Drawing.Imaging.ImageFormat.Tiff)
                End Select
            End If
            Me.ActiveControl = StatusStrip1

        End If
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        callWebsite("https://software.example/icoview.html")
    End Sub

    ''' <summary>
    ''' Hands the address to Process.Start; a failure is shown in a message box rather than passed
    ''' on.
    ''' </summary>
    Private Sub callWebsite(ByVal Url As String)
        Try
            System.Diagnostics.Process.Start(Url)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Could not open website", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' KeyPreview, set at load, lets the form see Escape before the focused control; Escape only
    ''' requests a cancel while work is running.
    ''' </summary>
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If isBusy AndAlso e.KeyCode = Keys.Escape Then
            isCancelled = True
            Label3.Text = "Cancelled!"
        End If
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click 'Batch save
        Dim filePath As String

        ' The converter writes its PNGs into temp-icoview, which Load has removed.
        My.Computer.FileSystem.CreateDirectory(Application.StartupPath & "\temp-icoview")

        ' Element 0 of filePaths is unused, so the loop starts at 1; an empty array gives no
        ' iterations.
        For idx As Integer = 1 To filePaths.Length - 1

            filePath = filePaths(idx)

            Dim fileName As String = New FileInfo(filePath).Name

            iconFormat = "OS2 Bitmap Array"
            Try
                File.Copy(filePath, Application.StartupPath & "\" & "temp-" & fileName, True)
                DeleteFilesAndDirectory(Application.StartupPath & "\", New String() {"temp-" & fileName & ".0*.os2.ico"}, False)
            Catch
            End Try

            Using process As New Process()
                process.StartInfo.FileName = Application.StartupPath & "\deark.exe"
                process.StartInfo.WorkingDirectory = Application.StartupPath
                process.StartInfo.CreateNoWindow = True
                process.StartInfo.UseShellExecute = False
                process.StartInfo.Arguments = """temp-" & fileName & """ -k"
                If process.Start Then
                    process.WaitForExit(30000)
                    If Not process.HasExited Then
                        process.Kill()
                    End If
                End If
            End Using


            Dim partName As String
            Dim i As Integer
            i = 0

            ' Counted as in StartProcessing, so the result is at least 1 even if no parts were
            ' written.
            partName = Dir(Application.StartupPath & "\temp-" & fileName & ".0*.os2.ico")

            Do
                i += 1
                partName = Dir()
            Loop While partName <> ""


            os2totalIconCount = i
            Label1.Text = "Image: " & os2iconIndex.ToString & "/" & os2totalIconCount.ToString

            Label1.Visible = True

            If os2totalIconCount > 1 Then
                Button1.Visible = True
            Else
                Button1.Visible = False
            End If

            imageCounter += 1

            Using process As New Process()
                process.StartInfo.FileName = Application.StartupPath & "\deark.exe"
                process.StartInfo.CreateNoWindow = True
                process.StartInfo.UseShellExecute = False
                process.StartInfo.Arguments = """" & Application.StartupPath & "\temp-" & fileName & ".000.os2.ico""" & " -opt char:output=image -t """ & Application.StartupPath & "\temp-icoview\" & fileName & "-" & imageCounter.ToString & ".png"""
                If process.Start Then
                    process.WaitForExit(30000)

                    If Not process.HasExited Then
                        process.Kill()
                    End If
                End If
            End Using

            Try
                PictureBox1.Image = System.Drawing.Image.FromFile(Application.StartupPath & "/temp-icoview/" & fileName & "-" & imageCounter.ToString & ".png")
            Catch
                ToolStripStatusLabel1.Text = filePath
                MsgBox("Error!")
                PictureBox1.Size = New Size(827, 542)
            End Try
        Next
    End Sub
End Class
