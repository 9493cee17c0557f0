''' <summary>Start, the file list and the settings.</summary>
Public Class ListTests

    <Fact>
    Public Sub StartClearsTempFilesAndPutsTheSavedFilterBack()
        ' Seeds the program folder with a temp-icoview folder and a temp*.ico file and sets a
        ' saved filter. Opening the form is expected to remove the folder and the file and to show
        ' the filter in TextBox2.
        Dim programFolder As String = Application.StartupPath
        Directory.CreateDirectory(Path.Combine(programFolder, "temp-icoview"))
        File.WriteAllText(Path.Combine(programFolder, "temp-icoview", "temp1.png"), "x")
        File.WriteAllText(Path.Combine(programFolder, "temp9.ico"), "x")
        ICOView.My.Settings.filter = "*.cur"
        Using f = OpenForm()
            Assert.Equal("*.cur", f.TextBox2.Text)
            Assert.False(Directory.Exists(Path.Combine(programFolder, "temp-icoview")))
            Assert.False(File.Exists(Path.Combine(programFolder, "temp9.ico")))
        End Using
    End Sub

    <Fact>
    Public Sub AddingAFileTwiceListsItOnce()
        Dim filePath As String = WriteFile(NewFolder(), "a.ico", New Byte() {1})
        Using f = OpenForm()
            ' Adding the same path twice must leave one entry, listed by file name without its
            ' folder.
            Run(f, "addFiles", CObj(New String() {filePath}))
            Run(f, "addFiles", CObj(New String() {filePath}))
            Assert.Equal(New Object() {"a.ico"}, f.lstFiles.Items.Cast(Of Object)().ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub AFolderLoadTakesFilesThatFitTheFilterInEverySubfolder()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        WriteFile(folder, "a.ico", New Byte() {1})
        WriteFile(folder, "b.txt", New Byte() {1})
        ' c.ico lies in a subfolder and b.txt misses the filter, so the expected list shows a
        ' recursive, filtered search. Sorting the items removes any dependence on enumeration
        ' order.
        WriteFile(Path.Combine(folder, "sub"), "c.ico", New Byte() {1})
        Using f = OpenForm()
            f.TextBox2.Text = "*.ico"
            ' Setting dirName directly spares the folder choice, and OK answers any dialog the
            ' button raises.
            SetField(f, "dirName", folder)
            Answering("OK", Sub() f.btnFromfolder.PerformClick())
            Assert.Equal(New Object() {"a.ico", "c.ico"}, f.lstFiles.Items.Cast(Of Object)().OrderBy(Function(n) n).ToArray())
            Assert.Equal("Ready!", f.Label3.Text)
        End Using
    End Sub

    <Fact>
    Public Sub EscapeAndClosingStopALoadAfterASubfolderIsDone()
        Using f = OpenForm()
            ' A subfolder's scan ends, as in the loop of its parent; the keys come next.
            Run(f, "LoadFilesFromFolder", NewFolder())
            ' Escape after the subfolder's scan is expected to report the cancel, and the close
            ' request that follows is expected to be refused.
            Run(f, "Form1_KeyDown", f, New KeyEventArgs(Keys.Escape))
            Assert.Equal("Cancelled!", f.Label3.Text)
            Dim closing As New FormClosingEventArgs(CloseReason.UserClosing, False)
            Run(f, "Form1_FormClosing", f, closing)
            Assert.True(closing.Cancel)
            ' Clears the busy flag by reflection before the form is disposed at End Using.
            SetField(f, "isBusy", False)
        End Using
    End Sub

    <Fact>
    Public Sub SavedFolderAndFilterComeBackAtTheNextStart()
        Dim folder As String = NewFolder()
        Using f = OpenForm()
            SetField(f, "dirName", folder)
            f.TextBox2.Text = "*.bmp"
            ' Application.Exit raises FormClosing: after Exit or closing the window, and when the
            ' runtime ends the program on an unhandled exception.
            Run(f, "Form1_FormClosing", f, New FormClosingEventArgs(CloseReason.ApplicationExitCall, False))
            Assert.False(f.IsDisposed)
        End Using
        ' Reload discards the in-memory settings and reads the stored ones, so the second form can
        ' only see a folder and filter that the closing handler actually saved.
        ICOView.My.Settings.Reload()
        Using f = OpenForm()
            Assert.Equal("*.bmp", f.TextBox2.Text)
            Assert.Equal(folder, GetField(f, "dirName"))
        End Using
    End Sub
End Class
