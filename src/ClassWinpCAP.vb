Public Class ClassWinpCAP
    ''' <summary>
    ''' Collects the MAC text that HandleNICCommand appends from reply frames; GetWinpPortList
    ''' empties it before asking and returns whatever has been appended once the replies stop.
    ''' </summary>
    Private strWinPCAPMessage As String = ""
    ''' <summary>
    ''' Reply-seen signal between threads: HandleNICCommand sets it on a worker thread for each MAC
    ''' reply, and GetWinpPortList clears it while polling so that each new reply restarts its
    ''' quiet-time count.
    ''' </summary>
    Private mWinpCAPMACReceived As Boolean = False

    ''' <summary>
    ''' One feedback input: the MACs that route incoming lines to it, the RGB buffer rows land in,
    ''' the bitmap it is shown through, the counters the timer uses to detect silence and the
    ''' snapshot state. InputPoints holds these by value, so the code changes fields through
    ''' InputPoints(i) directly; changing a copied element would leave the array untouched.
    ''' </summary>
    Public Structure WinCapInputPorts
        Public Type As ClassInputPoint.InputPortType
        Public Displayed As Boolean
        ''' <summary>
        ''' MACAddr is compared with bytes 6–11 of camera-type line packets and SubMACAddr with
        ''' those of zone-type packets; the two multicast addresses are only read by
        ''' InitalizeInputMulticastMACAddr, which sends them out to the device.
        ''' </summary>
        Public MACAddr() As Byte
        Public SubMACAddr() As Byte
        Public MulticastMainMACAddr() As Byte
        Public MulticastSubMACAddr() As Byte
        ''' <summary>
        ''' This size only takes effect if the structure is marshalled to native code; in managed
        ''' code AddInputPoint sets the array to FeedBackSizeX × FeedBackSizeY × 3 bytes.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeConst:=1200 * 3 * 108)>
        Public ImageBuffer() As Byte
        ''' <summary>
        ''' Belongs to the thread that ran AddInputPoint; painters and the timer write it on that
        ''' thread, which is why the workers reach it through its Dispatcher instead of writing from
        ''' their own thread.
        ''' </summary>
        Public mWriteableBitmaps As System.Windows.Media.Imaging.WriteableBitmap
        ''' <summary>
        ''' FeedBackSize indexes the size tables in AddInputPoint; FeedBackSizeX and FeedBackSizeY
        ''' hold the resulting pixel size and bound every row the workers write.
        ''' </summary>
        Public FeedBackSize As ClassInputPoint.InputFeedBackSizeType
        Public FeedBackSizeX, FeedBackSizeY As Integer
        ''' <summary>
        ''' Seconds without a painted frame, counted by mDispatchTimer_Tick; it stops at 3, and the
        ''' painters and the PortConnected setter put it back to 0.
        ''' </summary>
        Public WinCapNoDataArrived As Integer
        Public mRect As System.Windows.Int32Rect
        ''' <summary>
        ''' Row order tracking for camera inputs: when a new row number is lower than the previous
        ''' one, a fresh frame has begun, so the worker repaints even though the last row of the old
        ''' frame never arrived.
        ''' </summary>
        Public mPreLineIndex, mCurLineIndex As Integer
        ''' <summary>
        ''' mCurPortConnect is the link state set from outside through PortConnected;
        ''' mPrePortConnect lets the timer paint the no-card image only once per disconnect.
        ''' </summary>
        Public mPrePortConnect, mCurPortConnect As Boolean
        ''' <summary>
        ''' mSendJpegImage opts the input into UDP snapshots; the painters for channels 0–2 set
        ''' mJpegReceived after each frame and the send-JPEG worker clears it once the snapshot is
        ''' sent.
        ''' </summary>
        Public mSendJpegImage As Boolean
        Public mJpegReceived As Boolean
        Public mJpegImageSizeX, mJpegImageSizeY As Integer
        ''' <summary>
        ''' Snapshot source and stream used by SendUDPJpeg, which encodes mJpegBitmap into
        ''' mJpegBuffer after rewinding the stream to position 0.
        ''' </summary>
        Public mJpegBitmap As System.Windows.Media.Imaging.TransformedBitmap
        Public mJpegBuffer As System.IO.MemoryStream
        Public mTransForm As System.Windows.Media.ScaleTransform
    End Structure
    ''' <summary>
    ''' Six 6-byte source MACs, one per capture channel, filled by InitWinpCap from the host
    ''' adapters; element 0 is also the source address written into every command and window frame
    ''' this class builds.
    ''' </summary>
    Private PCMac_Addr(5)() As Byte

    ''' <summary>
    ''' Per-channel arrays below use this as their upper bound, so each has six elements, 0 to 5,
    ''' while the indexed properties only reach 0–4.
    ''' </summary>
    Const MAX_INPUT_NETPORT As Integer = 5

    ''' <summary>
    ''' Enable flags read by InitWinpCap at indices 1–5; flag n opens channel n − 1.
    ''' </summary>
    Private mIntranetInputUse(MAX_INPUT_NETPORT) As Boolean
    ''' <summary>
    ''' Only element 0 is checked, in InitWinpCap, where a value above the device count stops the
    ''' setup.
    ''' </summary>
    Private mInatranetWipCAPIndex(MAX_INPUT_NETPORT) As Integer

    ''' <summary>
    ''' Input counts that the workers use as scan bounds: worker k scans InputPoints from
    ''' mIntranetCardCount(k − 1) to mIntranetCardCount(k) − 1, worker 0 from 0, so the values act
    ''' as running end indices. With counts 8 and 16, worker 0 scans inputs 0–7 and worker 1 inputs
    ''' 8–15.
    ''' </summary>
    Private mIntranetCardCount(MAX_INPUT_NETPORT) As Integer
    ''' <summary>
    ''' Gate the workers wait on before reading any packet; set it True through UpdateBitap once the
    ''' inputs and bitmaps exist.
    ''' </summary>
    Private mUpdateBitmap As Boolean = False
    Const mMaxLines As Integer = 1080
    ''' <summary>
    ''' Packed 3-byte-per-pixel placeholder images from InitNoSignalData, sized for 480 × 270; the
    ''' timer writes mSignalLost or mInputCardLost into a silent input's bitmap.
    ''' </summary>
    Private mSignalLost As Byte()
    Private mInputCardLost As Byte()
    Private mImageNoAviable As Byte()
    ''' <summary>
    ''' Selects the order in which the four line phases of a camera packet map onto four consecutive
    ''' inputs; zero and non-zero give opposite orders in the branches that test it.
    ''' </summary>
    Public Property ExternalType As Integer

    Private mNIXStrtPorts(MAX_INPUT_NETPORT) As Integer
    Private mNIXEndPorts(MAX_INPUT_NETPORT) As Integer
    ''' <summary>
    ''' Read by the workers, painters and timer on different threads through this field each time,
    ''' so growing or clearing it changes what a running worker sees on its next access.
    ''' </summary>
    Public InputPoints(0) As WinCapInputPorts
    ''' <summary>
    ''' Default indexed property over the per-channel input counts, the same array NIXInputCardQty
    ''' reaches. Reading with an index of 5 or more returns element 0 and such writes are ignored,
    ''' so only elements 0–4 are reachable here; worker 5 reads element 5 directly.
    ''' </summary>
    Default Public Property NIXPorts(Index As Integer) As Integer
        Get
            If Index < MAX_INPUT_NETPORT Then
                Return mIntranetCardCount(Index)
            Else
                Return mIntranetCardCount(0)
            End If
        End Get
        Set(value As Integer)
            If Index < MAX_INPUT_NETPORT Then
                If value <> mIntranetCardCount(Index) Then
                    mIntranetCardCount(Index) = value
                End If

            End If
        End Set
    End Property
    ''' <summary>
    ''' Same index rule as NIXPorts: an index of 5 or more reads element 0 and is ignored on write.
    ''' </summary>
    Public Property NIXStartPort(Index As Integer) As Integer
        Get
            If Index < MAX_INPUT_NETPORT Then
                Return mNIXStrtPorts(Index)
            Else
                Return mNIXStrtPorts(0)
            End If
        End Get
        Set(value As Integer)
            If Index < MAX_INPUT_NETPORT Then
                If value <> mNIXStrtPorts(Index) Then
                    mNIXStrtPorts(Index) = value
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same index rule as NIXStartPort, over the end-port array.
    ''' </summary>
    Public Property NIXEndPort(Index As Integer) As Integer
        Get
            If Index < MAX_INPUT_NETPORT Then
                Return mNIXEndPorts(Index)
            Else
                Return mNIXEndPorts(0)
            End If
        End Get
        Set(value As Integer)
            If Index < MAX_INPUT_NETPORT Then
                If value <> mNIXEndPorts(Index) Then
                    mNIXEndPorts(Index) = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indices 0–4 are reachable here; InitWinpCap reads the flags at indices 1–5, so index 0 has
    ''' no effect on which channels open.
    ''' </summary>
    Public Property IntranetInputUse(Index As Integer) As Boolean
        Get
            If Index < MAX_INPUT_NETPORT Then
                Return mIntranetInputUse(Index)
            Else
                Return mIntranetInputUse(0)
            End If
        End Get
        Set(value As Boolean)
            If Index < MAX_INPUT_NETPORT Then
                If value <> mIntranetInputUse(Index) Then
                    mIntranetInputUse(Index) = value
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other setters this one writes even when the value is unchanged; element 0 is
    ''' compared with the device count in InitWinpCap.
    ''' </summary>
    Public Property NIXWinpCAPIndex(Index As Integer) As Integer
        Get
            If Index < MAX_INPUT_NETPORT Then
                Return mInatranetWipCAPIndex(Index)
            Else
                Return mInatranetWipCAPIndex(0)
            End If
        End Get
        Set(value As Integer)
            If Index < MAX_INPUT_NETPORT Then
                mInatranetWipCAPIndex(Index) = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Setting this True releases every receive worker from its startup wait; setting it False
    ''' later does not stop workers that have already passed the wait.
    ''' </summary>
    Public Property UpdateBitap As Boolean
        Get
            Return mUpdateBitmap
        End Get
        Set(value As Boolean)
            If mUpdateBitmap <> value Then
                mUpdateBitmap = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads as True for an index outside InputPoints. Writing resets the no-data counter and
    ''' re-arms mPrePortConnect: after setting False with no data arriving, ticks 1 and 2 count up
    ''' and tick 3 paints the no-card image once, while after setting True tick 3 paints the
    ''' lost-signal image instead.
    ''' </summary>
    Public Property PortConnected(Index As Integer) As Boolean
        Get
            If Index < InputPoints.Count Then
                Return InputPoints(Index).mCurPortConnect
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If Index < InputPoints.Count Then
                InputPoints(Index).mCurPortConnect = value
                InputPoints(Index).WinCapNoDataArrived = 0
                InputPoints(Index).mPrePortConnect = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Second accessor over mIntranetCardCount with the same index rule as NIXPorts, but its setter
    ''' writes without comparing first.
    ''' </summary>
    Public Property NIXInputCardQty(Index As Integer) As Integer
        Get
            If Index < MAX_INPUT_NETPORT Then
                Return mIntranetCardCount(Index)
            Else
                Return mIntranetCardCount(0)
            End If
        End Get
        Set(value As Integer)
            If Index < MAX_INPUT_NETPORT Then
                mIntranetCardCount(Index) = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' One receive worker per capture channel 0–5, each read by its own DoWork handler from its own
    ''' get_data variant. Assigning a new object to a WithEvents field moves the Handles wiring to
    ''' that object and detaches the old one.
    ''' </summary>
    Private WithEvents mWinpCapBGWorker As System.ComponentModel.BackgroundWorker
    Private WithEvents mWinpCapBGWorker1 As System.ComponentModel.BackgroundWorker
    Private WithEvents mWinpCapBGWorker2 As System.ComponentModel.BackgroundWorker
    Private WithEvents mWinpCapBGWorker3 As System.ComponentModel.BackgroundWorker
    Private WithEvents mWinpCapBGWorker4 As System.ComponentModel.BackgroundWorker
    Private WithEvents mWinpCapBGWorker5 As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Runs the endless snapshot loop that InitUDPSender starts once.
    ''' </summary>
    Private WithEvents mWinpCapBGSendJpeg As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Workers only route lines to displayed inputs and the timer only paints placeholders on
    ''' displayed ones, so hiding an input stops both for it. Returns False when Input is at or past
    ''' the end of InputPoints.
    ''' </summary>
    Public Function setInputDisplayed(ByVal Input As Integer, ByVal Display As Boolean) As Boolean
        If Input < InputPoints.Count Then
            InputPoints(Input).Displayed = Display
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing past the end; the spare last element also yields Nothing because
    ''' AddInputPoint has not filled it.
    ''' </summary>
    Public Function GetWriteableBitmap(ByVal InputIndex As Integer) As System.Windows.Media.Imaging.WriteableBitmap
        If InputIndex < InputPoints.Count Then
            Return InputPoints(InputIndex).mWriteableBitmaps
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' One slot per receive worker naming the input its painter should copy. The worker sets it
    ''' before Dispatcher.Invoke, which waits for the painter to finish, so a worker cannot move its
    ''' own slot while the painter reads it.
    ''' </summary>
    Private mReceivedImage(MAX_INPUT_NETPORT) As Integer
    Private mReceiveLine As Integer
    ''' <summary>
    ''' Frame buffer reused by every ProcessWindow call; bytes past those a call writes keep values
    ''' from earlier calls.
    ''' </summary>
    Private mSendBytes(500) As Byte
    ''' <summary>
    ''' Fires once a second from the constructor on; see mDispatchTimer_Tick.
    ''' </summary>
    Private WithEvents mDispatchTimer As New System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Any non-zero value makes InitWinpCap return False at once.
    ''' </summary>
    Public Property ErrorIndex As Integer

    ''' <summary>
    ''' While False the workers do not read packets and sleep 10 ms per loop instead.
    ''' </summary>
    Private mWinCapReceiveData As Boolean
    ''' <summary>
    ''' Gates sending: both send paths return False without sending while this is False.
    ''' </summary>
    Private _Connected As Boolean

    ''' <summary>
    ''' Matches host adapter MACs to capture channels, opens each enabled channel through the
    ''' WinpCap wrapper and starts its receive worker. Returns False when ErrorIndex is set, when no
    ''' capture device exists or when the channel 0 index exceeds the device count, and True
    ''' otherwise. WakeUpMode first cancels the workers and closes the channels so the setup can run
    ''' again.
    ''' </summary>
    Public Function InitWinpCap(Optional ByVal WakeUpMode As Boolean = False) As Boolean
        Dim cnt, intWinCapIndex, pcNIC_num, i, x_index, netcard_num, iCurrentDeviceIndex, intCount As Integer
        Dim intCardQty As Integer

        ' The Integer is converted to a Boolean here, so any non-zero value counts.
        If ErrorIndex Then Return False
        ' Cancelling only raises CancellationPending; each old worker leaves its loop on its next
        ' check, reading the flag from its own sender, while the field is cleared so the setup
        ' below builds new workers.
        If WakeUpMode Then
            If Not mWinpCapBGWorker Is Nothing Then
                mWinpCapBGWorker.CancelAsync()
                mWinpCapBGWorker = Nothing
            End If
            ' Channel 0 is closed in every wake-up; channels 1–5 only when their flags are set.
            WinpCap.close_exit()
            If mIntranetInputUse(1) Then
                WinpCap.close_exit1()
                If Not mWinpCapBGWorker1 Is Nothing Then
                    mWinpCapBGWorker1.CancelAsync()
                    mWinpCapBGWorker1 = Nothing
                End If
            End If
            If mIntranetInputUse(2) Then
                WinpCap.close_exit2()
                If Not mWinpCapBGWorker2 Is Nothing Then
                    mWinpCapBGWorker2.CancelAsync()
                    mWinpCapBGWorker2 = Nothing
                End If
            End If
            If mIntranetInputUse(3) Then
                WinpCap.close_exit3()
                If Not mWinpCapBGWorker3 Is Nothing Then
                    mWinpCapBGWorker3.CancelAsync()
                    mWinpCapBGWorker3 = Nothing
                End If
            End If
            If mIntranetInputUse(4) Then
                WinpCap.close_exit4()
                If Not mWinpCapBGWorker4 Is Nothing Then
                    mWinpCapBGWorker4.CancelAsync()
                    mWinpCapBGWorker4 = Nothing
                End If
            End If
            If mIntranetInputUse(5) Then
                WinpCap.close_exit5()
                If Not mWinpCapBGWorker5 Is Nothing Then
                    mWinpCapBGWorker5.CancelAsync()
                    mWinpCapBGWorker5 = Nothing
                End If
            End If
        End If

        Dim tmpMac_Addr(6)() As Byte
        For i = 0 To 6
            Dim temp(5) As Byte
            tmpMac_Addr(i) = temp
        Next

        ' Counts only Ethernet and Wi-Fi adapters, in the order GetAllNetworkInterfaces returns
        ' them; this ordinal is what curExternal.IntranetInputIndex is compared with.
        Dim netCardCnt As Integer = 0
        Dim mAllNetcards As System.Net.NetworkInformation.NetworkInterface()
        Dim mProperties As System.Net.NetworkInformation.IPGlobalProperties = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
        mAllNetcards = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        If mAllNetcards Is Nothing Or mAllNetcards.Length < 1 Then
        Else
            For intIndex As Integer = 0 To mAllNetcards.Count - 1
                If mAllNetcards(intIndex).NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Ethernet _
                   Or mAllNetcards(intIndex).NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Wireless80211 Then
                    ' Copies the first six MAC bytes to PCMac_Addr(n − 1) for each slot n from 1
                    ' to 5 whose configured ordinal equals this adapter's. With
                    ' IntranetInputIndex(1) = 0, the first Ethernet or Wi-Fi adapter becomes
                    ' channel 0's source MAC.
                    Dim curMAC As Byte() = mAllNetcards(intIndex).GetPhysicalAddress().GetAddressBytes()
                    For intInputIndex As Integer = 1 To 5
                        If curExternal.IntranetInputIndex(intInputIndex) = netCardCnt Then
                            For intMacIndex As Integer = 0 To 5
                                PCMac_Addr(intInputIndex - 1)(intMacIndex) = curMAC(intMacIndex)
                            Next
                        End If
                    Next
                    netCardCnt += 1
                End If
            Next intIndex
        End If
        Try
            ' With no capture device nothing can be opened, so the setup stops here.
            Dim intRet As Integer = WinpCap.get_alldevs_num()
            If intRet = 0 Then
                Return False
            End If
            ' This inner handler keeps a failure while starting channel 0 from stopping channels
            ' 1–4.
            Try
                If Me.mInatranetWipCAPIndex(0) > intRet Then Return False
#Disable Warning BC42016 ' Implicit conversion from 'Integer' to 'UInteger'.
                ' Flag 1 opens channel 0 with PCMac_Addr(0) and starts worker 0. If worker 0 is
                ' still running from an earlier call without WakeUpMode, RunWorkerAsync throws and
                ' the inner Catch swallows it.
                If mIntranetInputUse(1) Then
                    If WinpCap.open_and_init(PCMac_Addr(0), 1, 65535, 10) = -1 Then
                    End If
                    WinpCap.data_table()
                    If mWinpCapBGWorker Is Nothing Then
                        mWinpCapBGWorker = New System.ComponentModel.BackgroundWorker()
                    End If
                    mWinpCapBGWorker.WorkerSupportsCancellation = True
                    mWinpCapBGWorker.WorkerReportsProgress = False
                    mWinpCapBGWorker.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
            ' Flags 2–5 follow the same steps for channels 1–4, but each worker is built and
            ' started only when its field is Nothing, so a repeat call without WakeUpMode leaves
            ' running workers alone.
            If mIntranetInputUse(2) Then
                Dim netcard_num1 As Integer = WinpCap.get_alldevs_num1()
                WinpCap.open_and_init1(PCMac_Addr(1), 1, 65535, 10)
                WinpCap.data_table1()
                If mWinpCapBGWorker1 Is Nothing Then
                    mWinpCapBGWorker1 = New System.ComponentModel.BackgroundWorker()
                    mWinpCapBGWorker1.WorkerSupportsCancellation = True
                    mWinpCapBGWorker1.WorkerReportsProgress = False
                    mWinpCapBGWorker1.RunWorkerAsync()
                End If
            End If
            If mIntranetInputUse(3) Then
                Dim netcard_num2 As Integer = WinpCap.get_alldevs_num2()
                If WinpCap.open_and_init2(PCMac_Addr(2), 1, 65535, 10) = -1 Then
                End If
                WinpCap.data_table2()

                If mWinpCapBGWorker2 Is Nothing Then
                    mWinpCapBGWorker2 = New System.ComponentModel.BackgroundWorker()
                    mWinpCapBGWorker2.WorkerSupportsCancellation = True
                    mWinpCapBGWorker2.WorkerReportsProgress = False
                    mWinpCapBGWorker2.RunWorkerAsync()
                End If
            End If
            If mIntranetInputUse(4) Then
                Dim netcard_num3 As Integer = WinpCap.get_alldevs_num3()
                WinpCap.open_and_init3(PCMac_Addr(3), 1, 65535, 10)
                WinpCap.data_table3()

                If mWinpCapBGWorker3 Is Nothing Then
                    mWinpCapBGWorker3 = New System.ComponentModel.BackgroundWorker()
                    mWinpCapBGWorker3.WorkerSupportsCancellation = True
                    mWinpCapBGWorker3.WorkerReportsProgress = False
                    mWinpCapBGWorker3.RunWorkerAsync()
                End If
            End If
            If mIntranetInputUse(5) Then
                Dim netcard_num4 As Integer = WinpCap.get_alldevs_num4()
                WinpCap.open_and_init4(PCMac_Addr(4), 1, 65535, 10)
                WinpCap.data_table4()
                If mWinpCapBGWorker4 Is Nothing Then
                    mWinpCapBGWorker4 = New System.ComponentModel.BackgroundWorker()
                    mWinpCapBGWorker4.WorkerSupportsCancellation = True
                    mWinpCapBGWorker4.WorkerReportsProgress = False
                    mWinpCapBGWorker4.RunWorkerAsync()
                End If
            End If
            cnt = 1
            Do
                If mIntranetInputUse(cnt) = True Then

                End If
                cnt += 1
            Loop While cnt <= 4
            ' Assigning to the function name sets the return value for the normal exit.
            InitWinpCap = True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Property WinCapReceiveData As Boolean
        Get
            Return mWinCapReceiveData
        End Get
        Set(value As Boolean)
            mWinCapReceiveData = value
        End Set
    End Property

    ''' <summary>
    ''' Both send paths return False without sending while this is False; New starts it False.
    ''' </summary>
    Public Property Connected As Boolean
        Get
            Return _Connected
        End Get
        Set(value As Boolean)
            _Connected = value
        End Set
    End Property

    ''' <summary>
    ''' Command records read only by WinpCapSendCmds. Each record is one command code byte followed
    ''' by L bytes, the second of which is L itself, and the lookup walks records from the start, so
    ''' changing one record's length moves every record after it.
    ''' </summary>
    Public WinpCAPCmdsTable() As Byte = {&H1, &H7E, &HB, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H7E, &H2, &H7E, &HB, _
         &H11, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H7E, &H8, &H7E, &HB, &HD, &H0, _
        &H0, &H0, &H0, &H0, &H0, &H0, &H7E, &H3, &H7E, &H6, &H1, &H0, &H0, &H7E, &H4, &H7E, _
        &H6, &H2, &H0, &H0, &H7E, &H5, &H7E, &H6, &H3, &H0, &H0, &H7E, &H6, &H7E, &H6, _
        &H4, &H0, &H0, &H7E, &H7, &H7E, &HC, &H6, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
        &H0, &H7E, &H9, &H7E, &H6, &HA, &H0, &H0, &H7E, &H0, &H0, &HFF}


    ''' <summary>
    ''' The numeric values are the codes WinpCapSendCmds looks for in the table, so renumbering or
    ''' reordering members changes which record a command sends.
    ''' </summary>
    Public Enum WinpCAPCmds
        Cmd_Unknown = 0
        Cmd_GetMacAddress
        Cmd_SetMACAddress
        Cmd_SetDecodeSN
        Cmd_DecodeSNOnOff
        Cmd_SetDecodePanelID
        Cmd_SetDecodeResolution
        Cmd_SetMulticastAddr
        Cmd_SetFeedBackMAC
        Cmd_SetFeedBackOnOff
    End Enum

    ''' <summary>
    ''' UDP state for snapshot streaming: a socket bound by InitUDPSender, a 1501-byte datagram
    ''' buffer whose header bytes persist between sends, and the fixed remote endpoint.
    ''' </summary>
    Private mUDPSocket As System.Net.Sockets.Socket
    Private mUDPData(1500) As Byte
    Private mUDPSendRemote As System.Net.EndPoint
    ''' <summary>
    ''' Shared by SendUDPJpeg and SendUDPJpeg1, which both run on a bitmap's dispatcher thread.
    ''' </summary>
    Private mJpegBufferSize, mJpegTick, mJepgPackageCount, mJepgPackageIndex, mUpdateJpegIndex As Integer
    Private sfd As Integer
    Private sfg As Integer

    ''' <summary>
    ''' Builds a command frame from the table record for mCmd and sends it through
    ''' SendWinpCAMDataCS. Bytes 0–5 come from ParaBytes as the destination, 6–11 are PCMac_Addr(0),
    ''' 12 is zero, 13 holds L and 14 onward copy the L record bytes. Returns False when the code is
    ''' not found, for Cmd_Unknown and whenever the send is refused.
    ''' </summary>
    Public Function WinpCapSendCmds(ByVal mCmd As WinpCAPCmds, Optional ByVal ParaBytes() As Byte = Nothing) As Boolean
        Dim cnt, MaxIndex, SCmdIndex, CSPosition, DataLength As UInt32
        cnt = 0
        SCmdIndex = 0
        Dim TestBytes(250) As Byte
        Dim DevcicePosition As UInt32 = 14
        Dim DataStartPos As Integer = 17
        Dim DebugString As String = ""
        ' Compares the byte at cnt with the command code; on a miss it skips that code byte plus
        ' the L bytes after it, using the L stored two bytes ahead, to land on the next record.
        Do While cnt < UBound(WinpCAPCmdsTable)
            If CInt(mCmd) = CInt(WinpCAPCmdsTable(cnt)) Then
                cnt += 1
                Exit Do
            End If
            cnt += WinpCAPCmdsTable(cnt + 2) + 1
        Loop

        ' Running off the end of the table means no record has this code.
        If cnt >= UBound(WinpCAPCmdsTable) Then
            Return False
        End If
        ' SCmdIndex now points at the first of the record's L bytes, so SCmdIndex + 1 is the L
        ' byte.
        SCmdIndex = cnt
        cnt = 0
        ' ParaBytes must hold at least six bytes for this destination copy, and more for the
        ' commands that read from index 6.
        Do
            TestBytes(cnt) = ParaBytes(cnt)
            cnt += 1
        Loop While cnt <= 5

        cnt = 0
        Do
            TestBytes(cnt + 6) = PCMac_Addr(0)(cnt)
            cnt += 1
        Loop While cnt <= 5
        TestBytes(12) = &H0
        TestBytes(13) = WinpCAPCmdsTable(SCmdIndex + 1) And &HFF

        ' For a record of length L the frame spans bytes 0 to 13 + L, and MaxIndex = 14 + L is the
        ' length sent.
        For cnt = 0 To WinpCAPCmdsTable(SCmdIndex + 1) - 1
            TestBytes(cnt + DevcicePosition) = WinpCAPCmdsTable(cnt + SCmdIndex)
        Next
        MaxIndex = DevcicePosition + WinpCAPCmdsTable(1 + SCmdIndex)
        ' The checksum goes two bytes before the end: with L = 8, MaxIndex is 22, the checksum
        ' lands at 20, the sum covers bytes 14–19 and byte 21 keeps the record's last byte.
        CSPosition = MaxIndex - 2
        Select Case mCmd
            ' MAC-carrying commands overwrite six bytes from offset 17 of the copied record,
            ' either with the PC's own MAC or with ParaBytes 6–11.
            Case WinpCAPCmds.Cmd_GetMacAddress
                For cnt = 0 To 5
                    TestBytes(cnt + DataStartPos) = PCMac_Addr(0)(cnt)

                Next
            ' Seven bytes: ParaBytes(6) is the main or sub selector and 7–12 the multicast MAC, as
            ' laid out by InitalizeInputMulticastMACAddr.
            Case WinpCAPCmds.Cmd_SetMulticastAddr

                For cnt = 0 To 6
                    TestBytes(cnt + DataStartPos) = ParaBytes(cnt + 6)
                Next
            Case WinpCAPCmds.Cmd_SetMACAddress
                For cnt = 0 To 5
                    TestBytes(cnt + DataStartPos) = ParaBytes(cnt + 6)

                Next
            Case WinpCAPCmds.Cmd_SetFeedBackMAC
                For cnt = 0 To 5
                    TestBytes(cnt + DataStartPos) = PCMac_Addr(0)(cnt)

                Next
            ' One-byte settings go in the byte just before the checksum, taken from ParaBytes(6).
            Case WinpCAPCmds.Cmd_SetDecodeSN
                TestBytes(CSPosition - 1) = ParaBytes(6)
            Case WinpCAPCmds.Cmd_SetFeedBackOnOff
                TestBytes(CSPosition - 1) = ParaBytes(6)
            Case WinpCAPCmds.Cmd_DecodeSNOnOff
                TestBytes(CSPosition - 1) = ParaBytes(6)
            Case WinpCAPCmds.Cmd_SetDecodePanelID
                TestBytes(CSPosition - 1) = ParaBytes(6)
            Case WinpCAPCmds.Cmd_SetDecodeResolution
                TestBytes(CSPosition - 1) = ParaBytes(6)
            Case WinpCAPCmds.Cmd_Unknown
                Return False
        End Select
        ' The checksum runs from byte 14 up to the byte before CSPosition and is written at
        ' CSPosition.
        Return SendWinpCAMDataCS(TestBytes, DevcicePosition, CInt(CSPosition), MaxIndex)
    End Function

    Public Event DataSended(ByVal strMessage As String)
    ''' <summary>
    ''' Fills CmdBuff(EndCSPos) with 0xFF minus the low byte of the sum of CmdBuff(StartCS) to
    ''' CmdBuff(EndCSPos − 1), sends Length bytes, waits 50 ms and raises DataSended with a hex dump
    ''' when mShowMessage is set. Returns False without sending while not Connected.
    ''' </summary>
    Private Function SendWinpCAMDataCS(ByVal CmdBuff() As Byte, ByVal StartCS As Integer, ByVal EndCSPos As Integer, ByVal Length As Integer) As Boolean
        Dim i, CS As Integer
        Dim DebugString As String = "WinpCap Cmd："
        If _Connected = False Then Return False
        CS = 0
        For i = StartCS To EndCSPos - 1
            CS += CmdBuff(i)

        Next
        ' Example: bytes summing to 0x1234 keep 0x34, so the stored checksum is 0xFF − 0x34 =
        ' 0xCB.
        CS = CS And &HFF

        CmdBuff(EndCSPos) = &HFF - CS

        WinpCap.send_packet(CmdBuff, Length)
        ' Each send blocks the caller for 50 ms, so a run of N commands takes at least N × 50 ms.
        System.Threading.Thread.Sleep(50)
        ' Each byte becomes two uppercase hex digits plus a space; a leading zero is added below
        ' 16, so 0x0A prints as "0A".
        For i = 0 To Length - 1
            If CmdBuff(i) < 16 Then
                DebugString += "0"
            End If
            DebugString += Hex(CmdBuff(i)) + " "
        Next
        If mShowMessage Then

            RaiseEvent DataSended(DebugString)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends CmdBuff as it is, with no checksum or header added; Length is a Byte, so one call
    ''' sends at most 255 bytes. Like the checksummed path it returns False while not Connected and
    ''' waits 50 ms after sending.
    ''' </summary>
    Public Function SendWipCapData(ByVal CmdBuff() As Byte, ByVal Length As Byte) As Boolean
        Dim i As Integer
        Dim DebugString As String = "WinpCap Cmd："
        If _Connected = False Then Return False
        WinpCap.send_packet(CmdBuff, Length)
        System.Threading.Thread.Sleep(50)
        For i = 0 To Length - 1
            If CmdBuff(i) < 16 Then
                DebugString += "0"
            End If
            DebugString += Hex(CmdBuff(i)) + " "
        Next
        If mShowMessage Then
            RaiseEvent DataSended(DebugString)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a window operation frame in mSendBytes, broadcast to all six 0xFF destination bytes
    ''' from PCMac_Addr(0), and sends it through SendWinpCAMDataCS. Create and Move need Paras with
    ''' at least six bytes; any other action returns False without sending.
    ''' </summary>
    Public Function ProcessWindow(ByVal mAction As ClassExternal.WindowOperation, ByVal mWindow As NorreRen.ImageWin, Optional ByVal Paras() As Byte = Nothing) As Boolean
        Dim cnt, CSIndex, StartCSPos, EndCSPos As Integer
        If mAction = ClassExternal.WindowOperation.enumCreate Or mAction = ClassExternal.WindowOperation.enumMove Then
            cnt = 0
            Do
                mSendBytes(cnt) = &HFF
                cnt += 1
            Loop While cnt <= 5
            cnt = 0
            Do
                mSendBytes(cnt + 6) = PCMac_Addr(0)(cnt)
                cnt += 1
            Loop While cnt <= 5
            mSendBytes(12) = &H0 : mSendBytes(13) = &H18 : mSendBytes(14) = &H7E : mSendBytes(15) = &H18 : CSIndex = 14
            ' Multi-byte values go high byte first: WinID 300 (0x012C) becomes 0x01 at byte 18 and
            ' 0x2C at byte 19.
            mSendBytes(16) = &H5 : mSendBytes(17) = &H0 : mSendBytes(18) = (mWindow.WinID >> 8) : mSendBytes(19) = mWindow.WinID And &HFF
            For cnt = 0 To 5
                ' Paras bytes 0–5 are copied unchanged to bytes 20–25.
                mSendBytes(20 + cnt) = Paras(cnt)
            Next
            ' LeftTop and RightBottom send only their low byte; the virtual rectangle goes high
            ' byte first in bytes 28–35, so X = 1920 (0x0780) becomes 0x07, 0x80.
            mSendBytes(26) = mWindow.LeftTop And &HFF : mSendBytes(27) = mWindow.RightBottom And &HFF : mSendBytes(28) = (mWindow.VirtualRect.X >> 8) : mSendBytes(29) = mWindow.VirtualRect.X And &HFF : mSendBytes(30) = (mWindow.VirtualRect.Y >> 8) : mSendBytes(31) = mWindow.VirtualRect.Y And &HFF : mSendBytes(32) = (mWindow.VirtualRect.Width >> 8)
            mSendBytes(33) = mWindow.VirtualRect.Width And &HFF : mSendBytes(34) = (mWindow.VirtualRect.Height >> 8) : mSendBytes(35) = mWindow.VirtualRect.Height And &HFF : StartCSPos = 36 : mSendBytes(37) = &H7E : EndCSPos = 38
        ElseIf mAction = ClassExternal.WindowOperation.enumClose Then
            cnt = 0
            Do
                mSendBytes(cnt) = &HFF
                cnt += 1
            Loop While cnt <= 5
            cnt = 0
            Do
                mSendBytes(cnt + 6) = PCMac_Addr(0)(cnt)
                cnt += 1
            Loop While cnt <= 5

            ' Close carries only the window id, high byte first in bytes 17–18.
            mSendBytes(12) = &H0 : mSendBytes(13) = &H7 : mSendBytes(14) = &H7E : mSendBytes(15) = &H7 : CSIndex = 14
            mSendBytes(16) = &H7 : mSendBytes(17) = (mWindow.WinID >> 8) : mSendBytes(18) = mWindow.WinID And &HFF : StartCSPos = 19 : mSendBytes(20) = &H7E : EndCSPos = 21
        ElseIf mAction = ClassExternal.WindowOperation.enumCloseAll Then
            cnt = 0
            Do
                mSendBytes(cnt) = &HFF
                cnt += 1
            Loop While cnt <= 5
            cnt = 0
            Do
                mSendBytes(cnt + 6) = PCMac_Addr(0)(cnt)
                cnt += 1
            Loop While cnt <= 5

            ' Close-all carries no window data, only its one subcommand byte.
            mSendBytes(12) = &H0 : mSendBytes(13) = &H5 : mSendBytes(14) = &H7E : mSendBytes(15) = &H5 : CSIndex = 14
            mSendBytes(16) = &H8 : StartCSPos = 17 : mSendBytes(18) = &H7E : EndCSPos = 19
        Else
            Return False
        End If
        Return SendWinpCAMDataCS(mSendBytes, CSIndex, StartCSPos, EndCSPos)

    End Function

    ''' <summary>
    ''' For each zone-type input sends two Cmd_SetMulticastAddr commands to the input's main MAC:
    ''' selector 0 with MulticastMainMACAddr, then selector 1 with MulticastSubMACAddr. At 50 ms per
    ''' send this takes 100 ms per zone input, and it returns True whatever the sends return.
    ''' </summary>
    Public Function InitalizeInputMulticastMACAddr() As Boolean
        Dim cnt, InputIndex As Integer
        Dim levelZoneMacAddr(20) As Byte
        For InputIndex = 0 To InputPoints.Count - 1
            ' Zone types are those from IP_NICCON_ZONEA through IP_NICCON_ZONEC inclusive.
            If ((InputPoints(InputIndex).Type >= ClassInputPoint.InputPortType.IP_NICCON_ZONEA) And (InputPoints(InputIndex).Type <= ClassInputPoint.InputPortType.IP_NICCON_ZONEC)) Then
                For cnt = 0 To 5
                    levelZoneMacAddr(cnt) = InputPoints(InputIndex).MACAddr(cnt)
                Next
                ' Byte 6 is the selector WinpCapSendCmds copies with the MAC as seven parameter
                ' bytes; bytes 0–5 are the destination.
                levelZoneMacAddr(6) = 0
                For cnt = 0 To 5
                    levelZoneMacAddr(cnt + 7) = InputPoints(InputIndex).MulticastMainMACAddr(cnt)
                Next
                WinpCapSendCmds(WinpCAPCmds.Cmd_SetMulticastAddr, levelZoneMacAddr)
                levelZoneMacAddr(6) = 1
                For cnt = 0 To 5
                    levelZoneMacAddr(cnt + 7) = InputPoints(InputIndex).MulticastSubMACAddr(cnt)
                Next
                WinpCapSendCmds(WinpCAPCmds.Cmd_SetMulticastAddr, levelZoneMacAddr)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Includes the spare last element, so it is one more than the number of inputs added; the
    ''' send-JPEG worker loops over all of them.
    ''' </summary>
    Public ReadOnly Property InputPointCount As Integer
        Get
            Return InputPoints.Count
        End Get
    End Property


    ''' <summary>
    ''' Leaves the one spare element that AddInputPoint expects to fill, so InputPointCount becomes
    ''' 1.
    ''' </summary>
    Public Sub ClearInputPoints()
        ReDim InputPoints(0)
    End Sub

    ''' <summary>
    ''' Fills the spare last element with one input and appends a new spare one, so InputPoints(i)
    ''' is the i-th input added and InputPointCount stays one more than the inputs. MACs(0-5) is the
    ''' main MAC and MACs(6-11) the sub MAC. The buffer and bitmap take the feedback size.
    ''' </summary>
    Public Sub AddInputPoint(ByVal Type As ClassInputPoint.InputPortType, ByVal FeedBackSize As ClassInputPoint.InputFeedBackSizeType, ByVal MACs() As Byte)
        ' Indexed by the FeedBackSize value, so 0 to 3 give 240 × 135, 480 × 270, 640 × 360 and
        ' 1920 × 1080; a value outside 0–3 throws here.
        Dim SizeX() As Integer = {240, 480, 640, 1920}
        Dim SizeY() As Integer = {135, 270, 360, 1080}
        Dim aPoint As WinCapInputPorts
        aPoint.Type = Type
        aPoint.FeedBackSize = FeedBackSize
        aPoint.FeedBackSizeX = SizeX(FeedBackSize)
        aPoint.FeedBackSizeY = SizeY(FeedBackSize)
        ReDim aPoint.MACAddr(5), aPoint.SubMACAddr(5), aPoint.MulticastMainMACAddr(5), aPoint.MulticastSubMACAddr(5)
        Array.Copy(MACs, 0, aPoint.MACAddr, 0, 6)
        Array.Copy(MACs, 6, aPoint.SubMACAddr, 0, 6)
        ' Tightly packed 3-byte pixels: FeedBackSize 1 gives 480 × 270 × 3 = 388800 bytes, and the
        ' painters pass FeedBackSizeX × 3 as the stride to match.
        ReDim aPoint.ImageBuffer(aPoint.FeedBackSizeX * aPoint.FeedBackSizeY * 3 - 1)
        aPoint.mWriteableBitmaps = New System.Windows.Media.Imaging.WriteableBitmap(aPoint.FeedBackSizeX, aPoint.FeedBackSizeY, 96, 96, System.Windows.Media.PixelFormats.Bgr24, Nothing)
        aPoint.mRect = New System.Windows.Int32Rect(0, 0, aPoint.FeedBackSizeX, aPoint.FeedBackSizeY)
        aPoint.mTransForm = New System.Windows.Media.ScaleTransform
        ' Starting both flags True means a silent new input shows the lost-signal image after
        ' three timer ticks rather than the no-card image.
        aPoint.mCurPortConnect = True
        aPoint.mPrePortConnect = True
        InputPoints(InputPoints.Length - 1) = aPoint
        ReDim Preserve InputPoints(InputPoints.Length)
    End Sub

    ''' <summary>
    ''' Loads three placeholder images from the working directory and packs each into a 388801-byte
    ''' array of 3-byte pixels for the timer. Each image is read as 4 bytes per pixel with a
    ''' 1920-byte stride, that is 480 pixels by 270 rows in 518400 bytes, and the fourth byte of
    ''' every pixel is dropped.
    ''' </summary>
    Private Sub InitNoSignalData()
        Dim cnt, cnt1 As Integer
        Dim img1, img2 As System.Windows.Media.Imaging.BitmapImage
        ' Reused for all three images, so when a file is missing the previous image's pixels, or
        ' zeros for the first, are packed instead.
        Dim Point(518400) As Byte
        Dim strPathname As String = System.Environment.CurrentDirectory & "\Lost Signal.png"
        If System.IO.File.Exists(strPathname) Then
            img2 = New System.Windows.Media.Imaging.BitmapImage(New Uri(strPathname, UriKind.Absolute))
            img2.CopyPixels(Point, 1920, 0)
        End If
        ' Source offsets step by 4 and target offsets by 3: 518400 / 4 = 129600 pixels fill bytes
        ' 0 to 388799 of the 388801-byte array.
        ReDim mSignalLost(388800)
        cnt = 0 : cnt1 = 0
        Do
            mSignalLost(cnt) = Point(cnt1)
            mSignalLost(cnt + 1) = Point(cnt1 + 1)
            mSignalLost(cnt + 2) = Point(cnt1 + 2)
            cnt += 3 : cnt1 += 4
        Loop While cnt1 <= 518399


        ' Same packing for the no-card image used when a port reports disconnected.
        strPathname = System.Environment.CurrentDirectory & "\No Card.png"
        If System.IO.File.Exists(strPathname) Then
            img1 = New System.Windows.Media.Imaging.BitmapImage(New Uri(strPathname, UriKind.Absolute))
            img1.CopyPixels(Point, 1920, 0)
        End If
        ReDim mInputCardLost(388800)
        cnt = 0 : cnt1 = 0
        Do
            mInputCardLost(cnt) = Point(cnt1)
            mInputCardLost(cnt + 1) = Point(cnt1 + 1)
            mInputCardLost(cnt + 2) = Point(cnt1 + 2)
            cnt += 3 : cnt1 += 4
        Loop While cnt1 <= 518399

        ' Same packing again; the result is not read anywhere in this class.
        strPathname = System.Environment.CurrentDirectory & "\NoImage.png"
        If System.IO.File.Exists(strPathname) Then
            img1 = New System.Windows.Media.Imaging.BitmapImage(New Uri(strPathname, UriKind.Absolute))
            img1.CopyPixels(Point, 1920, 0)
        End If
        ReDim mImageNoAviable(388800)
        cnt = 0 : cnt1 = 0
        Do
            mImageNoAviable(cnt) = Point(cnt1)
            mImageNoAviable(cnt + 1) = Point(cnt1 + 1)
            mImageNoAviable(cnt + 2) = Point(cnt1 + 2)
            cnt += 3 : cnt1 += 4
        Loop While cnt1 <= 518399
    End Sub
    ''' <summary>
    ''' Starts the one-second timer, gives each channel a zeroed 6-byte source MAC so frame builders
    ''' can read PCMac_Addr before InitWinpCap fills it, and builds the placeholder images.
    ''' </summary>
    Public Sub New()
        Dim cnt As Integer
        _Connected = False
        ' A DispatcherTimer made this way ticks on the thread that constructs the object, so the
        ' timer's WritePixels calls need the bitmaps to belong to that same thread.
        mDispatchTimer.Interval = New TimeSpan(0, 0, 1)
        mDispatchTimer.Start()
        mWinCapReceiveData = False
        For cnt = 0 To 5
            PCMac_Addr(cnt) = New Byte(5) {}
        Next

        InitNoSignalData()
    End Sub
    ''' <summary>
    ''' Handles a command reply frame passed in by a receive worker, on that worker's thread. Byte
    ''' 16 selects the reply and byte 15 is read as a card index; only the 0x80 reply is handled,
    ''' and other values are ignored.
    ''' </summary>
    Private Sub HandleNICCommand(ByVal CmdBuf() As Byte)
        Dim CmdIndex As Integer = 15
        Dim SCmd As Byte = CmdBuf(CmdIndex + 1)
        Dim CardIndex As UInt32 = CmdBuf(CmdIndex)
        Select Case SCmd
            Case &H80 'GetMacAddress
                Dim i As UInt32
                Dim mTemp As String = ""

                ' Formats bytes 17–23 as hex with dashes after the second and fourth byte: bytes
                ' 01 02 03 04 05 06 07 become "0102-0304-050607".
                For i = 0 To 6
                    If CmdBuf(17 + i) > 15 Then
                        mTemp = mTemp & Hex(CmdBuf(17 + i))
                    Else
                        mTemp = mTemp & "0" + Hex(CmdBuf(17 + i))
                    End If
                    If (i + 1) Mod 2 = 0 And i < 5 Then
                        mTemp = mTemp & "-"
                    End If
                Next
                ' Setting the flag tells GetWinpPortList a reply came, which restarts its
                ' quiet-time count.
                mWinpCAPMACReceived = True
                strWinPCAPMessage = strWinPCAPMessage & mTemp


        End Select
    End Sub

    ''' <summary>
    ''' Binds a UDP socket to IPAddr on a system-chosen port (port 0), writes the fixed datagram
    ''' header bytes and starts the snapshot worker once. Exceptions from the setup are swallowed,
    ''' so a bind failure leaves the socket unbound without any report.
    ''' </summary>
    Public Sub InitUDPSender(ByVal IPAddr As String, ByVal mEndPoint As System.Net.EndPoint)
        Dim mLocalEndPoint As System.Net.IPEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IPAddr), 0)
        mUDPSocket = New System.Net.Sockets.Socket(mLocalEndPoint.Address.AddressFamily, System.Net.Sockets.SocketType.Dgram, _
            System.Net.Sockets.ProtocolType.Udp)
        Try

            ' Datagram layout: bytes 0–3 and 6–7 are fixed marker bytes set here, 4–5 the total
            ' length low byte first, 8 the input index, 9 the package count, 10 the package index,
            ' then up to 1400 payload bytes from offset 11 and one trailing zero byte.
            mUDPData(0) = Asc("O")
            mUDPData(1) = Asc("d")
            mUDPData(2) = Asc("i")
            mUDPData(3) = Asc("n")

            mUDPData(6) = Asc("a")
            mUDPData(7) = &H0
            mJpegTick = 11
            mUDPSocket.Bind(mLocalEndPoint)
            mUDPSendRemote = mEndPoint
            ' Only the first call starts the worker; later calls rebind the socket and change the
            ' remote while the worker keeps running.
            If mWinpCapBGSendJpeg Is Nothing Then
                mWinpCapBGSendJpeg = New System.ComponentModel.BackgroundWorker()
                mWinpCapBGSendJpeg.WorkerSupportsCancellation = True
                mWinpCapBGSendJpeg.RunWorkerAsync()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Encodes input mUpdateJpegIndex's mJpegBitmap as JPEG at quality 50 into its mJpegBuffer,
    ''' then sends the stream in numbered datagrams of up to 1400 payload bytes. It runs through
    ''' Dispatcher.Invoke from the send-JPEG worker, since WPF bitmap objects are only usable on
    ''' their owning thread.
    ''' </summary>
    Private Sub SendUDPJpeg()
        If InputPoints(mUpdateJpegIndex).mSendJpegImage Then
            Dim mJpegBitmapEncorder As New System.Windows.Media.Imaging.JpegBitmapEncoder

            Dim mtmpSendBytes As Integer
            Try
                mJpegBitmapEncorder.QualityLevel = 50

                mJpegBitmapEncorder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(InputPoints(mUpdateJpegIndex).mJpegBitmap))

                ' The stream is rewound before encoding so each snapshot overwrites from the
                ' start; encode errors are swallowed and the existing stream contents are sent.
                InputPoints(mUpdateJpegIndex).mJpegBuffer.Position = 0
                mJpegBitmapEncorder.Save(InputPoints(mUpdateJpegIndex).mJpegBuffer)

            Catch ex As Exception

            End Try
            ' Ceiling division: a 3000-byte stream gives 3000 \ 1400 = 2 with 200 left over, so 3
            ' packages.
            mJpegBufferSize = InputPoints(mUpdateJpegIndex).mJpegBuffer.Length
            mJepgPackageCount = mJpegBufferSize \ 1400
            If mJpegBufferSize Mod 1400 <> 0 Then
                mJepgPackageCount = mJepgPackageCount + 1
            End If
            mUDPData(8) = mUpdateJpegIndex
            mUDPData(9) = mJepgPackageCount
            mJepgPackageIndex = 0
            mUDPData(10) = 0
            mtmpSendBytes = 1
            InputPoints(mUpdateJpegIndex).mJpegBuffer.Position = 0
            Try
                ' Read returns 0 at the end of the stream, which ends the loop; each non-empty
                ' read becomes one datagram.
                Do While mtmpSendBytes > 0
                    mtmpSendBytes = InputPoints(mUpdateJpegIndex).mJpegBuffer.Read(mUDPData, 11, 1400)
                    If mtmpSendBytes Then
                        ' Length counts 11 header bytes, the payload and the trailing zero: the
                        ' 200-byte last package of the example gives 212, stored as 0xD4, 0x00,
                        ' while a full package gives 1412, stored as 0x84, 0x05.
                        Dim tmpLength As Integer = mtmpSendBytes + 12

                        mUDPData(10) = mJepgPackageIndex
                        mJepgPackageIndex += 1
                        mUDPData(tmpLength - 1) = 0
                        mUDPData(4) = tmpLength And &HFF
                        mUDPData(5) = tmpLength >> 8

                        mUDPSocket.SendTo(mUDPData, 0, tmpLength, Net.Sockets.SocketFlags.None, mUDPSendRemote)
                    End If
                Loop
            Catch ex As Exception

            End Try

            mJpegBitmapEncorder = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Polls every input each millisecond for a snapshot that is wanted and has a fresh frame,
    ''' sends it on the input's bitmap thread and clears the fresh-frame flag. The loop does not
    ''' check CancellationPending, so it runs for the life of the process once started.
    ''' </summary>
    Private Sub mWinpCapBGSendJpeg_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles mWinpCapBGSendJpeg.DoWork
        Dim cnt As Integer
        Dim myAction As New System.Action(AddressOf SendUDPJpeg)
        Do
            For cnt = 0 To InputPointCount - 1
                If InputPoints(cnt).mSendJpegImage Then
                    If InputPoints(cnt).mJpegReceived Then
                        mUpdateJpegIndex = cnt
                        ' Invoke waits until SendUDPJpeg finishes, so mUpdateJpegIndex keeps its
                        ' value for the whole send.
                        InputPoints(cnt).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                        InputPoints(cnt).mJpegReceived = False
                    End If
                End If
            Next
            System.Threading.Thread.Sleep(1)
        Loop

    End Sub


    ''' <summary>
    ''' Encodes the input's WriteableBitmap directly into a new stream at quality 50 and sends it
    ''' with the same datagram header as SendUDPJpeg, with the input index taken from the argument.
    ''' It reads the bitmap, so it has to run on the bitmap's own thread.
    ''' </summary>
    Private Sub SendUDPJpeg1(ByVal Index As Integer)
        If InputPoints(Index).mSendJpegImage Then
            Dim mJpegBitmapEncorder As New System.Windows.Media.Imaging.JpegBitmapEncoder
            Dim mBitbit As System.Windows.Media.Imaging.BitmapSource

            Dim mJpegBitmap As System.IO.MemoryStream = New System.IO.MemoryStream


            Dim mtmpSendBytes As Integer
            mBitbit = InputPoints(Index).mWriteableBitmaps
            mJpegBitmapEncorder.QualityLevel = 50

            mJpegBitmapEncorder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(mBitbit))

            mJpegBitmapEncorder.Save(mJpegBitmap)


            mJpegBufferSize = mJpegBitmap.Length
            mJepgPackageCount = mJpegBufferSize / 1400
            If mJpegBufferSize Mod 1400 <> 0 Then
                mJepgPackageCount = mJepgPackageCount + 1
            End If
            mUDPData(8) = Index
            mUDPData(9) = mJepgPackageCount
            mJepgPackageIndex = 0
            mUDPData(10) = 0
            mtmpSendBytes = 1
            mJpegBitmap.Position = 0

            Do While mtmpSendBytes > 0
                mtmpSendBytes = mJpegBitmap.Read(mUDPData, 11, 1400)

                If mtmpSendBytes Then
                    Dim tmpLength As Integer = mtmpSendBytes + 12

                    mUDPData(10) = mJepgPackageIndex
                    mJepgPackageIndex += 1
                    mUDPData(tmpLength - 1) = 0


                    mUDPData(4) = tmpLength And &HFF
                    mUDPData(5) = tmpLength >> 8

                    mUDPSocket.SendTo(mUDPData, 0, 1412, Net.Sockets.SocketFlags.None, mUDPSendRemote)
                End If
            Loop


        End If

    End Sub

    ''' <summary>
    ''' Copies the decoded RGB rows of input mReceivedImage(0) into its WriteableBitmap. It then
    ''' clears the no-data count so the timer does not paint a lost-signal image, and flags a JPEG
    ''' snapshot when one is wanted. It must run on the bitmap's thread, so worker 0's camera and
    ''' zone paths both call it through Dispatcher.Invoke.
    ''' </summary>
    Private Sub UpdateWriteBitmap()
        Dim BufferStride As Integer
        Try
            ' Stride is three bytes per pixel for types from IP_NEWMOINITOR up to but not
            ' including FunctionLCK, matching the ImageBuffer layout set by AddInputPoint.
            If (InputPoints(mReceivedImage(0)).Type >= ClassInputPoint.InputPortType.IP_NEWMOINITOR) And (InputPoints(mReceivedImage(0)).Type < ClassInputPoint.InputPortType.FunctionLCK) Then
                BufferStride = InputPoints(mReceivedImage(0)).FeedBackSizeX * 3
            End If

            InputPoints(mReceivedImage(0)).mWriteableBitmaps.WritePixels(InputPoints(mReceivedImage(0)).mRect, InputPoints(mReceivedImage(0)).ImageBuffer, BufferStride, 0)

            InputPoints(mReceivedImage(0)).WinCapNoDataArrived = 0
            If InputPoints(mReceivedImage(0)).mSendJpegImage Then
                InputPoints(mReceivedImage(0)).mJpegReceived = True
            End If
        Catch ex As Exception
            ' This runs inside Dispatcher.Invoke, so the calling worker waits until the message
            ' box is closed.
            MsgBox(ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Checks that a row can be written into an input's buffer: the input index is inside
    ''' InputPoints, the buffer exists, the row is below FeedBackSizeY and row + 1 full rows fit in
    ''' the buffer. Workers drop the packet when this returns False.
    ''' </summary>
    Private Function LineFitsImage(ByVal PortIndex As Integer, ByVal LineIndex As Integer) As Boolean
        If PortIndex < 0 OrElse PortIndex >= InputPoints.Length Then Return False
        Dim mBuffer() As Byte = InputPoints(PortIndex).ImageBuffer
        If mBuffer Is Nothing OrElse LineIndex < 0 OrElse LineIndex >= InputPoints(PortIndex).FeedBackSizeY Then Return False
        If InputPoints(PortIndex).FeedBackSizeX < 0 Then Return False
        ' Long arithmetic keeps the product from overflowing; for 480 × 270 the last row 269 needs
        ' 270 × 480 × 3 = 388800 bytes, exactly the buffer length.
        Return CLng(LineIndex + 1) * InputPoints(PortIndex).FeedBackSizeX * 3 <= mBuffer.Length
    End Function

    ''' <summary>
    ''' Renders the bitmap through a DrawingVisual into a RenderTargetBitmap and saves it as a JPEG
    ''' in the working directory. Does nothing for Nothing, and any error is swallowed.
    ''' </summary>
    Public Sub SaveBitmapAsJpeg(wtbBmp As System.Windows.Media.Imaging.WriteableBitmap)
        If Not wtbBmp Is Nothing Then
            Try
                Dim tempJPEG As System.Windows.Media.Imaging.JpegBitmapEncoder
                Dim RENDER As New System.Windows.Media.Imaging.RenderTargetBitmap(wtbBmp.PixelWidth, wtbBmp.PixelHeight, wtbBmp.DpiX, wtbBmp.DpiY, System.Windows.Media.PixelFormats.[Default])
                Dim DV As New System.Windows.Media.DrawingVisual()
                Using DC As System.Windows.Media.DrawingContext = DV.RenderOpen()
                    DC.DrawImage(wtbBmp, New System.Windows.Rect(0, 0, wtbBmp.Width, wtbBmp.Height))
                End Using
                RENDER.Render(DV)
                tempJPEG = New System.Windows.Media.Imaging.JpegBitmapEncoder()
                tempJPEG.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(RENDER))
                ' The name is year, month and day followed by milliseconds, so two saves on one
                ' day whose millisecond parts match share a name.
                Dim name As String = System.DateTime.Now.ToString("yyyyMMddfff") & ".jpg"
                ' An existing file with that name is left as it is and no image is written.
                If Not System.IO.File.Exists(name) Then
                    tempJPEG.Save(System.IO.File.OpenWrite(name))
                End If

            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' BGOff True asks every busy worker to cancel and puts an idle one in its place, and False
    ''' starts them again. Any exception, including one from starting a worker that is still busy,
    ''' makes the method return False.
    ''' </summary>
    Public Function ResetAllWinCapBGReceive(ByVal BGOff As Boolean) As Boolean
        Try
            If BGOff Then
                If mWinpCapBGWorker.IsBusy Then
                    mWinpCapBGWorker.CancelAsync()
                    ' The old worker still stops, since its loop reads CancellationPending from
                    ' its own sender, while the WithEvents field now routes DoWork to the new idle
                    ' worker.
                    mWinpCapBGWorker = New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
                End If
                If Not mWinpCapBGWorker1 Is Nothing Then
                    If mWinpCapBGWorker1.IsBusy Then
                        mWinpCapBGWorker1.CancelAsync()
                        mWinpCapBGWorker1 = New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
                    End If
                End If
                If Not mWinpCapBGWorker2 Is Nothing Then
                    If mWinpCapBGWorker2.IsBusy Then
                        mWinpCapBGWorker2.CancelAsync()
                        mWinpCapBGWorker2 = New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
                    End If
                End If
                If Not mWinpCapBGWorker3 Is Nothing Then
                    If mWinpCapBGWorker3.IsBusy Then
                        mWinpCapBGWorker3.CancelAsync()
                        mWinpCapBGWorker3 = New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
                    End If
                End If
                If Not mWinpCapBGWorker4 Is Nothing Then
                    If mWinpCapBGWorker4.IsBusy Then
                        mWinpCapBGWorker4.CancelAsync()
                        mWinpCapBGWorker4 = New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
                    End If
                End If
                If Not mWinpCapBGWorker5 Is Nothing Then
                    If mWinpCapBGWorker5.IsBusy Then
                        mWinpCapBGWorker5.CancelAsync()
                        mWinpCapBGWorker5 = New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
                    End If
                End If

            Else
                ' After a BGOff True call each busy worker has been swapped for an idle one, so
                ' this path can start them all again.
                mWinpCapBGWorker.RunWorkerAsync()
                If Not mWinpCapBGWorker1 Is Nothing Then
                    mWinpCapBGWorker1.RunWorkerAsync()
                End If
                If Not mWinpCapBGWorker2 Is Nothing Then
                    mWinpCapBGWorker2.RunWorkerAsync()
                End If
                If Not mWinpCapBGWorker3 Is Nothing Then
                    mWinpCapBGWorker3.RunWorkerAsync()
                End If
                If Not mWinpCapBGWorker4 Is Nothing Then
                    mWinpCapBGWorker4.RunWorkerAsync()
                End If
                If Not mWinpCapBGWorker5 Is Nothing Then
                    mWinpCapBGWorker5.RunWorkerAsync()
                End If

            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Hands str over through the shared strMg field and runs ModuleGL.AddListMessage synchronously
    ''' on mListMessage's thread; does nothing while mListMessage is Nothing.
    ''' </summary>
    Public Sub addmessage(ByVal str As String)
        If Not mListMessage Is Nothing Then
            strMg = str
            mListMessage.Dispatcher.Invoke(New System.Action(AddressOf ModuleGL.AddListMessage))
        End If

    End Sub
    ''' <summary>
    ''' Receive loop for channel 0. It waits for UpdateBitap, then reads packets while
    ''' WinCapReceiveData is set, routes each 976-byte line to an input among 0 to
    ''' mIntranetCardCount(0) − 1 by source MAC and paints through UpdateWriteBitmap. Longer frames
    ''' marked as command replies go to HandleNICCommand. The loop ends when the worker is
    ''' cancelled.
    ''' </summary>
    Private Sub mWinpCapBGWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles mWinpCapBGWorker.DoWork
        Dim HHC_Index, VHC_Index, LineIndex, MaxX, cntStartIndex, cntEndIndex, i, cnt As Integer
        Dim ret As Integer
        ' 40961-byte receive buffer; workers 2–5 use 4097 bytes, and the 976-byte line packets fit
        ' either.
        Dim abyYUV420() As Byte = New Byte(40960) {}
        Dim cnt_lpPacket As Integer = 0
        Dim cnt_abyYUV420 As Integer = 0
        Dim myAction As New System.Action(AddressOf UpdateWriteBitmap)
        ' Scan end for this channel, held within the last index of InputPoints, which is the spare
        ' element.
        cntEndIndex = mIntranetCardCount(0) - 1
        If (cntEndIndex >= InputPoints.Count) Then
            cntEndIndex = InputPoints.Count - 1
        End If

        ' Polls once a second here, where the other workers poll every 100 ms.
        While Not mUpdateBitmap
            System.Threading.Thread.Sleep(1000)
        End While

        MaxX = 0
        ' The flag is read from sender, so a worker replaced in its field still stops when it is
        ' cancelled.
        Do Until CType(sender, System.ComponentModel.BackgroundWorker).CancellationPending
            If mWinCapReceiveData Then
                Try
                    ' An exception from the wrapper counts as an empty read; only this worker
                    ' guards get_data this way.
                    ret = WinpCap.get_data(abyYUV420)
                Catch ex As Exception
                    ret = 0
                End Try

                ' Only packets of exactly 976 bytes are treated as video lines.
                If (ret = 976) Then
                    ' The line number is big-endian in bytes 14–15: 0x04 and 0x35 give 1077.
                    LineIndex = abyYUV420(14)
                    LineIndex = LineIndex << 8
                    LineIndex = LineIndex + abyYUV420(15)
                    If LineIndex >= mMaxLines Then
                        Continue Do
                    End If
                    i = 0
                    ' Scans candidate inputs; the first branch whose type test holds decides the
                    ' step, and a match ends the scan after one row is written.
                    Do While i <= cntEndIndex

                        ' Zone inputs are matched on SubMACAddr and take the line number directly
                        ' as the row, one input per step.
                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_NICCON_ZONEA Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).SubMACAddr(0)) And (abyYUV420(7) = InputPoints(i).SubMACAddr(1)) And (abyYUV420(8) = InputPoints(i).SubMACAddr(2)) _
                                And (abyYUV420(9) = InputPoints(i).SubMACAddr(3)) And (abyYUV420(10) = InputPoints(i).SubMACAddr(4)) And (abyYUV420(11) = InputPoints(i).SubMACAddr(5))) Then
                                HHC_Index = LineIndex
                                ' A row that does not fit ends the scan, so this packet is
                                ' dropped.
                                If Not LineFitsImage(i, HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB(abyYUV420, InputPoints(i).ImageBuffer, InputPoints(i).FeedBackSizeY, InputPoints(i).FeedBackSizeX, HHC_Index)
                                ' Zone inputs refresh only when the last row arrives; there is no
                                ' early refresh on a row going backwards.
                                If HHC_Index = (InputPoints(i).FeedBackSizeY - 1) Then

                                    mReceivedImage(0) = i
                                    ' The zone path refreshes only when the last row lands,
                                    ' through the Dispatcher as the camera paths do.
                                    InputPoints(i).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                End If
                                Exit Do
                            Else
                                i += 1
                                Continue Do
                            End If
                        End If
                        ' Camera inputs come in fours sharing one MAC: LineIndex Mod 4 picks the
                        ' phase and LineIndex \ 4 the row. For LineIndex 1077 the phase is 1 and
                        ' the row 269, so ExternalType 0 writes input i + 1 and other values input
                        ' i + 2.
                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_CAMERA1 Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then
                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4
                                If Me.ExternalType = 0 Then
                                    mReceivedImage(0) = i + VHC_Index
                                Else
                                    mReceivedImage(0) = i + 3 - VHC_Index
                                End If

                                ' The checked index is the phase-shifted input, which may lie past
                                ' the scan end; LineFitsImage rejects it only if it lies past the
                                ' end of InputPoints.
                                If Not LineFitsImage(mReceivedImage(0), HHC_Index) Then Exit Do
                                InputPoints(mReceivedImage(0)).mCurLineIndex = HHC_Index
                                WinpCap.YUV2RGB(abyYUV420, InputPoints(mReceivedImage(0)).ImageBuffer, InputPoints(mReceivedImage(0)).FeedBackSizeY, InputPoints(mReceivedImage(0)).FeedBackSizeX, HHC_Index)

                                ' MaxX keeps the highest row seen so far and is not read after
                                ' this.
                                If HHC_Index > MaxX Then
                                    MaxX = HHC_Index
                                End If
                                ' The bitmap is refreshed on the last row of a frame, or when the
                                ' row number drops below the previous one, which shows a new frame
                                ' began before the last row arrived.
                                If (HHC_Index = (InputPoints(mReceivedImage(0)).FeedBackSizeY - 1)) Then

                                    InputPoints(mReceivedImage(0)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(0)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(0)).mCurLineIndex < InputPoints(mReceivedImage(0)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(0)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(0)).mPreLineIndex = InputPoints(mReceivedImage(0)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(0)).mPreLineIndex = InputPoints(mReceivedImage(0)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                ' A camera group whose MAC does not match is skipped whole, four
                                ' inputs at a time.
                                i += 4
                            End If
                            Continue Do
                        End If

                        ' Same handling with the phase order swapped: ExternalType 0 maps phase 0
                        ' to input i + 3 and other values map it to input i.
                        If InputPoints(i).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then
                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4
                                If Me.ExternalType = 0 Then
                                    mReceivedImage(0) = i + 3 - VHC_Index
                                Else
                                    mReceivedImage(0) = i + VHC_Index
                                End If

                                If Not LineFitsImage(mReceivedImage(0), HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB(abyYUV420, InputPoints(mReceivedImage(0)).ImageBuffer, InputPoints(mReceivedImage(0)).FeedBackSizeY, InputPoints(mReceivedImage(0)).FeedBackSizeX, HHC_Index)
                                If (HHC_Index = (InputPoints(mReceivedImage(0)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(0)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(0)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(0)).mCurLineIndex < InputPoints(mReceivedImage(0)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(0)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(0)).mPreLineIndex = InputPoints(mReceivedImage(0)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(0)).mPreLineIndex = InputPoints(mReceivedImage(0)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        ' Other types also skip four inputs, so input groups are expected to start
                        ' on the steps this scan lands on.
                        If InputPoints(i).Type < ClassInputPoint.InputPortType.IP_NEWMOINITOR Then
                            i += 4
                            Continue Do
                        End If
                        i += 4
                    Loop

                ElseIf ret > 16 Then
                    ' Other frames longer than 16 bytes with 0x7E at byte 14, the marker
                    ' ProcessWindow writes at that offset, are treated as command replies.
                    If (abyYUV420(14) = &H7E) Then
                        Try
                            HandleNICCommand(abyYUV420)
                        Catch ex As Exception
                            addmessage(ex.Message & ex.StackTrace)
                        End Try


                    End If
                End If

            Else
                System.Threading.Thread.Sleep(10)
            End If

        Loop
        ' Marks the run as cancelled for RunWorkerCompleted once the loop exits.
        e.Cancel = True

    End Sub
    ''' <summary>
    ''' Painter for channel 1: copies input mReceivedImage(1)'s buffer into its bitmap, clears its
    ''' no-data count and flags a snapshot when one is wanted. Runs on the bitmap's thread through
    ''' Dispatcher.Invoke from worker 1.
    ''' </summary>
    Private Sub UpdateWriteBitmap1()
        Dim BufferStride As Integer
        If (InputPoints(mReceivedImage(1)).Type >= ClassInputPoint.InputPortType.IP_NEWMOINITOR) And (InputPoints(mReceivedImage(1)).Type < ClassInputPoint.InputPortType.FunctionLCK) Then
            BufferStride = InputPoints(mReceivedImage(1)).FeedBackSizeX * 3
        End If

        InputPoints(mReceivedImage(1)).mWriteableBitmaps.WritePixels(InputPoints(mReceivedImage(1)).mRect, InputPoints(mReceivedImage(1)).ImageBuffer, BufferStride, 0)
        InputPoints(mReceivedImage(1)).WinCapNoDataArrived = 0
        If InputPoints(mReceivedImage(1)).mSendJpegImage Then
            InputPoints(mReceivedImage(1)).mJpegReceived = True
        End If
    End Sub
    ''' <summary>
    ''' Receive loop for channel 1, the same as worker 0 except that it scans inputs from
    ''' mIntranetCardCount(0) to mIntranetCardCount(1) − 1, uses get_data1 and YUV2RGB1 without a
    ''' guard around the read, and picks the camera phase order from ModuleGL.WITH_SERVER and an
    ''' offset from the scan start.
    ''' </summary>
    Private Sub mWinpCapBGWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles mWinpCapBGWorker1.DoWork
        Dim HHC_Index, VHC_Index, LineIndex, MaxX, cntStartIndex, cntEndIndex, i, cnt, CardCountIndex As Integer
        Dim ret As Integer
        Dim myAction As New System.Action(AddressOf UpdateWriteBitmap1)
        Dim abyYUV420() As Byte = New Byte(40960) {}
        cntEndIndex = mIntranetCardCount(1) - 1
        If cntEndIndex >= InputPoints.Count Then
            cntEndIndex = InputPoints.Count - 1
        End If
        ' First input of this channel's range; worker 0 covers the ones before it.
        CardCountIndex = mIntranetCardCount(0)
        Dim netcard_num1 As Integer
        While Not mUpdateBitmap
            System.Threading.Thread.Sleep(100)
        End While


        Do Until CType(sender, System.ComponentModel.BackgroundWorker).CancellationPending
            If mWinCapReceiveData Then
                ret = WinpCap.get_data1(abyYUV420)
                If (ret = 976) Then
                    LineIndex = abyYUV420(14)
                    LineIndex = LineIndex << 8
                    LineIndex = LineIndex + abyYUV420(15)

                    If LineIndex >= mMaxLines Then
                        Continue Do
                    End If
                    i = CardCountIndex
                    Do While i <= cntEndIndex

                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_NICCON_ZONEA Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).SubMACAddr(0)) And (abyYUV420(7) = InputPoints(i).SubMACAddr(1)) And (abyYUV420(8) = InputPoints(i).SubMACAddr(2)) _
                                And (abyYUV420(9) = InputPoints(i).SubMACAddr(3)) And (abyYUV420(10) = InputPoints(i).SubMACAddr(4)) And (abyYUV420(11) = InputPoints(i).SubMACAddr(5))) Then
                                HHC_Index = LineIndex
                                If Not LineFitsImage(i, HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB1(abyYUV420, InputPoints(i).ImageBuffer, InputPoints(i).FeedBackSizeY, InputPoints(i).FeedBackSizeX, HHC_Index)
                                If HHC_Index = (InputPoints(i).FeedBackSizeY - 1) Then

                                    mReceivedImage(1) = i

                                    InputPoints(i).mWriteableBitmaps.Dispatcher.Invoke(myAction)

                                End If
                                Exit Do
                            Else
                                i += 1
                                Continue Do
                            End If
                        End If
                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_CAMERA1 Then


                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then
                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4

                                ' With ModuleGL.WITH_SERVER, ExternalType 0 maps phases in order
                                ' (phase 1 to input i + 1) and other values reverse them (phase 1
                                ' to i + 2). Without it, ExternalType 0 keeps the in-order map
                                ' only for groups starting before CardCountIndex + 32 and reverses
                                ' it from there on, and other values reverse.
                                If ModuleGL.WITH_SERVER Then
                                    If Me.ExternalType = 0 Then
                                        mReceivedImage(1) = i + VHC_Index
                                    Else
                                        mReceivedImage(1) = i + 3 - VHC_Index
                                    End If
                                Else
                                    If Me.ExternalType = 0 Then
                                        If i < (CardCountIndex + 32) Then
                                            mReceivedImage(1) = i + VHC_Index
                                        Else
                                            mReceivedImage(1) = i + 3 - VHC_Index
                                        End If
                                    Else
                                        mReceivedImage(1) = i + 3 - VHC_Index
                                    End If
                                End If


                                If Not LineFitsImage(mReceivedImage(1), HHC_Index) Then Exit Do
                                InputPoints(mReceivedImage(1)).mCurLineIndex = HHC_Index
                                WinpCap.YUV2RGB1(abyYUV420, InputPoints(mReceivedImage(1)).ImageBuffer, InputPoints(mReceivedImage(1)).FeedBackSizeY, InputPoints(mReceivedImage(1)).FeedBackSizeX, HHC_Index)

                                If (HHC_Index = (InputPoints(mReceivedImage(1)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(1)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(1)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(1)).mCurLineIndex < InputPoints(mReceivedImage(1)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(1)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(1)).mPreLineIndex = InputPoints(mReceivedImage(1)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(1)).mPreLineIndex = InputPoints(mReceivedImage(1)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then

                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4

                                ' The mirror of the branch above: with WITH_SERVER, non-zero
                                ' ExternalType maps in order and zero reverses; without it,
                                ' ExternalType 0 reverses below CardCountIndex + 32 and maps in
                                ' order from there, and other values map in order.
                                If ModuleGL.WITH_SERVER Then
                                    If Me.ExternalType <> 0 Then
                                        mReceivedImage(1) = i + VHC_Index
                                    Else
                                        mReceivedImage(1) = i + 3 - VHC_Index
                                    End If
                                Else
                                    If Me.ExternalType = 0 Then
                                        If i < (CardCountIndex + 32) Then
                                            mReceivedImage(1) = i + 3 - VHC_Index
                                        Else
                                            mReceivedImage(1) = i + VHC_Index
                                        End If
                                    Else
                                        mReceivedImage(1) = i + VHC_Index
                                    End If
                                End If

                                If Not LineFitsImage(mReceivedImage(1), HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB1(abyYUV420, InputPoints(mReceivedImage(1)).ImageBuffer, InputPoints(mReceivedImage(1)).FeedBackSizeY, InputPoints(mReceivedImage(1)).FeedBackSizeX, HHC_Index)
                                If (HHC_Index = (InputPoints(mReceivedImage(1)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(1)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(1)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(1)).mCurLineIndex < InputPoints(mReceivedImage(1)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(1)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(1)).mPreLineIndex = InputPoints(mReceivedImage(1)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(1)).mPreLineIndex = InputPoints(mReceivedImage(1)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type < ClassInputPoint.InputPortType.IP_NEWMOINITOR Then
                            i += 4
                            Continue Do
                        End If
                        i += 4
                    Loop

                ElseIf ret > 16 Then
                    If (abyYUV420(14) = &H7E) Then
                        ' Command replies from this channel reach HandleNICCommand without a
                        ' guard, so an exception there ends this worker's DoWork.
                        HandleNICCommand(abyYUV420)
                    End If
                End If

            Else
                System.Threading.Thread.Sleep(10)
            End If

        Loop
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Painter for channel 2, the same as UpdateWriteBitmap1 but reading slot 2.
    ''' </summary>
    Private Sub UpdateWriteBitmap2()
        Dim BufferStride As Integer
        If (InputPoints(mReceivedImage(2)).Type >= ClassInputPoint.InputPortType.IP_NEWMOINITOR) And (InputPoints(mReceivedImage(2)).Type < ClassInputPoint.InputPortType.FunctionLCK) Then
            BufferStride = InputPoints(mReceivedImage(2)).FeedBackSizeX * 3
        End If

        InputPoints(mReceivedImage(2)).mWriteableBitmaps.WritePixels(InputPoints(mReceivedImage(2)).mRect, InputPoints(mReceivedImage(2)).ImageBuffer, BufferStride, 0)
        InputPoints(mReceivedImage(2)).WinCapNoDataArrived = 0
        If InputPoints(mReceivedImage(2)).mSendJpegImage Then
            InputPoints(mReceivedImage(2)).mJpegReceived = True
        End If
    End Sub

    ''' <summary>
    ''' Receive loop for channel 2 over inputs mIntranetCardCount(1) to mIntranetCardCount(2) − 1,
    ''' using get_data2 and YUV2RGB2; its phase rules differ from worker 1, and its second camera
    ''' branch refreshes only on the last row.
    ''' </summary>
    Private Sub mWinpCapBGWorker2_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles mWinpCapBGWorker2.DoWork
        Dim HHC_Index, VHC_Index, LineIndex, MaxX, cntStartIndex, cntEndIndex, i, cnt, CardCountIndex As Integer
        Dim ret As Integer
        Dim myAction As New System.Action(AddressOf UpdateWriteBitmap2)
        Dim abyYUV420() As Byte = New Byte(4096) {}
        cntEndIndex = mIntranetCardCount(2) - 1
        If cntEndIndex >= InputPoints.Count Then
            cntEndIndex = InputPoints.Count - 1
        End If
        CardCountIndex = mIntranetCardCount(1)

        While Not mUpdateBitmap
            System.Threading.Thread.Sleep(100)
        End While
        Do Until CType(sender, System.ComponentModel.BackgroundWorker).CancellationPending
            If mWinCapReceiveData Then
                ret = WinpCap.get_data2(abyYUV420)
                If (ret = 976) Then
                    LineIndex = abyYUV420(14)
                    LineIndex = LineIndex << 8
                    LineIndex = LineIndex + abyYUV420(15)

                    If LineIndex >= mMaxLines Then
                        Continue Do
                    End If
                    i = CardCountIndex
                    Do While i <= cntEndIndex

                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_NICCON_ZONEA Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).SubMACAddr(0)) And (abyYUV420(7) = InputPoints(i).SubMACAddr(1)) And (abyYUV420(8) = InputPoints(i).SubMACAddr(2)) _
                                And (abyYUV420(9) = InputPoints(i).SubMACAddr(3)) And (abyYUV420(10) = InputPoints(i).SubMACAddr(4)) And (abyYUV420(11) = InputPoints(i).SubMACAddr(5))) Then
                                HHC_Index = LineIndex
                                If Not LineFitsImage(i, HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB2(abyYUV420, InputPoints(i).ImageBuffer, InputPoints(i).FeedBackSizeY, InputPoints(i).FeedBackSizeX, HHC_Index)
                                If HHC_Index = (InputPoints(i).FeedBackSizeY - 1) Then

                                    mReceivedImage(2) = i
                                    InputPoints(i).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                End If
                                Exit Do
                            Else
                                i += 1
                                Continue Do
                            End If
                        End If
                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_CAMERA1 Then


                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then
                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4
                                ' With WITH_SERVER and ExternalType 0 the phase is added directly
                                ' whichever side of CardCountIndex + 32 the group lies; with
                                ' WITH_SERVER and another ExternalType, or without WITH_SERVER,
                                ' the order is reversed.
                                If ModuleGL.WITH_SERVER Then
                                    If Me.ExternalType = 0 Then
                                        If i < (CardCountIndex + 32) Then

                                            mReceivedImage(2) = i + VHC_Index
                                        Else
                                            mReceivedImage(2) = i + VHC_Index
                                        End If
                                    Else
                                        mReceivedImage(2) = i + 3 - VHC_Index
                                    End If
                                Else
                                    mReceivedImage(2) = i + 3 - VHC_Index
                                End If


                                If Not LineFitsImage(mReceivedImage(2), HHC_Index) Then Exit Do
                                InputPoints(mReceivedImage(2)).mCurLineIndex = HHC_Index
                                WinpCap.YUV2RGB2(abyYUV420, InputPoints(mReceivedImage(2)).ImageBuffer, InputPoints(mReceivedImage(2)).FeedBackSizeY, InputPoints(mReceivedImage(2)).FeedBackSizeX, HHC_Index)

                                If (HHC_Index = (InputPoints(mReceivedImage(2)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(2)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(2)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(2)).mCurLineIndex < InputPoints(mReceivedImage(2)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(2)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(2)).mPreLineIndex = InputPoints(mReceivedImage(2)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(2)).mPreLineIndex = InputPoints(mReceivedImage(2)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then

                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4

                                ' With WITH_SERVER and ExternalType 0, groups before
                                ' CardCountIndex + 28 map in order and later ones reverse;
                                ' WITH_SERVER with another ExternalType maps in order, and without
                                ' WITH_SERVER the order is reversed.
                                If ModuleGL.WITH_SERVER Then
                                    If Me.ExternalType = 0 Then
                                        If i < (CardCountIndex + 28) Then
                                            mReceivedImage(2) = i + VHC_Index
                                        Else
                                            mReceivedImage(2) = i + 3 - VHC_Index
                                        End If
                                    Else
                                        mReceivedImage(2) = i + VHC_Index
                                    End If
                                Else
                                    mReceivedImage(2) = i + 3 - VHC_Index
                                End If

                                If Not LineFitsImage(mReceivedImage(2), HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB2(abyYUV420, InputPoints(mReceivedImage(2)).ImageBuffer, InputPoints(mReceivedImage(2)).FeedBackSizeY, InputPoints(mReceivedImage(2)).FeedBackSizeX, HHC_Index)

                                ' This branch does not track row order: only the last row of a
                                ' frame triggers a refresh, and other rows end the scan here.
                                If (HHC_Index <> (InputPoints(mReceivedImage(2)).FeedBackSizeY - 1)) Then
                                    Exit Do
                                End If

                                InputPoints(mReceivedImage(2)).mWriteableBitmaps.Dispatcher.Invoke(New System.Action(AddressOf UpdateWriteBitmap2))


                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type < ClassInputPoint.InputPortType.IP_NEWMOINITOR Then
                            i += 4
                            Continue Do
                        End If
                        i += 4
                    Loop

                ElseIf ret > 16 Then
                    If (abyYUV420(14) = &H7E) Then
                        HandleNICCommand(abyYUV420)
                    End If
                End If

            Else
                System.Threading.Thread.Sleep(10)
            End If

        Loop
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Painter for channel 3; unlike the painters for channels 0–2 it does not set mJpegReceived,
    ''' so these inputs never reach the snapshot worker.
    ''' </summary>
    Private Sub UpdateWriteBitmap3()
        Dim BufferStride As Integer
        If (InputPoints(mReceivedImage(3)).Type >= ClassInputPoint.InputPortType.IP_NEWMOINITOR) And (InputPoints(mReceivedImage(3)).Type < ClassInputPoint.InputPortType.FunctionLCK) Then
            BufferStride = InputPoints(mReceivedImage(3)).FeedBackSizeX * 3
        End If
        InputPoints(mReceivedImage(3)).mWriteableBitmaps.WritePixels(InputPoints(mReceivedImage(3)).mRect, InputPoints(mReceivedImage(3)).ImageBuffer, BufferStride, 0)
        InputPoints(mReceivedImage(3)).WinCapNoDataArrived = 0
    End Sub
    ''' <summary>
    ''' Receive loop for channel 3 over inputs mIntranetCardCount(2) to mIntranetCardCount(3) − 1,
    ''' using get_data3 and YUV2RGB3, with the phase offsets 8 and 12 in its two camera branches.
    ''' </summary>
    Private Sub mWinpCapBGWorker3_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles mWinpCapBGWorker3.DoWork
        Dim HHC_Index, VHC_Index, LineIndex, MaxX, cntStartIndex, cntEndIndex, i, cnt, CardCountIndex As Integer
        Dim ret As Integer
        Dim myAction As New System.Action(AddressOf UpdateWriteBitmap3)
        Dim abyYUV420() As Byte = New Byte(4096) {}
        cntEndIndex = mIntranetCardCount(3) - 1
        If cntEndIndex >= InputPoints.Count Then
            cntEndIndex = InputPoints.Count - 1
        End If
        CardCountIndex = mIntranetCardCount(2)

        While Not mUpdateBitmap
            System.Threading.Thread.Sleep(100)
        End While
        Do Until CType(sender, System.ComponentModel.BackgroundWorker).CancellationPending
            If mWinCapReceiveData Then
                ret = WinpCap.get_data3(abyYUV420)
                If (ret = 976) Then
                    LineIndex = abyYUV420(14)
                    LineIndex = LineIndex << 8
                    LineIndex = LineIndex + abyYUV420(15)

                    If LineIndex >= mMaxLines Then
                        Continue Do
                    End If
                    i = CardCountIndex
                    Do While i <= cntEndIndex

                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_NICCON_ZONEA Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).SubMACAddr(0)) And (abyYUV420(7) = InputPoints(i).SubMACAddr(1)) And (abyYUV420(8) = InputPoints(i).SubMACAddr(2)) _
                                And (abyYUV420(9) = InputPoints(i).SubMACAddr(3)) And (abyYUV420(10) = InputPoints(i).SubMACAddr(4)) And (abyYUV420(11) = InputPoints(i).SubMACAddr(5))) Then
                                HHC_Index = LineIndex
                                If Not LineFitsImage(i, HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB3(abyYUV420, InputPoints(i).ImageBuffer, InputPoints(i).FeedBackSizeY, InputPoints(i).FeedBackSizeX, HHC_Index)
                                If HHC_Index = (InputPoints(i).FeedBackSizeY - 1) Then

                                    mReceivedImage(3) = i
                                    InputPoints(i).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                End If
                                Exit Do
                            Else
                                i += 1
                                Continue Do
                            End If
                        End If
                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_CAMERA1 Then


                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then

                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4
                                ' With WITH_SERVER and ExternalType 0, groups before
                                ' CardCountIndex + 8 map in order and later ones reverse; every
                                ' other case reverses.
                                If ModuleGL.WITH_SERVER Then
                                    If Me.ExternalType = 0 Then
                                        If i < (CardCountIndex + 8) Then
                                            mReceivedImage(3) = i + VHC_Index
                                        Else
                                            mReceivedImage(3) = i + 3 - VHC_Index
                                        End If
                                    Else
                                        mReceivedImage(3) = i + 3 - VHC_Index
                                    End If
                                Else
                                    mReceivedImage(3) = i + 3 - VHC_Index
                                End If
                                If Not LineFitsImage(mReceivedImage(3), HHC_Index) Then Exit Do
                                InputPoints(mReceivedImage(3)).mCurLineIndex = HHC_Index
                                WinpCap.YUV2RGB3(abyYUV420, InputPoints(mReceivedImage(3)).ImageBuffer, InputPoints(mReceivedImage(3)).FeedBackSizeY, InputPoints(mReceivedImage(3)).FeedBackSizeX, HHC_Index)

                                If (HHC_Index = (InputPoints(mReceivedImage(3)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(3)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(3)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(3)).mCurLineIndex < InputPoints(mReceivedImage(3)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(3)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(3)).mPreLineIndex = InputPoints(mReceivedImage(3)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(3)).mPreLineIndex = InputPoints(mReceivedImage(3)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then

                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4

                                ' No WITH_SERVER test here: ExternalType 0 reverses groups before
                                ' CardCountIndex + 12 and maps later ones in order, and other
                                ' values map in order.
                                If ExternalType = 0 Then
                                    If i < (CardCountIndex + 12) Then
                                        mReceivedImage(3) = i + 3 - VHC_Index
                                    Else
                                        mReceivedImage(3) = i + VHC_Index
                                    End If
                                Else
                                    mReceivedImage(3) = i + VHC_Index
                                End If

                                If Not LineFitsImage(mReceivedImage(3), HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB3(abyYUV420, InputPoints(mReceivedImage(3)).ImageBuffer, InputPoints(mReceivedImage(3)).FeedBackSizeY, InputPoints(mReceivedImage(3)).FeedBackSizeX, HHC_Index)

                                If (HHC_Index = (InputPoints(mReceivedImage(3)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(3)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(3)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(3)).mCurLineIndex < InputPoints(mReceivedImage(3)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(3)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(3)).mPreLineIndex = InputPoints(mReceivedImage(3)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(3)).mPreLineIndex = InputPoints(mReceivedImage(3)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type < ClassInputPoint.InputPortType.IP_NEWMOINITOR Then
                            i += 4
                            Continue Do
                        End If
                        i += 4
                    Loop

                ElseIf ret > 16 Then
                    If (abyYUV420(14) = &H7E) Then
                        HandleNICCommand(abyYUV420)
                    End If
                End If

            Else
                System.Threading.Thread.Sleep(10)
            End If

        Loop
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Painter for channel 4, the same as UpdateWriteBitmap3 but reading slot 4, so it sets no
    ''' snapshot flag either.
    ''' </summary>
    Private Sub UpdateWriteBitmap4()
        Dim BufferStride As Integer
        If (InputPoints(mReceivedImage(4)).Type >= ClassInputPoint.InputPortType.IP_NEWMOINITOR) And (InputPoints(mReceivedImage(4)).Type < ClassInputPoint.InputPortType.FunctionLCK) Then
            BufferStride = InputPoints(mReceivedImage(4)).FeedBackSizeX * 3
        End If
        InputPoints(mReceivedImage(4)).mWriteableBitmaps.WritePixels(InputPoints(mReceivedImage(4)).mRect, InputPoints(mReceivedImage(4)).ImageBuffer, BufferStride, 0)
        InputPoints(mReceivedImage(4)).WinCapNoDataArrived = 0
    End Sub

    ''' <summary>
    ''' Receive loop for channel 4 over inputs mIntranetCardCount(3) to mIntranetCardCount(4) − 1,
    ''' using get_data4 and YUV2RGB4; its phase order does not depend on ExternalType or
    ''' WITH_SERVER.
    ''' </summary>
    Private Sub mWinpCapBGWorker4_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles mWinpCapBGWorker4.DoWork
        Dim HHC_Index, VHC_Index, LineIndex, MaxX, cntStartIndex, cntEndIndex, i, cnt, CardCountIndex As Integer
        Dim ret As Integer
        Dim myAction As New System.Action(AddressOf UpdateWriteBitmap4)
        Dim abyYUV420() As Byte = New Byte(4096) {}
        cntEndIndex = mIntranetCardCount(4) - 1
        If cntEndIndex >= InputPoints.Count Then
            cntEndIndex = InputPoints.Count - 1
        End If

        CardCountIndex = mIntranetCardCount(3)
        While Not mUpdateBitmap
            System.Threading.Thread.Sleep(100)
        End While
        Do Until CType(sender, System.ComponentModel.BackgroundWorker).CancellationPending
            If mWinCapReceiveData Then
                ret = WinpCap.get_data4(abyYUV420)
                If (ret = 976) Then
                    LineIndex = abyYUV420(14)
                    LineIndex = LineIndex << 8
                    LineIndex = LineIndex + abyYUV420(15)

                    If LineIndex >= mMaxLines Then
                        Continue Do
                    End If
                    i = CardCountIndex
                    Do While i <= cntEndIndex

                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_NICCON_ZONEA Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).SubMACAddr(0)) And (abyYUV420(7) = InputPoints(i).SubMACAddr(1)) And (abyYUV420(8) = InputPoints(i).SubMACAddr(2)) _
                                And (abyYUV420(9) = InputPoints(i).SubMACAddr(3)) And (abyYUV420(10) = InputPoints(i).SubMACAddr(4)) And (abyYUV420(11) = InputPoints(i).SubMACAddr(5))) Then
                                HHC_Index = LineIndex
                                If Not LineFitsImage(i, HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB4(abyYUV420, InputPoints(i).ImageBuffer, InputPoints(i).FeedBackSizeY, InputPoints(i).FeedBackSizeX, HHC_Index)
                                If HHC_Index = (InputPoints(i).FeedBackSizeY - 1) Then

                                    mReceivedImage(4) = i
                                    InputPoints(i).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                End If
                                Exit Do
                            Else
                                i += 1
                                Continue Do
                            End If
                        End If
                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_CAMERA1 Then


                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then

                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4
                                ' The first camera branch here maps phases in order: LineIndex
                                ' 1077 lands in input i + 1, row 269.
                                mReceivedImage(4) = i + VHC_Index
                                If Not LineFitsImage(mReceivedImage(4), HHC_Index) Then Exit Do
                                InputPoints(mReceivedImage(4)).mCurLineIndex = HHC_Index
                                WinpCap.YUV2RGB4(abyYUV420, InputPoints(mReceivedImage(4)).ImageBuffer, InputPoints(mReceivedImage(4)).FeedBackSizeY, InputPoints(mReceivedImage(4)).FeedBackSizeX, HHC_Index)

                                If (HHC_Index = (InputPoints(mReceivedImage(4)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(4)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(4)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(4)).mCurLineIndex < InputPoints(mReceivedImage(4)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(4)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(4)).mPreLineIndex = InputPoints(mReceivedImage(4)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(4)).mPreLineIndex = InputPoints(mReceivedImage(4)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then

                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4

                                ' The second camera branch reverses the order: LineIndex 1077
                                ' lands in input i + 2, row 269.
                                mReceivedImage(4) = i + 3 - VHC_Index

                                If Not LineFitsImage(mReceivedImage(4), HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB4(abyYUV420, InputPoints(mReceivedImage(4)).ImageBuffer, InputPoints(mReceivedImage(4)).FeedBackSizeY, InputPoints(mReceivedImage(4)).FeedBackSizeX, HHC_Index)
                                If (HHC_Index = (InputPoints(mReceivedImage(4)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(4)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(4)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(4)).mCurLineIndex < InputPoints(mReceivedImage(4)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(4)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(4)).mPreLineIndex = InputPoints(mReceivedImage(4)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(4)).mPreLineIndex = InputPoints(mReceivedImage(4)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type < ClassInputPoint.InputPortType.IP_NEWMOINITOR Then
                            i += 4
                            Continue Do
                        End If
                        i += 4
                    Loop

                ElseIf ret > 16 Then
                    If (abyYUV420(14) = &H7E) Then
                        HandleNICCommand(abyYUV420)
                    End If
                End If

            Else
                System.Threading.Thread.Sleep(10)
            End If

        Loop
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Painter for channel 5, the same as UpdateWriteBitmap3 but reading slot 5.
    ''' </summary>
    Private Sub UpdateWriteBitmap5()
        Dim BufferStride As Integer
        If (InputPoints(mReceivedImage(5)).Type >= ClassInputPoint.InputPortType.IP_NEWMOINITOR) And (InputPoints(mReceivedImage(5)).Type < ClassInputPoint.InputPortType.FunctionLCK) Then
            BufferStride = InputPoints(mReceivedImage(5)).FeedBackSizeX * 3
        End If
        InputPoints(mReceivedImage(5)).mWriteableBitmaps.WritePixels(InputPoints(mReceivedImage(5)).mRect, InputPoints(mReceivedImage(5)).ImageBuffer, BufferStride, 0)
        InputPoints(mReceivedImage(5)).WinCapNoDataArrived = 0
    End Sub
    ''' <summary>
    ''' Receive loop for channel 5 over inputs mIntranetCardCount(4) to mIntranetCardCount(5) − 1,
    ''' using get_data5 and YUV2RGB5, with the same fixed phase orders as worker 4. Element 5 of the
    ''' count array is only reachable directly, not through the indexed properties.
    ''' </summary>
    Private Sub mWinpCapBGWorker5_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles mWinpCapBGWorker5.DoWork

        Dim HHC_Index, VHC_Index, LineIndex, MaxX, cntStartIndex, cntEndIndex, i, cnt, CardCountIndex As Integer
        Dim ret As Integer
        Dim myAction As New System.Action(AddressOf UpdateWriteBitmap5)
        Dim abyYUV420() As Byte = New Byte(4096) {}
        cntEndIndex = mIntranetCardCount(5) - 1
        If cntEndIndex >= InputPoints.Count Then
            cntEndIndex = InputPoints.Count - 1
        End If

        CardCountIndex = mIntranetCardCount(4)
        While Not mUpdateBitmap
            System.Threading.Thread.Sleep(100)
        End While
        Do Until CType(sender, System.ComponentModel.BackgroundWorker).CancellationPending
            If mWinCapReceiveData Then
                ret = WinpCap.get_data5(abyYUV420)
                If (ret = 976) Then
                    LineIndex = abyYUV420(14)
                    LineIndex = LineIndex << 8
                    LineIndex = LineIndex + abyYUV420(15)

                    If LineIndex >= mMaxLines Then
                        Continue Do
                    End If
                    i = CardCountIndex
                    Do While i <= cntEndIndex

                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_NICCON_ZONEA Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).SubMACAddr(0)) And (abyYUV420(7) = InputPoints(i).SubMACAddr(1)) And (abyYUV420(8) = InputPoints(i).SubMACAddr(2)) _
                                And (abyYUV420(9) = InputPoints(i).SubMACAddr(3)) And (abyYUV420(10) = InputPoints(i).SubMACAddr(4)) And (abyYUV420(11) = InputPoints(i).SubMACAddr(5))) Then
                                HHC_Index = LineIndex
                                If Not LineFitsImage(i, HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB5(abyYUV420, InputPoints(i).ImageBuffer, InputPoints(i).FeedBackSizeY, InputPoints(i).FeedBackSizeX, HHC_Index)
                                If HHC_Index = (InputPoints(i).FeedBackSizeY - 1) Then

                                    mReceivedImage(5) = i
                                    InputPoints(i).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                End If
                                Exit Do
                            Else
                                i += 1
                                Continue Do
                            End If
                        End If
                        If InputPoints(i).Type >= ClassInputPoint.InputPortType.IP_CAMERA1 Then


                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then

                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4
                                mReceivedImage(5) = i + VHC_Index
                                If Not LineFitsImage(mReceivedImage(5), HHC_Index) Then Exit Do
                                InputPoints(mReceivedImage(5)).mCurLineIndex = HHC_Index
                                WinpCap.YUV2RGB5(abyYUV420, InputPoints(mReceivedImage(5)).ImageBuffer, InputPoints(mReceivedImage(5)).FeedBackSizeY, InputPoints(mReceivedImage(5)).FeedBackSizeX, HHC_Index)

                                If (HHC_Index = (InputPoints(mReceivedImage(5)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(5)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(5)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(5)).mCurLineIndex < InputPoints(mReceivedImage(5)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(5)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(5)).mPreLineIndex = InputPoints(mReceivedImage(5)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(5)).mPreLineIndex = InputPoints(mReceivedImage(5)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                            If ((InputPoints(i).Displayed) And (abyYUV420(6) = InputPoints(i).MACAddr(0)) And (abyYUV420(7) = InputPoints(i).MACAddr(1)) And (abyYUV420(8) = InputPoints(i).MACAddr(2)) _
                        And (abyYUV420(9) = InputPoints(i).MACAddr(3)) And (abyYUV420(10) = InputPoints(i).MACAddr(4)) And (abyYUV420(11) = InputPoints(i).MACAddr(5))) Then

                                VHC_Index = LineIndex Mod 4
                                HHC_Index = LineIndex \ 4

                                mReceivedImage(5) = i + 3 - VHC_Index

                                If Not LineFitsImage(mReceivedImage(5), HHC_Index) Then Exit Do
                                WinpCap.YUV2RGB5(abyYUV420, InputPoints(mReceivedImage(5)).ImageBuffer, InputPoints(mReceivedImage(5)).FeedBackSizeY, InputPoints(mReceivedImage(5)).FeedBackSizeX, HHC_Index)
                                If (HHC_Index = (InputPoints(mReceivedImage(5)).FeedBackSizeY - 1)) Then
                                    InputPoints(mReceivedImage(5)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                    InputPoints(mReceivedImage(5)).mPreLineIndex = 0
                                Else
                                    If InputPoints(mReceivedImage(5)).mCurLineIndex < InputPoints(mReceivedImage(5)).mPreLineIndex Then
                                        InputPoints(mReceivedImage(5)).mWriteableBitmaps.Dispatcher.Invoke(myAction)
                                        InputPoints(mReceivedImage(5)).mPreLineIndex = InputPoints(mReceivedImage(5)).mCurLineIndex
                                    Else
                                        InputPoints(mReceivedImage(5)).mPreLineIndex = InputPoints(mReceivedImage(5)).mCurLineIndex
                                    End If
                                End If

                                Exit Do
                            Else
                                i += 4
                            End If
                            Continue Do
                        End If
                        If InputPoints(i).Type < ClassInputPoint.InputPortType.IP_NEWMOINITOR Then
                            i += 4
                            Continue Do
                        End If
                        i += 4
                    Loop

                ElseIf ret > 16 Then
                    If (abyYUV420(14) = &H7E) Then
                        HandleNICCommand(abyYUV420)
                    End If
                End If

            Else
                System.Threading.Thread.Sleep(10)
            End If

        Loop
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Broadcasts a MAC query and collects the replies into one string, blocking the caller
    ''' meanwhile. Replies are only read by running receive workers, so they arrive only after
    ''' UpdateBitap is True and while WinCapReceiveData is set; the query is sent only while
    ''' Connected.
    ''' </summary>
    Public Function GetWinpPortList() As String
        Dim cnt As UInt32
        Dim para(6) As Byte
        mWinpCAPMACReceived = False

        cnt = 0
        strWinPCAPMessage = ""
        cnt = 0
        Do
            para(cnt) = &HFF
            cnt += 1
        Loop While cnt <= 5
        ' para is sized to seven bytes, and only the six 0xFF destination bytes are set.
        WinpCapSendCmds(WinpCAPCmds.Cmd_GetMacAddress, para)
        ' cnt is 6 after the fill loop, so with no reply this polls 14 times, about 2.1 s; each
        ' reply resets it to 0, after which 20 quiet polls of 150 ms, 3 s, end the wait.
        Do While cnt < 20
            If Not mWinpCAPMACReceived Then
                cnt += 1
            Else
                mWinpCAPMACReceived = False
                cnt = 0
            End If

            System.Threading.Thread.Sleep(150)
        Loop

        Return strWinPCAPMessage
    End Function

    ''' <summary>
    ''' Builds a space-separated two-digit hex dump of the first bytesRec bytes, starting the text
    ''' over after every 16 bytes.
    ''' </summary>
    Private Sub DebugMessage(ByVal RecBuff() As Byte, ByVal bytesRec As Byte)
        Dim cnt As Integer
        Dim DebugMessage As String = ""
        For cnt = 0 To bytesRec - 1
            If RecBuff(cnt) > 15 Then
                DebugMessage += " " + Hex(RecBuff(cnt))
            Else
                DebugMessage += " " + "0" + Hex(RecBuff(cnt))
            End If
            If ((cnt + 1) Mod 16) = 0 And cnt > 0 Then
                DebugMessage = ""
            End If

        Next
    End Sub

    ''' <summary>
    ''' Runs once a second on the thread that built this object and checks each displayed input with
    ''' a type from IP_NEWMOINITOR up to but not including FunctionLCK. The painters reset the
    ''' no-data counter, so a placeholder image appears only after three ticks without a painted
    ''' frame.
    ''' </summary>
    Private Sub mDispatchTimer_Tick(sender As Object, e As EventArgs) Handles mDispatchTimer.Tick
        Dim lstLength, cnt, cnt1, i As Integer
        Dim mRect As System.Windows.Int32Rect
        If InputPoints.Count > 0 Then
            For cnt = 0 To InputPoints.Count - 1
                If InputPoints(cnt).Type >= ClassInputPoint.InputPortType.IP_NEWMOINITOR And InputPoints(cnt).Type < ClassInputPoint.InputPortType.FunctionLCK Then
                    If InputPoints(cnt).Displayed Then

                        ' The counter stops at 3, so each silent spell paints at most once until a
                        ' painter or PortConnected resets it.
                        If InputPoints(cnt).WinCapNoDataArrived < 3 Then
                            InputPoints(cnt).WinCapNoDataArrived += 1

                            If InputPoints(cnt).WinCapNoDataArrived = 3 Then
                                If Not InputPoints(cnt).mCurPortConnect Then
                                    ' The no-card image is painted once per disconnect;
                                    ' mPrePortConnect stays False until PortConnected is written
                                    ' again.
                                    If InputPoints(cnt).mPrePortConnect Then


                                        lstLength = InputPoints(cnt).FeedBackSizeX * 3
                                        mRect = New System.Windows.Int32Rect(0, 0, InputPoints(cnt).FeedBackSizeX, InputPoints(cnt).FeedBackSizeY)
                                        InputPoints(cnt).mWriteableBitmaps.WritePixels(mRect, mInputCardLost, lstLength, 0)
                                        InputPoints(cnt).mPrePortConnect = False
                                    End If
                                Else
                                    ' With the port still connected but no frames for three
                                    ' seconds, the lost-signal image is written at the input's
                                    ' size with a 3-byte-per-pixel stride.
                                    lstLength = InputPoints(cnt).FeedBackSizeX * 3
                                    mRect = New System.Windows.Int32Rect(0, 0, InputPoints(cnt).FeedBackSizeX, InputPoints(cnt).FeedBackSizeY)
                                    InputPoints(cnt).mWriteableBitmaps.WritePixels(mRect, mSignalLost, lstLength, 0)
                                End If

                            End If
                        End If
                    End If
                End If
            Next
        End If


    End Sub

End Class
