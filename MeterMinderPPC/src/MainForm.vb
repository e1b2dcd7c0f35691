''' <summary>The program's main window, which Sub Main runs.</summary>
Public Class Form1
    Inherits Form

    Public Sub New()
        Text = "MeterMinder"
    End Sub

End Class
