' TrackingHelpers.ProxyConfig and RequestTimeout are shared by every request, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' THE TESTS' OWN UNLOCK MANAGER AND THE STAND-IN SERVER THEY TRACK AGAINST
''' </summary>
Friend Module TestSupport

    ''' <summary>
    ''' THE TESTS' OWN HASH ADDITION, BASE64 OF A TEST STRING
    ''' </summary>
    Friend Const HashAdditionText As String = "TESTS OWN HASH ADDITION"

    Friend Function NewUnlockManager() As UnlockManager
        Return New UnlockManager(Convert.ToBase64String(Encoding.ASCII.GetBytes(HashAdditionText)), "SOFTWARE\USPSTrackingTool\Settings")
    End Function

    ''' <summary>
    ''' COMPUTES A KEY THE WAY VERIFYUNLOCKKEY CHECKS IT: NAME, UNDERSCORE, BASE64 SHA1 OF NAME AND ADDITION
    ''' </summary>
    Friend Function ComputeKey(ByVal sName As String) As String
        Return sName & "_" & Convert.ToBase64String(SHA1.HashData(Encoding.UTF8.GetBytes(sName & HashAdditionText)))
    End Function

    Friend Function FreePort() As Integer
        Dim oProbe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oProbe.Start()
        FreePort = CType(oProbe.LocalEndpoint, Net.IPEndPoint).Port
        oProbe.Stop()
    End Function

End Module

''' <summary>
''' STARTS THE STAND-IN WEB TOOLS SERVER ON A FREE LOOPBACK PORT FOR A TEST CLASS
''' </summary>
Public Class WebToolsFixture
    Implements IDisposable

    Friend ReadOnly Port As Integer = FreePort()
    Private moServer As New WebToolsServer(Port)

    Public Sub New()
        moServer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moServer.Stop()
    End Sub

End Class
