Imports System.IO

Public Class Form1

    Private SW As StreamWriter
    ''' <summary>
    ''' getProgramFiles is Shared, so field initializers can call it, and they run in declaration
    ''' order, so this value is set before fullpath below is built from it.
    ''' </summary>
    Private ProgramFiles As String = getProgramFiles()
    Private ProgramFolder As String = "OpenInFirefox"
    Private filename As String = "fopen.html"
    ''' <summary>
    ''' The trailing backslash lets filename be appended directly, giving for example C:\Program
    ''' Files (x86)\OpenInFirefox\fopen.html.
    ''' </summary>
    Private fullpath As String = ProgramFiles & "\" & ProgramFolder & "\"
    ''' <summary>
    ''' The backslashes are doubled because this path goes inside a JavaScript single-quoted string,
    ''' so C:\Program Files becomes C:\\Program Files.
    ''' </summary>
    Private safeProgramFiles = Replace(getProgramFiles(), "\", "\\")
    Dim myFile As New FileInfo(fullpath)
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            ' CreateDirectory succeeds when the folder already exists, and the StreamWriter below
            ' overwrites any earlier file, so installing again replaces the script.
            My.Computer.FileSystem.CreateDirectory(fullpath)
            SW = New StreamWriter(fullpath & filename)
            Using SW
                ' The generated script takes the focused element's href when there is one, and
                ' otherwise the page URL. It turns double quotes into %22, doubles any trailing
                ' backslashes, and starts the browser executable through WScript.Shell, showing an
                ' alert if that fails.
                SW.WriteLine("<html><body><script language=""javascript""><!--" & vbNewLine & _
                "var gsNO_WCRIPT_ERROR='This requires the Windows Scripting Host and Firefox to be installed on your system'; var win = external.menuArguments; var sFile; var element = win.document.activeElement; if (element.href){sFile=element.href;}else{sFile=win.document.URL;}sFile=String(sFile).replace(/""/g,'%22').replace(/(\\+)$/,'$1$1');try{ var WshShell = new ActiveXObject(""WScript.Shell""); var sFDPath = '" & safeProgramFiles & "\\Mozilla Firefox\\firefox.exe '; var oExec = WshShell.run('""' + sFDPath + '"" ""' + sFile + '""', 2);}catch(ex){ win.alert(gsNO_WCRIPT_ERROR)}" & _
                vbNewLine & " --> </script> </body></html>")
                SW.Flush()
                SW.Close()
            End Using

            Dim MyReg As Microsoft.Win32.RegistryKey
            Dim MyKey As Microsoft.Win32.RegistryKey

            ' CreateSubKey opens the key if it already exists, so repeated installs reuse it.
            MyReg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\MenuExt")
            MyKey = MyReg.CreateSubKey("&Open In Firefox")
            ' An empty value name writes the key's default value, which points the menu entry at
            ' the generated file.
            MyKey.SetValue("", fullpath & filename)
            MyKey.Close()
            MyReg.Close()
            MessageBox.Show("Installation Complete: Restart Internet Explorer")
        Catch ex As Exception
            MessageBox.Show("Installation failed: " & ex.Message)
        End Try
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Try
            ' The path has no trailing backslash, but it names the same folder as fullpath.
            If My.Computer.FileSystem.DirectoryExists(ProgramFiles & "\" & ProgramFolder) Then
                My.Computer.FileSystem.DeleteDirectory(ProgramFiles & "\" & ProgramFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
            Dim FindKey As Microsoft.Win32.RegistryKey
            FindKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Internet Explorer\MenuExt", True)
            If FindKey IsNot Nothing Then
                ' Passing False means no exception is raised when the key is missing, so
                ' uninstalling works even if nothing was installed.
                FindKey.DeleteSubKey("&Open In Firefox", False)
                FindKey.Close()
            End If
            MessageBox.Show("Uninstall complete: Restart Internet Explorer")
        Catch ex As Exception
            MessageBox.Show("Uninstall Failed: " & ex.Message)
        End Try
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        System.Diagnostics.Process.Start("http://devsite.example")
    End Sub

    Private Shared Function getProgramFiles() As String
        ' An 8-byte IntPtr means a 64-bit process, and PROCESSOR_ARCHITEW6432 is set for a 32-bit
        ' process on 64-bit Windows. Both cases choose the x86 folder.
        If 8 = IntPtr.Size OrElse (Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"))) Then
            Return Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        End If

        Return Environment.GetEnvironmentVariable("ProgramFiles")
    End Function
End Class
