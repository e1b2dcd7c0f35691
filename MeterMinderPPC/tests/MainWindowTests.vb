''' <summary>
''' Tests that Module1.Main shows a visible window titled "MeterMinder", and that the FindWindowW
''' and SetForegroundWindow wrappers find it and raise it. The first test starts a timer before
''' calling Main. Main blocks in a message loop until the timer's handler records the open form and
''' calls ExitThread.
''' </summary>
Public Class MainWindowTests

    <Fact>
    Public Sub MainOpensTheMeterMinderWindow()
        Dim title As String = Nothing
        Dim visible As Boolean = False
        Dim timer As New Timer With {.Interval = 500}
        AddHandler timer.Tick,
            Sub()
                timer.Stop()
                For Each form As Form In Application.OpenForms
                    title = form.Text
                    visible = form.Visible
                Next
                Application.ExitThread()
            End Sub
        timer.Start()
        Module1.Main()
        Assert.Equal("MeterMinder", title)
        Assert.True(visible)
    End Sub

    <Fact>
    Public Sub FindsTheMainWindowByTitleAndBringsItToTheFront()
        Using form As New Form1()
            form.Show()
            ' DoEvents handles the messages queued by Show before the title lookup runs.
            Application.DoEvents()
            Dim hwnd As Integer = Module1.FindWindowW(Nothing, "MeterMinder")
            Assert.NotEqual(0, hwnd)
            Assert.True(Module1.SetForegroundWindow(hwnd))
            Assert.Equal(0, Module1.FindWindowW(Nothing, "No such window"))
            Assert.False(Module1.SetForegroundWindow(-1))
        End Using
    End Sub

End Class
