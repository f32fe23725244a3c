Imports Microsoft.Win32

Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own empty folder under the temp path, and Dispose deletes it
    ''' along with everything inside it.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' Form1 builds its install path from this variable, so installs land in the temp folder
        ' instead of the real Program Files.
        Environment.SetEnvironmentVariable("ProgramFiles(x86)", dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
        ' Passing False means a missing key is not an error, so tests that never installed still
        ' clean up without throwing.
        MenuExt(True)?.DeleteSubKey("&Open In Firefox", False)
    End Sub

    Private Shared Function MenuExt(Optional writable As Boolean = False) As RegistryKey
        Return Registry.CurrentUser.OpenSubKey("Software\Microsoft\Internet Explorer\MenuExt", writable)
    End Function

    Private Shared Function Registered() As Object
        ' Gives Nothing when either key is absent; otherwise it returns the key's default value,
        ' which holds the registered page path.
        Return MenuExt()?.OpenSubKey("&Open In Firefox")?.GetValue("")
    End Function

    ' Clicks the button through the shown form and returns the text of the message box it opens, then closes that box.
    Private Shared Function Click(form As Form1, text As String) As String
        Dim shown As String = Nothing
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' Any open form other than the test form is taken to be the message box.
                    Dim box = Application.OpenForms.OfType(Of Form).FirstOrDefault(Function(f) f IsNot form)
                    If box Is Nothing Then Return
                    ' The box's text is read from its non-public msgbox_text field through
                    ' reflection.
                    shown = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                    box.Close()
                End Sub
            timer.Start()
            ' PerformClick blocks until the message box closes, so the timer ticks inside that
            ' box's message loop. Single throws unless exactly one button has this text.
            form.Controls.OfType(Of Button).Single(Function(b) b.Text = text).PerformClick()
        End Using
        Return shown
    End Function

    Private Declare Function dup Lib "libc" (fd As Integer) As Integer
    Private Declare Function dup2 Lib "libc" (fd As Integer, fd2 As Integer) As Integer

    Private Shared Function Shown() As Form1
        Dim form As New Form1()
        form.Show()
        Return form
    End Function

    <Fact>
    Public Sub StartShowsThreeButtonsAndIcon()
        Using form = Shown()
            ' Buttons are compared in the order of the Controls collection.
            Assert.Equal({"About", "Uninstall", "Install"}, form.Controls.OfType(Of Button).Where(Function(b) b.Visible).Select(Function(b) b.Text))
            Assert.Equal("Install Open In Firefox - DevSite.example", form.Text)
            Assert.NotNull(form.Icon)
        End Using
    End Sub

    <Fact>
    Public Sub InstallWritesPageAndRegistersIt()
        Using form = Shown()
            Assert.Equal("Installation Complete: Restart Internet Explorer", Click(form, "Install"))
        End Using
        Dim page = Path.Combine(dir, "OpenInFirefox", "fopen.html")
        ' The expected script text holds doubled backslashes, so the installed Firefox path must
        ' appear escaped inside the page.
        Assert.Contains("var sFDPath = '" & dir & "\\Mozilla Firefox\\firefox.exe '", File.ReadAllText(page))
        Assert.Equal(dir & "\OpenInFirefox\fopen.html", Registered())
    End Sub

    <Fact>
    Public Sub UninstallRemovesFolderAndKey()
        Using form = Shown()
            ' Uninstalling before anything is installed still reports completion.
            Assert.Equal("Uninstall complete: Restart Internet Explorer", Click(form, "Uninstall"))
            Click(form, "Install")
            Assert.Equal("Uninstall complete: Restart Internet Explorer", Click(form, "Uninstall"))
        End Using
        Assert.False(Directory.Exists(Path.Combine(dir, "OpenInFirefox")))
        Assert.Null(Registered())
    End Sub

    <Fact>
    Public Sub FailuresAreReported()
        Dim notAFolder = Path.Combine(dir, "file")
        File.WriteAllText(notAFolder, "")
        ' With the base path pointing at a file, no folder can be created under it, so installing
        ' must fail.
        Environment.SetEnvironmentVariable("ProgramFiles(x86)", notAFolder)
        Using form = Shown()
            Assert.StartsWith("Installation failed: ", Click(form, "Install"))
        End Using
        Assert.Null(Registered())
    End Sub

    <Fact>
    Public Sub AboutStartsBrowserStandIn()
        ' The stand-in inherits standard output: point it at a file while About is clicked.
        Dim report = Path.Combine(dir, "stdout")
        ' Saves the current standard output descriptor so it can be restored afterwards.
        Dim saved = dup(1)
        Using output As New FileStream(report, FileMode.Create)
            dup2(output.SafeFileHandle.DangerousGetHandle(), 1)
            Using form = Shown()
                Click(form, "About")
                Assert.True(form.Visible)
            End Using
            ' Standard output is restored before the file stream closes.
            dup2(saved, 1)
        End Using
        ' The launched process writes on its own schedule, so the file is polled for up to ten
        ' seconds.
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.ReadAllText(report).Contains("Browser stand-in opened http://devsite.example"), 10000))
    End Sub
End Class
