' STAND-IN FOR THE POSTAL WEB TOOLS TRACKING SERVER (TRACKV2): STARTS WEBTOOLSSERVER ON THE PORT
' GIVEN AS THE FIRST ARGUMENT AND RUNS UNTIL STOPPED.

Module Program

    Function Main(ByVal args() As String) As Integer
        Dim iPort As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), iPort) Then
            Console.Error.WriteLine("USAGE: USPSWebTools PORT")
            Return 1
        End If
        Dim oServer As New WebToolsServer(iPort)
        oServer.Start()
        Console.WriteLine("USPS WEB TOOLS STAND-IN LISTENING ON PORT " & iPort)
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

End Module
