Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' ClassExternal against a controller played by the test on 127.0.0.1. Frames follow the table at
''' the top of src/ClassExternal.vb: 7E LEN 00 00 GRP FN [params] CS, CS = FF minus the byte sum.
''' </summary>
Public Class ExternalTests

    ''' <summary>
    ''' Plays the controller's side of the link: it opens a loopback listener on a free port, points
    ''' a new ClassExternal at it, connects, and keeps the accepted socket. The test reads the
    ''' frames ClassExternal sends through that socket and writes its replies back on it.
    ''' </summary>
    Private Class Controller
        Implements IDisposable
        Public ReadOnly External As New ClassExternal
        ''' <summary>
        ''' Port 0 lets the system pick a free port, which the constructor reads back from
        ''' LocalEndpoint. The field is public so that a test can stop it and open a new listener on
        ''' the same port.
        ''' </summary>
        Public ReadOnly mListener As New TcpListener(IPAddress.Loopback, 0)
        Public ReadOnly Client As Socket
        ''' <summary>
        ''' Holds the return value of the last command run by Answer. It is set only after that
        ''' command's task has finished.
        ''' </summary>
        Public Result As Boolean

        Public Sub New()
            mListener.Start()
            External.RemotePort = CType(mListener.LocalEndpoint, IPEndPoint).Port
            ' Connect must succeed before AcceptSocket, which then takes the connection that
            ' Connect opened.
            Assert.True(External.Connect())
            Client = mListener.AcceptSocket()
            ' If an expected frame never arrives, Receive throws after 3000 ms, so the test fails
            ' instead of hanging.
            Client.ReceiveTimeout = 3000
        End Sub

        ''' <summary>
        ''' Receive can return fewer bytes than asked for, so this loops, each time filling from
        ''' offset aDone, until exactly Count bytes are in.
        ''' </summary>
        Public Function Read(ByVal Count As Integer) As Byte()
            Dim aBytes(Count - 1) As Byte
            Dim aDone As Integer = 0
            Do While aDone < Count
                aDone += Client.Receive(aBytes, aDone, Count - aDone, SocketFlags.None)
            Loop
            Return aBytes
        End Function

        Public Function ReadFrame() As Byte()
            ' Byte 1 (LEN) counts the whole frame, start byte and checksum included, so LEN - 2
            ' bytes remain after these two. For Frame(&H60, 1), LEN is 7, so 5 more bytes follow:
            ' 00 00 60 01 19.
            Dim aHead() As Byte = Read(2)
            Return aHead.Concat(Read(aHead(1) - 2)).ToArray()
        End Function

        Public Sub Reply(ParamArray Body() As Byte)
            Client.Send(Frame(Body))
        End Sub

        ''' <summary>Runs Command while answering each of its Count frames with Status.</summary>
        Public Function Answer(ByVal Command As Func(Of Boolean), ByVal Status As Byte, Optional ByVal Count As Integer = 1) As List(Of Byte())
            ' The command waits for its answer on this same socket, so it runs on a pool thread
            ' while this thread reads its frames and replies to them.
            Dim aTask As Task(Of Boolean) = Task.Run(Command)
            Dim aFrames As New List(Of Byte())
            For i As Integer = 1 To Count
                aFrames.Add(ReadFrame())
                ' Each reply echoes the group (byte 4) and function (byte 5) of the frame just
                ' read, then adds Status. In the tests below, Status 0 gives the command True and
                ' Status 1 gives False.
                Reply(aFrames.Last()(4), aFrames.Last()(5), Status)
            Next
            ' Result blocks until the command returns. If the command sends fewer than Count
            ' frames, ReadFrame times out first.
            Result = aTask.Result
            Return aFrames
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            External.ResetSocketBGWorker()
            Client.Close()
            mListener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' Builds a whole frame around Body. LEN is Body.Length + 5, covering 7E, LEN, the two zero
    ''' bytes and the checksum. The checksum is FF minus the low byte of the sum of every byte
    ''' before it. Example Frame(&amp;H60, 1): 7E+07+60+01 = E6, so the frame is 7E 07 00 00 60 01
    ''' 19.
    ''' </summary>
    Private Shared Function Frame(ParamArray Body() As Byte) As Byte()
        Dim aFrame As New List(Of Byte) From {&H7E, CByte(Body.Length + 5), 0, 0}
        aFrame.AddRange(Body)
        ' And &HFF keeps only the low byte of the sum, so the checksum fits in a Byte even when
        ' the sum is over 255.
        aFrame.Add(CByte(&HFF - (aFrame.Sum(Function(b) CInt(b)) And &HFF)))
        Return aFrame.ToArray()
    End Function

    ''' <summary>
    ''' Polls Condition every 10 ms for state that changes some time after a reply is sent rather
    ''' than at once. It fails with "timed out" after 3 s.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim aStart As Date = Now
        Do Until Condition()
            Assert.True((Now - aStart).TotalSeconds < 3, "timed out")
            Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub ConnectAndHeartBeatSetHeartBeatOK()
        Using aController As New Controller()
            Assert.True(aController.External.ExternalConnected)
            ' The expected frame is 7E 07 00 00 60 01 19. The reply 60 01 00 is expected to set
            ' HeartBeatOK, which is polled rather than asserted at once.
            aController.External.SendHeardBeat()
            Assert.Equal(Frame(&H60, 1), aController.ReadFrame())
            aController.Reply(&H60, 1, 0)
            WaitFor(Function() aController.External.HeartBeatOK)
        End Using
    End Sub

    <Fact>
    Public Sub AnsweredCommandsGoOutAsTableFramesAndReturnTheAnswer()
        Using aController As New Controller()
            Dim aFrames = aController.Answer(Function() aController.External.PowerOnOff(True), 0)
            ' 7E+08+60+03+01 = EA, FF-EA = 15.
            Assert.Equal(New Byte() {&H7E, 8, 0, 0, &H60, 3, 1, &H15}, aFrames(0))
            Assert.True(aController.Result)
            ' 93600 s = 00 01 6D A0, high byte first; a refusal gives False.
            aFrames = aController.Answer(Function() aController.External.SetTrialTime(93600), 1)
            Assert.Equal(Frame(&H60, &HE, 1, 0, 1, &H6D, &HA0), aFrames(0))
            Assert.False(aController.Result)
        End Using
    End Sub

    <Fact>
    Public Sub SendBytesWithCSFillsTheLastByte()
        Using aController As New Controller()
            Dim aCmd() As Byte = {&H7E, 8, 0, 0, &H60, &HE, 2, 0}
            ' These 8 bytes are read raw, not through ReadFrame or Answer, because no reply
            ' follows and only the bytes sent are checked.
            aController.External.SendBytesWithCS(aCmd, 8, False)
            ' 7E+08+60+0E+02 = F6, FF-F6 = 09.
            Assert.Equal(New Byte() {&H7E, 8, 0, 0, &H60, &HE, 2, 9}, aController.Read(8))
        End Using
    End Sub

    <Fact>
    Public Sub CardListsRebuildInputAndOutputPoints()
        Using aController As New Controller()
            Dim aExternal As ClassExternal = aController.External
            aExternal.CheckInOutCards(True)
            Assert.Equal(Frame(&H61, 1), aController.ReadFrame())
            ' The reply to 61 01 is a count, 8, followed by one type byte per input. Input 5 (list
            ' position 4) is expected to be IP_CAMERA4, taken from byte 10, with a MAC ending in
            ' 0001.
            aController.Reply(&H61, 1, 8, &H22, &H22, &H22, &H22, &H10, &H10, &H10, &H10)
            WaitFor(Function() aExternal.DataReceived)
            Assert.Equal(8, aExternal.InputPortCount)
            Assert.Equal(5, aExternal.InputPoints(4).Index)
            Assert.Equal(ClassInputPoint.InputPortType.IP_CAMERA4, aExternal.InputPoints(4).Type)
            Assert.Equal("AACD-EF00-0001", aExternal.InputPoints(4).MACAddr)

            ' Cleared so that the next WaitFor waits for the answer to 61 02, not the flag left
            ' set by 61 01.
            aExternal.DataReceived = False
            aExternal.CheckInOutCards(False)
            Assert.Equal(Frame(&H61, 2), aController.ReadFrame())
            ' Two output type bytes, 90 and 80, follow the count. The second is expected to become
            ' output 2, of type IP_HDMI.
            aController.Reply(&H61, 2, 2, &H90, &H80)
            WaitFor(Function() aExternal.DataReceived)
            Assert.Equal(2, aExternal.OutputPoints.Count)
            Assert.Equal(2, aExternal.OutputPoints(1).Index)
            Assert.Equal(ClassOutputPoint.OutputPortType.IP_HDMI, aExternal.OutputPoints(1).Type)
        End Using
    End Sub

    <Fact>
    Public Sub CardNoticesUpdateThePoints()
        Using aController As New Controller()
            Dim aExternal As ClassExternal = aController.External
            aExternal.CheckInOutCards(True)
            aController.ReadFrame()
            aController.Reply(&H61, 1, 4, &H22, &H22, &H22, &H22)
            WaitFor(Function() aExternal.DataReceived)
            ' Notice 61 04 carries an action (1 adds, 2 removes, per the asserts), a card number
            ' and a type. Card 2 takes the count from 4 to 8, then card 1 takes it to 12. The list
            ' is then expected in index order 1 to 12, with inputs 5 to 8 of type H_HDMI4, so card
            ' N covers inputs 4N+1 to 4N+4.
            aController.Reply(&H61, 4, 1, 2, &H10)
            WaitFor(Function() aExternal.InputPortCount = 8)
            aController.Reply(&H61, 4, 1, 1, &H3)
            WaitFor(Function() aExternal.InputPortCount = 12)
            Assert.True(aExternal.InputCardAdded)
            Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12}, aExternal.InputPoints.Select(Function(p) p.Index))
            Assert.Equal(ClassInputPoint.InputPortType.H_HDMI4, aExternal.InputPoints(4).Type)

            ' Removing card 1 is expected to keep its inputs 5 to 8 in the list, marked as not
            ' connected.
            aController.Reply(&H61, 4, 2, 1, &H3)
            WaitFor(Function() aExternal.InputCardRemoved)
            Assert.Equal({True, True, True, True, False, False, False, False, True, True, True, True},
                         aExternal.InputPoints.Select(Function(p) p.PortConnected))
            ' Past input 64 the card number takes two digits of the base MAC.
            aController.Reply(&H61, 4, 1, 16, &H3)
            WaitFor(Function() aExternal.InputPortCount = 16)
            ' Card 16 gives inputs 65 to 68, at list positions 12 to 15 after the 12 earlier
            ' inputs. The first of them is expected to carry MAC AACD-EF00-0010.
            Assert.Equal("AACD-EF00-0010", aExternal.InputPoints(12).MACAddr)
        End Using
    End Sub

    <Fact>
    Public Sub ReceiveSkipsBytesThatStartNoValidFrame()
        Using aController As New Controller()
            Dim aExternal As ClassExternal = aController.External
            Dim aBadBeat() As Byte = Frame(&H60, 1, 0)
            ' Flips the low bit of the checksum, byte 7 of this 8-byte frame, so this heartbeat
            ' answer fails its check.
            aBadBeat(7) = CByte(aBadBeat(7) Xor 1)
            ' The stream holds a stray 55, then a 7E 03 that starts no valid frame, then the
            ' corrupt heartbeat, then a valid 60 02 frame. Only the last is expected to take
            ' effect: HeartBeatOK stays False, ExternalType becomes 5, and the byte 3 sets
            ' FeedbackImageExist and IPCExist but not DistributeExist.
            aController.Client.Send(New Byte() {&H55, &H7E, 3}.Concat(aBadBeat).Concat(Frame(&H60, 2, 5, 3)).ToArray())
            WaitFor(Function() aExternal.DataReceived)
            Assert.False(aExternal.HeartBeatOK)
            Assert.Equal(5, aExternal.ExternalType)
            Assert.True(aExternal.FeedbackImageExist)
            Assert.True(aExternal.IPCExist)
            Assert.False(aExternal.DistributeExist)
        End Using
    End Sub

    <Fact>
    Public Sub LostLinkClearsExternalConnected()
        Using aController As New Controller()
            Dim aNames As New List(Of String)
            ' The event is expected to name "Connected", not "ExternalConnected".
            AddHandler aController.External.PropertyChanged, Sub(s, e) aNames.Add(e.PropertyName)
            aController.Client.Close()
            WaitFor(Function() Not aController.External.ExternalConnected)
            WaitFor(Function() aNames.Contains("Connected"))
        End Using
    End Sub

    <Fact>
    Public Sub ControllerThatComesBackIsReachedAgain()
        Using aController As New Controller()
            ' The listener is stopped before the socket is closed, so nothing accepts a new
            ' connection until the second listener opens on the same RemotePort.
            aController.mListener.Stop()
            aController.Client.Close()
            WaitFor(Function() Not aController.External.ExternalConnected)
            Dim aListener As New TcpListener(IPAddress.Loopback, aController.External.RemotePort)
            aListener.Start()
            Try
                ' The test makes no call to reconnect; it expects ClassExternal to reach the new
                ' listener on its own. It then sends a 60 01 00 heartbeat answer that nothing
                ' asked for.
                WaitFor(Function() aListener.Pending())
                aListener.AcceptSocket().Send(Frame(&H60, 1, 0))
                WaitFor(Function() aController.External.ExternalConnected And aController.External.HeartBeatOK)
            Finally
                aListener.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AddSceneReturnsFalseWhenNotConnected()
        ' This instance never called Connect, and AddScene is expected to return False rather than
        ' throw.
        Assert.False(New ClassExternal().AddScene(3))
    End Sub

    <Fact>
    Public Sub PanelImageDownloadSendsModeSizeAndDataPieces()
        Using aController As New Controller()
            Dim aExternal As ClassExternal = aController.External
            Dim aFrames = aController.Answer(Function() aExternal.SetPanelImageDownloadOnOff(True), 0)
            Assert.Equal(Frame(&H64, 5, 1), aFrames(0))
            aFrames = aController.Answer(Function() aExternal.SetPanelImageSize(1920, 1080), 0)
            ' 1920 is 07 80 and 1080 is 04 38, each sent high byte first.
            Assert.Equal(Frame(&H64, 6, 7, &H80, 4, &H38), aFrames(0))
            Dim aData(399) As Byte
            aData(299) = 7
            ' With Count 2, the 300 data bytes are expected in two frames. The second frame starts
            ' 64 07 00, and data byte 299, set to 7, sits at position 66, just before the checksum
            ' at 67.
            aFrames = aController.Answer(Function() aExternal.SetPanelImageDates(300, aData, 0), 0, 2)
            Assert.True(aController.Result)
            Assert.Equal(248, aFrames(0).Length)
            Assert.Equal(New Byte() {&H64, 7, 0}, aFrames(1).Skip(4).Take(3))
            Assert.Equal(68, aFrames(1).Length)
            Assert.Equal(7, aFrames(1)(66))
        End Using
    End Sub

    <Fact>
    Public Sub SaveThenLoadRestoresSettingsAndPoints()
        Using New TestFolder()
            Dim aSaved As New ClassExternal With {.Select_Port = ClassExternal.enumClassPortType.PORT_RS232, .RemotePort = 4100,
                                                  .ComPort = "COM3", .BaudRate = 9600, .LocalIpAddr = "127.0.0.2", .BackImgOn = True,
                                                  .HasSetTrialTime = True, .FeedbackImageExist = True, .InputBaseMACAddr = "AACD-EF77-0000"}
            aSaved.InputPoints.Add(New ClassInputPoint With {.Index = 1, .Name = "Cam", .Type = ClassInputPoint.InputPortType.IP_CAMERA4,
                                                             .DecoderIPAddr = "127.0.0.1", .Frequency = 4, .PortConnected = False})
            aSaved.OutputPoints.Add(New ClassOutputPoint With {.Index = 1, .PanelID = 34, .Description = "wall",
                                                               .Resolution = ClassOutputPoint.OutputResolutionType.Resolution_1920_1080})
            Assert.True(aSaved.SaveExternal())

            ' Values of several types are compared as strings, so one Assert.Equal checks each
            ' group of settings.
            Dim aLoaded As New ClassExternal
            Assert.True(aLoaded.LoadExternal())
            Assert.Equal(ClassExternal.enumClassPortType.PORT_RS232, aLoaded.Select_Port)
            Assert.Equal({"4100", "COM3", "9600", "127.0.0.2", "AACD-EF77-0000"},
                         {aLoaded.RemotePort.ToString, aLoaded.ComPort, aLoaded.BaudRate.ToString, aLoaded.LocalIpAddr, aLoaded.InputBaseMACAddr})
            Assert.True(aLoaded.BackImgOn And aLoaded.HasSetTrialTime And aLoaded.FeedbackImageExist)
            Dim aInput As ClassInputPoint = aLoaded.InputPoints.Single()
            Assert.Equal({"Cam", "127.0.0.1", "4", "False", "IP_CAMERA4"},
                         {aInput.Name, aInput.DecoderIPAddr, aInput.Frequency.ToString, aInput.PortConnected.ToString, aInput.Type.ToString})
            Dim aOutput As ClassOutputPoint = aLoaded.OutputPoints.Single()
            Assert.Equal({"34", "wall", "Resolution_1920_1080"}, {aOutput.PanelID.ToString, aOutput.Description, aOutput.Resolution.ToString})
        End Using
    End Sub
End Class
