''' <summary>
''' The start. With no argument it runs the polling service until the process is stopped; with a
''' request id it processes that request and exits.
''' </summary>
Public Module Program
    Public Sub Main(ByVal args() As String)
        Dim objRequestProcess As New clsRequestProcess()
        If args.Length = 0 Then
            objRequestProcess.ProcessStart()
            Thread.Sleep(Timeout.Infinite)
        Else
            objRequestProcess.ProcessStartWeb(CInt(args(0)))
        End If
    End Sub
End Module
