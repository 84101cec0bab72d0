' Keeps a list of decoder cards, saves and loads it as a binary file, and drives each card through
' the ModuleWSQDecoder wrapper held in mWSQDecoder. Each card has four output ports, and each port
' has a split mode and 16 camera-source slots that are stored as camera names. Before a layout is
' sent, those names are turned back into fixed-size IPCConfig records through CurIPCLists and
' GetIPCConfigByNode, and names read from a card are matched back through GetIPCNameByAddr. Nearly
' every device call first logs in when the card's ID is below 0 or above 3000, and a call result
' above 3000 sets the ID to 3100 so the next call logs in again. On cards with Position below 18
' while ExternalType is 0, port n is sent as 3 - n, and progress goes to a UI list through
' addmessage.
Imports System.IO
Imports System.Runtime.InteropServices
Public Class ClassDecoder
    ''' <summary>
    ''' Shared flag that SaveDecoders(String) sets to False on entry and back to True on every exit
    ''' it reaches, including its early return for an empty list; being Shared, every instance sees
    ''' the same value.
    ''' </summary>
    Public Shared LoadCompeleted As Boolean = True
    ''' <summary>
    ''' Decoder Group Information List
    ''' </summary>
    ''' <remarks></remarks>
    Private _WSQDecoders As Collections.ObjectModel.ObservableCollection(Of ClassDecoderPoint)
    ''' <summary>
    ''' Every method indexes this collection by DecIndex, so replacing it through the setter changes
    ''' which card each index refers to.
    ''' </summary>
    Public Property WSQDecoders() As Collections.ObjectModel.ObservableCollection(Of ClassDecoderPoint)
        Get
            Return _WSQDecoders
        End Get
        Set(ByVal value As Collections.ObjectModel.ObservableCollection(Of ClassDecoderPoint))
            _WSQDecoders = value
        End Set
    End Property
    ''' <summary>
    ''' Built once when the instance is created, so the file lives in whatever directory was current
    ''' at that moment; LoadDecoders and the parameterless SaveDecoders both use it.
    ''' </summary>
    Dim mFileName As String = Environment.CurrentDirectory & "\Deocder.bin"
    ''' <summary>
    ''' Single wrapper instance behind every login, logout, configuration and scene call in this
    ''' class; InitDecoder calls its WSQInit.
    ''' </summary>
    Dim mWSQDecoder As New ModuleWSQDecoder.WSQDecoder()

    Public Sub New()
        WSQDecoders = New Collections.ObjectModel.ObservableCollection(Of ClassDecoderPoint)
    End Sub

    ''' <summary>
    ''' load Decoder List
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadDecoders() As Boolean
        If File.Exists(mFileName) Then
            ' Fields are read strictly in sequence with no markers or version, so this layout must
            ' stay identical to what both SaveDecoders overloads write.
            Dim mFile As New BinaryReader(File.Open(mFileName, FileMode.Open))
            ' Clearing first keeps the loop counter i equal to each new item's index, which the
            ' WSQDecoders(i) lookups below rely on after each Add.
            WSQDecoders.Clear()

            Dim SplitMode As Integer
            ' The count is the 4-byte integer that the writer puts first; a count of 0 skips the
            ' loop and leaves the list empty.
            Dim mNumber As UInteger = mFile.ReadInt32()
            Dim i As Integer
            If mNumber > 0 Then  '读取解码卡信息
                For i = 0 To mNumber - 1
                    ' Each record is seven header fields followed by four port blocks, each an
                    ' Int32 split mode then 16 strings, so one card takes 7 + 4 × 17 = 75 reads.
                    Dim TemDeCoder As New ClassDecoderPoint
                    TemDeCoder.Position = mFile.ReadInt32()
                    ' ReadString expects the length-prefixed form that BinaryWriter.Write(String)
                    ' produces, which both save methods use.
                    TemDeCoder.IpAddr = mFile.ReadString
                    TemDeCoder.Port = mFile.ReadInt32
                    TemDeCoder.Mask = mFile.ReadString
                    TemDeCoder.GateWay = mFile.ReadString
                    TemDeCoder.UserName = mFile.ReadString
                    TemDeCoder.UserPassword = mFile.ReadString

                    WSQDecoders.Add(TemDeCoder)


                    ' Port blocks come in the order 1 to 4, matching SplitMode(0) to SplitMode(3)
                    ' and Port1CameraSource to Port4CameraSource.
                    SplitMode = mFile.ReadInt32
                    WSQDecoders(i).SplitMode(0) = SplitMode
                    For j As Integer = 0 To 16 - 1
                        WSQDecoders(i).Port1CameraSource(j) = mFile.ReadString
                    Next

                    SplitMode = mFile.ReadInt32
                    WSQDecoders(i).SplitMode(1) = SplitMode
                    For j As Integer = 0 To 16 - 1
                        WSQDecoders(i).Port2CameraSource(j) = mFile.ReadString
                    Next

                    SplitMode = mFile.ReadInt32
                    WSQDecoders(i).SplitMode(2) = SplitMode
                    For j As Integer = 0 To 16 - 1
                        WSQDecoders(i).Port3CameraSource(j) = mFile.ReadString
                    Next

                    SplitMode = mFile.ReadInt32
                    WSQDecoders(i).SplitMode(3) = SplitMode
                    For j As Integer = 0 To 16 - 1
                        WSQDecoders(i).Port4CameraSource(j) = mFile.ReadString
                    Next
                Next
            End If
            mFile.Close()
        Else
            ' A missing file returns False and leaves the current list untouched; a file that
            ' loads returns True.
            Return False
        End If
        Return True
    End Function
    Public Function SaveDecoders() As Boolean
        ' OpenOrCreate starts writing at offset 0 of any existing file at that path.
        Dim mFile As New BinaryWriter(File.Open(mFileName, FileMode.OpenOrCreate))
        Try

            ' Written as a 4-byte Int32 because Count is an Integer; this is the value
            ' LoadDecoders reads first.
            mFile.Write(WSQDecoders.Count)

            For i As Integer = 0 To WSQDecoders.Count - 1
                ' Fields are written in exactly the order LoadDecoders reads them back, header
                ' first and then the four port blocks.
                mFile.Write(WSQDecoders(i).Position)
                mFile.Write(WSQDecoders(i).IpAddr)
                mFile.Write(WSQDecoders(i).Port)
                mFile.Write(WSQDecoders(i).Mask)
                mFile.Write(WSQDecoders(i).GateWay)
                mFile.Write(WSQDecoders(i).UserName)
                mFile.Write(WSQDecoders(i).UserPassword)

                mFile.Write(WSQDecoders(i).SplitMode(0))
                For j As Integer = 0 To 16 - 1
                    mFile.Write(WSQDecoders(i).Port1CameraSource(j))
                Next

                mFile.Write(WSQDecoders(i).SplitMode(1))
                For j As Integer = 0 To 16 - 1
                    mFile.Write(WSQDecoders(i).Port2CameraSource(j))
                Next

                mFile.Write(WSQDecoders(i).SplitMode(2))
                For j As Integer = 0 To 16 - 1
                    mFile.Write(WSQDecoders(i).Port3CameraSource(j))
                Next

                mFile.Write(WSQDecoders(i).SplitMode(3))
                For j As Integer = 0 To 16 - 1
                    mFile.Write(WSQDecoders(i).Port4CameraSource(j))
                Next


            Next

            mFile.Close()
            Return True
        Catch ex As Exception
            Try
                mFile.Close()
            Catch ex1 As Exception

            End Try
            MsgBox(ex.Message & ex.StackTrace)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Writes a file in the LoadDecoders layout, but only for cards that feed a window on the
    ''' current wall; split modes and camera names come live from the cards, not from the stored
    ''' lists.
    ''' </summary>
    Public Function SaveDecoders(ByVal mFile As String) As Boolean
        LoadCompeleted = False
        ' OpenOrCreate starts writing at offset 0 of any existing file at the given path.
        Dim mFt As New BinaryWriter(File.Open(mFile, FileMode.OpenOrCreate))
        Try
            ' SightList holds distinct card positions; this first pass only counts them so the
            ' total can be written ahead of the records.
            Dim SightList As New List(Of Integer)
            For i As Integer = 0 To CurWindows.WindowList.Count - 1 '将当前使用的解码卡 加入清单，其他不创建
                ' Four inputs map to one card, numbered from 1: Input 0 to 3 gives position 1, and
                ' Input 9 gives 9 \ 4 + 1 = 3.
                Dim pos As Integer = CurWindows.WindowList(i).Input \ 4 + 1
                If SightList.Contains(pos) Then
                    Continue For
                Else

                    ' Only windows whose input point, chosen by the window's Index, has type
                    ' IP_CAMERA4 count toward the list.
                    If curExternal.InputPoints(CurWindows.WindowList(i).Index).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                        SightList.Add(pos)
                    End If
                End If
            Next

            ' With no cards, a count of 0 is written so the file still loads as an empty list, and
            ' the result is False.
            If WSQDecoders.Count = 0 Then
                mFt.Write(0)
                mFt.Close()
                LoadCompeleted = True
                Return False
            End If

            mFt.Write(SightList.Count)
            ' Emptied so the second pass can reuse the list to skip positions it has already
            ' written.
            SightList.Clear()
            For i As Integer = 0 To CurWindows.WindowList.Count - 1 '将当前使用的解码卡 加入清单，其他不创建
                Dim pos As Integer = CurWindows.WindowList(i).Input \ 4 + 1 '获取解码卡信号
                If SightList.Contains(pos) OrElse curExternal.InputPoints(CurWindows.WindowList(i).Index).Type <> ClassInputPoint.InputPortType.IP_CAMERA4 Then
                    Continue For
                Else
                    SightList.Add(pos)

                    ' loadindex rises for every item, matching or not, so it equals the item's
                    ' index in WSQDecoders when passed to GetDecoderConfig.
                    Dim loadindex As Integer = 0

                    '写入信息
                    For Each item As ClassDecoderPoint In WSQDecoders
                        ' Every item whose Position equals pos is written, so records follow
                        ' window order rather than list order.
                        If item.Position = pos Then
                            mFt.Write(item.Position)
                            mFt.Write(item.IpAddr)
                            mFt.Write(item.Port)
                            mFt.Write(item.Mask)
                            mFt.Write(item.GateWay)
                            mFt.Write(item.UserName)
                            mFt.Write(item.UserPassword)
                            '保存4个窗口的配置信息
                            Dim ac1 As ModuleWSQDecoder.DecoderChannelConfig = curDecoder.GetDecoderConfig(loadindex, 0)
                            mFt.Write(ac1.SplitMode)
                            For j As Integer = 0 To 16 - 1
                                ' A slot with no matching camera yields an empty string, which is
                                ' still written so each block keeps 16 strings.
                                Dim temipcname As String = mPageMain.GetIPCNameByAddr(ac1.ipcList(j).media_addr, ac1.ipcList(j).ip, ac1.ipcList(j).protocol)
                                addmessage("IPCID：" & temipcname)
                                mFt.Write(temipcname)
                            Next
                            ac1 = curDecoder.GetDecoderConfig(loadindex, 1)
                            mFt.Write(ac1.SplitMode)
                            For j As Integer = 0 To 16 - 1
                                Dim temipcname As String = mPageMain.GetIPCNameByAddr(ac1.ipcList(j).media_addr, ac1.ipcList(j).ip, ac1.ipcList(j).protocol)
                                addmessage("IPCID：" & temipcname)
                                mFt.Write(temipcname)
                            Next
                            ac1 = curDecoder.GetDecoderConfig(loadindex, 2)
                            mFt.Write(ac1.SplitMode)
                            For j As Integer = 0 To 16 - 1
                                Dim temipcname As String = mPageMain.GetIPCNameByAddr(ac1.ipcList(j).media_addr, ac1.ipcList(j).ip, ac1.ipcList(j).protocol)
                                addmessage("IPCID：" & temipcname)
                                mFt.Write(temipcname)
                            Next
                            ac1 = curDecoder.GetDecoderConfig(loadindex, 3)
                            mFt.Write(ac1.SplitMode)
                            For j As Integer = 0 To 16 - 1
                                Dim temipcname As String = mPageMain.GetIPCNameByAddr(ac1.ipcList(j).media_addr, ac1.ipcList(j).ip, ac1.ipcList(j).protocol)
                                addmessage("IPCID：" & temipcname)
                                mFt.Write(temipcname)
                            Next
                        End If
                        loadindex = loadindex + 1
                    Next '有新的解码卡需要保存。
                End If
            Next
            mFt.Close()
        Catch ex As Exception
            Try
                mFt.Close()
            Catch ex1 As Exception

            End Try
            MsgBox(ex.Message & ex.StackTrace)
        End Try
        ' Reached after success and after a caught exception alike, so the flag is restored and
        ' True is returned in both cases.
        LoadCompeleted = True
        Return True
    End Function

    Public Sub InitDecoder()
        Try 'Catch Dll Lose Exception
            ' An exception here is caught and only shown in a dialog in the current language, so
            ' the caller gets no signal that initialisation failed.
            mWSQDecoder.WSQInit()
        Catch ex As Exception
            If classServer.LanguageChiness Then
                ShowMetroDlg("错误", "解码器组件初始化失败", "确认", "退出")
            Else
                ShowMetroDlg("Error", "Decoders Init failed", "OK", "Exit")
            End If
        End Try


    End Sub
    ''' <summary>
    ''' Scans the whole list without stopping, so when several entries match, the last one's Key
    ''' wins; an empty string means no list, an empty list or no match.
    ''' </summary>
    Public Function GetIPCNameByAddr(ByVal addr As String, ByVal ip As String, ByVal protocol As Integer) As String
        Dim strName As String = ""
        If CurIPCLists Is Nothing Then Return strName
        If CurIPCLists.IPCLists.Count = 0 Then Return strName
        For i As Integer = 0 To CurIPCLists.IPCLists.Count - 1
            ' RTSP addresses may come as two parts joined by a comma; such a pair matches only
            ' when both halves are equal, e.g. "a,a" matches StreamAddr "a" while "a,b" matches
            ' only a StreamAddr that is exactly "a,b".
            If protocol = ModuleWSQDecoder.IPC_Type.RTSP Then
                If CurIPCLists.IPCLists(i).StreamAddr = addr Then
                    strName = CurIPCLists.IPCLists(i).Key
                ElseIf addr.Contains(",") Then
                    Dim TemAddrs() As String = addr.Split(",")
                    If TemAddrs(0) = TemAddrs(1) Then
                        If CurIPCLists.IPCLists(i).StreamAddr = TemAddrs(0) Then
                            strName = CurIPCLists.IPCLists(i).Key
                        End If
                    End If
                End If
            Else
                ' Non-RTSP sources are matched on IP address alone, and addr is ignored.
                If CurIPCLists.IPCLists(i).IPAddr = ip Then
                    strName = CurIPCLists.IPCLists(i).Key
                End If
            End If
        Next
        Return strName
    End Function
    ''' <summary>
    ''' Logs in each card whose ID is below 0 or above 3000 and fills its four camera-name lists
    ''' from what the ports show now; cards already holding an ID in 0 to 3000 are skipped, and the
    ''' result is True in every case.
    ''' </summary>
    Public Function OpenAllDecoders() As Boolean
        For i As Integer = 0 To WSQDecoders.Count - 1

            If WSQDecoders(i).ID < 0 Or WSQDecoders(i).ID > 3000 Then
                WSQDecoders(i).ID = mWSQDecoder.WSQLogin(WSQDecoders(i).IpAddr, WSQDecoders(i).Port, WSQDecoders(i).UserName, WSQDecoders(i).UserPassword)
                ' Only IDs from 0 to 1999 go on to read the layouts. IDs from 2000 to 2999 are
                ' kept but skip this step.
                If WSQDecoders(i).ID >= 0 And WSQDecoders(i).ID < 2000 Then '2000 内登录成功
                    ' GetDecoderConfig flips the port of these cards, so port j is asked for as
                    ' 3 Xor j, which is 3 - j.
                    Dim t_Flip As Integer = 0
                    ' With the mirror active t_Flip is 3, so for port 0 this asks for 0 Xor 3 = 3,
                    ' which GetDecoderConfig turns back into 3 - 3 = 0; ac1 therefore holds device
                    ' port 0 in both branches.
                    If (curExternal.ExternalType = 0 AndAlso (WSQDecoders(i).Position < 18)) Then t_Flip = 3 '底层外部特殊处理
                    Dim ac1 As ModuleWSQDecoder.DecoderChannelConfig = GetDecoderConfig(i, 0 Xor t_Flip)
                    Dim ac2 As ModuleWSQDecoder.DecoderChannelConfig = GetDecoderConfig(i, 1 Xor t_Flip)
                    Dim ac3 As ModuleWSQDecoder.DecoderChannelConfig = GetDecoderConfig(i, 2 Xor t_Flip)
                    Dim ac4 As ModuleWSQDecoder.DecoderChannelConfig = GetDecoderConfig(i, 3 Xor t_Flip)
                    For j As Integer = 0 To 16 - 1

                        ' A slot is overwritten only when both its media address and IP are
                        ' non-empty, so empty slots keep the name loaded from file; a failed
                        ' lookup writes an empty string.
                        If ac1.ipcList(j).media_addr <> "" And ac1.ipcList(j).ip <> "" Then
                            Dim strName As String = GetIPCNameByAddr(ac1.ipcList(j).media_addr, ac1.ipcList(j).ip, ac1.ipcList(j).protocol)
                            WSQDecoders(i).Port1CameraSource(j) = strName
                        End If

                        If ac2.ipcList(j).media_addr <> "" And ac2.ipcList(j).ip <> "" Then
                            Dim strName As String = GetIPCNameByAddr(ac2.ipcList(j).media_addr, ac2.ipcList(j).ip, ac2.ipcList(j).protocol)
                            WSQDecoders(i).Port2CameraSource(j) = strName
                        End If
                        If ac3.ipcList(j).media_addr <> "" And ac3.ipcList(j).ip <> "" Then
                            Dim strName As String = GetIPCNameByAddr(ac3.ipcList(j).media_addr, ac3.ipcList(j).ip, ac3.ipcList(j).protocol)
                            WSQDecoders(i).Port3CameraSource(j) = strName
                        End If
                        If ac4.ipcList(j).media_addr <> "" And ac4.ipcList(j).ip <> "" Then
                            Dim strName As String = GetIPCNameByAddr(ac4.ipcList(j).media_addr, ac4.ipcList(j).ip, ac4.ipcList(j).protocol)
                            WSQDecoders(i).Port4CameraSource(j) = strName
                        End If
                    Next
                End If
                ' Logged for every login attempt, including failed ones and IDs from 2000 to 2999.
                addmessage("登录结果ID：" & WSQDecoders(i).ID.ToString)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' 设置解码器为掉电
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PowerOffDecoder() As Boolean
        ' Marks every card as not logged in without calling logout, so the next device call for
        ' each card logs in afresh.
        For i As Integer = 0 To WSQDecoders.Count - 1
            WSQDecoders(i).ID = -1
        Next
        Return True
    End Function
    Public Function CloseAllDecoders() As Boolean
        For i As Integer = 0 To WSQDecoders.Count - 1
            ' Only IDs from 0 to 2999 are logged out, and the stored IDs are left as they are.
            If WSQDecoders(i).ID >= 0 And WSQDecoders(i).ID < 3000 Then
                mWSQDecoder.WSQLogout(WSQDecoders(i).ID)
            End If
        Next
        Return True
    End Function
    Public Function AddDecoder(ByVal mDecodePoint As ClassDecoderPoint) As Boolean
        ' The card is appended as given, with no check for an existing card at the same Position.
        WSQDecoders.Add(mDecodePoint)
        Return True
    End Function
    Public Sub CleanDecoder()
        mWSQDecoder.WSQClean()
    End Sub
    Public Function GetCameras() As ModuleWSQDecoder.WSQCamera()
        ' Works only with the first card, logging it in if needed; the result is Nothing for an
        ' empty list or an ID outside 1 to 2999.
        If WSQDecoders.Count > 0 Then
            If WSQDecoders(0).ID < 0 Or WSQDecoders(0).ID > 3000 Then
                WSQDecoders(0).ID = mWSQDecoder.WSQLogin(WSQDecoders(0).IpAddr, WSQDecoders(0).Port, WSQDecoders(0).UserName, WSQDecoders(0).UserPassword)
            End If
            If WSQDecoders(0).ID > 0 And WSQDecoders(0).ID < 3000 Then
                Return mWSQDecoder.WSQGetCamera(WSQDecoders(0).ID)
            End If
        End If
        Return Nothing
    End Function

    Public Function GetIPCConfigByNode(ByVal node As ClassIPCNode) As ModuleWSQDecoder.IPCConfig
        ' Buffers start zero-filled at the sizes the wrapper records use, 120 bytes for addresses
        ' and 16 for IP, password and user, so a Nothing node yields an empty slot.
        Dim ipcconfig As New ModuleWSQDecoder.IPCConfig
        ipcconfig.device_addrs = New SByte(119) {}
        ipcconfig.ip = New SByte(15) {}
        ipcconfig.media_addrs = New SByte(119) {}
        ipcconfig.psw = New SByte(15) {}
        ipcconfig.user = New SByte(15) {}
        If node Is Nothing Then
            Return ipcconfig
        End If
        ipcconfig.ip = GetSbyte(node.IPAddr, 16)
        ' RTSP takes the first comma part as media address and the second, if any, as device
        ' address; "x,y" gives media x and device y, and with no comma the device buffer stays
        ' zeroed.
        If node.Protocol = ModuleWSQDecoder.IPC_Type.RTSP Then
            ipcconfig.protocol = 1
            Dim TemAddrs() As String = node.StreamAddr.Split(",")
            ipcconfig.media_addrs = GetSbyte(TemAddrs(0), 120)
            ' Sizes are the strings' character counts, taken before GetSbyte clips anything to 120
            ' bytes.
            ipcconfig.media_size = TemAddrs(0).Length
            If TemAddrs.Length > 1 Then
                ipcconfig.addrs_size = TemAddrs(1).Length
                ipcconfig.device_addrs = GetSbyte(TemAddrs(1), 120)
            End If

        ElseIf node.Protocol = ModuleWSQDecoder.IPC_Type.Onvif Then
            ipcconfig.protocol = 0
            ipcconfig.media_addrs = GetSbyte(node.StreamAddr, 120)
            ipcconfig.media_size = node.StreamAddr.Length
            ipcconfig.device_addrs = GetSbyte(node.StreamAddr, 120)
            ipcconfig.addrs_size = node.StreamAddr.Length
        End If

        ipcconfig.port = node.Port
        ipcconfig.psw = GetSbyte(node.UserPassword, 16)
        ipcconfig.user = GetSbyte(node.UserName, 16)
        Return ipcconfig
    End Function

    Public Function GetSbyte(ByVal str As String, ByVal lenth As Integer) As SByte()
        Dim res As SByte()
        ' ASCII encoding gives one byte per character and replaces non-ASCII characters with '?',
        ' so every byte is at most 127 and fits an SByte.
        Dim tem As Byte() = System.Text.Encoding.ASCII.GetBytes(str)
        ReDim res(lenth - 1)
        Try
            For i As Integer = 0 To tem.Length - 1
                res(i) = SByte.Parse(tem(i))
            Next
        Catch ex As Exception
            If classServer.LanguageChiness Then
                MsgBox("长度超过要求范围")
            Else
                MsgBox("Too Long")
            End If

        End Try
        Return res
    End Function
    ''' <summary>
    ''' Resends one port's full 16-slot layout with a new split mode and records that mode; returns
    ''' the wrapper's result, or -1 when DecodeIndex is out of range, login fails or anything
    ''' throws.
    ''' </summary>
    Public Function SetSplitMode(ByVal DecodeIndex As Integer, ByVal SplitMode As Integer, ByVal OutIndex As Integer) As Integer
        Dim ret_val As Integer = -1
        Try
            If DecodeIndex < WSQDecoders.Count Then '窗口数超最大窗口数了。
                ' IDs below 0 or above 3000, including the 3100 set after a failed call, trigger a
                ' fresh login before the command.
                If WSQDecoders(DecodeIndex).ID < 0 Or WSQDecoders(DecodeIndex).ID > 3000 Then
                    WSQDecoders(DecodeIndex).ID = mWSQDecoder.WSQLogin(WSQDecoders(DecodeIndex).IpAddr, WSQDecoders(DecodeIndex).Port, WSQDecoders(DecodeIndex).UserName, WSQDecoders(DecodeIndex).UserPassword)
                    addmessage("登录结果：" & WSQDecoders(DecodeIndex).ID.ToString)
                End If
                If WSQDecoders(DecodeIndex).ID >= 0 And WSQDecoders(DecodeIndex).ID < 3000 Then '登录或掉电时的值
                    Dim t_OutIndex As Integer = OutIndex
                    ' t_OutIndex is both the port sent to the card and the index into the stored
                    ' lists, so port 1 on a mirrored card uses Port3CameraSource and SplitMode(2).
                    If (curExternal.ExternalType = 0 AndAlso (curDecoder.WSQDecoders(DecodeIndex).Position < 18)) Then '底层外部特殊处理
                        t_OutIndex = 3 - OutIndex
                    End If
                    addmessage("开始设置分割")
                    Dim m_ChannelConfig As New ModuleWSQDecoder.ChannelConfig
                    m_ChannelConfig.SplitMode = SplitMode
                    ' SourceCount is fixed at 16 and all 16 slots are filled, so the card receives
                    ' the whole layout rather than just the change.
                    m_ChannelConfig.SourceCount = 16
                    m_ChannelConfig.ipcList = New ModuleWSQDecoder.IPCConfig(15) {}
                    For i As Integer = 0 To 15
                        If t_OutIndex = 0 Then
                            ' A name with no node in CurIPCLists gives Nothing, which
                            ' GetIPCConfigByNode turns into an empty slot.
                            Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecodeIndex).Port1CameraSource(i))
                            m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                            WSQDecoders(DecodeIndex).SplitMode(0) = SplitMode
                        ElseIf t_OutIndex = 1 Then
                            Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecodeIndex).Port2CameraSource(i))
                            m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                            WSQDecoders(DecodeIndex).SplitMode(1) = SplitMode
                        ElseIf t_OutIndex = 2 Then
                            Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecodeIndex).Port3CameraSource(i))
                            m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                            WSQDecoders(DecodeIndex).SplitMode(2) = SplitMode
                        Else
                            Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecodeIndex).Port4CameraSource(i))
                            m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                            WSQDecoders(DecodeIndex).SplitMode(3) = SplitMode
                        End If
                    Next
                    ret_val = mWSQDecoder.WSQCallScene(WSQDecoders(DecodeIndex).ID, t_OutIndex, m_ChannelConfig)
                    addmessage("设置分割的返回值：" & ret_val.ToString)
                    ' A result above 3000 sets the ID to 3100, outside the logged-in range, so the
                    ' next call for this card logs in again.
                    If (ret_val > 3000) Then
                        WSQDecoders(DecodeIndex).ID = 3100
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        addmessage("设置分割结束")
        Return ret_val

    End Function
    ''' <summary>
    ''' 关闭解码卡电视墙的上一次信号
    ''' </summary>
    ''' <param name="DecIndex">解码卡编号</param>
    ''' <param name="OutIndex">端口号0-3</param>
    ''' <remarks></remarks>
    Public Sub CloseDecoderInput(ByVal DecIndex As Integer, ByVal OutIndex As Byte, ByVal subWinIndex As Integer)
        addmessage("开始关闭")
        Dim ret_val As Integer = -1
        Try
            If DecIndex < WSQDecoders.Count Then '窗口数超最大窗口数了。
                If WSQDecoders(DecIndex).ID < 0 Or WSQDecoders(DecIndex).ID > 3000 Then
                    WSQDecoders(DecIndex).ID = mWSQDecoder.WSQLogin(WSQDecoders(DecIndex).IpAddr, WSQDecoders(DecIndex).Port, WSQDecoders(DecIndex).UserName, WSQDecoders(DecIndex).UserPassword)
                End If
                If WSQDecoders(DecIndex).ID >= 0 And WSQDecoders(DecIndex).ID < 3000 Then '登录或掉电时的值
                    If (curExternal.ExternalType = 0 AndAlso (curDecoder.WSQDecoders(DecIndex).Position < 18)) Then '底层外部特殊处理
                        ' OutIndex is a Byte, and 3 - OutIndex stays within 0 to 3 for ports 0 to
                        ' 3.
                        OutIndex = 3 - OutIndex
                    End If
                    Dim m_ChannelConfig As New ModuleWSQDecoder.ChannelConfig
                    m_ChannelConfig.SplitMode = WSQDecoders(DecIndex).SplitMode(OutIndex)
                    m_ChannelConfig.SourceCount = 16
                    m_ChannelConfig.ipcList = New ModuleWSQDecoder.IPCConfig(15) {}
                    For i As Integer = 0 To 15
                        ' A subWinIndex outside 0 to 15 matches no slot, so the layout is resent
                        ' with nothing removed.
                        If i <> subWinIndex Then

                            If OutIndex = 0 Then
                                Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecIndex).Port1CameraSource(i))
                                m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                            ElseIf OutIndex = 1 Then
                                Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecIndex).Port2CameraSource(i))
                                m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                            ElseIf OutIndex = 2 Then
                                Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecIndex).Port3CameraSource(i))
                                m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                            Else
                                Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecIndex).Port4CameraSource(i))
                                m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                            End If
                        Else
                            If OutIndex = 0 Then WSQDecoders(DecIndex).Port1CameraSource(i) = ""
                            If OutIndex = 1 Then WSQDecoders(DecIndex).Port2CameraSource(i) = ""
                            If OutIndex = 2 Then WSQDecoders(DecIndex).Port3CameraSource(i) = ""
                            If OutIndex > 2 Then WSQDecoders(DecIndex).Port4CameraSource(i) = ""
                            ' Zero-filled buffers of the sizes GetIPCConfigByNode uses leave this
                            ' slot empty for the card.
                            m_ChannelConfig.ipcList(i).device_addrs = New SByte(119) {}
                            m_ChannelConfig.ipcList(i).ip = New SByte(15) {}
                            m_ChannelConfig.ipcList(i).media_addrs = New SByte(119) {}
                            m_ChannelConfig.ipcList(i).psw = New SByte(15) {}
                            m_ChannelConfig.ipcList(i).user = New SByte(15) {}
                        End If
                    Next
                    ret_val = mWSQDecoder.WSQCallScene(WSQDecoders(DecIndex).ID, OutIndex, m_ChannelConfig)
                    If (ret_val > 3000) Then
                        WSQDecoders(DecIndex).ID = 3100
                    End If
                End If
            End If

        Catch ex As Exception
            addmessage(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Empties every slot of one port with a single wrapper call, then blanks all 16 stored names
    ''' whatever that call returned; errors are swallowed.
    ''' </summary>
    Public Sub CloseDecoderInput(ByVal DecIndex As Integer, ByVal OutIndex As Byte)
        addmessage("开始全部关闭")
        Dim ret_val As Integer = -1
        Try
            If DecIndex < WSQDecoders.Count Then '窗口数超最大窗口数了。
                If WSQDecoders(DecIndex).ID < 0 Or WSQDecoders(DecIndex).ID > 3000 Then
                    WSQDecoders(DecIndex).ID = mWSQDecoder.WSQLogin(WSQDecoders(DecIndex).IpAddr, WSQDecoders(DecIndex).Port, WSQDecoders(DecIndex).UserName, WSQDecoders(DecIndex).UserPassword)
                End If
                If WSQDecoders(DecIndex).ID >= 0 And WSQDecoders(DecIndex).ID < 3000 Then '登录或掉电时的值
                    If (curExternal.ExternalType = 0 AndAlso (curDecoder.WSQDecoders(DecIndex).Position < 18)) Then '底层外部特殊处理
                        OutIndex = 3 - OutIndex
                    End If
                    ret_val = mWSQDecoder.WSQCloseAllDecInput(WSQDecoders(DecIndex).ID, OutIndex)
                    ' Any index other than 0, 1 or 2 clears Port4CameraSource.
                    If OutIndex = 0 Then
                        For i As Integer = 0 To 15
                            WSQDecoders(DecIndex).Port1CameraSource(i) = ""
                        Next
                    ElseIf OutIndex = 1 Then
                        For i As Integer = 0 To 15
                            WSQDecoders(DecIndex).Port2CameraSource(i) = ""
                        Next
                    ElseIf OutIndex = 2 Then
                        For i As Integer = 0 To 15
                            WSQDecoders(DecIndex).Port3CameraSource(i) = ""
                        Next
                    Else
                        For i As Integer = 0 To 15
                            WSQDecoders(DecIndex).Port4CameraSource(i) = ""
                        Next
                    End If
                    If (ret_val > 3000) Then
                        WSQDecoders(DecIndex).ID = 3100
                    End If
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' 获取通道配置
    ''' </summary>
    ''' <param name="DecIndex"></param>
    ''' <param name="OutIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDecoderConfig(ByVal DecIndex As Integer, ByVal OutIndex As Byte) As ModuleWSQDecoder.DecoderChannelConfig
        addmessage("开始获取配置")
        Dim ChanConfig As ModuleWSQDecoder.DecoderChannelConfig
        Dim ret_val As New ModuleWSQDecoder.DecoderChannelConfig
        Try
            If DecIndex < WSQDecoders.Count Then '窗口数超最大窗口数了。
                If WSQDecoders(DecIndex).ID < 0 Or WSQDecoders(DecIndex).ID > 3000 Then
                    WSQDecoders(DecIndex).ID = mWSQDecoder.WSQLogin(WSQDecoders(DecIndex).IpAddr, WSQDecoders(DecIndex).Port, WSQDecoders(DecIndex).UserName, WSQDecoders(DecIndex).UserPassword)
                End If
                If WSQDecoders(DecIndex).ID >= 0 And WSQDecoders(DecIndex).ID < 3000 Then '登录或掉电时的值
                    If (curExternal.ExternalType = 0 AndAlso (curDecoder.WSQDecoders(DecIndex).Position < 18)) Then '底层外部特殊处理
                        OutIndex = 3 - OutIndex
                    End If
                    ' Callers pass logical port numbers, because OutIndex has already been
                    ' mirrored for the special cards.
                    ChanConfig = mWSQDecoder.WSQGetConfig(WSQDecoders(DecIndex).ID, OutIndex)
                    ' A split mode of 0 is only logged as a failure; the reply is still returned
                    ' to the caller.
                    If ChanConfig.SplitMode = 0 Then
                        addmessage("获取通道信息失败,解码器IP：" & WSQDecoders(DecIndex).IpAddr)
                    Else
                        addmessage("获取配置成功,分割模式：" & ChanConfig.SplitMode.ToString)
                        ' Only the first SplitMode slots are logged, e.g. split mode 4 logs slots
                        ' 0 to 3; an error on one slot shows a message and the loop goes on.
                        For i As Integer = 0 To ChanConfig.SplitMode - 1
                            Try
                                addmessage("协议类型：" & ChanConfig.ipcList(i).protocol.ToString)
                                addmessage("IP地址：" & ChanConfig.ipcList(i).ip)
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try

                        Next
                    End If
                    Return ChanConfig
                End If

            End If
        Catch ex As Exception
            Return ret_val
        End Try
    End Function


    ''' <summary>
    '''调用预案
    ''' </summary>
    ''' <param name="DecIndex">解码卡index从0开始</param>
    ''' <param name="OutIndex">端口号从0开始</param>
    ''' <param name="ipclist">预案配置</param>
    ''' <returns>0:成功，-1 失败</returns>
    ''' <remarks></remarks>
    Public Function CallScene(ByVal DecIndex As Integer, ByVal OutIndex As Byte, ByVal ipclist As ModuleWSQDecoder.ChannelConfig) As Integer
        addmessage("开始调用预案")
        Dim ret_val As Integer = -1
        Try
            If DecIndex < WSQDecoders.Count Then '窗口数超最大窗口数了。
                If WSQDecoders(DecIndex).ID < 0 Or WSQDecoders(DecIndex).ID > 3000 Then
                    WSQDecoders(DecIndex).ID = mWSQDecoder.WSQLogin(WSQDecoders(DecIndex).IpAddr, WSQDecoders(DecIndex).Port, WSQDecoders(DecIndex).UserName, WSQDecoders(DecIndex).UserPassword)
                End If
                If WSQDecoders(DecIndex).ID >= 0 And WSQDecoders(DecIndex).ID < 3000 Then '登录或掉电时的值
                    If (curExternal.ExternalType = 0 AndAlso (curDecoder.WSQDecoders(DecIndex).Position < 18)) Then '底层外部特殊处理
                        OutIndex = 3 - OutIndex
                    End If
                    addmessage(DecIndex.ToString & " " & OutIndex.ToString & " ")
                    addmessage("分割模式：" & ipclist.SplitMode.ToString)
                    ' SourceCount is forced to 16 whatever the caller set.
                    ipclist.SourceCount = 16
                    ret_val = mWSQDecoder.WSQCallScene(WSQDecoders(DecIndex).ID, OutIndex, ipclist)
                    If (ret_val > 3000) Then
                        WSQDecoders(DecIndex).ID = 3100
                    Else
                        addmessage("调用预案结束，返回值：" & ret_val.ToString())
                    End If
                    Return 0
                End If

            End If
        Catch ex As Exception
            Return 0
        End Try
        Return 0

    End Function

    ''' <summary>
    ''' The text goes through the strMg field because the Action takes no argument;
    ''' Dispatcher.Invoke runs AddListMessage on the UI thread and waits for it, and nothing is
    ''' logged while mListMessage is Nothing.
    ''' </summary>
    Public Sub addmessage(ByVal str As String)
        If mListMessage IsNot Nothing Then
            strMg = str
            mListMessage.Dispatcher.Invoke(New Action(AddressOf AddListMessage))
        End If
    End Sub
    ''' <summary>
    ''' 新的设置解码卡输入函数
    ''' </summary>
    ''' <param name="DecIndex">解码卡编号</param>
    ''' <param name="OutIndex">解码端口</param>
    ''' <param name="Channel">通道号</param>
    ''' <param name="IPCNode">摄像头节点</param>
    ''' <param name="CameraName">好像是点位名称</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetDecoderInputByIPCNode(ByVal DecIndex As Integer, ByVal OutIndex As Integer, ByVal Channel As Integer, ByVal IPCNode As ClassIPCNode, ByVal CameraName As String) As Integer
        Dim ret_val As Integer = -1
        addmessage("开始设置信号")
        Try
            If DecIndex < WSQDecoders.Count Then
                If WSQDecoders(DecIndex).ID < 0 Or WSQDecoders(DecIndex).ID > 3000 Then
                    WSQDecoders(DecIndex).ID = mWSQDecoder.WSQLogin(WSQDecoders(DecIndex).IpAddr, WSQDecoders(DecIndex).Port, WSQDecoders(DecIndex).UserName, WSQDecoders(DecIndex).UserPassword)
                End If
                If WSQDecoders(DecIndex).ID >= 0 And WSQDecoders(DecIndex).ID < 3000 Or True Then '登录或掉电时的值，改为直接设置信号
                    If (curExternal.ExternalType = 0 AndAlso (curDecoder.WSQDecoders(DecIndex).Position < 18)) Then '底层外部特殊处理
                        OutIndex = 3 - OutIndex
                    End If

                    Dim m_ChannelConfig As New ModuleWSQDecoder.ChannelConfig
                    m_ChannelConfig.SplitMode = WSQDecoders(DecIndex).SplitMode(OutIndex)
                    m_ChannelConfig.SourceCount = 16
                    m_ChannelConfig.ipcList = New ModuleWSQDecoder.IPCConfig(15) {}
                    For i As Integer = 0 To 15
                        If OutIndex = 0 Then
                            Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecIndex).Port1CameraSource(i))
                            m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                        ElseIf OutIndex = 1 Then
                            Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecIndex).Port2CameraSource(i))
                            m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                        ElseIf OutIndex = 2 Then
                            Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecIndex).Port3CameraSource(i))
                            m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                        Else
                            Dim mnode As ClassIPCNode = CurIPCLists.GetIPCNodeByKey(WSQDecoders(DecIndex).Port4CameraSource(i))
                            m_ChannelConfig.ipcList(i) = GetIPCConfigByNode(mnode)
                        End If
                    Next

                    ' Channel must lie in 0 to 15; otherwise, or when IPCNode is Nothing, the
                    ' exception is logged and -1 returned.
                    m_ChannelConfig.ipcList(Channel) = GetIPCConfigByNode(IPCNode)
                    If OutIndex = 0 Then
                        ' The stored name comes from an address lookup, so a node that is not
                        ' found in CurIPCLists stores an empty name even though the card receives
                        ' the camera.
                        WSQDecoders(DecIndex).Port1CameraSource(Channel) = GetIPCNameByAddr(IPCNode.StreamAddr, IPCNode.IPAddr, IPCNode.Protocol)
                    ElseIf OutIndex = 1 Then
                        WSQDecoders(DecIndex).Port2CameraSource(Channel) = GetIPCNameByAddr(IPCNode.StreamAddr, IPCNode.IPAddr, IPCNode.Protocol)
                    ElseIf OutIndex = 2 Then
                        WSQDecoders(DecIndex).Port3CameraSource(Channel) = GetIPCNameByAddr(IPCNode.StreamAddr, IPCNode.IPAddr, IPCNode.Protocol)
                    Else
                        WSQDecoders(DecIndex).Port4CameraSource(Channel) = GetIPCNameByAddr(IPCNode.StreamAddr, IPCNode.IPAddr, IPCNode.Protocol)
                    End If
                    ret_val = mWSQDecoder.WSQCallScene(WSQDecoders(DecIndex).ID, OutIndex, m_ChannelConfig)
                Else
                    addmessage("解码器设置失败，解码器登录失败，错误码：" & WSQDecoders(DecIndex).ID.ToString)
                    addmessage("解码器登录失败解码器IP：" & WSQDecoders(DecIndex).IpAddr)
                End If
            End If
        Catch ex As Exception
            addmessage(ex.Message)
        End Try
        Return ret_val
    End Function
    ''' <summary>
    ''' Changes a card's network settings when bit 1 of SetType is set; returns the wrapper's
    ''' result, or -1 when that bit is clear, the index is out of range or login fails.
    ''' </summary>
    Public Function SetDecodePara(ByVal SetType As Integer, ByVal DecIndex As Integer, ByVal IPAddr As String, ByVal Mask As String, ByVal GateWay As String, ByVal Port As Integer, ByVal DNS As String, ByVal UserName As String, ByVal Password As String) As Integer
        Dim ret_val As Integer = -1
        If DecIndex < WSQDecoders.Count Then
            ' Here only an ID of exactly -1 or one above 3000 triggers login; other negative IDs
            ' are not retried.
            If WSQDecoders(DecIndex).ID = -1 Or WSQDecoders(DecIndex).ID > 3000 Then
                WSQDecoders(DecIndex).ID = mWSQDecoder.WSQLogin(WSQDecoders(DecIndex).IpAddr, WSQDecoders(DecIndex).Port, WSQDecoders(DecIndex).UserName, WSQDecoders(DecIndex).UserPassword)
            End If

            '设置参数 
            If WSQDecoders(DecIndex).ID >= 0 And WSQDecoders(DecIndex).ID < 3000 Then
                If (SetType And 1) Then '设置网络参数
                    ' Values equal to the stored ones are sent as empty strings, so changing only
                    ' the mask sends an empty IP and gateway along with the new mask.
                    If WSQDecoders(DecIndex).IpAddr = IPAddr Then '相同IP则不修改
                        IPAddr = ""
                    End If
                    If WSQDecoders(DecIndex).Mask = Mask Then '相同IP则不修改
                        Mask = ""
                    End If
                    If WSQDecoders(DecIndex).GateWay = GateWay Then '相同IP则不修改
                        GateWay = ""
                    End If
                    ' The stored IpAddr, Mask and GateWay are not updated by this call, so they
                    ' keep their old values after a change.
                    ret_val = mWSQDecoder.WSQSetNetPara(WSQDecoders(DecIndex).ID, IPAddr, Mask, GateWay, Port, "")
                End If

            End If

        End If
        Return ret_val
    End Function
End Class
