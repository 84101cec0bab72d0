' Runs saved scenes and applies window and scene changes that clients request, as part of the main
' page. Running a scene calls it, raises its call count, and loads its decoder file on a worker
' thread through the parameterless CallDecodeScene. That method reads the path from
' decoderscenePath and clears and then sets ClassDecoder.LoadCompeleted, so callers can refuse a
' new load while one is still running. Each record in the file sets the camera sources and split
' modes of the decoder with the same IP address, and GetIPCByKey and GetSbyte turn a camera key
' into fixed-size byte fields. The dispatcher timer counts down the rolling interval, steps
' through RecycleList, and handles input-card flags, while the Client_ methods act on the window
' or scene numbered by ClientTag and report each change to curExternal.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports DevComponents.WPF.Controls

Partial Public Class PageMain
    Inherits System.Windows.Controls.Page

    'recyclecount代表循环次数，為0时代表一直循环，其他数代表循环次数

    Public Property ClientTag As Integer

    ''' <summary>
    ''' Reads a decoder scene file at the given path, with the same record layout as the
    ''' parameterless CallDecodeScene, and applies it. Unlike that method, every decoder whose IP
    ''' matches gets the record, because the inner loop does not stop at the first match. It also
    ''' leaves ClassDecoder.LoadCompeleted untouched and returns False whether or not the file
    ''' exists. It closes waitWindow directly rather than through its Dispatcher, so WPF requires it
    ''' to run on the thread that owns that window.
    ''' </summary>
    Private Function CallDecodeScene(ByVal mFileName As String) As Boolean
        If File.Exists(mFileName) Then
            Dim fps = New BinaryReader(File.Open(mFileName, FileMode.Open))
            Dim Count As UInteger = fps.ReadInt32
            If Count > 0 Then
                For i As Integer = 0 To Count - 1
                    ' Reading stops once i reaches the number of known decoders, so any later
                    ' records in the file stay unread.
                    If i >= ModuleGL.curDecoder.WSQDecoders.Count Then
                        Exit For
                    End If
                    Dim ClientDate As New ClassDecoderPoint
                    ClientDate.Position = fps.ReadInt32
                    ClientDate.IpAddr = fps.ReadString
                    ClientDate.Port = fps.ReadInt32
                    ClientDate.Mask = fps.ReadString
                    ClientDate.GateWay = fps.ReadString
                    ClientDate.UserName = fps.ReadString
                    ClientDate.UserPassword = fps.ReadString
                    Dim Port1SplitMode As Integer = fps.ReadInt32
                    ClientDate.SplitMode(0) = Port1SplitMode
                    For j = 0 To 15
                        ClientDate.Port1CameraSource(j) = fps.ReadString
                    Next
                    Dim Port2SplitMode As Integer = fps.ReadInt32
                    ClientDate.SplitMode(1) = Port2SplitMode
                    For j = 0 To 15
                        ClientDate.Port2CameraSource(j) = fps.ReadString
                    Next
                    Dim Port3SplitMode As Integer = fps.ReadInt32
                    ClientDate.SplitMode(2) = Port3SplitMode
                    For j = 0 To 15
                        ClientDate.Port3CameraSource(j) = fps.ReadString
                    Next
                    Dim Port4SplitMode As Integer = fps.ReadInt32
                    ClientDate.SplitMode(3) = Port4SplitMode
                    For j = 0 To 15
                        ClientDate.Port4CameraSource(j) = fps.ReadString
                    Next
                    For a = 0 To ModuleGL.curDecoder.WSQDecoders.Count - 1
                        If ClientDate.IpAddr = ModuleGL.curDecoder.WSQDecoders(a).IpAddr Then
                            Dim mconfig1, mconfig2, mconfig3, mconfig4 As New ModuleWSQDecoder.ChannelConfig
                            ReDim mconfig1.ipcList(15)
                            ReDim mconfig2.ipcList(15)
                            ReDim mconfig3.ipcList(15)
                            ReDim mconfig4.ipcList(15)
                            mconfig1.SplitMode = Port1SplitMode
                            mconfig2.SplitMode = Port2SplitMode
                            mconfig3.SplitMode = Port3SplitMode
                            mconfig4.SplitMode = Port4SplitMode
                            For j = 0 To 15
                                mconfig1.ipcList(j) = GetIPCByKey(ClientDate.Port1CameraSource(j))
                                ModuleGL.curDecoder.WSQDecoders(a).Port1CameraSource(j) = ClientDate.Port1CameraSource(j)
                            Next
                            ModuleGL.curDecoder.SetSplitMode(a, Port1SplitMode, 0)
                            For j = 0 To 15
                                mconfig2.ipcList(j) = GetIPCByKey(ClientDate.Port2CameraSource(j))
                                ModuleGL.curDecoder.WSQDecoders(a).Port2CameraSource(j) = ClientDate.Port2CameraSource(j)
                            Next
                            ModuleGL.curDecoder.SetSplitMode(a, Port2SplitMode, 1)
                            For j = 0 To 15
                                mconfig3.ipcList(j) = GetIPCByKey(ClientDate.Port3CameraSource(j))
                                ModuleGL.curDecoder.WSQDecoders(a).Port3CameraSource(j) = ClientDate.Port3CameraSource(j)
                            Next
                            ModuleGL.curDecoder.SetSplitMode(a, Port3SplitMode, 2)
                            For j = 0 To 15
                                mconfig4.ipcList(j) = GetIPCByKey(ClientDate.Port4CameraSource(j))
                                ModuleGL.curDecoder.WSQDecoders(a).Port4CameraSource(j) = ClientDate.Port4CameraSource(j)
                            Next
                            ModuleGL.curDecoder.SetSplitMode(a, Port4SplitMode, 3)
                        End If
                    Next

                Next
            End If
            fps.Close()
        Else
            ' A missing file shows nothing to the user; the wait window is just closed.
            If waitWindow IsNot Nothing Then
                waitWindow.Close()
            End If
            Return False
        End If
        If waitWindow IsNot Nothing Then
            waitWindow.Close()
        End If
        Return False
    End Function
    ''' <summary>
    ''' Worker-thread body, started by MenuRunScene_Click, the rolling timer and Client_CallScene
    ''' after each sets decoderscenePath and clears LoadCompeleted. A missing file does nothing. An
    ''' exception is written to strMg and reported through AddListMessage. In every case the flag
    ''' ends True and the wait window is closed through its own Dispatcher, because this thread does
    ''' not own it; the result is always True.
    ''' </summary>
    Private Function CallDecodeScene() As Boolean
        Try
            If File.Exists(decoderscenePath) Then
                ' Cleared again here although callers have already cleared it; it stays False
                ' until the statement after the Try block.
                ClassDecoder.LoadCompeleted = False
                Dim fps = New BinaryReader(File.Open(decoderscenePath, FileMode.Open))
                ' Layout: an Int32 record count, then for each record an Int32 position, a
                ' length-prefixed string for the IP, an Int32 port, then strings for mask,
                ' gateway, user name and password. Four blocks follow, each an Int32 split mode
                ' and 16 camera-source strings. Fields must be read in exactly this order, since
                ' skipping one shifts every later read.
                Dim Count As UInteger = fps.ReadInt32
                If Count > 0 Then
                    For i As Integer = 0 To Count - 1
                        ' With 3 decoders and a count of 5, only the first 3 records are consumed.
                        If i >= ModuleGL.curDecoder.WSQDecoders.Count Then
                            Exit For
                        End If
                        Dim ClientDate As New ClassDecoderPoint
                        ClientDate.Position = fps.ReadInt32
                        ClientDate.IpAddr = fps.ReadString
                        ClientDate.Port = fps.ReadInt32
                        ClientDate.Mask = fps.ReadString
                        ClientDate.GateWay = fps.ReadString
                        ClientDate.UserName = fps.ReadString
                        ClientDate.UserPassword = fps.ReadString
                        Dim Port1SplitMode As Integer = fps.ReadInt32
                        ClientDate.SplitMode(0) = Port1SplitMode
                        For j = 0 To 15
                            ClientDate.Port1CameraSource(j) = fps.ReadString
                        Next
                        Dim Port2SplitMode As Integer = fps.ReadInt32
                        ClientDate.SplitMode(1) = Port2SplitMode
                        For j = 0 To 15
                            ClientDate.Port2CameraSource(j) = fps.ReadString
                        Next
                        Dim Port3SplitMode As Integer = fps.ReadInt32
                        ClientDate.SplitMode(2) = Port3SplitMode
                        For j = 0 To 15
                            ClientDate.Port3CameraSource(j) = fps.ReadString
                        Next
                        Dim Port4SplitMode As Integer = fps.ReadInt32
                        ClientDate.SplitMode(3) = Port4SplitMode
                        For j = 0 To 15
                            ClientDate.Port4CameraSource(j) = fps.ReadString
                        Next
                        ' Records are matched to decoders by IpAddr, not by their place in the
                        ' file. A record whose IP matches no decoder is read and dropped.
                        For a = 0 To ModuleGL.curDecoder.WSQDecoders.Count - 1
                            If ClientDate.IpAddr = ModuleGL.curDecoder.WSQDecoders(a).IpAddr Then
                                ' Each ChannelConfig holds one port's split mode and 16 IPC
                                ' entries resolved from the camera keys by GetIPCByKey. The
                                ' decoder itself is updated through its PortNCameraSource arrays
                                ' and through SetSplitMode, whose last argument 0 to 3 follows
                                ' Port1 to Port4.
                                Dim mconfig1, mconfig2, mconfig3, mconfig4 As New ModuleWSQDecoder.ChannelConfig
                                ReDim mconfig1.ipcList(15)
                                ReDim mconfig2.ipcList(15)
                                ReDim mconfig3.ipcList(15)
                                ReDim mconfig4.ipcList(15)
                                mconfig1.SplitMode = Port1SplitMode
                                mconfig2.SplitMode = Port2SplitMode
                                mconfig3.SplitMode = Port3SplitMode
                                mconfig4.SplitMode = Port4SplitMode
                                For j = 0 To 15
                                    mconfig1.ipcList(j) = GetIPCByKey(ClientDate.Port1CameraSource(j))
                                    ModuleGL.curDecoder.WSQDecoders(a).Port1CameraSource(j) = ClientDate.Port1CameraSource(j)
                                Next
                                ModuleGL.curDecoder.SetSplitMode(a, Port1SplitMode, 0)
                                For j = 0 To 15
                                    mconfig2.ipcList(j) = GetIPCByKey(ClientDate.Port2CameraSource(j))
                                    ModuleGL.curDecoder.WSQDecoders(a).Port2CameraSource(j) = ClientDate.Port2CameraSource(j)
                                Next
                                ModuleGL.curDecoder.SetSplitMode(a, Port2SplitMode, 1)
                                For j = 0 To 15
                                    mconfig3.ipcList(j) = GetIPCByKey(ClientDate.Port3CameraSource(j))
                                    ModuleGL.curDecoder.WSQDecoders(a).Port3CameraSource(j) = ClientDate.Port3CameraSource(j)
                                Next
                                ModuleGL.curDecoder.SetSplitMode(a, Port3SplitMode, 2)
                                For j = 0 To 15
                                    mconfig4.ipcList(j) = GetIPCByKey(ClientDate.Port4CameraSource(j))
                                    ModuleGL.curDecoder.WSQDecoders(a).Port4CameraSource(j) = ClientDate.Port4CameraSource(j)
                                Next
                                ModuleGL.curDecoder.SetSplitMode(a, Port4SplitMode, 3)
                                ' Only the first decoder with this IP is updated; a later decoder
                                ' sharing the IP keeps its settings.
                                Exit For
                            End If
                        Next

                    Next
                End If
                fps.Close()
            End If
        Catch ex As Exception
            ' The message and stack trace go to the page's message list instead of stopping the
            ' thread.
            strMg = ex.Message & ex.StackTrace
            AddListMessage()
        End Try
        ' This is reached after success, a missing file or an exception, so a failed load never
        ' leaves the flag False and blocks every later run.
        ClassDecoder.LoadCompeleted = True
        If waitWindow IsNot Nothing Then waitWindow.Dispatcher.BeginInvoke(New Action(AddressOf waitWindow.Close))
        Return True
    End Function
    Public Function GetSbyte(ByVal str As String, ByVal lenth As Integer) As SByte()
        Dim data = System.Text.ASCIIEncoding.ASCII.GetBytes(str)
        Dim buffers(lenth - 1) As SByte
        Try
            For i = 0 To data.Length - 1
                ' The byte passes through its decimal text into SByte.Parse, so the numeric value
                ' is unchanged.
                buffers(i) = SByte.Parse(data(i))
            Next
        Catch ex As Exception
            If classServer.LanguageChiness Then
                MsgBox("长度超过要求范围")
            Else
                MsgBox("Too Long")
            End If
        End Try
        Return buffers
    End Function

    ''' <summary>
    ''' Looks up a camera in CurIPCLists by key and packs its address, port, protocol, stream
    ''' addresses and credentials into an IPCConfig. Only the first matching entry is used.
    ''' </summary>
    Public Function GetIPCByKey(ByVal key As String) As ModuleWSQDecoder.IPCConfig
        Dim mIPCConfig As New ModuleWSQDecoder.IPCConfig
        ' The arrays are sized before the search, so a key with no match still gives fixed-size
        ' zeroed fields: 16 bytes for the address and 120 for each stream address.
        ReDim mIPCConfig.ip(15)
        ReDim mIPCConfig.media_addrs(119)
        ReDim mIPCConfig.device_addrs(119)
        For i = 0 To CurIPCLists.IPCLists.Count - 1
            If CurIPCLists.IPCLists(i).Key = key Then
                mIPCConfig.ip = GetSbyte(CurIPCLists.IPCLists(i).IPAddr, 16)
                mIPCConfig.port = CurIPCLists.IPCLists(i).Port
                mIPCConfig.protocol = CurIPCLists.IPCLists(i).Protocol
                ' A comma-separated StreamAddr is read as a media address, then a device address.
                ' Protocol is then forced to 1 whatever the list entry says, and each size is the
                ' character count of its part.
                If CurIPCLists.IPCLists(i).StreamAddr.Contains(",") Then '判断是否是onvif
                    Dim mm() As String
                    mm = CurIPCLists.IPCLists(i).StreamAddr.Split(",")
                    mIPCConfig.media_addrs = GetSbyte(mm(0), 120)
                    mIPCConfig.media_size = Len(mm(0))
                    mIPCConfig.device_addrs = GetSbyte(mm(1), 120)
                    mIPCConfig.addrs_size = Len(mm(1))
                    mIPCConfig.protocol = 1
                Else
                    ' Without a comma, an ONVIF camera gets no media address, so media_addrs stays
                    ' the 120 zero bytes allocated above.
                    If CurIPCLists.IPCLists(i).Protocol <> IPC_Type.Onvif Then
                        mIPCConfig.media_addrs = GetSbyte(CurIPCLists.IPCLists(i).StreamAddr, 120)
                        mIPCConfig.media_size = Len(CurIPCLists.IPCLists(i).StreamAddr)
                    End If
                End If
                ' User name and password use 16-byte fields; a longer value triggers GetSbyte's
                ' message and is cut to 16 bytes.
                mIPCConfig.user = GetSbyte(CurIPCLists.IPCLists(i).UserName, 16)
                mIPCConfig.psw = GetSbyte(CurIPCLists.IPCLists(i).UserPassword, 16)
                Exit For
            End If
        Next
        Return mIPCConfig
    End Function
    ''' <summary>
    ''' Runs the selected scene from the menu. The handler first finds which tree area holds the
    ''' selection. A scene in SourceSceneArea is called, counted and has its decoder file loaded; a
    ''' scene in a matrix sub-area goes to ProcessBatch.
    ''' </summary>
    Private Sub MenuRunScene_Click(sender As Object, e As RoutedEventArgs)
        If mListScenes.SelectedItem IsNot Nothing Then
            If TypeOf mListScenes.SelectedItem Is ControlScene Then
                ' The run is refused while a decoder file is still loading, so two load threads
                ' never share decoderscenePath.
                If ClassDecoder.LoadCompeleted = False Then
                    If classServer.LanguageChiness Then
                        ShowMetroDlg("警告", "前一个操作尚未结束，请稍后", "确定", Nothing)
                    Else
                        ShowMetroDlg("Warnning", "One operation has not yet been completed, please wait a moment", "Sure", Nothing)
                    End If
                    Return
                End If
                Dim curlist As ControlScene
                Dim parent_area As AdvTreeNode
                Dim index As Integer
                For i = 0 To mListScenes.Items.Count - 1
                    Dim mArea = CType(mListScenes.Items(i), AdvTreeNode)
                    If mArea Is SourceSceneArea Then
                        For j = 0 To SourceSceneArea.Items.Count - 1
                            If SourceSceneArea.Items(j) Is mListScenes.SelectedItem Then
                                parent_area = SourceSceneArea
                                Exit For
                            End If
                        Next
                    Else
                        ' Any top-level node other than SourceSceneArea leads into
                        ' MatrixSceneArea's sub-areas. The search records the sub-area and the
                        ' scene's position within it.
                        For j = 0 To MatrixSceneArea.Items.Count - 1
                            Dim mMatrixSceneArea = CType(MatrixSceneArea.Items(j), AdvTreeNode)
                            For m = 0 To mMatrixSceneArea.Items.Count - 1
                                If mMatrixSceneArea.Items(m) Is mListScenes.SelectedItem Then
                                    curlist = CType(mMatrixSceneArea.Items(m), ControlScene)
                                    parent_area = mMatrixSceneArea
                                    index = m
                                    Exit For
                                End If
                            Next
                            If curlist IsNot Nothing Then
                                Exit For
                            End If
                        Next
                    End If
                    If parent_area IsNot Nothing Then
                        Exit For
                    End If
                Next
                If parent_area Is SourceSceneArea Then
                    Try
                        Dim mControlScene = CType(mListScenes.SelectedItem, ControlScene)
                        CallScene(mControlScene.SceneNo)
                        ' The tile's position in SourceSceneArea is used as the index into
                        ' CurScenes.SceneList, which relies on both keeping the same order. If no
                        ' tile matches, index ends equal to the item count.
                        For index = 0 To SourceSceneArea.Items.Count - 1
                            Dim tempControlScene = CType(SourceSceneArea.Items(index), ControlScene)
                            If tempControlScene Is mControlScene Then
                                Exit For
                            End If
                        Next
                        CurScenes.SceneList(index).Frequency += 1
                        CurScenes.SaveScenes()
                        mControlScene.Frequency += 1
                        'decoder
                        waitWindow = New WinWaite
                        waitWindow.Show()
                        If curdecoder Is Nothing Then
                            ShowMetroDlg("警告", "curdecoder不存在", "确定", Nothing)
                            If waitWindow IsNot Nothing Then
                                waitWindow.Close()
                            End If
                        Else
                            ' For scene number 5 this gives the current directory plus
                            ' \Scene\Dec10005.bin, the name Client_AddScene writes.
                            decoderscenePath = Environment.CurrentDirectory & "\Scene\Dec" & (10000 + mControlScene.SceneNo).ToString & ".bin"
                            ' The worker thread reads this field, so it is assigned before Start;
                            ' the flag is cleared here so a second run is refused before the
                            ' worker has started.
                            ClassDecoder.LoadCompeleted = False
                            Dim t1 As New Thread(AddressOf CallDecodeScene)
                            t1.Start()
                        End If

                        ' Runs straight after the load thread starts, without waiting for the
                        ' decoder file to be applied.
                        Service_CallScene(mControlScene.SceneNo)
                    Catch ex As Exception

                    End Try
                Else
                    ' A matrix scene is not called here; ProcessBatch receives True and the scene
                    ' number.
                    Dim mControlScene = CType(mListScenes.SelectedItem, ControlScene)
                    ProcessBatch(True, mControlScene.SceneNo)
                End If
            End If
        End If
    End Sub

    '窗口透明度调整
    Private Sub mSliderOpacity_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles mSliderOpacity.ValueChanged
        ' The slider value is rounded with CInt. It goes to every background panel when
        ' mPanelBacks exists, and otherwise only to the current panel.
        Dim percent = CInt(mSliderOpacity.Value)
        If mPanelBacks IsNot Nothing Then
            For Each mPanelBack As PanelBackground In mPanelBacks
                mPanelBack.WinOpacity = percent
            Next
        Else
            mCurPanelBack.WinOpacity = percent
        End If
    End Sub

    ''' <summary>
    ''' Starts or stops rolling through RecycleList, swapping the button text to match the language.
    ''' </summary>
    Private Sub BtnStartRecycle_Click(sender As Object, e As RoutedEventArgs)

        If Not mSceneRecycleStarted Then
            If classServer.LanguageChiness Then
                BtnStartRecycle.Content = "停止轮循"
            Else
                BtnStartRecycle.Content = "Stop Rolling"
            End If
            ' mSceneInternal is the countdown, in timer ticks, to the next scene. NumSceneTimes
            ' gives the number of passes over the list, where 0 turns on the endless mode.
            mSceneInternal = NumSceneInternal.Value
            mRecycleCount = NumSceneTimes.Value
            If mRecycleCount = 0 Then
                mRecycleMode = True
            End If
            mRecycleStartIndex = 0
        Else
            If classServer.LanguageChiness Then
                BtnStartRecycle.Content = "开始轮循"
            Else
                BtnStartRecycle.Content = "Start Rolling"
            End If
            mRecycleMode = False
            mRecycleCount = 0
        End If

        ' The started flag flips only after the text and counters for the new state are set.
        mSceneRecycleStarted = Not mSceneRecycleStarted
    End Sub


    '场景内自动轮循
    Private Sub mDispatchTimer_Tick(sender As Object, e As EventArgs) Handles mDispatchTimer.Tick
        If SystemPowerOn = False Then
            ' While power is off, any rolling in progress is stopped and its counters reset.
            If mRecycleMode Or mRecycleCount Then
                If classServer.LanguageChiness Then
                    BtnStartRecycle.Content = "开始轮循"
                Else
                    BtnStartRecycle.Content = "Start Rolling"
                End If
                mRecycleMode = False
                mRecycleCount = 0
            End If
        Else
            ' Integers act as conditions here. The countdown moves only with a nonzero
            ' mRecycleCount or endless mode, a non-empty list, and a nonzero countdown.
            If (mRecycleCount Or mRecycleMode) AndAlso RecycleList.Count > 0 AndAlso mSceneInternal Then
                mSceneInternal -= 1
                ' With an interval of 3, the entry runs on the third tick after the countdown was
                ' set, and the countdown is then reloaded from NumSceneInternal.
                If mSceneInternal = 0 Then
                    ' Entries of type "云图" run the scene and, as MenuRunScene_Click does, load
                    ' its decoder file on a worker thread unless a load is still running. Other
                    ' entries go through ProcessBatch.
                    If RecycleList(recyIndex).type = "云图" Then
                        CallScene(RecycleList(recyIndex).SceneNo)
                        ' If a decoder load is still running, the scene is still called, but its
                        ' decoder file is skipped for this step.
                        If ClassDecoder.LoadCompeleted And curDecoder IsNot Nothing Then
                            decoderscenePath = Environment.CurrentDirectory & "\Scene\Dec" & (10000 + RecycleList(recyIndex).SceneNo).ToString & ".bin"
                            ClassDecoder.LoadCompeleted = False
                            Dim t1 As New Thread(AddressOf CallDecodeScene)
                            t1.Start()
                        End If
                        recyIndex += 1
                    Else
                        ProcessBatch(True, RecycleList(recyIndex).SceneNo)
                        recyIndex += 1
                    End If
                    mSceneInternal = NumSceneInternal.Value
                    ' With 2 passes and three entries, six scenes run: the count is 1 after the
                    ' first pass and 0 after the second, and rolling stops. In endless mode the
                    ' count keeps falling below zero, and rolling continues because mRecycleMode
                    ' stays True.
                    If recyIndex = RecycleList.Count Then '循环完一次
                        mRecycleCount -= 1
                        recyIndex = 0
                        If (mRecycleCount = 0) And mRecycleMode = False Then
                            If classServer.LanguageChiness Then
                                BtnStartRecycle.Content = "开始轮循"
                            Else
                                BtnStartRecycle.Content = "Start Rolling"
                            End If
                            mSceneRecycleStarted = False
                            mRecycleMode = False
                        End If
                    End If
                End If
            End If

            ' Only one input-card flag is handled per tick because of the ElseIf chain; the others
            ' wait for later ticks.
            Try
                If (curExternal.InputCardAdded) Then
                    ' Cleared before the refill, so the event is handled once even when
                    ' FillSourceSignal or LoadWindows throws into the Catch below.
                    curExternal.InputCardAdded = False
                    FillSourceSignal(True)
                    If curExternal.BackImgOn Then
                        curExternal.SetInputCardImageOnOff(65535, True)
                    End If
                    LoadWindows()


                ElseIf curExternal.InputCardRemoved Then
                    ' The capture object's connection flags are copied from the input points index
                    ' for index.
                    If CurWinpCAP IsNot Nothing Then
                        For i = 0 To curExternal.InputPoints.Count - 1
                            CurWinpCAP.PortConnected(i) = curExternal.InputPoints(i).PortConnected
                        Next
                    End If
                    curExternal.InputCardRemoved = False
                ElseIf curExternal.InputCardReInsert Then
                    If CurWinpCAP IsNot Nothing Then
                        For i = 0 To curExternal.InputPoints.Count - 1
                            CurWinpCAP.PortConnected(i) = curExternal.InputPoints(i).PortConnected
                        Next
                    End If
                    If SystemPowerOn And curExternal.BackImgOn Then
                        curExternal.SetInputCardImageOnOff(65535, True)
                    End If
                    curExternal.InputCardReInsert = False
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub mPanelContain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles mPanelContain.SelectionChanged
        ' If the selected index is -1 or mPanelBacks is Nothing, the assignment is skipped and
        ' mCurPanelBack keeps its old panel.
        On Error Resume Next
        mCurPanelBack = mPanelBacks(mPanelContain.SelectedIndex)
    End Sub

    Private Sub mContain_TransitionIntoViewCompleted(sender As Object, e As RoutedEventArgs)

        ' Only showing the first page of mContain sets UpdateBitap on the capture object.
        If mContain.SelectedIndex = 0 AndAlso CurWinpCAP IsNot Nothing Then
            CurWinpCAP.UpdateBitap = True
        End If
    End Sub

    '新添加一个窗口
    Public Function Client_AddWindow() As ImageWin
        ' Shows the window a client has just added, taken as the last entry of
        ' CurWindows.WindowList. The result is Nothing when the list is empty.
        Dim mImageWin As ImageWin = Nothing
        Dim mWinIndex = CurWindows.WindowList.Count - 1
        If mWinIndex >= 0 Then
            If mPanelBacks IsNot Nothing Then
                ' PanelGroupID selects the background panel that receives the window when several
                ' panels exist.
                mImageWin = mPanelBacks(CurWindows.WindowList(mWinIndex).PanelGroupID).AddWindow(CurWindows.WindowList(mWinIndex), False)
            Else
                mImageWin = mCurPanelBack.AddWindow(CurWindows.WindowList(mWinIndex), False)
            End If
            'update the window property

            Dim mPortNo As Integer
            ' Input points carry a 1-based Index while windows store a 0-based Input, so a window
            ' with Input 2 matches the point whose Index is 3. When nothing matches, mPortNo ends
            ' equal to the point count, and the caption and IPC mode stay unset.
            For mPortNo = 0 To curExternal.InputPoints.Count - 1
                If CurWindows.WindowList(mWinIndex).Input = (curExternal.InputPoints(mPortNo).Index - 1) Then
                    Exit For
                End If
            Next

            If mPortNo < curExternal.InputPoints.Count Then
                mImageWin.Caption = curExternal.InputPoints(mPortNo).Name
                If curExternal.InputPoints(mPortNo).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                    mImageWin.IPCMode = True
                End If
            End If

            mImageWin.InsideScene = IsWinInsideScene(CurWindows.WindowList(mWinIndex))
            ' A window whose z-order is the highest possible becomes the active window, and its
            ' virtual rectangle fills the four position and size boxes.
            If mImageWin.UserZIndex = CurWindows.WindowList.Count - 1 Then
                mImageWin.Active = True
                mCurPanelBack.ActiveWindow = mImageWin
                ' mAdjustWinPosSize is False only while the boxes are filled, so code that checks
                ' it can tell these writes apart from user edits.
                mAdjustWinPosSize = False
                NumHPos.Value = mImageWin.VirtualRect.X
                NumVPos.Value = mImageWin.VirtualRect.Y
                NumHSize.Value = mImageWin.VirtualRect.Width
                NumVSize.Value = mImageWin.VirtualRect.Height
                mAdjustWinPosSize = True
            End If

            ' The live bitmap is attached only when the capture object has a frame for that port.
            If CurWinpCAP IsNot Nothing AndAlso mPortNo < CurWinpCAP.InputPointCount Then
                mImageWin.Source = CurWinpCAP.GetWriteableBitmap(mPortNo)
            End If
            ' curExternal hears about the new window only after its caption, mode and source are
            ' set.
            curExternal.ProcessWindow(ClassExternal.WindowOperation.enumCreate, mImageWin)
        End If

        Return mImageWin
    End Function

    '更新窗口参数
    Public Function Client_ModifyWindow() As Boolean
        ' Finds the window whose WinID equals ClientTag and asks each panel in turn to move it.
        ' The first panel that returns an ImageWin gets its move reported with enumMove, and the
        ' result is True. False means no window had that id or no panel held it.
        Dim mImageWin As ImageWin = Nothing
        For Each window As ClassWindows.Window In CurWindows.WindowList
            If window.WinID = ClientTag Then
                If mPanelBacks IsNot Nothing Then
                    ' There is one panel for each entry of CurPanelGroup.PanelGroup.
                    For i = 0 To CurPanelGroup.PanelGroup.Count - 1
                        mImageWin = mPanelBacks(i).MoveWindow(window)
                        If mImageWin IsNot Nothing Then
                            curExternal.ProcessWindow(ClassExternal.WindowOperation.enumMove, mImageWin)
                            Return True
                        End If
                    Next
                Else
                    mImageWin = mCurPanelBack.MoveWindow(window)
                    If mImageWin IsNot Nothing Then
                        curExternal.ProcessWindow(ClassExternal.WindowOperation.enumMove, mImageWin)
                        Return True
                    End If
                End If

            End If
        Next
        Return False
    End Function

    '客户关闭窗口时，需要通知后台的服务
    Public Function Client_CloseWindow() As Boolean
        ' ClientTag 65535 closes every window on every panel and sends enumCloseAll; the result is
        ' then False. Any other value closes only the window with that id, and True means some
        ' panel held it.
        If ClientTag <> 65535 Then
            ' A new ImageWin carrying only the id is passed to curExternal, because CloseWindow
            ' returns a flag, not the closed window.
            Dim mImageWin = New ImageWin
            mImageWin.WinID = ClientTag
            If mPanelBacks IsNot Nothing Then
                For m = 0 To CurPanelGroup.PanelGroup.Count - 1
                    If mPanelBacks(m).CloseWindow(ClientTag, True, False) Then
                        curExternal.ProcessWindow(ClassExternal.WindowOperation.enumClose, mImageWin)
                        Return True
                    End If
                Next
            Else
                If mCurPanelBack.CloseWindow(ClientTag, True, False) Then
                    curExternal.ProcessWindow(ClassExternal.WindowOperation.enumClose, mImageWin)
                    Return True
                End If
            End If
        Else
            If mPanelBacks IsNot Nothing Then
                For m = 0 To CurPanelGroup.PanelGroup.Count - 1
                    mPanelBacks(m).CloseAllWindow()
                Next
            Else
                mCurPanelBack.CloseAllWindow()
            End If
            curExternal.ProcessWindow(ClassExternal.WindowOperation.enumCloseAll, Nothing)
        End If
        Return False
    End Function

    ''' <summary>
    ''' A client saved the current layout as scene ClientTag. The service has already added the
    ''' scene to CurScenes.SceneList, or renamed the one with that number. As MenuAddScene_Click
    ''' does, the device stores the scene and the thumbnail, layout and decoder files are written;
    ''' the scene tree gets the tile at the scene's place, or its tile is refreshed.
    ''' </summary>
    Public Sub Client_AddScene()
        Dim i As Integer
        For i = 0 To CurScenes.SceneList.Count - 1
            If CurScenes.SceneList(i).SceneNo = ClientTag Then Exit For
        Next
        ' If no scene has that number, nothing is saved and the tree is left alone.
        If i = CurScenes.SceneList.Count Then Return
        Dim mScene As ClassScenes.Scene = CurScenes.SceneList(i)
        ' The path is relative to the current directory; scene 7 gives \Scene\10007.png.
        mScene.Picture = "\Scene\" & (10000 + mScene.SceneNo).ToString & ".png"
        curExternal.AddScene(mScene.SceneNo)
        ' The rendered thumbnail is saved to the picture path and also reused as the tile's image.
        Dim mSourceImage As System.Windows.Media.Imaging.RenderTargetBitmap = mCurPanelBack.SaveWindowsAsImage(mScene.Picture)
        CurWindows.SaveWindows(Environment.CurrentDirectory & "\Scene\" & (10000 + mScene.SceneNo).ToString & ".bin")
        If curDecoder IsNot Nothing Then
            curDecoder.SaveDecoders(Environment.CurrentDirectory & "\Scene\Dec" & (10000 + mScene.SceneNo).ToString & ".bin")
        End If
        ' Tiles and SceneList keep the same order, so a new scene's tile is the one past the end.
        If i < SourceSceneArea.Items.Count Then
            ' An existing tile gets only its name and image refreshed; its call count stays as it
            ' was.
            Dim mSceneControl As ControlScene = SourceSceneArea.Items(i)
            mSceneControl.Description = mScene.Name
            mSceneControl.Source = mSourceImage
        Else
            ' A new tile starts with the scene's stored call count and is marked with SceneType
            ' "云图". It gets the same mouse handler as the other tiles.
            Dim mSceneControl As New ControlScene
            mSceneControl.Description = mScene.Name
            mSceneControl.Frequency = mScene.Frequency
            mSceneControl.Width = 240
            mSceneControl.SceneNo = mScene.SceneNo
            mSceneControl.Source = mSourceImage
            mSceneControl.SceneType = "云图"
            AddHandler mSceneControl.PreviewMouseDown, AddressOf mSceneControl_PreviewMouseDown
            SourceSceneArea.Items.Add(mSceneControl)
        End If
        ' Saved last, so the stored list includes the picture path set above.
        CurScenes.SaveScenes()
    End Sub

    ''' <summary>
    ''' A client deleted scene ClientTag, which the service has already removed from
    ''' CurScenes.SceneList. Its tile goes, the device deletes it, and its files are removed.
    ''' </summary>
    Public Sub Client_DelScene()
        ' The tile is found by scene number rather than position, because the scene is already
        ' gone from CurScenes.SceneList.
        For i = 0 To SourceSceneArea.Items.Count - 1
            Dim mSceneControl As ControlScene = SourceSceneArea.Items(i)
            If mSceneControl.SceneNo = ClientTag Then
                mSceneControl.Source = Nothing
                ' The loop bound is fixed when the loop starts, so it exits right after RemoveAt
                ' rather than reading past the shortened list.
                SourceSceneArea.Items.RemoveAt(i)
                curExternal.DelScene(ClientTag)
                ' Each scene owns three files under the current directory. For ClientTag 3 they
                ' are \Scene\10003.png, \Scene\10003.bin and \Scene\Dec10003.bin; any that is
                ' missing is skipped.
                For Each mFile As String In {"\Scene\" & (10000 + ClientTag).ToString & ".png", "\Scene\" & (10000 + ClientTag).ToString & ".bin", "\Scene\Dec" & (10000 + ClientTag).ToString & ".bin"}
                    If File.Exists(Environment.CurrentDirectory & mFile) Then File.Delete(Environment.CurrentDirectory & mFile)
                Next
                CurScenes.SaveScenes()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' A client called scene ClientTag: as MenuRunScene_Click, the scene runs, its call count
    ''' grows and its decoder file loads on a worker thread. Nothing runs while a decoder file is
    ''' still loading.
    ''' </summary>
    Public Sub Client_CallScene()
        If ClassDecoder.LoadCompeleted = False Then Return
        For i = 0 To SourceSceneArea.Items.Count - 1
            Dim mSceneControl As ControlScene = SourceSceneArea.Items(i)
            If mSceneControl.SceneNo = ClientTag Then
                CallScene(ClientTag)
                ' The tile's position i is also used as the index into CurScenes.SceneList.
                CurScenes.SceneList(i).Frequency += 1
                CurScenes.SaveScenes()
                mSceneControl.Frequency += 1
                If curDecoder IsNot Nothing Then
                    ' As in MenuRunScene_Click, the path is set before LoadCompeleted is cleared
                    ' and the worker reads it. Unlike there, no wait window is shown.
                    decoderscenePath = Environment.CurrentDirectory & "\Scene\Dec" & (10000 + ClientTag).ToString & ".bin"
                    ClassDecoder.LoadCompeleted = False
                    Dim t1 As New Thread(AddressOf CallDecodeScene)
                    t1.Start()
                End If
                Exit For
            End If
        Next
    End Sub
End Class
