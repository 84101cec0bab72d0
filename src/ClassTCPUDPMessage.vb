Imports System.Net, System.Net.Sockets
Imports System.Threading, System.ComponentModel
Imports Microsoft.VisualBasic

Public Class ClassTCPUDPMessage
    ''' <summary>
    ''' Upper bound on device slots: the slot loops run over indices 0 to 4, and the value 65535
    ''' (&amp;HFFFF) in SendTCPData means all connected slots.
    ''' </summary>
    Private Const MAX_TCPCONNECT As Integer = 5
    ''' <summary>
    ''' Slot i listens for TCP on BASE_IPPORT + i, so slot 0 uses 1500 and slot 4 uses 1504; the
    ''' same number is sent back to the device in the registration reply.
    ''' </summary>
    Private Const BASE_IPPORT As Integer = 1500
    ''' <summary>
    ''' Wraps a TcpClient that is already connected and reads from it on a background worker until
    ''' the peer closes the connection or a read fails.
    ''' </summary>
    Public Class MyTcpClient
        Private mTCPClient As TcpClient
        Private mTCPStream As NetworkStream
        Private WithEvents mMessageBGWorker As BackgroundWorker
        ''' <summary>
        ''' New Byte(1024) gives 1025 bytes; each read may fill up to that many, and the byte count
        ''' reported with each chunk marks how much of it is valid.
        ''' </summary>
        Private mRecBytes() As Byte = New Byte(1024) {}
        ''' <summary>
        ''' Starts at 1 so the read loop runs at least once; it then holds the byte count of the
        ''' last read, and a count of 0 ends the loop.
        ''' </summary>
        Private mRecSize As Integer = 1
        Public Event ReceiveCmds(ByVal Sender As Object, ByVal mLength As Integer, ByVal mParas() As Byte)
        Private Sub mMessageBGWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mMessageBGWorker.DoWork
            Dim length As Integer

            ' Stream.Read returns 0 once the remote side shuts down, which sets mRecSize to 0 and
            ' ends the loop even if Connected has not yet turned False.
            Do While mTCPClient.Connected And mRecSize > 0
                Try
                    length = mTCPStream.Read(mRecBytes, 0, mRecBytes.Length)
                Catch ex As Exception
                    Exit Do
                End Try

                mRecSize = length
                If length > 0 Then
                    Dim MessageString As String = ""
                    For i As Integer = 0 To mRecSize - 1
                        MessageString &= Hex(mRecBytes(i)) & " "
                    Next
                    ' The byte count travels as the progress value and a clone of the whole buffer
                    ' as UserState, so the next Read cannot overwrite data the handler is still
                    ' using; receivers must trust the count, not the array length.
                    mMessageBGWorker.ReportProgress(mRecSize, mRecBytes.Clone())
                End If
                System.Threading.Thread.Sleep(10)
            Loop

            ' Once the client field is Nothing, SendTCPData returns False for this object.
            mTCPClient.Close()
            mTCPClient = Nothing
        End Sub

        Public Event ReceivedCms(ByVal TCPIndex As Integer, ByVal Length As Integer, ByVal mParas() As Byte)
        ''' <summary>
        ''' BackgroundWorker raises ProgressChanged on the synchronization context captured by
        ''' RunWorkerAsync, so ReceivedCms fires there rather than on the reading thread; the index
        ''' argument is always 0.
        ''' </summary>
        Private Sub mMessageBGWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles mMessageBGWorker.ProgressChanged
            RaiseEvent ReceivedCms(0, e.ProgressPercentage, e.UserState)
        End Sub

        ''' <summary>
        ''' Returns True only when the write completed; a missing client, a stream that cannot
        ''' write, or a write exception all give False.
        ''' </summary>
        Public Function SendTCPData(ByVal mBytes() As Byte, ByVal Start As Integer, ByVal Size As Integer) As Boolean
            If Not mTCPClient Is Nothing Then
                Try
                    If mTCPStream.CanWrite Then
                        mTCPStream.Write(mBytes, Start, Size)

                        Return True
                    End If
                Catch ex As Exception
                    Return False

                End Try
            End If
            Return False

        End Function

        ''' <summary>
        ''' Setting the WithEvents field attaches the DoWork and ProgressChanged handlers before
        ''' RunWorkerAsync, so reading starts as soon as the object is built.
        ''' </summary>
        Public Sub New(ByVal tcpClient As TcpClient)
            mTCPClient = tcpClient
            mTCPStream = tcpClient.GetStream()
            mMessageBGWorker = New BackgroundWorker
            mMessageBGWorker.WorkerSupportsCancellation = True
            mMessageBGWorker.WorkerReportsProgress = True
            mMessageBGWorker.RunWorkerAsync()
        End Sub
    End Class
    ''' <summary>
    ''' One TCP server slot: it listens on its own port, accepts a single client, forwards each
    ''' received chunk as ReceiveCmds, and drops back to idle when that client disconnects.
    ''' </summary>
    Public Class ClassTCPDevice
        Private mTCPListener As TcpListener
        Private WithEvents mMessageBGWorker As BackgroundWorker
        ''' <summary>
        ''' Seven elements are allocated, but the indexer only reads or writes indices below 6.
        ''' </summary>
        Private mMACAddr() As String = New String(6) {}
        Private mTCPClient As TcpClient
        Private mTCPStream As NetworkStream
        Public Property DeviceName As String = "Surface PAD"
        Public LocalIPAddr As String
        Private mLocalIPPort As Integer
        Private mRecBytes() As Byte = New Byte(1024) {}
        Private mRecSize As Integer = 1
        Public Event ReceiveCmds(ByVal Sender As Object, ByVal mLength As Integer, ByVal mParas() As Byte)
        Public Property LocalIPPort As Integer
        Public Property LocalUDPPort As Integer
        Public Property RemoteIpAddr As String = ""
        Public Property Connected As Boolean = False
        Public Property UDPEndPoint As EndPoint

        ''' <summary>
        ''' Default property, so an instance can be indexed directly; an index of 6 or more reads as
        ''' an empty string and writes to it are ignored.
        ''' </summary>
        Default Public Property MACAddr(ByVal Index As Integer) As String
            Get
                If Index < 6 Then
                    Return mMACAddr(Index)
                Else
                    Return ""
                End If
            End Get
            Set(ByVal value As String)
                If Index < 6 Then
                    mMACAddr(Index) = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' True while the accept loop in DoWork should keep going; it is cleared after each
        ''' session, so one worker serves exactly one accepted client.
        ''' </summary>
        Public mConnected As Boolean = False
        ''' <summary>
        ''' Builds the listener from LocalIPAddr and the LocalIPPort backing field, so both must be
        ''' set before calling. The listener is only started later, inside DoWork.
        ''' </summary>
        Public Function StartTCPMessage() As Boolean
            If mTCPListener Is Nothing Then
                mTCPListener = New TcpListener(IPAddress.Parse(LocalIPAddr), _LocalIPPort)
                mLocalIPPort = CType(mTCPListener.LocalEndpoint, IPEndPoint).Port
            Else
                ' When a listener already exists, it is stopped and rebuilt, with a 100 ms pause
                ' so the old socket can release the port first.
                mTCPListener.Stop()
                mTCPListener = Nothing
                Thread.Sleep(100)
                mTCPListener = New TcpListener(IPAddress.Parse(LocalIPAddr), _LocalIPPort)
                mLocalIPPort = CType(mTCPListener.LocalEndpoint, IPEndPoint).Port
            End If
            ' A worker is created only when none exists, so re-registering a slot relies on
            ' ResetTCPMessage having cleared mMessageBGWorker first.
            If mMessageBGWorker Is Nothing Then
                mMessageBGWorker = New BackgroundWorker
                mMessageBGWorker.WorkerSupportsCancellation = True
                mMessageBGWorker.WorkerReportsProgress = True
                mMessageBGWorker.RunWorkerAsync()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Only acts while no client is connected; with a live client it changes nothing and still
        ''' returns True. Stopping the listener makes a blocked AcceptTcpClient throw, which
        ''' together with CancelAsync lets the running DoWork leave its loop.
        ''' </summary>
        Public Function ResetTCPMessage() As Boolean
            If Connected = False Then
                Try
                    If Not mTCPListener Is Nothing Then
                        mTCPListener.Stop()
                        mTCPListener = Nothing
                    End If
                    If Not mMessageBGWorker Is Nothing Then
                        If mMessageBGWorker.IsBusy Then
                            mMessageBGWorker.CancelAsync()
                        End If
                        mMessageBGWorker = Nothing
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If
            Return True
        End Function
        ''' <summary>
        ''' Starts the listener, announces UDPEndPoint through SendTCPServerAddress on this worker
        ''' thread, then accepts one client and reads from it until it disconnects.
        ''' </summary>
        Private Sub mMessageBGWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mMessageBGWorker.DoWork
            Dim length As Integer

            mConnected = False
            Try
                mTCPListener.Start()
            Catch ex As Exception
                ' If Start fails, a fresh listener on the same address and port is tried once; a
                ' second failure escapes DoWork and ends the worker.
                mTCPListener = New TcpListener(IPAddress.Parse(LocalIPAddr), _LocalIPPort)
                mTCPListener.Start()
            End Try
            mConnected = True
            RaiseEvent SendTCPServerAddress(UDPEndPoint)
            Do While mConnected
                Try
                    Try
                        Connected = False
                        ' After ResetTCPMessage stops the listener, this throws and the exception
                        ' is swallowed; mTCPClient is then Nothing, GetStream throws, and the
                        ' outer Catch sees CancellationPending and exits.
                        mTCPClient = mTCPListener.AcceptTcpClient()
                    Catch de As Exception
                    End Try

                    mTCPStream = mTCPClient.GetStream()
                    ' Reset to 1 because the previous session ended with mRecSize at 0, which
                    ' would otherwise skip the read loop.
                    mRecSize = 1
                    Dim RemoteAddrPort As IPEndPoint = CType(mTCPClient.Client.RemoteEndPoint, IPEndPoint)
                    ' Recording the peer address lets the UDP registration code give the same
                    ' device its old slot back when it registers again.
                    _RemoteIpAddr = RemoteAddrPort.Address.ToString
                    Connected = True

                    Do While mTCPClient.Connected And mRecSize > 0
                        Try
                            length = mTCPStream.Read(mRecBytes, 0, mRecBytes.Length)
                        Catch ex As Exception
                            Exit Do
                        End Try

                        mRecSize = length
                        If length > 0 Then
                            Dim MessageString As String = ""
                            For i As Integer = 0 To mRecSize - 1
                                MessageString &= Hex(mRecBytes(i)) & " "
                            Next
                            mMessageBGWorker.ReportProgress(mRecSize, mRecBytes.Clone())
                        End If
                        System.Threading.Thread.Sleep(10)
                    Loop

                    Connected = False
                    mTCPClient.Close()
                    mTCPClient = Nothing
                    ' Clearing mConnected ends the outer loop, so a new client needs another
                    ' StartTCPMessage.
                    mConnected = False
                    System.Threading.Thread.Sleep(1)
                Catch ex As Exception
                    ' Errors are retried by starting the listener again and looping, unless
                    ' cancellation was requested, in which case the worker ends.
                    If CType(sender, BackgroundWorker).CancellationPending Then Exit Do
                    Try
                        mTCPListener.Start()
                    Catch ev As Exception
                    End Try
                End Try
            Loop

        End Sub

        Private Sub mMessageBGWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles mMessageBGWorker.ProgressChanged
            ' Passing Me as the sender lets the outer class map the event to a slot index by
            ' reference.
            RaiseEvent ReceiveCmds(Me, e.ProgressPercentage, e.UserState)
        End Sub

        Public Function SendTCPData(ByVal mBytes() As Byte, ByVal Start As Integer, ByVal Size As Integer) As Boolean
            ' Sends are refused while no client is attached or between sessions, when Connected is
            ' False.
            If Not mTCPClient Is Nothing AndAlso Connected = True Then
                Try
                    If mTCPStream.CanWrite Then
                        mTCPStream.Write(mBytes, Start, Size)
                        Return True
                    End If
                Catch ex As Exception
                    Return False

                End Try
            End If
            Return False

        End Function

        Public Event SendTCPServerAddress(ByVal mendpoint As EndPoint)
    End Class
    ''' <summary>
    ''' Bound MAX_TCPCONNECT gives six elements, indices 0 to 5, but the slot loops only use 0 to 4.
    ''' </summary>
    Public mTCPMessage(MAX_TCPCONNECT) As ClassTCPDevice
    ''' <summary>
    ''' Declared only so its handlers can be declared with Handles; the same two handlers are
    ''' attached to every slot device with AddHandler.
    ''' </summary>
    Private WithEvents mTestTCPMessage As New ClassTCPDevice
    Private WithEvents mUDPListenerBackground As BackgroundWorker
    Public Property WorkAsServerMode As Boolean
    Public Property LocalIPAddr As String
    Private mUDPSocket As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
    Private mLocalEndPoint As IPEndPoint
    ''' <summary>
    ''' The UDP registration listener runs only in server mode; the method returns True either way.
    ''' </summary>
    Public Function InitalizeUDPTCP() As Boolean
        If WorkAsServerMode Then      'As Server Deal DevXpress UDP 1700 Port
            mUDPListenerBackground = New BackgroundWorker
            mUDPListenerBackground.WorkerReportsProgress = True
            mUDPListenerBackground.WorkerSupportsCancellation = True
            mUDPListenerBackground.RunWorkerAsync()
        End If
        Return True
    End Function
    ''' <summary>
    ''' An index below MAX_TCPCONNECT sends to that slot, which must already exist. An index of
    ''' &amp;HFFFF sends to every connected slot and returns False. Any other index returns False.
    ''' </summary>
    Public Function SendTCPData(ByVal TCPIndex As Integer, ByVal SendData() As Byte, ByVal Start As Integer, ByVal Size As Integer) As Boolean
        If TCPIndex < MAX_TCPCONNECT Then
            Return mTCPMessage(TCPIndex).SendTCPData(SendData, Start, Size)
        ElseIf TCPIndex = &HFFFF Then
            For i As Integer = 0 To MAX_TCPCONNECT - 1
                If Not mTCPMessage(i) Is Nothing AndAlso mTCPMessage(i).Connected = True Then
                    mTCPMessage(i).SendTCPData(SendData, Start, Size)
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Sends Size bytes from offset 0 of SendData to the UDP endpoint the slot's device registered
    ''' from; it returns False in every case.
    ''' </summary>
    Public Function SendUDPData(ByVal TCPIndex As Integer, ByVal SendData() As Byte, ByVal Start As Integer, ByVal Size As Integer) As Boolean
        If TCPIndex < MAX_TCPCONNECT Then
            mUDPSocket.SendTo(SendData, 0, Size, SocketFlags.None, mTCPMessage(TCPIndex).UDPEndPoint)
        End If
        Return False
    End Function
    Public Event DeviceRegistered(ByVal TCPIndex As Integer, ByVal SendRemote As EndPoint)
    ''' <summary>
    ''' Receives registration datagrams on port 1700 of LocalIPAddr, assigns each device a slot, and
    ''' starts that slot's TCP listener.
    ''' </summary>
    Private Sub mUDPListenerBackground_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mUDPListenerBackground.DoWork
        Dim receiveBytes(1024) As Byte
        Dim length As Integer
        Dim listenPort As Integer
        Dim DeviceRemoteAddr As IPEndPoint
        Dim SendData(10) As Byte
        Dim mSize As Integer
        ' mLocalEndPoint is also read by mTestTCP_SendServer to put the server address into the
        ' reply.
        mLocalEndPoint = New IPEndPoint(IPAddress.Parse(LocalIPAddr), 1700)    '1700 Ports

        DeviceRemoteAddr = New IPEndPoint(IPAddress.Any, 0)
        Dim mEndPoint As EndPoint = DeviceRemoteAddr
        Try
            mUDPSocket.Bind(mLocalEndPoint)
        Catch ex As Exception
            ShowMetroDlg("Warnning", "Wrong IP Address", "OK", Nothing)
        End Try
        Do While True
            Try
                ' ReceiveFrom overwrites mEndPoint with the sender's address and port, and that
                ' endpoint becomes the slot's UDPEndPoint.
                length = mUDPSocket.ReceiveFrom(receiveBytes, SocketFlags.None, mEndPoint)

                DeviceRemoteAddr = mEndPoint
                ' Bytes 4 and 5 hold the packet length, low byte first. With byte 4 = 0x10 and
                ' byte 5 = 0 the value is 16, so only a 16-byte datagram passes the length check.
                listenPort = receiveBytes(5)
                listenPort <<= 8
                listenPort += receiveBytes(4)
                If length = listenPort Then
                    ' Bytes 0 to 3 must hold the same four-byte ASCII signature that
                    ' mTestTCP_SendServer writes into its reply.
                    If receiveBytes(0) = Asc("O") And receiveBytes(1) = Asc("d") And receiveBytes(2) = Asc("i") And receiveBytes(3) = Asc("n") Then

                        ' Byte 6 is the command; only 0, registration, is handled, and any other
                        ' value is dropped.
                        Select Case receiveBytes(6)
                            Case 0      'Receive UDP Devices
                                Dim DeviceRegistered As Boolean = False
                                Dim mType As ClientType = receiveBytes(7)
                                Dim subType As Integer = receiveBytes(8)
                                Dim i As Integer
                                'TCP Has Registered Socket
                                For i = 0 To MAX_TCPCONNECT - 1
                                    ' First choice: a slot that is idle, last served this same IP
                                    ' address, and resets without error, so a device that comes
                                    ' back keeps its old port.
                                    If mTCPMessage(i) IsNot Nothing AndAlso mTCPMessage(i).Connected = False AndAlso mTCPMessage(i).RemoteIpAddr = DeviceRemoteAddr.Address.ToString _
                                     AndAlso mTCPMessage(i).ResetTCPMessage() = True Then
                                        mTCPMessage(i).LocalIPAddr = LocalIPAddr
                                        mTCPMessage(i).LocalIPPort = BASE_IPPORT + i
                                        listenPort = BASE_IPPORT + i
                                        If mType = ClientType.enumPAD Then
                                            ' For this client type, bytes 13 and 14 give a UDP
                                            ' port, low byte first; 0x88 and 0x13 give 0x1388,
                                            ' which is 5000.
                                            mTCPMessage(i).LocalUDPPort = receiveBytes(14)
                                            mTCPMessage(i).LocalUDPPort <<= 8
                                            mTCPMessage(i).LocalUDPPort += receiveBytes(13)
                                        End If
                                        mTCPMessage(i).UDPEndPoint = mEndPoint
                                        mTCPMessage(i).StartTCPMessage()
                                        DeviceRegistered = True
                                        Exit For
                                    End If
                                Next
                                ' Second choice: the first empty slot. It is created here and
                                ' wired to the shared ReceiveCmds and SendTCPServerAddress
                                ' handlers.
                                If DeviceRegistered = False Then        'Find a Not Registerd Device
                                    For i = 0 To MAX_TCPCONNECT - 1
                                        If mTCPMessage(i) Is Nothing Then
                                            mTCPMessage(i) = New ClassTCPDevice
                                            mTCPMessage(i).LocalIPAddr = LocalIPAddr
                                            mTCPMessage(i).LocalIPPort = BASE_IPPORT + i
                                            AddHandler mTCPMessage(i).ReceiveCmds, AddressOf mTestTCPMessage_ReceiveCmds
                                            AddHandler mTCPMessage(i).SendTCPServerAddress, AddressOf mTestTCP_SendServer
                                            listenPort = BASE_IPPORT + i
                                            If mType = ClientType.enumPAD Then
                                                mTCPMessage(i).LocalUDPPort = receiveBytes(14)
                                                mTCPMessage(i).LocalUDPPort <<= 8
                                                mTCPMessage(i).LocalUDPPort += receiveBytes(13)
                                            End If
                                            mTCPMessage(i).UDPEndPoint = mEndPoint
                                            mTCPMessage(i).StartTCPMessage()
                                            DeviceRegistered = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' The For loop above ends with i = MAX_TCPCONNECT when no slot was
                                ' empty, so every slot exists here and any idle one that resets is
                                ' taken; if all are connected, the request is dropped.
                                If DeviceRegistered = False AndAlso i = MAX_TCPCONNECT Then
                                    For i = 0 To MAX_TCPCONNECT - 1
                                        If Not mTCPMessage(i).Connected AndAlso mTCPMessage(i).ResetTCPMessage() Then
                                            mTCPMessage(i).LocalIPAddr = LocalIPAddr
                                            mTCPMessage(i).LocalIPPort = BASE_IPPORT + i
                                            listenPort = BASE_IPPORT + i
                                            If mType = ClientType.enumPAD Then
                                                mTCPMessage(i).LocalUDPPort = receiveBytes(14)
                                                mTCPMessage(i).LocalUDPPort <<= 8
                                                mTCPMessage(i).LocalUDPPort += receiveBytes(13)
                                            End If
                                            mTCPMessage(i).UDPEndPoint = mEndPoint
                                            mTCPMessage(i).StartTCPMessage()
                                            Exit For
                                        End If
                                    Next
                                End If
                        End Select
                    End If
                End If
            Catch ex As Exception
            End Try
            ' Every error inside the loop is swallowed, and the 5 ms pause keeps a failing socket
            ' from spinning at full speed.
            Thread.Sleep(5)
        Loop
    End Sub
    Public Event ReceivedCms(ByVal TCPIndex As Integer, ByVal Length As Integer, ByVal mParas() As Byte)
    ''' <summary>
    ''' Turns a slot's ReceiveCmds into ReceivedCms by finding the slot that holds the sender; a
    ''' sender that is not in any slot raises nothing.
    ''' </summary>
    Private Sub mTestTCPMessage_ReceiveCmds(ByVal Sender As Object, ByVal mLength As Integer, ByVal mParas() As Byte) Handles mTestTCPMessage.ReceiveCmds
        Dim i As Integer
        For i = 0 To MAX_TCPCONNECT - 1
            If mTCPMessage(i) Is Sender Then
                RaiseEvent ReceivedCms(i, mLength, mParas)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on the slot's worker thread when its listener starts. It finds the slot registered from
    ''' mendpoint, replies to that device with the server address and TCP port, then raises
    ''' DeviceRegistered.
    ''' </summary>
    Private Sub mTestTCP_SendServer(ByVal mendpoint As EndPoint) Handles mTestTCPMessage.SendTCPServerAddress
        Dim SendData(1024) As Byte
        For i As Integer = 0 To MAX_TCPCONNECT - 1
            If mTCPMessage(i).UDPEndPoint.Equals(mendpoint) Then
                SendData(0) = Asc("O")
                SendData(1) = Asc("d")
                SendData(2) = Asc("i")
                SendData(3) = Asc("n")
                ' Length field: the reply is 16 bytes, and the same byte value is passed as the
                ' count to SendTo.
                SendData(4) = &H10
                SendData(5) = 0
                SendData(6) = 0         'Server Address Cmds
                ' GetAddressBytes returns four bytes for the IPv4 address, so bytes 7 to 10 hold
                ' it in network order.
                Dim SendByte() As Byte = mLocalEndPoint.Address.GetAddressBytes
                SendData(7) = SendByte(0)
                SendData(8) = SendByte(1)
                SendData(9) = SendByte(2)
                SendData(10) = SendByte(3)
                Dim j As Integer = BASE_IPPORT + i
                ' The TCP port goes low byte first: slot 3 gives 1503 = 0x05DF, so byte 11 is 0xDF
                ' and byte 12 is 0x05.
                SendData(11) = j And 255
                SendData(12) = j >> 8
                SendData(15) = 0
                mUDPSocket.SendTo(SendData, 0, SendData(4), SocketFlags.None, mendpoint)
                RaiseEvent DeviceRegistered(i, mendpoint)
                Exit For
            End If
        Next i
    End Sub
End Class
