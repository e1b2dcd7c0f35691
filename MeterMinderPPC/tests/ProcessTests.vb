Imports System.IO

''' <summary>
''' Tests Module1.CreateProcess by launching /bin/sh on a generated script that echoes its arguments
''' into a file, then polling for that file. The tests cover a start that fills in a process id, a
''' missing program that returns False, and a start with Nothing as the ProcessInfo.
''' </summary>
Public Class ProcessTests

    ''' <summary>A shell script that writes its arguments to outFile.</summary>
    Private Shared Function Script(outFile As String) As String
        Dim fileName As String = Path.GetTempFileName()
        ' The script writes to a .tmp name and then renames it, so WaitForText never reads a
        ' half-written file.
        File.WriteAllText(fileName, "echo ""$@"" > " & outFile & ".tmp && mv " & outFile & ".tmp " & outFile & vbLf)
        Return fileName
    End Function

    Private Shared Function WaitForText(fileName As String) As String
        ' Polls 100 times at 50 ms intervals, giving up after about five seconds. The Nothing it
        ' then returns fails the equality assertion.
        For i As Integer = 1 To 100
            If File.Exists(fileName) Then Return File.ReadAllText(fileName).Trim()
            Threading.Thread.Sleep(50)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub StartsAProgramWithItsCommandLine()
        Dim outFile As String = Path.GetTempFileName() & ".out"
        Dim pi As New ProcessInfo()
        ' The command line is the script path followed by the arguments, so "$@" expands to "hello
        ' world".
        Assert.True(Module1.CreateProcess("/bin/sh", Script(outFile) & " hello world", pi))
        Assert.NotEqual(0, pi.ProcessId)
        Assert.Equal("hello world", WaitForText(outFile))
    End Sub

    <Fact>
    Public Sub AMissingProgramGivesFalse()
        Assert.False(Module1.CreateProcess("/no/such/program", "", New ProcessInfo()))
    End Sub

    <Fact>
    Public Sub StartsAProgramWithoutProcessInfo()
        Dim outFile As String = Path.GetTempFileName() & ".out"
        Assert.True(Module1.CreateProcess("/bin/sh", Script(outFile) & " started", Nothing))
        Assert.Equal("started", WaitForText(outFile))
    End Sub

End Class
