Imports MeterMinderPPC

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

End Class
