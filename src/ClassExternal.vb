Imports System.IO
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Threading
' Frame table of the controller link. The controller's stand-in (stubs/Controller/Program.vb) uses
' the same codes.
' Every frame is 7E LEN 00 00 GRP FN [params] CS. LEN counts every byte of the frame, CS included.
' CS is &HFF minus the low byte of the sum of all bytes before it, the rule of the card frames in
' ClassWinpCAP. Values wider than a byte go high byte first. The controller answers each command
' with 7E 08 00 00 GRP FN ST CS (ST 00 done, 01 refused), or with the reply given here.
'  GRP FN  member                         params                                   reply
'  60  01  SendHeardBeat                  -                                        60 01 00
'  60  02  GetDeviceType                  -                                        60 02 type flags (bit0 feedback
'                                                                                  cards, bit1 IP camera cards,
'                                                                                  bit2 distributed inputs)
'  60  03  PowerOnOff                     01 on / 00 off
'  60  04  SetRS232OutputOnOff            01 on / 00 off
'  60  0E  trial time (SetTrialTime,      00 close, 01 seconds(4) set, 02 ask      ask: 60 0E 02 seconds(4)
'          MainWindow)
'  61  01  CheckInOutCards(True)          -                                        61 01 N code x N, one card code
'                                                                                  per input, four inputs a card
'  61  02  CheckInOutCards(False)         -                                        61 02 N code x N, one per output
'  61  03  GetIPCardIPAddr                card                                     61 03 card a b c d
'  61  04  (sent by the controller)       event (01 card added, 02 removed, 03 re-inserted) card code
'  61  05  SetInputCardImageOnOff         port(2) 01/00                            (port FFFF = all cards)
'  61  06  SetInputCardImageSelfMAC       port(2) MAC(6)
'  61  07  SetInputCardImageFeedBackMAC   port(2) MAC(6) of this PC's card on LocalIpAddr
'  61  08  SetInputCardMenuCmd            port(2) menu
'  62  01  ProcessWindow enumCreate       WinID(2) input(2) LeftTop RightBottom X(2) Y(2) W(2) H(2)
'  62  02  ProcessWindow enumMove         as enumCreate
'  62  03  ProcessWindow enumClose        WinID(2)
'  62  04  ProcessWindow enumCloseAll     -
'  62  05  ChangeWinSource                WinID(2) input(2)
'  62  06  QuickOpenWindows               input(2)
'  62  07  SetOutputCardPartWindow        WinID(2) left(2) top(2) width(2) height(2)
'  63  01  AddScene                       scene
'  63  02  DelScene                       scene
'  63  03  RunScene                       scene
'  64  01  PanelBackImageOnOff            01/00
'  64  02  FormatBackImage                -
'  64  03  PanelAddress                   01 4-bit columns / 00 5-bit columns
'  64  04  DownLoadConfigure              count position PanelID resolution, one frame per panel
'  64  05  SetPanelImageDownloadOnOff     01/00
'  64  06  SetPanelImageSize              width(2) height(2)
'  64  07  SetPanelImageDates             flag data, at most 240 data bytes a frame
'  65  01  OverTextOnOff                  port(2) 01/00
'  65  02  OverTextDownload               input(2) text (UTF-8, at most 240 bytes)
'  65  03  OverTextPos                    port(2) X(2) Y(2)
'  65  04  OverTextColor                  port(2) R G B A
'  66  01  SetLEDDownloadOnOff            01/00
'  66  02  SetLEDSize                     width(2) height(2)
'  66  03  SetLEDImageDates               flag data, at most 240 data bytes a frame
'  66  04  SetLEDColor                    Y U V
'  66  05  SetLEDScrollTime               time(2)
' Raw bytes for panels, matrices and remote clients go out unchanged through SendBytesByPass.

''' <summary>
''' The link to the wall controller, over TCP (PORT_Intranet) or a serial port (PORT_RS232), with
''' the input and output points it reports. Replies are read on a BackgroundWorker: answers to
''' commands are taken on that thread, so that a command can wait for its answer on the UI thread,
''' and every other reply is parsed in ProgressChanged, on the thread that called Connect.
''' </summary>
Public Class ClassExternal
    Implements INotifyPropertyChanged

    Public Enum enumClassPortType
        PORT_Intranet = 0
        PORT_RS232 = 1
    End Enum
    Public Enum WindowOperation
        enumCreate = 0
        enumMove = 1
        enumClose = 2
        enumCloseAll = 3
    End Enum

    Private Enum enumFrame
        HeartBeat = &H6001
        DeviceType = &H6002
        Power = &H6003
        RS232Output = &H6004
        TrialTime = &H600E
        InputCards = &H6101
        OutputCards = &H6102
        IPCardAddr = &H6103
        CardNotice = &H6104
        InputImageOnOff = &H6105
        InputImageSelfMAC = &H6106
        InputImageFeedBackMAC = &H6107
        InputMenuCmd = &H6108
        WindowCreate = &H6201
        WindowMove = &H6202
        WindowClose = &H6203
        WindowCloseAll = &H6204
        WindowSource = &H6205
        QuickOpen = &H6206
        PartWindow = &H6207
        SceneAdd = &H6301
        SceneDel = &H6302
        SceneRun = &H6303
        PanelImageOnOff = &H6401
        PanelImageFormat = &H6402
        PanelAddr = &H6403
        PanelConfigure = &H6404
        PanelImageDownload = &H6405
        PanelImageSize = &H6406
        PanelImageData = &H6407
        OverTextOn = &H6501
        OverTextText = &H6502
        OverTextPosition = &H6503
        OverTextColour = &H6504
        LEDDownload = &H6601
        LEDImageSize = &H6602
        LEDImageData = &H6603
        LEDColour = &H6604
        LEDScroll = &H6605
    End Enum

    Private Const ANSWER_TIMEOUT As Integer = 1000
    Private Const CONNECT_TIMEOUT As Integer = 2000
    Private Const RETRY_WAIT As Integer = 1000
    ' ProgressChanged codes of the receive worker besides 0, a frame.
    Private Const LINK_UP As Integer = 1
    Private Const LINK_LOST As Integer = 2
    Private Const MAX_DATA_PIECE As Integer = 240
    Private Const INPUTS_PER_CARD As Integer = 4

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event DataSended(ByVal strMessage As String)

    ''' <summary>
    ''' The controller socket in PORT_Intranet mode, Nothing otherwise. PageMain.ProcessBatch sends
    ''' on it directly.
    ''' </summary>
    Public mSocket As Socket
    Private mSerialLink As Object
    Private WithEvents mReceiveBGWorker As BackgroundWorker
    Private mSendLock As New Object
    Private mCommandLock As New Object
    Private mAwaitCode As Integer = -1
    Private mAwaitStatus As Integer = -1

    Private mInputPoints As New ObservableCollection(Of ClassInputPoint)
    Private mOutputPoints As New ObservableCollection(Of ClassOutputPoint)
    Private mInputBaseMACAddr As String
    Private mExternalConnected As Boolean
    Private mNetPortsObtained As Boolean
    Private mIntranetInputUse(MAX_INPUT_NETPORT - 1) As Boolean
    Private mIntranetInputIndex(MAX_INPUT_NETPORT - 1) As Integer
    Private mNIXWinpCAPIndex(MAX_INPUT_NETPORT - 1) As Integer

    Public Property Select_Port As enumClassPortType
    ''' <summary>The controller's address and TCP port.</summary>
    Public Property RemoteIpAddr As String
    Public Property RemotePort As Integer
    Public Property ComPort As String
    Public Property BaudRate As Integer
    ''' <summary>This PC's address on the controller LAN.</summary>
    Public Property LocalIpAddr As String
    Public Property OutputBaseMACAddr As String
    Public Property ExternalType As Integer
    Public Property ExternalExist As Boolean
    Public Property IPCExist As Boolean
    Public Property DistributeExist As Boolean
    Public Property FeedbackImageExist As Boolean
    Public Property BackImgOn As Boolean
    Public Property HasSetTrialTime As Boolean
    ''' <summary>Preview mode: ProcessWindow and ChangeWinSource send nothing until it is off.</summary>
    Public Property PreMode As Boolean
    Public Property ExternalBusy As Boolean
    Public Property DataReceived As Boolean
    Public Property HeartBeatOK As Boolean
    Public Property InputCardAdded As Boolean
    Public Property InputCardRemoved As Boolean
    Public Property InputCardReInsert As Boolean

    Public ReadOnly Property InputPoints As ObservableCollection(Of ClassInputPoint)
        Get
            Return mInputPoints
        End Get
    End Property
    Public ReadOnly Property OutputPoints As ObservableCollection(Of ClassOutputPoint)
        Get
            Return mOutputPoints
        End Get
    End Property
    Public ReadOnly Property InputPortCount As Integer
        Get
            Return mInputPoints.Count
        End Get
    End Property

    ''' <summary>
    ''' Setting it, even to the same value, gives every input its MAC address again from the base:
    ''' one address per card of four inputs, as ClassInputPoint.New derives it.
    ''' </summary>
    Public Property InputBaseMACAddr As String
        Get
            Return mInputBaseMACAddr
        End Get
        Set(ByVal value As String)
            mInputBaseMACAddr = value
            For Each aPoint As ClassInputPoint In mInputPoints
                aPoint.MACAddr = InputMAC(aPoint.Index)
                aPoint.SubMACAddr = aPoint.MACAddr
            Next
            NotifyPropertyChanged("InputBaseMACAddr")
        End Set
    End Property

    Public ReadOnly Property ExternalConnected As Boolean
        Get
            Return mExternalConnected
        End Get
    End Property
    Public ReadOnly Property NetPortsObtained As Boolean
        Get
            Return mNetPortsObtained
        End Get
    End Property
    Public ReadOnly Property IntranetInputUse(ByVal Index As Integer) As Boolean
        Get
            If Index < MAX_INPUT_NETPORT Then Return mIntranetInputUse(Index)
            Return mIntranetInputUse(0)
        End Get
    End Property
    Public ReadOnly Property IntranetInputIndex(ByVal Index As Integer) As Integer
        Get
            If Index < MAX_INPUT_NETPORT Then Return mIntranetInputIndex(Index)
            Return mIntranetInputIndex(0)
        End Get
    End Property
    Public ReadOnly Property NIXWinpCAPIndex(ByVal Index As Integer) As Integer
        Get
            If Index < MAX_INPUT_NETPORT Then Return mNIXWinpCAPIndex(Index)
            Return mNIXWinpCAPIndex(0)
        End Get
    End Property
    ''' <summary>
    ''' Cumulative end of the inputs served by capture card slot Index. GetNetPorts uses one card,
    ''' slot 0, for every input, so each slot ends at the last input.
    ''' </summary>
    Default Public ReadOnly Property Input_Port(ByVal Index As Integer) As Integer
        Get
            Return mInputPoints.Count
        End Get
    End Property

    Public Sub New()
        SetDefaults()
    End Sub

    Private Sub SetDefaults()
        Select_Port = enumClassPortType.PORT_Intranet
        RemoteIpAddr = "127.0.0.1"
        RemotePort = 5000
        ComPort = "COM1"
        BaudRate = 115200
        LocalIpAddr = "127.0.0.1"
        mInputBaseMACAddr = "AACD-EF00-0000"
        OutputBaseMACAddr = "AACD-EF01-0000"
        ExternalType = 0
        ExternalExist = False
        IPCExist = False
        DistributeExist = False
        FeedbackImageExist = False
        BackImgOn = False
        HasSetTrialTime = False
    End Sub

    Private Sub NotifyPropertyChanged(Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Sub SetConnected(ByVal value As Boolean)
        If mExternalConnected <> value Then
            mExternalConnected = value
            NotifyPropertyChanged("Connected")
        End If
    End Sub

    Private Function InputMAC(ByVal Index As Integer) As String
        If Index > 64 Then
            Return Left(mInputBaseMACAddr, 12) & Hex((Index - 1) \ INPUTS_PER_CARD)
        End If
        Return Left(mInputBaseMACAddr, 13) & Hex((Index - 1) \ INPUTS_PER_CARD)
    End Function

#Region "Link"
    ''' <summary>
    ''' Opens the link chosen by Select_Port and starts the worker that receives on it. Returns False
    ''' when the controller cannot be reached; the worker then tries again every RETRY_WAIT ms, as
    ''' it does after the link is lost, until it is reached or ResetSocketBGWorker stops it.
    ''' </summary>
    Public Function Connect() As Boolean
        If mExternalConnected Then Return True
        If mReceiveBGWorker IsNot Nothing Then ResetSocketBGWorker()
        Dim aLink As Object = OpenLink()
        mReceiveBGWorker = New BackgroundWorker
        mReceiveBGWorker.WorkerSupportsCancellation = True
        mReceiveBGWorker.WorkerReportsProgress = True
        mReceiveBGWorker.RunWorkerAsync(aLink)
        If aLink Is Nothing Then Return False
        TakeLink(aLink)
        Return True
    End Function

    ''' <summary>Opens the link chosen by Select_Port; Nothing when it cannot be opened.</summary>
    Private Function OpenLink() As Object
        Dim aSocket As Socket = Nothing
        Try
            If Select_Port = enumClassPortType.PORT_RS232 Then Return OpenSerial()
            aSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Dim aResult As IAsyncResult = aSocket.BeginConnect(RemoteIpAddr, RemotePort, Nothing, Nothing)
            If Not aResult.AsyncWaitHandle.WaitOne(CONNECT_TIMEOUT) Then
                aSocket.Close()
                Return Nothing
            End If
            aSocket.EndConnect(aResult)
            Return aSocket
        Catch ex As Exception
            If aSocket IsNot Nothing Then aSocket.Close()
            Return Nothing
        End Try
    End Function

    Private Sub TakeLink(ByVal Link As Object)
        If TypeOf Link Is Socket Then mSocket = CType(Link, Socket) Else mSerialLink = Link
        SetConnected(True)
    End Sub

    Private Shared Sub CloseLink(ByVal Link As Object)
        Try
            If TypeOf Link Is Socket Then CType(Link, Socket).Close() Else CloseSerial(Link)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stops the receive worker and closes the link, so that Connect starts afresh.
    ''' </summary>
    Public Sub ResetSocketBGWorker()
        If mReceiveBGWorker IsNot Nothing Then
            mReceiveBGWorker.CancelAsync()
            mReceiveBGWorker = Nothing
        End If
        Try
            If mSocket IsNot Nothing Then mSocket.Close()
            If mSerialLink IsNot Nothing Then CloseSerial(mSerialLink)
        Catch ex As Exception
        End Try
        mSocket = Nothing
        mSerialLink = Nothing
        SetConnected(False)
    End Sub

    Private Function OpenSerial() As Object
        Dim aPort As New System.IO.Ports.SerialPort(ComPort, BaudRate)
        aPort.Open()
        Return aPort
    End Function
    Private Shared Sub CloseSerial(ByVal Link As Object)
        CType(Link, System.IO.Ports.SerialPort).Close()
    End Sub
    Private Shared Sub WriteSerial(ByVal Link As Object, ByVal Buff() As Byte, ByVal Length As Integer)
        CType(Link, System.IO.Ports.SerialPort).Write(Buff, 0, Length)
    End Sub
    ''' <summary>Returns the bytes read, 0 when none waits, -1 when the port was closed.</summary>
    Private Shared Function ReadSerial(ByVal Link As Object, ByVal Buff() As Byte) As Integer
        Dim aPort As System.IO.Ports.SerialPort = CType(Link, System.IO.Ports.SerialPort)
        If Not aPort.IsOpen Then Return -1
        If aPort.BytesToRead = 0 Then
            Thread.Sleep(10)
            Return 0
        End If
        Return aPort.Read(Buff, 0, Math.Min(aPort.BytesToRead, Buff.Length))
    End Function
    ''' <summary>Returns the bytes read, 0 when none came within 10 ms, -1 when the peer closed.</summary>
    Private Shared Function ReadSocket(ByVal aSocket As Socket, ByVal Buff() As Byte) As Integer
        If Not aSocket.Poll(10000, SelectMode.SelectRead) Then Return 0
        Dim aLength As Integer = aSocket.Receive(Buff)
        If aLength = 0 Then Return -1
        Return aLength
    End Function

    Private Sub mReceiveBGWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mReceiveBGWorker.DoWork
        Dim aWorker As BackgroundWorker = CType(sender, BackgroundWorker)
        Dim aLink As Object = e.Argument
        Dim aBytes(1023) As Byte
        Dim aReceived As New List(Of Byte)
        Dim aLength As Integer
        Do While Not aWorker.CancellationPending
            If aLink Is Nothing Then
                Thread.Sleep(RETRY_WAIT)
                If Not aWorker.CancellationPending Then aLink = OpenLink()
                If aLink IsNot Nothing Then aWorker.ReportProgress(LINK_UP, aLink)
                Continue Do
            End If
            Try
                If TypeOf aLink Is Socket Then
                    aLength = ReadSocket(CType(aLink, Socket), aBytes)
                Else
                    aLength = ReadSerial(aLink, aBytes)
                End If
            Catch ex As Exception
                aLength = -1
            End Try
            If aLength < 0 Then
                CloseLink(aLink)
                aLink = Nothing
                aReceived.Clear()
                aWorker.ReportProgress(LINK_LOST)
                Continue Do
            End If
            For i As Integer = 0 To aLength - 1
                aReceived.Add(aBytes(i))
            Next
            TakeFrames(aReceived, aWorker)
        Loop
        If aLink IsNot Nothing Then CloseLink(aLink)
    End Sub

    ''' <summary>
    ''' A worker ends by itself only on an error of its own. A worker already replaced by
    ''' ResetSocketBGWorker no longer raises this event.
    ''' </summary>
    Private Sub mReceiveBGWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mReceiveBGWorker.RunWorkerCompleted
        If sender Is mReceiveBGWorker Then ResetSocketBGWorker()
    End Sub

    Private Sub mReceiveBGWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles mReceiveBGWorker.ProgressChanged
        Select Case e.ProgressPercentage
            Case LINK_UP
                TakeLink(e.UserState)
            Case LINK_LOST
                mSocket = Nothing
                mSerialLink = Nothing
                SetConnected(False)
            Case Else
                ParseReply(CType(e.UserState, Byte()))
        End Select
    End Sub

    ''' <summary>
    ''' Cuts complete frames with a valid checksum off the front of Received; a byte that starts
    ''' no such frame is dropped.
    ''' </summary>
    Private Sub TakeFrames(ByVal Received As List(Of Byte), ByVal Worker As BackgroundWorker)
        Do While Received.Count >= 2
            If Received(0) <> &H7E OrElse Received(1) < 7 Then
                Received.RemoveAt(0)
                Continue Do
            End If
            Dim aLength As Integer = Received(1)
            If Received.Count < aLength Then Exit Do
            Dim aFrame() As Byte = Received.GetRange(0, aLength).ToArray()
            If aFrame(aLength - 1) <> CheckSum(aFrame, aLength - 1) Then
                Received.RemoveAt(0)
                Continue Do
            End If
            Received.RemoveRange(0, aLength)
            If CInt(aFrame(4)) * 256 + aFrame(5) = Thread.VolatileRead(mAwaitCode) Then
                If aLength >= 8 Then
                    Thread.VolatileWrite(mAwaitStatus, aFrame(6))
                Else
                    Thread.VolatileWrite(mAwaitStatus, 0)
                End If
            End If
            Worker.ReportProgress(0, aFrame)
        Loop
    End Sub
#End Region

#Region "Replies"
    Private Sub ParseReply(ByVal aFrame() As Byte)
        Dim aLength As Integer = aFrame.Length
        Select Case CInt(aFrame(4)) * 256 + aFrame(5)
            Case enumFrame.HeartBeat
                HeartBeatOK = True
            Case enumFrame.DeviceType
                If aLength < 9 Then Return
                ExternalType = aFrame(6)
                FeedbackImageExist = (aFrame(7) And 1) <> 0
                IPCExist = (aFrame(7) And 2) <> 0
                DistributeExist = (aFrame(7) And 4) <> 0
                DataReceived = True
            Case enumFrame.InputCards
                If aLength < 8 OrElse aLength < 8 + aFrame(6) Then Return
                mInputPoints.Clear()
                For i As Integer = 0 To aFrame(6) - 1
                    mInputPoints.Add(NewInput(i + 1, aFrame(7 + i)))
                Next
                DataReceived = True
            Case enumFrame.OutputCards
                If aLength < 8 OrElse aLength < 8 + aFrame(6) Then Return
                mOutputPoints.Clear()
                For i As Integer = 0 To aFrame(6) - 1
                    Dim aPoint As New ClassOutputPoint
                    aPoint.Index = i + 1
                    aPoint.Type = CType(aFrame(7 + i), ClassOutputPoint.OutputPortType)
                    aPoint.MACAddr = OutputBaseMACAddr
                    mOutputPoints.Add(aPoint)
                Next
                DataReceived = True
            Case enumFrame.IPCardAddr
                If aLength < 12 Then Return
                For Each aPoint As ClassInputPoint In mInputPoints
                    If (aPoint.Index - 1) \ INPUTS_PER_CARD = aFrame(6) Then
                        aPoint.DecoderIPAddr = aFrame(7) & "." & aFrame(8) & "." & aFrame(9) & "." & aFrame(10)
                    End If
                Next
                DataReceived = True
            Case enumFrame.CardNotice
                If aLength < 10 Then Return
                CardNotice(aFrame(6), aFrame(7), aFrame(8))
            Case enumFrame.TrialTime
                If aLength >= 12 AndAlso aFrame(6) = 2 Then
                    ShowTrialTime((CInt(aFrame(7)) << 24) Or (CInt(aFrame(8)) << 16) Or (CInt(aFrame(9)) << 8) Or aFrame(10))
                End If
        End Select
    End Sub

    ''' <summary>The fields ClassInputPoint.New sets from the count, set for input Index.</summary>
    Private Function NewInput(ByVal Index As Integer, ByVal Code As Byte) As ClassInputPoint
        Dim aPoint As New ClassInputPoint
        aPoint.Index = Index
        aPoint.Type = CType(Code, ClassInputPoint.InputPortType)
        aPoint.Name = "Input" & Index.ToString
        aPoint.OverLapText = aPoint.Name
        aPoint.MACAddr = InputMAC(Index)
        aPoint.SubMACAddr = aPoint.MACAddr
        aPoint.PortConnected = True
        Return aPoint
    End Function

    ''' <summary>
    ''' Event 1: a new card, whose four inputs are inserted in Index order. Events 2 and 3: the
    ''' card's inputs lose or regain their connection.
    ''' </summary>
    Private Sub CardNotice(ByVal aEvent As Byte, ByVal Card As Integer, ByVal Code As Byte)
        If aEvent = 1 Then
            For aIndex As Integer = Card * INPUTS_PER_CARD + 1 To Card * INPUTS_PER_CARD + INPUTS_PER_CARD
                Dim aPosition As Integer = 0
                Do While aPosition < mInputPoints.Count AndAlso mInputPoints(aPosition).Index < aIndex
                    aPosition += 1
                Loop
                If aPosition = mInputPoints.Count OrElse mInputPoints(aPosition).Index <> aIndex Then
                    mInputPoints.Insert(aPosition, NewInput(aIndex, Code))
                End If
            Next
            InputCardAdded = True
        ElseIf aEvent = 2 Or aEvent = 3 Then
            For Each aPoint As ClassInputPoint In mInputPoints
                If (aPoint.Index - 1) \ INPUTS_PER_CARD = Card Then aPoint.PortConnected = (aEvent = 3)
            Next
            If aEvent = 2 Then
                InputCardRemoved = True
            Else
                InputCardReInsert = True
            End If
        End If
    End Sub

    ''' <summary>The only call into a window type, kept apart from the other replies.</summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub ShowTrialTime(ByVal Seconds As Integer)
        If mMainWin IsNot Nothing Then mMainWin.SetSerialTime(Seconds)
    End Sub
#End Region

#Region "Send"
    Private Shared Function CheckSum(ByVal Buff() As Byte, ByVal Count As Integer) As Byte
        Dim aSum As Integer = 0
        For i As Integer = 0 To Count - 1
            aSum += Buff(i)
        Next
        Return CByte(&HFF - (aSum And &HFF))
    End Function
    Private Shared Function Hi(ByVal Value As Integer) As Byte
        Return CByte((Value >> 8) And &HFF)
    End Function
    Private Shared Function Lo(ByVal Value As Integer) As Byte
        Return CByte(Value And &HFF)
    End Function
    Private Shared Function OnOff(ByVal Value As Boolean) As Byte
        If Value Then Return 1
        Return 0
    End Function

    ''' <summary>Sends Length bytes of Buff as they are. False when not connected or the send fails.</summary>
    Private Function SendFrame(ByVal Buff() As Byte, ByVal Length As Integer) As Boolean
        If Not mExternalConnected Then Return False
        Try
            SyncLock mSendLock
                If mSocket IsNot Nothing Then
                    mSocket.Send(Buff, Length, SocketFlags.None)
                Else
                    WriteSerial(mSerialLink, Buff, Length)
                End If
            End SyncLock
        Catch ex As Exception
            Return False
        End Try
        If mShowMessage Then
            Dim DebugString As String = "External Cmd："
            For i As Integer = 0 To Length - 1
                If Buff(i) < 16 Then DebugString += "0"
                DebugString += Hex(Buff(i)) + " "
            Next
            RaiseEvent DataSended(DebugString)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the table's frame for Code with Params and sends it. With WaitAnswer, waits up to
    ''' ANSWER_TIMEOUT for the controller's answer and returns True only when it reports done.
    ''' </summary>
    Private Function SendCommand(ByVal Code As enumFrame, ByVal Params() As Byte, Optional ByVal WaitAnswer As Boolean = False) As Boolean
        Dim aFrame(6 + Params.Length) As Byte
        aFrame(0) = &H7E
        aFrame(1) = CByte(aFrame.Length)
        aFrame(4) = Hi(Code)
        aFrame(5) = Lo(Code)
        Params.CopyTo(aFrame, 6)
        aFrame(aFrame.Length - 1) = CheckSum(aFrame, aFrame.Length - 1)
        If Not WaitAnswer Then Return SendFrame(aFrame, aFrame.Length)
        SyncLock mCommandLock
            Thread.VolatileWrite(mAwaitStatus, -1)
            Thread.VolatileWrite(mAwaitCode, Code)
            Dim aStatus As Integer = -1
            If SendFrame(aFrame, aFrame.Length) Then
                Dim aStart As Integer = Environment.TickCount
                Do
                    aStatus = Thread.VolatileRead(mAwaitStatus)
                    If aStatus >= 0 OrElse Environment.TickCount - aStart > ANSWER_TIMEOUT Then Exit Do
                    Thread.Sleep(2)
                Loop
            End If
            Thread.VolatileWrite(mAwaitCode, -1)
            Return aStatus = 0
        End SyncLock
    End Function

    ''' <summary>Sends Data in pieces of at most MAX_DATA_PIECE bytes, each answered.</summary>
    Private Function SendData(ByVal Code As enumFrame, ByVal Length As Integer, ByVal Data() As Byte, ByVal Flag As Integer) As Boolean
        Dim aStart As Integer = 0
        Do While aStart < Length
            Dim aCount As Integer = Math.Min(MAX_DATA_PIECE, Length - aStart)
            Dim aParams(aCount) As Byte
            aParams(0) = Lo(Flag)
            Array.Copy(Data, aStart, aParams, 1, aCount)
            If Not SendCommand(Code, aParams, True) Then Return False
            aStart += aCount
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Writes the checksum of Buff(0 .. Length-2) into Buff(Length-1) and sends Length bytes. Flag
    ''' is unused.
    ''' </summary>
    Public Function SendBytesWithCS(ByVal Buff() As Byte, ByVal Length As Integer, ByVal Flag As Boolean) As Boolean
        Buff(Length - 1) = CheckSum(Buff, Length - 1)
        Return SendFrame(Buff, Length)
    End Function

    Public Function SendBytesByPass(ByVal Buff() As Byte, ByVal Length As Integer) As Boolean
        Return SendFrame(Buff, Length)
    End Function

    Public Sub SendHeardBeat()
        SendCommand(enumFrame.HeartBeat, New Byte() {})
    End Sub
    Public Sub GetDeviceType()
        SendCommand(enumFrame.DeviceType, New Byte() {})
    End Sub
    ''' <summary>Asks for the input cards (True) or the output cards (False).</summary>
    Public Sub CheckInOutCards(ByVal bInput As Boolean)
        If bInput Then
            SendCommand(enumFrame.InputCards, New Byte() {})
        Else
            SendCommand(enumFrame.OutputCards, New Byte() {})
        End If
    End Sub
    Public Sub GetIPCardIPAddr(ByVal CardIndex As Integer)
        SendCommand(enumFrame.IPCardAddr, New Byte() {Lo(CardIndex)})
    End Sub

    Public Function PowerOnOff(ByVal PowerOn As Boolean) As Boolean
        Return SendCommand(enumFrame.Power, New Byte() {OnOff(PowerOn)}, True)
    End Function
    Public Function SetRS232OutputOnOff(ByVal OnOff As Boolean) As Boolean
        Return SendCommand(enumFrame.RS232Output, New Byte() {ClassExternal.OnOff(OnOff)}, True)
    End Function
    Public Function SetTrialTime(ByVal Seconds As Integer) As Boolean
        Return SendCommand(enumFrame.TrialTime, New Byte() {1, CByte((Seconds >> 24) And &HFF), CByte((Seconds >> 16) And &HFF), Hi(Seconds), Lo(Seconds)}, True)
    End Function

    ''' <summary>
    ''' Create and Move send the window's place; Close sends its WinID; CloseAll takes Nothing.
    ''' </summary>
    Public Function ProcessWindow(ByVal mAction As WindowOperation, ByVal mWindow As ImageWin) As Boolean
        If PreMode Then Return True
        Select Case mAction
            Case WindowOperation.enumCreate, WindowOperation.enumMove
                Dim aCode As enumFrame = enumFrame.WindowCreate
                If mAction = WindowOperation.enumMove Then aCode = enumFrame.WindowMove
                Dim aRect As System.Windows.Int32Rect = mWindow.VirtualRect
                Return SendCommand(aCode, New Byte() {Hi(mWindow.WinID), Lo(mWindow.WinID), Hi(mWindow.InputIndex), Lo(mWindow.InputIndex),
                                                      Lo(mWindow.LeftTop), Lo(mWindow.RightBottom), Hi(aRect.X), Lo(aRect.X), Hi(aRect.Y), Lo(aRect.Y),
                                                      Hi(aRect.Width), Lo(aRect.Width), Hi(aRect.Height), Lo(aRect.Height)})
            Case WindowOperation.enumClose
                Return SendCommand(enumFrame.WindowClose, New Byte() {Hi(mWindow.WinID), Lo(mWindow.WinID)})
            Case WindowOperation.enumCloseAll
                Return SendCommand(enumFrame.WindowCloseAll, New Byte() {})
        End Select
        Return False
    End Function
    ''' <summary>NewSource is 0-based.</summary>
    Public Function ChangeWinSource(ByVal WinID As Integer, ByVal NewSource As Integer) As Boolean
        If PreMode Then Return True
        Return SendCommand(enumFrame.WindowSource, New Byte() {Hi(WinID), Lo(WinID), Hi(NewSource), Lo(NewSource)}, True)
    End Function
    Public Sub QuickOpenWindows(ByVal InputIndex As Integer)
        SendCommand(enumFrame.QuickOpen, New Byte() {Hi(InputIndex), Lo(InputIndex)})
    End Sub
    Public Sub SetOutputCardPartWindow(ByVal WinID As Integer, ByVal PartLeft As Double, ByVal PartTop As Double, ByVal SizeX As Double, ByVal SizeY As Double)
        SendCommand(enumFrame.PartWindow, New Byte() {Hi(WinID), Lo(WinID), Hi(CInt(PartLeft)), Lo(CInt(PartLeft)), Hi(CInt(PartTop)), Lo(CInt(PartTop)),
                                                      Hi(CInt(SizeX)), Lo(CInt(SizeX)), Hi(CInt(SizeY)), Lo(CInt(SizeY))})
    End Sub

    ''' <summary>Stores the wall's current layout as scene SceneNo in the controller.</summary>
    Public Function AddScene(ByVal SceneNo As Integer) As Boolean
        Return SendCommand(enumFrame.SceneAdd, New Byte() {Lo(SceneNo)}, True)
    End Function
    Public Sub DelScene(ByVal SceneNo As Integer)
        SendCommand(enumFrame.SceneDel, New Byte() {Lo(SceneNo)})
    End Sub
    Public Sub RunScene(ByVal SceneNo As Integer)
        SendCommand(enumFrame.SceneRun, New Byte() {Lo(SceneNo)})
    End Sub

    Public Sub SetInputCardImageOnOff(ByVal Port As Integer, ByVal OnOff As Boolean)
        SendCommand(enumFrame.InputImageOnOff, New Byte() {Hi(Port), Lo(Port), ClassExternal.OnOff(OnOff)})
    End Sub
    Public Sub SetInputCardImageSelfMAC(ByVal Port As Integer, ByVal MAC() As Byte)
        SendCommand(enumFrame.InputImageSelfMAC, New Byte() {Hi(Port), Lo(Port), MAC(0), MAC(1), MAC(2), MAC(3), MAC(4), MAC(5)})
    End Sub
    ''' <summary>The cards send their feedback to the MAC of this PC's card on LocalIpAddr.</summary>
    Public Sub SetInputCardImageFeedBackMAC(ByVal Port As Integer)
        Dim aMAC(5) As Byte
        Dim aFace As NetworkInterface = LocalInterface(Nothing)
        If aFace IsNot Nothing Then aFace.GetPhysicalAddress().GetAddressBytes().CopyTo(aMAC, 0)
        SendCommand(enumFrame.InputImageFeedBackMAC, New Byte() {Hi(Port), Lo(Port), aMAC(0), aMAC(1), aMAC(2), aMAC(3), aMAC(4), aMAC(5)})
    End Sub
    Public Sub SetInputCardMenuCmd(ByVal Port As Integer, ByVal MenuIndex As Integer)
        SendCommand(enumFrame.InputMenuCmd, New Byte() {Hi(Port), Lo(Port), Lo(MenuIndex)})
    End Sub

    Public Sub PanelBackImageOnOff(ByVal OnOff As Boolean)
        SendCommand(enumFrame.PanelImageOnOff, New Byte() {ClassExternal.OnOff(OnOff)})
    End Sub
    Public Sub FormatBackImage()
        SendCommand(enumFrame.PanelImageFormat, New Byte() {})
    End Sub
    Public Sub PanelAddress(ByVal HorAddress4 As Boolean)
        SendCommand(enumFrame.PanelAddr, New Byte() {OnOff(HorAddress4)})
    End Sub
    ''' <summary>Sends PanelID and resolution of the first PanelCount outputs, one frame each.</summary>
    Public Sub DownLoadConfigure(ByVal PanelCount As Integer)
        For i As Integer = 0 To Math.Min(PanelCount, mOutputPoints.Count) - 1
            SendCommand(enumFrame.PanelConfigure, New Byte() {Lo(PanelCount), Lo(i + 1), Lo(mOutputPoints(i).PanelID), Lo(mOutputPoints(i).Resolution)})
        Next
    End Sub
    Public Function SetPanelImageDownloadOnOff(ByVal OnOff As Boolean) As Boolean
        Return SendCommand(enumFrame.PanelImageDownload, New Byte() {ClassExternal.OnOff(OnOff)}, True)
    End Function
    Public Function SetPanelImageSize(ByVal Width As Integer, ByVal Height As Integer) As Boolean
        Return SendCommand(enumFrame.PanelImageSize, New Byte() {Hi(Width), Lo(Width), Hi(Height), Lo(Height)}, True)
    End Function
    Public Function SetPanelImageDates(ByVal Length As Integer, ByVal Data() As Byte, ByVal Flag As Integer) As Boolean
        Return SendData(enumFrame.PanelImageData, Length, Data, Flag)
    End Function

    Public Sub OverTextOnOff(ByVal Port As Integer, ByVal OnOff As Boolean)
        SendCommand(enumFrame.OverTextOn, New Byte() {Hi(Port), Lo(Port), ClassExternal.OnOff(OnOff)})
    End Sub
    ''' <summary>Input is 0-based; the text goes as UTF-8, cut to MAX_DATA_PIECE bytes.</summary>
    Public Sub OverTextDownload(ByVal Input As Integer, ByVal Text As String)
        Dim aText() As Byte = System.Text.Encoding.UTF8.GetBytes(If(Text, ""))
        Dim aParams(1 + Math.Min(aText.Length, MAX_DATA_PIECE)) As Byte
        aParams(0) = Hi(Input)
        aParams(1) = Lo(Input)
        Array.Copy(aText, 0, aParams, 2, aParams.Length - 2)
        SendCommand(enumFrame.OverTextText, aParams)
    End Sub
    Public Sub OverTextPos(ByVal Port As Integer, ByVal X As Integer, ByVal Y As Integer)
        SendCommand(enumFrame.OverTextPosition, New Byte() {Hi(Port), Lo(Port), Hi(X), Lo(X), Hi(Y), Lo(Y)})
    End Sub
    Public Sub OverTextColor(ByVal Port As Integer, ByVal R As Byte, ByVal G As Byte, ByVal B As Byte, ByVal A As Byte)
        SendCommand(enumFrame.OverTextColour, New Byte() {Hi(Port), Lo(Port), R, G, B, A})
    End Sub

    Public Function SetLEDDownloadOnOff(ByVal OnOff As Boolean) As Boolean
        Return SendCommand(enumFrame.LEDDownload, New Byte() {ClassExternal.OnOff(OnOff)}, True)
    End Function
    Public Function SetLEDSize(ByVal SizeX As Integer, ByVal SizeY As Integer) As Boolean
        Return SendCommand(enumFrame.LEDImageSize, New Byte() {Hi(SizeX), Lo(SizeX), Hi(SizeY), Lo(SizeY)}, True)
    End Function
    ''' <summary>One chunk of the next image row, Length bytes of YUV 4:2:2.</summary>
    Public Function SetLEDImageDates(ByVal Length As Integer, ByVal Data() As Byte, ByVal Index As Integer) As Boolean
        Return SendData(enumFrame.LEDImageData, Length, Data, Index)
    End Function
    Public Sub SetLEDColor(ByVal Y As Integer, ByVal U As Integer, ByVal V As Integer)
        SendCommand(enumFrame.LEDColour, New Byte() {Lo(Y), Lo(U), Lo(V)})
    End Sub
    Public Sub SetLEDScrollTime(ByVal Time As Integer)
        SendCommand(enumFrame.LEDScroll, New Byte() {Hi(Time), Lo(Time)})
    End Sub
#End Region

#Region "Network cards"
    ''' <summary>
    ''' The Ethernet or Wi-Fi card that holds LocalIpAddr, or Nothing. Position is its place among
    ''' those cards in enumeration order, as ClassWinpCAP counts them.
    ''' </summary>
    Private Function LocalInterface(ByRef Position As Integer) As NetworkInterface
        Position = 0
        For Each aFace As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If aFace.NetworkInterfaceType = NetworkInterfaceType.Ethernet Or aFace.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                For Each aAddress As UnicastIPAddressInformation In aFace.GetIPProperties().UnicastAddresses
                    If aAddress.Address.ToString = LocalIpAddr Then Return aFace
                Next
                Position += 1
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes the card on LocalIpAddr as the capture card of every feedback input (slot 1). Returns
    ''' 0 when found, 1 when no Ethernet or Wi-Fi card of this PC holds LocalIpAddr.
    ''' </summary>
    Public Function GetNetPorts() As Integer
        Dim aPosition As Integer
        If LocalInterface(aPosition) Is Nothing Then Return 1
        For i As Integer = 0 To MAX_INPUT_NETPORT - 1
            mIntranetInputUse(i) = (i = 1)
        Next
        mNIXWinpCAPIndex(0) = aPosition + 1
        If mIntranetInputIndex(1) <> aPosition Then
            mIntranetInputIndex(1) = aPosition
            NotifyPropertyChanged("IntranetInputIndex")
        End If
        mNetPortsObtained = True
        Return 0
    End Function

    ''' <summary>
    ''' True when LocalIpAddr is an address of this PC. Otherwise LocalIpAddr becomes the first
    ''' IPv4 address of an Ethernet or Wi-Fi card, if there is one.
    ''' </summary>
    Public Function CheckIntenet() As Boolean
        Dim aFirst As String = Nothing
        For Each aFace As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            For Each aAddress As UnicastIPAddressInformation In aFace.GetIPProperties().UnicastAddresses
                If aAddress.Address.ToString = LocalIpAddr Then Return True
                If aFirst Is Nothing AndAlso aAddress.Address.AddressFamily = AddressFamily.InterNetwork AndAlso
                   (aFace.NetworkInterfaceType = NetworkInterfaceType.Ethernet Or aFace.NetworkInterfaceType = NetworkInterfaceType.Wireless80211) Then
                    aFirst = aAddress.Address.ToString
                End If
            Next
        Next
        If aFirst IsNot Nothing Then LocalIpAddr = aFirst
        Return False
    End Function
#End Region

#Region "File"
    Private Const Version As String = "V1.0"
    Private ReadOnly Property ExternalFile As String
        Get
            Return Environment.CurrentDirectory & "\" & "External.bin"
        End Get
    End Property

    ''' <summary>
    ''' Deletes the saved file, returns whether it existed, and sets the defaults with no points.
    ''' </summary>
    Public Function InitExternal() As Boolean
        Dim aExisted As Boolean = File.Exists(ExternalFile)
        If aExisted Then File.Delete(ExternalFile)
        SetDefaults()
        mInputPoints.Clear()
        mOutputPoints.Clear()
        Return aExisted
    End Function

    Public Function SaveExternal() As Boolean
        Dim fs As BinaryWriter = New BinaryWriter(File.Open(ExternalFile, FileMode.Create))
        fs.Write(Version)
        fs.Write(CInt(Select_Port))
        fs.Write(If(RemoteIpAddr, ""))
        fs.Write(RemotePort)
        fs.Write(If(ComPort, ""))
        fs.Write(BaudRate)
        fs.Write(If(LocalIpAddr, ""))
        fs.Write(If(mInputBaseMACAddr, ""))
        fs.Write(If(OutputBaseMACAddr, ""))
        fs.Write(ExternalType)
        fs.Write(ExternalExist)
        fs.Write(IPCExist)
        fs.Write(FeedbackImageExist)
        fs.Write(DistributeExist)
        fs.Write(BackImgOn)
        fs.Write(HasSetTrialTime)
        fs.Write(mInputPoints.Count)
        For Each aPoint As ClassInputPoint In mInputPoints
            fs.Write(aPoint.Index)
            fs.Write(aPoint.SubIndex)
            fs.Write(CInt(aPoint.Type))
            fs.Write(If(aPoint.MACAddr, ""))
            fs.Write(If(aPoint.SubMACAddr, ""))
            fs.Write(If(aPoint.OverLapText, ""))
            fs.Write(If(aPoint.Name, ""))
            fs.Write(CInt(aPoint.FeedBackSize))
            fs.Write(aPoint.PortConnected)
            fs.Write(If(aPoint.DecoderIPAddr, ""))
            fs.Write(aPoint.DecoderIPPort)
            fs.Write(If(aPoint.DecoderUserName, ""))
            fs.Write(If(aPoint.DecoderPassword, ""))
            fs.Write(aPoint.DecoderID)
            fs.Write(aPoint.Frequency)
        Next
        fs.Write(mOutputPoints.Count)
        For Each aPoint As ClassOutputPoint In mOutputPoints
            fs.Write(aPoint.Index)
            fs.Write(CInt(aPoint.Type))
            fs.Write(aPoint.SubIndex)
            fs.Write(aPoint.PanelID)
            fs.Write(CInt(aPoint.Resolution))
            fs.Write(If(aPoint.MACAddr, ""))
            fs.Write(If(aPoint.SubMACAddr, ""))
            fs.Write(If(aPoint.Description, ""))
        Next
        fs.Close()
        Return True
    End Function

    ''' <summary>Returns False, changing nothing, when the file is missing or of another version.</summary>
    Public Function LoadExternal() As Boolean
        If Not File.Exists(ExternalFile) Then Return False
        Dim fs As BinaryReader = New BinaryReader(File.Open(ExternalFile, FileMode.Open))
        Try
            If fs.ReadString() <> Version Then Return False
            Select_Port = CType(fs.ReadInt32(), enumClassPortType)
            RemoteIpAddr = fs.ReadString()
            RemotePort = fs.ReadInt32()
            ComPort = fs.ReadString()
            BaudRate = fs.ReadInt32()
            LocalIpAddr = fs.ReadString()
            mInputBaseMACAddr = fs.ReadString()
            OutputBaseMACAddr = fs.ReadString()
            ExternalType = fs.ReadInt32()
            ExternalExist = fs.ReadBoolean()
            IPCExist = fs.ReadBoolean()
            FeedbackImageExist = fs.ReadBoolean()
            DistributeExist = fs.ReadBoolean()
            BackImgOn = fs.ReadBoolean()
            HasSetTrialTime = fs.ReadBoolean()
            mInputPoints.Clear()
            For i As Integer = 1 To fs.ReadInt32()
                mInputPoints.Add(New ClassInputPoint() With {.Index = fs.ReadInt32(),
                                                             .SubIndex = fs.ReadInt32(),
                                                             .Type = fs.ReadInt32(),
                                                             .MACAddr = fs.ReadString(),
                                                             .SubMACAddr = fs.ReadString(),
                                                             .OverLapText = fs.ReadString(),
                                                             .Name = fs.ReadString(),
                                                             .FeedBackSize = fs.ReadInt32(),
                                                             .PortConnected = fs.ReadBoolean(),
                                                             .DecoderIPAddr = fs.ReadString(),
                                                             .DecoderIPPort = fs.ReadInt32(),
                                                             .DecoderUserName = fs.ReadString(),
                                                             .DecoderPassword = fs.ReadString(),
                                                             .DecoderID = fs.ReadInt32(),
                                                             .Frequency = fs.ReadInt32()})
            Next
            mOutputPoints.Clear()
            For i As Integer = 1 To fs.ReadInt32()
                mOutputPoints.Add(New ClassOutputPoint() With {.Index = fs.ReadInt32(),
                                                               .Type = fs.ReadInt32(),
                                                               .SubIndex = fs.ReadInt32(),
                                                               .PanelID = fs.ReadInt32(),
                                                               .Resolution = fs.ReadInt32(),
                                                               .MACAddr = fs.ReadString(),
                                                               .SubMACAddr = fs.ReadString(),
                                                               .Description = fs.ReadString()})
            Next
        Finally
            fs.Close()
        End Try
        Return True
    End Function
#End Region
End Class
