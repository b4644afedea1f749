Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' The tests share the library's process-wide state (settings, MasterConnectionInfo): run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the licence-server stand-in once, on a free port of 127.0.0.1, and points the library's
''' licence service URL setting at it. Calls lists what the stand-in answered.
''' </summary>
Public Module StandIn
    Public ReadOnly Calls As New List(Of String)
    Private server As LicenceServer.LicenceServer

    Public Sub Start()
        If server IsNot Nothing Then Return
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = LicenceServer.LicenceServer.Start(port)
        server.Log = Sub(line)
                         SyncLock Calls
                             Calls.Add(line)
                         End SyncLock
                     End Sub
        Global.My.MySettings.Default("BravaVio_LanteRia_LanteRia") = server.Url
    End Sub

    Public Function NewLicence(ByVal Mode As BravaVio.LicensingMode, Optional ByVal AllowTrial As Boolean = True) As BravaVio
        Start()
        Return New BravaVio("PrinoLio", Mode, TimeSpan.FromDays(365), AllowTrial, TimeSpan.FromDays(30))
    End Function
End Module
