''' <summary>
''' Entry point that creates an HSPI and passes the arguments to Connect.
''' </summary>
Module Main
    Private gAppAPI As HSPI
    Public oPlugin As plugin = New plugin

    <STAThread()>
    Public Sub Main(args() As String)
        gAppAPI = New HSPI
        gAppAPI.Connect(args)
    End Sub
End Module
