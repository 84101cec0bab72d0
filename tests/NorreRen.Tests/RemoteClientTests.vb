Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' The remote-client service, started with the calls of MainWindow_Loaded under WITH_SERVER and
''' bound to 127.0.0.1 (UDP 1700, TCP 1500 + slot). It runs on an instance of its own: ModuleGL's
''' DeviceRegistered handler on mClassTCPMessage loads ClassWinpCAP (WPF types), which on Linux
''' ends the slot's worker before it accepts; and its ReceivedCms handler writes every frame to
''' mListMessage, a WPF ListBox, so the replies to client commands are not tested here.
''' The service has no stop: it is started once and runs until the tests end.
''' </summary>
Public Class RemoteClientTests
    Private Shared mService As ClassTCPUDPMessage

    Private Shared Function StartService() As ClassTCPUDPMessage
        ' Its workers never end: started under xunit's context, the test would wait for them.
        Dim aContext As SynchronizationContext = SynchronizationContext.Current
        SynchronizationContext.SetSynchronizationContext(Nothing)
        Dim aService As New ClassTCPUDPMessage
        aService.LocalIPAddr = "127.0.0.1"
        aService.WorkAsServerMode = True
        aService.InitalizeUDPTCP()
        SynchronizationContext.SetSynchronizationContext(aContext)
        Thread.Sleep(300)
        Return aService
    End Function

    ''' <summary>Registers as a PC client over UDP and returns the server's reply.</summary>
    Private Shared Function Register() As Byte()
        If mService Is Nothing Then mService = StartService()
        Using aUdp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            aUdp.Client.ReceiveTimeout = 2000
            Dim aRequest() As Byte = {&H4F, &H64, &H69, &H6E, 16, 0, 0, ModuleGL.ClientType.enumPC, 0, 0, 0, 0, 0, 0, 0, 0}
            For aTry As Integer = 1 To 3
                aUdp.Send(aRequest, aRequest.Length, New IPEndPoint(IPAddress.Loopback, 1700))
                Try
                    Dim aFrom As New IPEndPoint(IPAddress.Any, 0)
                    Return aUdp.Receive(aFrom)
                Catch ex As SocketException
                End Try
            Next
        End Using
        Throw New TimeoutException("no registration reply")
    End Function

    ''' <summary>Connects to the TCP port of a registration reply; returns when the slot has the client.</summary>
    Private Shared Function Connect(ByVal Reply() As Byte) As TcpClient
        Dim aPort As Integer = Reply(11) Or (CInt(Reply(12)) << 8)
        Dim aClient As New TcpClient()
        aClient.Connect(IPAddress.Loopback, aPort)
        aClient.GetStream().ReadTimeout = 3000
        Dim aUntil As Date = Now.AddSeconds(3)
        Do Until mService.mTCPMessage(aPort - 1500).Connected OrElse Now > aUntil
            Thread.Sleep(20)
        Loop
        Assert.True(mService.mTCPMessage(aPort - 1500).Connected)
        Return aClient
    End Function

    ''' <summary>The first Count bytes the client receives (fewer if the service closes).</summary>
    Private Shared Function ReadBytes(ByVal Client As TcpClient, ByVal Count As Integer) As Byte()
        Dim aBytes(Count - 1) As Byte
        Dim aRead As Integer = 0
        Do While aRead < Count
            Dim aCount As Integer = Client.GetStream().Read(aBytes, aRead, Count - aRead)
            If aCount = 0 Then Exit Do
            aRead += aCount
        Loop
        Return aBytes
    End Function

    <Fact>
    Public Sub RegistrationGivesATcpSlotWhoseFramesRaiseReceivedCms()
        Using New TestFolder()
            Dim aReply() As Byte = Register()
            Dim aPort As Integer = aReply(11) Or (CInt(aReply(12)) << 8)
            Assert.InRange(aPort, 1500, 1504)
            Assert.Equal(New Byte() {&H4F, &H64, &H69, &H6E, &H10, 0, 0, 127, 0, 0, 1, aPort And 255, aPort >> 8, 0, 0, 0}, aReply)
            Dim aGot As String = Nothing
            Dim aDone As New ManualResetEventSlim()
            Dim aHandler As ClassTCPUDPMessage.ReceivedCmsEventHandler =
                Sub(Index, Length, Paras)
                    aGot = Index & ":" & BitConverter.ToString(Paras, 0, Length)
                    aDone.Set()
                End Sub
            AddHandler mService.ReceivedCms, aHandler
            Try
                Using aClient As TcpClient = Connect(aReply)
                    ' GET_SCENELIST: "Odin", length 8, command 14, closing 00.
                    aClient.GetStream().Write(New Byte() {&H4F, &H64, &H69, &H6E, 8, 0, &H14, 0}, 0, 8)
                    Assert.True(aDone.Wait(3000))
                End Using
            Finally
                RemoveHandler mService.ReceivedCms, aHandler
            End Try
            Assert.Equal((aPort - 1500) & ":4F-64-69-6E-08-00-14-00", aGot)
        End Using
    End Sub

    ''' <summary>
    ''' Each frame reaches ReceivedCms with its own bytes: a frame read while the handler of the
    ''' one before still runs does not change what that handler holds.
    ''' </summary>
    <Fact>
    Public Sub FramesReadWhileAHandlerRunsKeepTheirBytes()
        Dim aGot As New List(Of String)
        Dim aSecond As New ManualResetEventSlim()
        Dim aDone As New CountdownEvent(2)
        Dim aHandler As ClassTCPUDPMessage.ReceivedCmsEventHandler =
            Sub(Index, Length, Paras)
                If Paras(7) = 2 Then aSecond.Set() Else aSecond.Wait(3000)
                SyncLock aGot
                    aGot.Add(BitConverter.ToString(Paras, 0, Length))
                End SyncLock
                aDone.Signal()
            End Sub
        Using aClient As TcpClient = Connect(Register())
            AddHandler mService.ReceivedCms, aHandler
            Try
                ' SCENE_RUN of scene 1, then of scene 2.
                aClient.GetStream().Write(New Byte() {&H4F, &H64, &H69, &H6E, 9, 0, &H53, 1, 0}, 0, 9)
                Thread.Sleep(200)
                aClient.GetStream().Write(New Byte() {&H4F, &H64, &H69, &H6E, 9, 0, &H53, 2, 0}, 0, 9)
                Assert.True(aDone.Wait(3000))
            Finally
                RemoveHandler mService.ReceivedCms, aHandler
            End Try
        End Using
        Assert.Equal({"4F-64-69-6E-09-00-53-01-00", "4F-64-69-6E-09-00-53-02-00"}, aGot.OrderBy(Function(x) x))
    End Sub

    ''' <summary>A MyTcpClient reads and writes on the stream of the client it is given.</summary>
    <Fact>
    Public Sub MyTcpClientReadsAndSendsOnItsClient()
        Dim aListener As New TcpListener(IPAddress.Loopback, 0)
        aListener.Start()
        Try
            Using aPeer As New TcpClient()
                aPeer.Connect(IPAddress.Loopback, CType(aListener.LocalEndpoint, IPEndPoint).Port)
                aPeer.GetStream().ReadTimeout = 3000
                ' Its worker reads until the peer closes: started outside xunit's context, as in StartService.
                Dim aContext As SynchronizationContext = SynchronizationContext.Current
                SynchronizationContext.SetSynchronizationContext(Nothing)
                Dim aClient As New ClassTCPUDPMessage.MyTcpClient(aListener.AcceptTcpClient())
                SynchronizationContext.SetSynchronizationContext(aContext)
                Dim aGot As String = Nothing
                Dim aDone As New ManualResetEventSlim()
                AddHandler aClient.ReceivedCms, Sub(Index, Length, Paras)
                                                    aGot = BitConverter.ToString(Paras, 0, Length)
                                                    aDone.Set()
                                                End Sub
                aPeer.GetStream().Write(New Byte() {1, 2, 3}, 0, 3)
                Assert.True(aDone.Wait(3000))
                Assert.Equal("01-02-03", aGot)
                Assert.True(aClient.SendTCPData(New Byte() {4, 5}, 0, 2))
                Assert.Equal(New Byte() {4, 5}, ReadBytes(aPeer, 2))
            End Using
        Finally
            aListener.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Scene notices reach the connected client as whole frames: the length field counts every
    ''' byte sent, so the next frame starts where it says.
    ''' </summary>
    <Fact>
    Public Sub SceneNoticesAreSentToTheConnectedClient()
        Using New TestFolder()
            Dim aOld As ClassTCPUDPMessage = ModuleGL.mClassTCPMessage
            Using aClient As TcpClient = Connect(Register())
                ModuleGL.mClassTCPMessage = mService
                Try
                    ModuleGL.Service_AddScene(New ClassScenes.Scene With {.SceneNo = 3, .Name = "Hall"})
                    ModuleGL.Service_ReNameScene(3, "Gate")
                Finally
                    ModuleGL.mClassTCPMessage = aOld
                End Try
                Dim aFrames() As Byte = ReadBytes(aClient, 28)
                ' "Odin", length 14, SCENE_ADD (50) or SCENE_RENAME (52), scene 3, the name, its 00, closing 00.
                Assert.Equal(New Byte() {&H4F, &H64, &H69, &H6E, 14, 0, &H50, 3, &H48, &H61, &H6C, &H6C, 0, 0,
                                         &H4F, &H64, &H69, &H6E, 14, 0, &H52, 3, &H47, &H61, &H74, &H65, 0, 0}, aFrames)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A window opened on the wall reaches the connected client as WINDOW_ADD (40): WinID, input
    ''' position, Z order, input, one source with no camera name, the group, the place and the
    ''' panels it covers, low byte first. The length counts every byte sent.
    ''' </summary>
    <Fact>
    Public Sub WindowNoticeIsSentToTheConnectedClient()
        Dim aOld As ClassTCPUDPMessage = ModuleGL.mClassTCPMessage
        ModuleGL.curExternal.InputPoints.Add(New ClassInputPoint With {.Index = 1, .Type = ClassInputPoint.InputPortType.H_HDMI4})
        Try
            Using aClient As TcpClient = Connect(Register())
                ModuleGL.mClassTCPMessage = mService
                ModuleGL.Service_AddWindow(New ClassWindows.Window With {.WinID = &H102, .Index = 0, .UserZIndex = 3, .Input = 0, .PanelGroupID = 1,
                    .Left = &H180, .Top = &H10, .Width = &H280, .Height = &H1E0, .LeftTop = &H11, .RightBottom = &H22})
                Dim aFrame() As Byte = ReadBytes(aClient, 33)
                Assert.Equal(New Byte() {&H4F, &H64, &H69, &H6E, 33, 0, &H40, 2, 1, 0, 0, 3, 0, 0, 1, 0, 0, 1, 0,
                                         &H80, 1, &H10, 0, &H80, 2, &HE0, 1, &H11, 0, &H22, 0}, aFrame.Take(31))
                ' Byte 31 is not written: it keeps what the shared send buffer held.
                Assert.Equal(0, aFrame(32))
            End Using
        Finally
            ModuleGL.mClassTCPMessage = aOld
            ModuleGL.curExternal.InputPoints.Clear()
        End Try
    End Sub
End Class
