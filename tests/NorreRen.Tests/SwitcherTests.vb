Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' SwitcherH3C against a switch login played by the test on 127.0.0.1: login, the multicast
''' MACs the cards are given, and the command lines for creating, closing and clearing windows.
''' </summary>
Public Class SwitcherTests
    ''' <summary>
    ''' Accepts one connection, asks for user and password, answers a wrong login with a second
    ''' login prompt, else keeps every line that follows and answers it with the prompt.
    ''' </summary>
    Private Class FakeSwitch
        Implements IDisposable
        Private ReadOnly mListener As New TcpListener(IPAddress.Loopback, 0)
        Private ReadOnly mLines As New List(Of String)
        Public ReadOnly Port As Integer

        Public Sub New(aUser As String, aPassword As String)
            mListener.Start()
            Port = CType(mListener.LocalEndpoint, IPEndPoint).Port
            Dim aThread As New Thread(
                Sub()
                    Try
                        Using aClient = mListener.AcceptTcpClient()
                            Dim aReader As New StreamReader(aClient.GetStream())
                            Dim aWriter As New StreamWriter(aClient.GetStream()) With {.AutoFlush = True}
                            aWriter.Write("Login authentication" & vbCrLf & "Username:")
                            Dim aGotUser = aReader.ReadLine()
                            aWriter.Write("Password:")
                            If aGotUser <> aUser Or aReader.ReadLine() <> aPassword Then
                                aWriter.Write(vbCrLf & "% Login failed!" & vbCrLf & "Username:")
                                aReader.ReadLine()
                                Return
                            End If
                            aWriter.Write(vbCrLf & "<Switch>")
                            Do
                                Dim aLine = aReader.ReadLine()
                                If aLine Is Nothing Then Exit Do
                                SyncLock mLines
                                    mLines.Add(aLine)
                                End SyncLock
                                aWriter.Write(vbCrLf & "[Switch]")
                            Loop
                        End Using
                    Catch ex As Exception
                    End Try
                End Sub)
            aThread.IsBackground = True
            aThread.Start()
        End Sub

        ''' <summary>The lines received once there are aCount of them (at most 5 s).</summary>
        Public Function WaitLines(aCount As Integer) As List(Of String)
            For i = 1 To 100
                SyncLock mLines
                    If mLines.Count >= aCount Then Return New List(Of String)(mLines)
                End SyncLock
                Thread.Sleep(50)
            Next
            SyncLock mLines
                Return New List(Of String)(mLines)
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mListener.Stop()
        End Sub
    End Class

    Private Shared Function NewSwitcher(aPort As Integer, aPassword As String) As SwitcherH3C
        Return New SwitcherH3C With {.IPAddr = "127.0.0.1", .Port = aPort, .UserName = "admin", .Password = aPassword}
    End Function

    ' The start and Switch Settings: the saved settings reach a new switcher, which logs in and
    ' enters system-view.
    <Fact>
    Public Sub Connect_LogsInWithSavedSettings()
        Using aFolder As New TestFolder(), aSwitch As New FakeSwitch("admin", "pw")
            NewSwitcher(aSwitch.Port, "pw").SaveSwitch()
            Dim aSwitcher As New SwitcherH3C
            Dim aChanged As New List(Of String)
            AddHandler aSwitcher.PropertyChanged, Sub(s, e) aChanged.Add(e.PropertyName)
            Assert.True(aSwitcher.Connect())
            Assert.True(aSwitcher.Connected)
            Assert.Contains("Connected", aChanged)
            Assert.Equal({"system-view"}, aSwitch.WaitLines(1))
            aSwitcher.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub Connect_RefusedLoginLeavesDisconnected()
        Using aFolder As New TestFolder(), aSwitch As New FakeSwitch("admin", "pw")
            Dim aSwitcher = NewSwitcher(aSwitch.Port, "wrong")
            Assert.False(aSwitcher.Connect())
            Assert.False(aSwitcher.Connected)
            Assert.False(aSwitcher.SendSockedData("display version", True))
        End Using
    End Sub

    ' MainWindow_Loaded: each stream of each IP input gets its own multicast MAC, in the form
    ' MACToBytes reads, with the multicast bit set, outside the ranges H3C switches refuse.
    <Fact>
    Public Sub AddInputPort_GivesDistinctMulticastMACs()
        Using New TestFolder()
            Dim aSwitcher As New SwitcherH3C
            Dim aMACs As New List(Of String)
            For i = 0 To 1
                aSwitcher.AddInputPort(i + 1, 1, "0011-2233-445" & i, "0011-2233-445" & i)
                aMACs.Add(aSwitcher.GetInputMultiCastMainMACAddr(i))
                aMACs.Add(aSwitcher.GetInputMultiCastSubMACAddr(i))
            Next
            Assert.Equal(4, aMACs.Distinct().Count())
            For Each aMAC In aMACs
                Dim aBytes(5) As Byte
                ModuleGL.MACToBytes(aMAC, aBytes)
                Assert.Equal(aMAC.Replace("-", ""), String.Concat(aBytes.Select(Function(b) b.ToString("x2"))), ignoreCase:=True)
                Assert.Equal(1, aBytes(0) And 1)
                Assert.False(aMAC.StartsWith("0100-5e") Or aMAC.StartsWith("3333-"), aMAC)
            Next
        End Using
    End Sub

    ' PageMain: a window of input 2 (sub stream) over outputs 7 and 8 adds their interfaces to the
    ' multicast MAC the cards of input position 1 were given; closing it removes them.
    <Fact>
    Public Sub ProcessWindow_CreateThenCloseAddsThenRemovesOutputs()
        Using aFolder As New TestFolder(), aSwitch As New FakeSwitch("admin", "pw")
            Dim aSwitcher = NewSwitcher(aSwitch.Port, "pw")
            aSwitcher.PortOffset = 10
            aSwitcher.Vlan = 5
            Assert.True(aSwitcher.Connect())
            Dim aMAC = aSwitcher.GetInputMultiCastSubMACAddr(1)
            Dim aParas(300) As Integer
            aParas(0) = 2 : aParas(1) = 1 : aParas(2) = 5 : aParas(3) = 7 : aParas(4) = 8
            Assert.True(aSwitcher.ProcessWindow(ClassExternal.WindowOperation.enumCreate, aParas))
            Assert.True(aSwitcher.ProcessWindow(ClassExternal.WindowOperation.enumClose, aParas))
            Assert.Equal({"system-view",
                          "mac-address multicast " & aMAC & " interface GigabitEthernet1/0/17 vlan 5",
                          "mac-address multicast " & aMAC & " interface GigabitEthernet1/0/18 vlan 5",
                          "undo mac-address multicast " & aMAC & " interface GigabitEthernet1/0/17 vlan 5",
                          "undo mac-address multicast " & aMAC & " interface GigabitEthernet1/0/18 vlan 5"},
                         aSwitch.WaitLines(5))
            aSwitcher.Disconnect()
        End Using
    End Sub

    ' Close All: nothing is sent (and nothing thrown) while the switch is not connected; once
    ' connected, both streams of every registered input are cleared.
    <Fact>
    Public Sub ProcessWindow_CloseAllClearsEveryInput()
        Using aFolder As New TestFolder(), aSwitch As New FakeSwitch("admin", "pw")
            Dim aSwitcher = NewSwitcher(aSwitch.Port, "pw")
            aSwitcher.AddInputPort(3, 1, "0011-2233-4455", "0011-2233-4455")
            Assert.False(aSwitcher.ProcessWindow(ClassExternal.WindowOperation.enumCloseAll, Nothing))
            Assert.True(aSwitcher.Connect())
            Assert.True(aSwitcher.ProcessWindow(ClassExternal.WindowOperation.enumCloseAll, Nothing))
            Assert.Equal({"system-view",
                          "undo mac-address multicast " & aSwitcher.GetInputMultiCastMainMACAddr(2) & " vlan 1",
                          "undo mac-address multicast " & aSwitcher.GetInputMultiCastSubMACAddr(2) & " vlan 1"},
                         aSwitch.WaitLines(3))
            aSwitcher.Disconnect()
        End Using
    End Sub
End Class
