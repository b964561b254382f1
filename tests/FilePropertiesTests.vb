Imports System.Runtime.InteropServices

''' <summary>
''' dup(1) keeps a copy of standard output so it can be put back at the end. dup2 then points
''' descriptor 1 at the file. FileShare.ReadWrite lets the polling loop open the same file for
''' reading while this stream holds it for writing.
''' </summary>
Public Class FilePropertiesTests

    <DllImport("libc")>
    Private Shared Function dup(fd As Integer) As Integer
    End Function

    <DllImport("libc")>
    Private Shared Function dup2(oldFd As Integer, newFd As Integer) As Integer
    End Function

    <Fact>
    Public Sub PropertiesAskTheShellForTheFile()
        Dim a = New TestFiles().Text("x").Save("props a.mp3", 1)
        Dim out = Path.Combine(TestFiles.Folder, "shell32.txt")
        Dim lines As String() = {}
        ' The stand-in for shell32 prints each call to standard output, which goes to a file here.
        Dim saved = dup(1)
        Using f As New FileStream(out, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
            dup2(f.SafeFileHandle.DangerousGetHandle().ToInt32(), 1)
            Try
                Call New FilePropertiesDialog().Show(a)
                Dim until = DateTime.Now.AddSeconds(5)
                ' The line can arrive after Show returns, so the file is reread every 50 ms for up
                ' to five seconds. Only lines starting with "ShellExecuteEx:" end the wait, so
                ' other output is ignored.
                Do While lines.Length = 0 AndAlso DateTime.Now < until
                    Threading.Thread.Sleep(50)
                    Using reader As New StreamReader(New FileStream(out, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        lines = reader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("ShellExecuteEx:")).ToArray()
                    End Using
                Loop
            Finally
                ' The restore runs in Finally so that descriptor 1 goes back to the real output
                ' even when Show throws. Without it, later output would keep landing in the file.
                dup2(saved, 1)
            End Try
        End Using
        Assert.Equal({"ShellExecuteEx: properties """ & a & """"}, lines)
    End Sub

End Class
