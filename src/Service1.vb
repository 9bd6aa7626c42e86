''' <summary>
''' Windows service that starts Work on start and stops it on stop.
''' </summary>
Public Class Service1

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Work.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Work.Stop()
    End Sub
End Class
