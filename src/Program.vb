''' <summary>
''' The start. With no argument it runs the polling service until the process is stopped; with a
''' request id it processes that request on a thread of its own, since ProcessRequest ends its
''' thread with Thread.Abort, and exits.
''' </summary>
Public Module Program
    Public Sub Main(ByVal args() As String)
        Dim objRequestProcess As New clsRequestProcess()
        If args.Length = 0 Then
            objRequestProcess.ProcessStart()
            Thread.Sleep(Timeout.Infinite)
        Else
            Dim thrdWeb As New Thread(Sub() objRequestProcess.ProcessStartWeb(CInt(args(0))))
            thrdWeb.Start()
            thrdWeb.Join()
        End If
    End Sub
End Module
