Imports System.Reflection

<Assembly: Xunit.v3.Parallelization(Mode:=Xunit.Sdk.ParallelMode.None)>

''' <summary>
''' Opens Form1 as the program does and reaches its private handlers and fields by reflection.
''' Input files go into a temp folder of their own: Form1's Load deletes *.ico in its program
''' folder.
''' </summary>
Friend Module Harness

    ''' <summary>
    ''' Starts the timer scheduler now: xunit's runner first starts it as the process ends, and
    ''' Mono, aborting that thread inside the scheduler's static constructor, then crashes.
    ''' </summary>
    Sub New()
        Threading.Tasks.Task.Delay(1).Wait()
        If Directory.Exists(InputRoot) Then
            Directory.Delete(InputRoot, True)
        End If
    End Sub

    ''' <summary>Input files of this run; the next run removes them.</summary>
    Private ReadOnly InputRoot As String = Path.Combine(Path.GetTempPath(), "icoview-tests")

    Private answer As String
    Private answered As Integer
    Private typed As String

    ''' <summary>
    ''' Opens Form1 with a timer that answers its modal dialogs, so that none blocks a test: by
    ''' the button that Answering names, else by the first button.
    ''' </summary>
    Function OpenForm() As ICOView.Form1
        Dim f As New ICOView.Form1()
        Dim t As New Timer() With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Modal).ToArray()
                                   answered += 1
                                   For Each box As ComboBox In dialog.Controls.OfType(Of ComboBox)().Where(Function(c) typed IsNot Nothing AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                                       box.Text = typed
                                   Next
                                   dialog.Controls.OfType(Of Button)().First(Function(b) answer Is Nothing OrElse b.Text = answer).PerformClick()
                               Next
                           End Sub
        AddHandler f.Disposed, Sub() t.Dispose()
        t.Start()
        f.Show()
        Return f
    End Function

    Function Run(f As ICOView.Form1, name As String, ParamArray args() As Object) As Object
        Return GetType(ICOView.Form1).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, args)
    End Function

    Function GetField(f As ICOView.Form1, name As String) As Object
        Return GetType(ICOView.Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
    End Function

    Sub SetField(f As ICOView.Form1, name As String, value As Object)
        GetType(ICOView.Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, value)
    End Sub

    Function NewFolder() As String
        Dim folder As String = Path.Combine(InputRoot, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Function WriteFile(folder As String, name As String, bytes() As Byte) As String
        Dim filePath As String = Path.Combine(folder, name)
        File.WriteAllBytes(filePath, bytes)
        Return filePath
    End Function

    ''' <summary>Lists the files and selects the last one, as a click in the list does.</summary>
    Sub Pick(f As ICOView.Form1, ParamArray filePaths() As String)
        Run(f, "addFiles", CObj(filePaths))
        f.lstFiles.SelectedIndex = f.lstFiles.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Runs action; each modal dialog that it opens is answered by a click on the button with this
    ''' text, after typing fileName, if given, into a file dialog. Returns how many were answered.
    ''' </summary>
    Function Answering(button As String, action As Action, Optional fileName As String = Nothing) As Integer
        answer = button
        typed = fileName
        answered = 0
        action()
        answer = Nothing
        Return answered
    End Function

    Function Pixel(f As ICOView.Form1, x As Integer, y As Integer) As Integer
        Return CType(f.PictureBox1.Image, Bitmap).GetPixel(x, y).ToArgb()
    End Function

    ''' <summary>
    ''' A Windows icon (type 1) or cursor (type 2) with one 32-bit image of each size, laid back
    ''' to back after the directory; image n is filled with colours(n).
    ''' </summary>
    Function WindowsIcon(type As Byte, colours() As Color, ParamArray sizes() As Integer) As Byte()
        Dim data As New MemoryStream()
        Dim w As New BinaryWriter(data)
        w.Write(New Byte() {0, 0, type, 0, CByte(sizes.Length), 0})
        Dim offset As Integer = 6 + 16 * sizes.Length
        For Each s As Integer In sizes
            Dim length As Integer = 40 + s * s * 4 + ((s + 31) \ 32) * 4 * s
            w.Write(New Byte() {CByte(s Mod 256), CByte(s Mod 256), 0, 0, 1, 0, 32, 0})
            w.Write(length)
            w.Write(offset)
            offset += length
        Next
        For n As Integer = 0 To sizes.Length - 1
            Dim s As Integer = sizes(n)
            w.Write(40) : w.Write(s) : w.Write(2 * s) : w.Write(CShort(1)) : w.Write(CShort(32))
            w.Write(New Byte(23) {})
            For p As Integer = 1 To s * s
                w.Write(colours(n).ToArgb())
            Next
            w.Write(New Byte(((s + 31) \ 32) * 4 * s - 1) {})
        Next
        Return data.ToArray()
    End Function
End Module
