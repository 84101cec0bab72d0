' Runs the video wall editing page: it builds one canvas per panel group from CurPanelGroup, fills
' the source trees, and reacts to what the canvases and the source tiles report. When a canvas
' reports a window being created, moved, closed or fixed through WinSizePosChanged, the handler
' updates the position spinners and mirrors the change into CurWindows.WindowList and the Service_
' calls. It then forwards the change to the device layer that matches the input port's type.
' Pressing a source tile decides what a drop on a panel will create, and the window context menu
' starts, stops and configures channel rolling or sets a decoder's split mode. mPanelBacks being
' Nothing marks single-group mode, and the handlers that walk all panels check it before choosing
' mPanelBacks or mCurPanelBack.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports System.Xml
Imports System.Net.Sockets
Imports DevComponents.WPF.Controls
Imports System.Runtime.InteropServices
Imports DevComponents.WPF.Metro
Imports DevComponents.WpfEditors
Partial Public Class PageMain
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Starts at -1, so no earlier list selection exists until one is stored.
    ''' </summary>
    Private mPreListIndex As Integer = -1 'Remember the previous list index selection
    ''' <summary>
    ''' Starts at &amp;HFFFF before any window has been selected on this page.
    ''' </summary>
    Private mSelWindowIndex As UInt32 = &HFFFF
    ''' <summary>
    ''' WinSizePosChanged clears this only while it writes the four position spinners itself, and
    ''' sets it back to True straight afterwards.
    ''' </summary>
    Private mAdjustWinPosSize As Boolean = True 'When the winPosSize is changed internal set it to false ,else set it to true
    Private WithEvents mDispatchTimer As New System.Windows.Threading.DispatcherTimer() 'Used to refresh rect area
    ''' <summary>
    ''' Public, so code outside the page can reach the scene tree and its root node.
    ''' </summary>
    Public SceneAdvTree As New AdvTree
    ''' <summary>
    ''' Root node of the scene area, with a larger font than the default.
    ''' </summary>
    Public SourceSceneArea As New AdvTreeNode() With {.Header = "云图预案", .FontSize = 14}
    Private mSceneRecycleExpend As Boolean = True
    Private mWinAdjustExpend As Boolean = True
    Private mPanelExpend As Boolean = True '面板展开标记
    Private mSceneImageEnter As Boolean = False
    Private mSignalImageEnter As Boolean = False
    Private decoderscenePath As String = ""
    Private mSceneRecycleStarted As Boolean = False '场景中部分窗口轮切是否已经启动
    ''' <summary>
    ''' Stays 0 until a scene interval is set; mRecycleCount counts toward this value.
    ''' </summary>
    Private mSceneInternal As Int32 = 0 '场景中场景轮巡间隔，单位秒
    Private mRecycleCount As Int32 = 0 '场景中场景轮巡计时器
    Private mRecycleMode As Boolean = False '轮巡模式，true时按Currentindex轮巡
    ''' <summary>
    ''' Used only together with mRecycleMode, as the index that rolling starts from.
    ''' </summary>
    Private mRecycleStartIndex As Int32 = 0 '轮巡模式开始的index
    Private mPartWinAdjsutExpend As Boolean = True
    Private movestep As Int32 = 0 '窗口调整的步距
    ''' <summary>
    ''' InitializeComponent runs first, so the named XAML elements such as GridMain exist before any
    ''' panel or tree is built.
    ''' </summary>
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        If (CurPanelGroup.PanelGroup.Count > 1) Then
            ' These lists are made here only with more than one panel group (LoadPanelBacks makes
            ' mScrollViews for a single group); mPanelBacks being Nothing marks single-group mode
            ' elsewhere in this page.
            mPanelBacks = New List(Of PanelBackground)
            mScrollViews = New List(Of ScrollViewer)
        End If

    End Sub
    ''' <summary>
    ''' Only IPC entries get an image header and the mouse-down handler; other entries show their
    ''' description as plain text. Each entry needs Type, Name and Description attributes, and IPC
    ''' entries also IpAddr.
    ''' </summary>
    Public Function FillAdvTree(ByRef mAdvTree As AdvTree) As Boolean
        ' Any exception, such as an entry without one of the expected attributes, ends the loop
        ' silently. Nodes added before it stay in the tree, and the function still returns True.
        Try
            ' False only when no IPC list is loaded; a root with no children still returns True
            ' and adds nothing.
            If CurIPCLists.IPCRootNode Is Nothing Then Return False
            For i As Int32 = 0 To CurIPCLists.IPCRootNode.ChildNodes.Count - 1
                Dim NewNode As New AdvTreeNode
                ' The Type attribute becomes the node's Tag. mSelAdvTreeNode_PreviewMouseDown
                ' compares it with "IPC" and "Matrix" to decide the drop type.
                NewNode.Tag = CurIPCLists.IPCRootNode.ChildNodes(i).Attributes("Type").Value
                NewNode.Name = CurIPCLists.IPCRootNode.ChildNodes(i).Attributes("Name").Value
                If NewNode.Tag = "IPC" Then
                    Dim mCurImage As New SourceWin()
                    mCurImage.MainText = CurIPCLists.IPCRootNode.ChildNodes(i).Attributes("Description").Value
                    mCurImage.ContentText = CurIPCLists.IPCRootNode.ChildNodes(i).Attributes("IpAddr").Value
                    ' Tiles in the list all use the same fixed size, and RefreshInputDisplayed
                    ' relies on LIST_SOURCE_HEIGHT when it tests whether a tile is in view.
                    mCurImage.Width = LIST_SOURCE_WIDTH
                    mCurImage.Height = LIST_SOURCE_HEIGHT
                    mCurImage.Tag = "IPC"
                    Dim mbitmapimg As New BitmapImage()
                    mbitmapimg.BeginInit()
                    ' A relative URI, so the camera picture is loaded from the application's own
                    ' resources, not from the disk.
                    mbitmapimg.UriSource = New Uri("/Images/GunCamera.png", UriKind.Relative)
                    mbitmapimg.EndInit()
                    mCurImage.Source = mbitmapimg
                    NewNode.Header = mCurImage
                    ' Only IPC tiles get the press handler here, so only they can become the
                    ' source for a drop.
                    AddHandler NewNode.PreviewMouseDown, AddressOf mSelAdvTreeNode_PreviewMouseDown
                Else
                    NewNode.Header = CurIPCLists.IPCRootNode.ChildNodes(i).Attributes("Description").Value
                End If
                mAdvTree.Items.Add(NewNode)
                ' The node is added to the tree before FillIPCNodeList receives it together with
                ' its XML entry.
                FillIPCNodeList(NewNode, CurIPCLists.IPCRootNode.ChildNodes(i))
            Next
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds the wall canvases. With more than one panel group, a TransitioningSelector in column
    ''' 2 holds one ScrollViewer and one PanelBackground per group. Otherwise a single ScrollViewer
    ''' in column 2 holds mCurPanelBack. Both paths hook the same four canvas events to this page,
    ''' so the handlers below serve every canvas.
    ''' </summary>
    Private Sub LoadPanelBacks()
        Dim converter As New BrushConverter()
        Dim BackgroundFile As String
        Dim StartIndex As Int32 = 0
        ' The background picture is looked up in the current working directory and is used only if
        ' the file exists; otherwise the default background stays.
        BackgroundFile = Environment.CurrentDirectory & "\Background.png"
        If CurPanelGroup.PanelGroup.Count > 1 Then
            Dim mAnimator As New SwingingDoorFading3DAnimator()
            mPanelContain = New TransitioningSelector()
            Me.GridMain.Children.Add(mPanelContain)
            mPanelContain.VerticalAlignment = VerticalAlignment.Stretch
            mPanelContain.HorizontalAlignment = HorizontalAlignment.Stretch
            mPanelContain.Width = Double.NaN
            mPanelContain.Height = Double.NaN
            ' Switching between group tabs is animated over half a second.
            mAnimator.Duration = New System.Windows.Duration(TimeSpan.Parse("00:00:00.5000000"))
            mPanelContain.Animator = mAnimator
            mPanelContain.Margin = New System.Windows.Thickness(3, 0, 0, 0)
            mPanelContain.Foreground = New SolidColorBrush(Color.FromRgb(255, 255, 255))
            Grid.SetColumn(mPanelContain, 2)
            For i As Int32 = 0 To CurPanelGroup.PanelGroup.Count - 1
                Dim mItem As New TransitioningSelectorItem()
                Dim mScrollView As New ScrollViewer
                Dim mPanelBack As New PanelBackground
                Dim mAdapted As Boolean = True
                mItem.Header = CurPanelGroup.PanelGroup(i).Description
                mPanelContain.AddItem(mItem, -1)
                mScrollView.VerticalAlignment = VerticalAlignment.Stretch
                mScrollView.HorizontalAlignment = HorizontalAlignment.Stretch
                mScrollView.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                mScrollView.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                mItem.Content = mScrollView
                mScrollViews.Add(mScrollView)
                ' Hor5Address is the inverse of the group's HorAddress4 flag.
                mPanelBack.Hor5Address = Not CurPanelGroup.PanelGroup(i).HorAddress4
                mPanelBack.Background = converter.ConvertFromString("#FF2C2C2C")
                mPanelBack.WinOpacity = CurGlobalConfigure.WinOpacity
                mPanelBack.StartCode = CurPanelGroup.PanelGroup(i).StartCode
                mPanelBack.Rows = CurPanelGroup.PanelGroup(i).Row
                mPanelBack.Cols = CurPanelGroup.PanelGroup(i).Col
                mPanelBack.PanelResolution = CurPanelGroup.PanelGroup(i).panelResolution
                ' StartPanelIndex is 1-based and follows the running total of earlier groups'
                ' PanelCount. For groups of 4 and 6 panels, it is 1 for the first group and 5 for
                ' the second.
                mPanelBack.StartPanelIndex = StartIndex + 1
                StartIndex += CurPanelGroup.PanelGroup(i).PanelCount
                mScrollView.Content = mPanelBack
                ' Each group gets its own block of window IDs starting at a multiple of
                ' MAX_WIN_COUNT: group 0 starts at 0, and group 1 starts at MAX_WIN_COUNT.
                mPanelBack.StartWinID = i * PanelBackground.MAX_WIN_COUNT
                AddHandler mPanelBack.WinSizePosChanged, AddressOf mPanelBack_WinSizePosChanged
                AddHandler mPanelBack.WinUserZIndexRefreshed, AddressOf mPanelBack_WinUserZIndexRefreshed
                AddHandler mPanelBack.ImageContentMenuClick, AddressOf mPanelBack_ImageContentMenuClick
                AddHandler mPanelBack.WinSourceChanged, AddressOf mPanelBack_WinSourceChanged
                mPanelBacks.Add(mPanelBack)
            Next
            ' The first group is shown at start, and mCurPanelBack points at its canvas so that
            ' single-canvas code finds one.
            mPanelContain.Items(0).IsSelected = True
            mCurPanelBack = mPanelBacks(0)
            If System.IO.File.Exists(BackgroundFile) Then
                mPanelContain.Background = New ImageBrush(New BitmapImage(New Uri(BackgroundFile, UriKind.Absolute)))
            End If
            ' The single-group setup below must not run as well, or a second ScrollViewer would be
            ' added to the same column.
            Exit Sub
        End If
        Dim mScrollView1 As New ScrollViewer
        mCurPanelBack = New PanelBackground
        Me.GridMain.Children.Add(mScrollView1)
        Grid.SetColumn(mScrollView1, 2)
        mScrollView1.VerticalAlignment = VerticalAlignment.Stretch
        mScrollView1.HorizontalAlignment = HorizontalAlignment.Stretch
        mScrollView1.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        mScrollView1.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        mScrollView1.Margin = New Thickness(1, 1, 1, 1)
        mScrollView1.Width = Double.NaN
        mScrollView1.Height = Double.NaN
        If System.IO.File.Exists(BackgroundFile) Then
            mScrollView1.Background = New ImageBrush(New BitmapImage(New Uri(BackgroundFile, UriKind.Absolute)))
        End If
        mScrollView1.Content = mCurPanelBack
        ' Single-group mode always reads PanelGroup(0) and numbers its panels from 1; StartWinID
        ' is not set here.
        mCurPanelBack.Rows = CurPanelGroup.PanelGroup(0).Row
        mCurPanelBack.Cols = CurPanelGroup.PanelGroup(0).Col
        mCurPanelBack.Background = converter.ConvertFromString("#FF2C2C2C")
        mCurPanelBack.StartPanelIndex = 1
        mCurPanelBack.PanelResolution = CurPanelGroup.PanelGroup(0).panelResolution
        AddHandler mCurPanelBack.WinSizePosChanged, AddressOf mPanelBack_WinSizePosChanged
        AddHandler mCurPanelBack.WinUserZIndexRefreshed, AddressOf mPanelBack_WinUserZIndexRefreshed
        AddHandler mCurPanelBack.ImageContentMenuClick, AddressOf mPanelBack_ImageContentMenuClick
        AddHandler mCurPanelBack.WinSourceChanged, AddressOf mPanelBack_WinSourceChanged
        mCurPanelBack.WinOpacity = CurGlobalConfigure.WinOpacity
        mCurPanelBack.Hor5Address = Not CurPanelGroup.PanelGroup(0).HorAddress4
        mCurPanelBack.StartCode = CurPanelGroup.PanelGroup(0).StartCode
        ' The list is created here because the constructor makes it only for more than one group.
        mScrollViews = New List(Of ScrollViewer)
        mScrollViews.Add(mScrollView1)
    End Sub
    ''' <summary>
    ''' Fills SendBytes as a port command: [0] the 1-based input, [1] 0 for a main window or 1 for a
    ''' sub window, [2] the number of used entries, and from [3] onward the output indexes. With two
    ''' IP_HDMI outputs inside the window, [3] and [4] are filled and [2] becomes 5.
    ''' </summary>
    Private Sub GetIPPorts(ByVal mCurImage As ImageWin, ByVal MainWindow As Boolean, ByRef SendBytes() As Integer)
        ' Output entries start after the three header entries, so PortCount begins at 3 and ends
        ' as the total length used.
        Dim PortCount As Int32 = 3
        SendBytes(0) = mCurImage.InputIndex + 1
        If MainWindow Then
            SendBytes(1) = 0
        Else
            SendBytes(1) = 1
        End If
        For j As Integer = 0 To curExternal.OutputPoints.Count - 1
            If curExternal.OutputPoints(j).Type = ClassOutputPoint.OutputPortType.IP_HDMI Then
                ' Only IP_HDMI outputs whose panel lies within the window's LeftTop to RightBottom
                ' span are listed.
                If IsOutputInside(curExternal.OutputPoints(j).PanelID, mCurImage.LeftTop, mCurImage.RightBottom) Then
                    SendBytes(PortCount) = curExternal.OutputPoints(j).Index
                    PortCount += 1
                End If
            End If
        Next
        SendBytes(2) = PortCount
    End Sub
    ''' <summary>
    ''' Linear search by WinID that returns the first matching position in CurWindows.WindowList, or
    ''' -1 when no window has that ID.
    ''' </summary>
    Private Function GetWindowIndexByID(ByVal WinID As Int32) As Int32
        Dim i As Int32 = 0
        For i = 0 To CurWindows.WindowList.Count - 1
            If WinID = CurWindows.WindowList.Item(i).WinID Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' MenuIndex selects the action: 0 starts rolling, 1 stops it, 2 edits the channel list, 3
    ''' edits the interval, 7 to 10 set the decoder split, and &amp;HFFFF copies the part-window
    ''' rectangle into the part spinners. Values 4 to 6 do nothing. An unknown WinID makes the
    ''' rolling items do nothing.
    ''' </summary>
    Private Sub mPanelBack_ImageContentMenuClick(ByVal sender As ImageWin, ByVal WinID As Int32, ByVal MenuIndex As Int32) Handles mPanelBack.ImageContentMenuClick
        Try
            If MenuIndex = 0 Then
                'Window Recycle Start 窗口轮询启动
                Dim index As Int32 = GetWindowIndexByID(WinID)
                If index < 0 Then
                Else
                    ' Starting is ignored if the window is already rolling. Otherwise rolling
                    ' restarts from the first channel, and the tick is loaded with the full
                    ' interval.
                    If CurWindows.WindowList(index).RecycleSarted = False Then
                        CurWindows.WindowList(index).RecycleSarted = True
                        CurWindows.WindowList(index).RecycleIndex = 0
                        CurWindows.WindowList(index).RecycleTick = CurWindows.WindowList(index).RecycleInternal
                        ' RecycleStart is a shared flag for all windows, set as soon as any one of
                        ' them rolls.
                        CurWindows.RecycleStart = True
                    End If
                End If

            ElseIf MenuIndex = 1 Then
                '窗口轮询停止
                Dim index As Int32 = GetWindowIndexByID(WinID)
                If index < 0 Then
                Else
                    If CurWindows.WindowList(index).RecycleSarted = True Then
                        CurWindows.WindowList(index).RecycleSarted = False
                        ' The shared flag is cleared first and then set again if another window
                        ' still rolls, so it stays True while at least one window does.
                        CurWindows.RecycleStart = False
                        For Each mWindow As ClassWindows.Window In CurWindows.WindowList
                            If mWindow.RecycleSarted Then
                                CurWindows.RecycleStart = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            ElseIf MenuIndex = 2 Then
                '配置论切参数
                Dim mWinInput As New WinInput()
                Dim mInputStr As String = ""
                Dim index As Int32 = GetWindowIndexByID(WinID)
                If index < 0 Then
                Else
                    ' The channel list can be edited only while this window is not rolling.
                    If CurWindows.WindowList(index).RecycleSarted = False Then
                        If classServer.LanguageChiness Then
                            mWinInput.Message = "请输入要论切的通道，以逗号作为间隔!"
                        Else
                            mWinInput.Message = "Please Input The Rolling Channel,With a Comma As The Interval"
                        End If
                        '获取原先的论切通道，组成以逗号为间隔的字符串
                        If CurWindows.WindowList(index).RecycleLists.Count > 0 Then
                            Dim i As Int32
                            ' Joins the channels with commas and no trailing comma. For [3, 5, 8],
                            ' the loop adds "3,5," and leaves i at 2, and the line after it adds
                            ' "8". For a single entry, the loop does not run and i stays 0.
                            For i = 0 To CurWindows.WindowList(index).RecycleLists.Count - 2
                                mInputStr += CStr(CurWindows.WindowList(index).RecycleLists(i)) & ","
                            Next
                            mInputStr += CStr(CurWindows.WindowList(index).RecycleLists(i))
                        End If
                        mWinInput.Text = mInputStr
                        mWinInput.Left = Mouse.GetPosition(Me).X + 20
                        mWinInput.Top = Mouse.GetPosition(Me).Y + 100
                        mWinInput.ShowDialog()
                        mInputStr = mWinInput.Text
                        ' An empty answer keeps the old list.
                        If mInputStr = "" Then
                        Else
                            ' Pieces that are not numeric are dropped, so "2,x,4" gives [2, 4].
                            ' The old list is cleared before the new entries are added.
                            Dim Outstrs() As String = mInputStr.Split(",")
                            CurWindows.WindowList(index).RecycleLists.Clear()
                            For Each OutStr As String In Outstrs
                                If IsNumeric(OutStr) Then
                                    CurWindows.WindowList(index).RecycleLists.Add(CInt(OutStr))
                                End If
                            Next
                        End If
                    Else
                        If classServer.LanguageChiness Then
                            ShowMetroDlg("出错", "无法编辑论切通道，请先停止通道论切!", "确定", Nothing)
                        Else
                            ShowMetroDlg("Error", "Rolling,You Can not Set The Para,Please Stop The Rolling", "Sure", Nothing)
                        End If
                    End If
                End If
            ElseIf MenuIndex = 3 Then
                '设置轮询间隔
                Dim mWinInput As New WinInput()
                Dim index As Int32 = GetWindowIndexByID(WinID)
                If index < 0 Then
                Else
                    If CurWindows.WindowList(index).RecycleSarted = False Then
                        If classServer.LanguageChiness Then
                            mWinInput.Message = "请输入要轮切的通道时间间隔（单位为秒）!"
                        Else
                            mWinInput.Message = "Please Input The Interval（Unit:Second）!"
                        End If
                        ' The dialog is filled with the current interval in seconds.
                        mWinInput.Text = CurWindows.WindowList(index).RecycleInternal.ToString
                        mWinInput.Left = Mouse.GetPosition(Me).X + 20
                        mWinInput.Top = Mouse.GetPosition(Me).Y + 100
                        mWinInput.ShowDialog()
                        If mWinInput.Text = "" Then
                        Else
                            If IsNumeric(mWinInput.Text) Then
                                ' CInt rounds a fractional entry, so "2.5" gives 2. The new
                                ' interval is saved at once through SaveWindows.
                                CurWindows.WindowList(index).RecycleInternal = CInt(mWinInput.Text)
                                CurWindows.SaveWindows(Nothing)
                            Else
                                If classServer.LanguageChiness Then
                                    ShowMetroDlg("出错", "输入数据不是有效的数据，未能修改时间间隔", "确定", Nothing)
                                Else
                                    ShowMetroDlg("Error", "Wrong Parameter", "Sure", Nothing)
                                End If
                            End If
                        End If
                    Else
                        If classServer.LanguageChiness Then
                            ShowMetroDlg("出错", "无法编辑轮询论切间隔时间，请先停止通道轮询!", "确定", Nothing)
                        Else
                            ShowMetroDlg("Error", "You Can not Set The Para,Please Stop The Rolling", "Sure", Nothing)
                        End If
                    End If

                End If
            ElseIf MenuIndex = 4 Then


            ElseIf MenuIndex = 5 Then


            ElseIf MenuIndex = 6 Then


            ElseIf MenuIndex > 6 And MenuIndex < 11 Then
                ' Each decoder serves four inputs. InputIndex 6 gives decoder 1, which is found
                ' below by Position 2, and split place 2.
                Dim DecoderIndex As Int32 = sender.InputIndex \ 4
                Dim SplitIndex As Int32 = sender.InputIndex Mod 4
                Dim i As Int32
                Dim mwindowCount As Int32
                For i = 0 To curDecoder.WSQDecoders.Count - 1
                    ' Position is 1-based, hence the minus 1. The loop stops at the first decoder
                    ' that matches.
                    If DecoderIndex = curDecoder.WSQDecoders(i).Position - 1 Then
                        Exit For
                    End If
                Next
                ' When no decoder has that position, i equals the count and no split mode is sent.
                If i < curDecoder.WSQDecoders.Count Then
                    ' Items 7, 8, 9 and 10 request 1, 4, 9 and 16 windows.
                    If MenuIndex = 7 Then
                        mwindowCount = 1
                    ElseIf MenuIndex = 8 Then
                        mwindowCount = 4
                    ElseIf MenuIndex = 9 Then
                        mwindowCount = 9
                    Else
                        mwindowCount = 16
                    End If
                    curDecoder.SetSplitMode(i, mwindowCount, SplitIndex)
                End If

            ElseIf MenuIndex = &HFFFF Then
                ' Converts the part window from canvas pixels to a 1920 by 1080 frame. A left edge
                ' of 100 on a window 400 wide gives 480.
                Dim XPos As Int32 = CInt(sender.PartWindowLeft / sender.Width * 1920)
                Dim YPos As Int32 = CInt(sender.PartWindowTop / sender.Height * 1080)
                Dim XLength As Int32 = CInt(sender.PartWindowSizeX / sender.Width * 1920)
                Dim YLength As Int32 = CInt(sender.PartWindowSizeY / sender.Height * 1080)
                ' The spinners are written only if at least one value differs.
                If XPos <> NumPartHPos.Value Or YPos <> NumPartVPos.Value Or XLength <> NumPartHSize.Value Or YLength <> NumPartVSize.Value Then
                    NumPartHPos.Value = XPos
                    NumPartVPos.Value = YPos
                    NumPartHSize.Value = XLength
                    NumPartVSize.Value = YLength
                End If
            End If
        Catch ex As Exception
            ' Any error is shown to the user with its stack trace, and the menu action stops.
            MsgBox(ex.Message & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Para gives the kind of change: 0 create, 1 move, 2 close, 3 fix toggle, and 4 only refreshes
    ''' the spinners. The page first updates its own record of windows, then sends the change to the
    ''' device layer chosen by the input port's type.
    ''' </summary>
    Private Sub mPanelBack_WinSizePosChanged(ByVal sender As ImageWin, ByVal Para As Int32) Handles mPanelBack.WinSizePosChanged
        ' Seven bytes, filled with the MAC address by MACToBytes for create and move on the NVR
        ' path.
        Dim PortBytes(6) As Byte
        ' Passed to GetIPPorts, which writes three header entries and then one entry per matching
        ' IP_HDMI output.
        Dim PartBytes(300) As Int32
        Dim index As Integer = -1
        Dim mCurImage As ImageWin = sender
        ' InputPoints Index is 1-based while InputIndex is 0-based; if no port matches, index ends
        ' at InputPortCount, a create is dropped and the device step further down is skipped.
        For index = 0 To curExternal.InputPortCount - 1
            If curExternal.InputPoints(index).Index = mCurImage.InputIndex + 1 Then
                Exit For
            End If
        Next
        If index = curExternal.InputPortCount And Para = 0 Then Exit Sub
        'Para=2 WinClose :Para=1 WinMove Para=0 WinCreate
        If Para < 2 Or Para = 4 Then
            ' The spinner handlers see False here and can tell that the change comes from code,
            ' not from the user.
            mAdjustWinPosSize = False
            NumHPos.Value = mCurImage.VirtualRect.X
            NumVPos.Value = mCurImage.VirtualRect.Y
            NumHSize.Value = mCurImage.VirtualRect.Width
            NumVSize.Value = mCurImage.VirtualRect.Height
            mAdjustWinPosSize = True
        End If
        If Para = 0 Then
            Dim mWindow As New ClassWindows.Window
            ' The caption comes from the input's current Name, so a renamed input captions only
            ' the windows created after the rename.
            mCurImage.Caption = curExternal.InputPoints(index).Name
            ' IPCMode and picture as LoadWindows gives them.
            If curExternal.InputPoints(index).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then mCurImage.IPCMode = True
            If CurWinpCAP IsNot Nothing AndAlso index < CurWinpCAP.InputPointCount Then mCurImage.Source = CurWinpCAP.GetWriteableBitmap(index)
            ' Index stores the position in InputPoints, while Input holds the 0-based input
            ' number.
            mWindow.Index = index
            mWindow.Input = mCurImage.InputIndex
            mWindow.Left = mCurImage.VirtualRect.X
            mWindow.Top = mCurImage.VirtualRect.Y
            mWindow.Width = mCurImage.VirtualRect.Width
            mWindow.Height = mCurImage.VirtualRect.Height
            mWindow.LeftTop = mCurImage.LeftTop
            mWindow.RightBottom = mCurImage.RightBottom
            mWindow.SubInput = 1
            mWindow.WinID = mCurImage.WinID
            mWindow.WinFixed = False
            mWindow.RecycleSarted = False
            mWindow.URL = ""
            ' The scene flag is worked out from the new record and copied back to the canvas
            ' window, so both agree.
            mWindow.InsideScene = IsWinInsideScene(mWindow)
            mCurImage.InsideScene = mWindow.InsideScene
            mWindow.UserZIndex = mCurImage.UserZIndex
            ' In multi-group mode, the window belongs to the group whose tab is selected.
            If Not (mPanelBacks Is Nothing) Then
                mWindow.PanelGroupID = mPanelContain.SelectedIndex
            Else
                mWindow.PanelGroupID = 0
            End If

            mWindow.RecycleLists = New List(Of Integer)
            ' The local list gets the window before Service_AddWindow is called.
            CurWindows.AddWindow(mWindow)
            Service_AddWindow(mWindow)
        ElseIf Para = 1 Then
            Dim i As Int32
            ' Looks the window up by WinID. If it is not found, i equals the count and nothing is
            ' updated.
            For i = 0 To CurWindows.WindowList.Count - 1
                If mCurImage.WinID = CurWindows.WindowList(i).WinID Then Exit For
            Next
            If i < CurWindows.WindowList.Count Then
                CurWindows.WindowList(i).Left = mCurImage.VirtualRect.X
                CurWindows.WindowList(i).Top = mCurImage.VirtualRect.Y
                CurWindows.WindowList(i).Width = mCurImage.VirtualRect.Width
                CurWindows.WindowList(i).Height = mCurImage.VirtualRect.Height
                CurWindows.WindowList(i).LeftTop = mCurImage.LeftTop
                CurWindows.WindowList(i).RightBottom = mCurImage.RightBottom
                CurWindows.WindowList(i).UserZIndex = mCurImage.UserZIndex
                Service_MoveWindow(CurWindows.WindowList(i))
                CurWindows.WindowList(i).InsideScene = IsWinInsideScene(CurWindows.WindowList(i))
                mCurImage.InsideScene = CurWindows.WindowList(i).InsideScene
            End If
        ElseIf Para = 2 Then
            Dim i As Int32
            For i = 0 To CurWindows.WindowList.Count - 1
                If mCurImage.WinID = CurWindows.WindowList(i).WinID Then Exit For
            Next
            If i < CurWindows.WindowList.Count Then
                ' The service is told about the close before the record is removed from the list.
                Service_CloseWindow(CInt(mCurImage.WinID))
                CurWindows.WindowList.RemoveAt(i)
            End If

        ElseIf Para = 3 Then
            Dim i As Int32
            For i = 0 To CurWindows.WindowList.Count - 1
                If mCurImage.WinID = CurWindows.WindowList(i).WinID Then Exit For
            Next
            If i < CurWindows.WindowList.Count Then
                ' A fix toggle only copies WinFix into the record. CloseAllInput_Click skips fixed
                ' windows.
                CurWindows.WindowList(i).WinFixed = mCurImage.WinFix
            End If
        End If
        ' The device step runs only when the input port was found. For a move or close of an
        ' unmatched window, the record is still updated, but no device call is made.
        If index < curExternal.InputPortCount Then
            ' Inputs in the NVRMicro to NVRSmall type range go through the capture and the
            ' switcher, addressed by MAC.
            If curExternal.InputPoints(index).Type >= ClassOutputPoint.OutputPortType.NVRMicro And curExternal.InputPoints(index).Type <= ClassOutputPoint.OutputPortType.NVRSmall Then
                Dim mAddr As String
                ' The MAC is needed only for create and move. A close is sent to the capture
                ' without it.
                If Para < 2 Then
                    mAddr = curExternal.InputPoints(index).MACAddr
                    MACToBytes(mAddr, PortBytes)
                    If Para = 0 Then
                        mCurImage.Source = CurWinpCAP.GetWriteableBitmap(index)
                        ' On create, the switcher first gets the port list, then the capture gets
                        ' the window and MAC.
                        GetIPPorts(mCurImage, False, PartBytes)
                        CurSwitcher.ProcessWindow(ClassExternal.WindowOperation.enumCreate, PartBytes)
                        CurWinpCAP.ProcessWindow(ClassExternal.WindowOperation.enumCreate, mCurImage, PortBytes)
                    ElseIf Para = 1 Then
                        CurWinpCAP.ProcessWindow(ClassExternal.WindowOperation.enumMove, mCurImage, PortBytes)
                    End If
                ElseIf Para = 2 Then
                    ' On close, the order is reversed: the capture closes first, then the
                    ' switcher.
                    GetIPPorts(mCurImage, False, PartBytes)
                    CurWinpCAP.ProcessWindow(ClassExternal.WindowOperation.enumClose, mCurImage, Nothing)
                    CurSwitcher.ProcessWindow(ClassExternal.WindowOperation.enumClose, PartBytes)
                End If
            ElseIf curExternal.InputPoints(index).Type >= ClassOutputPoint.OutputPortType.ActData_HDMI And curExternal.InputPoints(index).Type <= ClassOutputPoint.OutputPortType.EncoderDVI Then
                If Para = 0 Then
                    If Not CurWinpCAP Is Nothing Then mCurImage.Source = CurWinpCAP.GetWriteableBitmap(index)
                    curExternal.ProcessWindow(ClassExternal.WindowOperation.enumCreate, mCurImage)
                ElseIf Para = 1 Or Para = 3 Then
                    curExternal.ProcessWindow(ClassExternal.WindowOperation.enumMove, mCurImage)
                ElseIf Para = 2 Then
                    curExternal.ProcessWindow(ClassExternal.WindowOperation.enumClose, mCurImage)
                End If
            Else
                ' All other input types get the same create, move and close commands without a
                ' preview picture.
                If Para = 0 Then
                    curExternal.ProcessWindow(ClassExternal.WindowOperation.enumCreate, mCurImage)
                ElseIf Para = 1 Or Para = 3 Then
                    curExternal.ProcessWindow(ClassExternal.WindowOperation.enumMove, mCurImage)
                ElseIf Para = 2 Then
                    curExternal.ProcessWindow(ClassExternal.WindowOperation.enumClose, mCurImage)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Press on a source tile (left or right), before SourceWin starts its drag. The pressed node
    ''' becomes the selected source, and every wall panel is told what a drop of it means to
    ''' mIWCanvas_Drop: type 0 a local input (SourceWinIndex its 0-based input, Source the tile's
    ''' picture as drop preview), 1 an IP camera, 4 a matrix input (whose own handler has set
    ''' curMatrixIndex and curMatrixInputIndex first).
    ''' </summary>
    Private Sub mSelAdvTreeNode_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim tNode As AdvTreeNode = CType(sender, AdvTreeNode)
        Dim tSourceWin As SourceWin = TryCast(tNode.Header, SourceWin)
        Dim tPanels As New List(Of PanelBackground)

        ' The field moves to the new node before it is selected, so the old node's Unselected no
        ' longer reaches mSelAdvTreeNode_Unselected; its tile is switched off here.
        If tNode IsNot mSelAdvTreeNode Then
            If mSelAdvTreeNode IsNot Nothing AndAlso TypeOf mSelAdvTreeNode.Header Is SourceWin Then
                CType(mSelAdvTreeNode.Header, SourceWin).WinActive = False
            End If
            mSelAdvTreeNode = tNode
        End If
        ' Set even when the same node is pressed again, so ContextMenu_Loaded sees the source last
        ' pressed.
        curSelAdvtreeNode = tNode
        If tSourceWin IsNot Nothing Then tSourceWin.WinActive = True
        tNode.IsSelected = True

        ' In multi-group mode, every group's canvas is prepared, so a drop works on whichever tab
        ' is shown.
        If mPanelBacks IsNot Nothing Then
            tPanels.AddRange(mPanelBacks)
        Else
            tPanels.Add(mCurPanelBack)
        End If
        For Each tPanel As PanelBackground In tPanels
            If "IPC".Equals(tNode.Tag) Then
                tPanel.SourceWinType = 1
            ElseIf "Matrix".Equals(tNode.Tag) Then
                tPanel.SourceWinType = 4
            Else
                ' Local input: Tag is its position in InputPoints.
                tPanel.SourceWinType = 0
                ' For Tag "2" and InputPoints(2).Index 3, SourceWinIndex becomes 2, the 0-based
                ' input number.
                tPanel.SourceWinIndex = CUInt(curExternal.InputPoints(CInt(tNode.Tag)).Index - 1)
                ' The preview picture is set only for local inputs, and only when the tile has
                ' one.
                If tSourceWin IsNot Nothing Then tPanel.Source = TryCast(tSourceWin.Source, BitmapSource)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps curSelAdvtreeNode and the tile's WinActive in step with the selection of the last
    ''' pressed source node, also when the keyboard moves the selection.
    ''' </summary>
    Private Sub mSelAdvTreeNode_Selected(sender As Object, e As RoutedEventArgs) Handles mSelAdvTreeNode.Selected
        ' Selected bubbles; only the node itself counts, not a child of it.
        If e.OriginalSource IsNot mSelAdvTreeNode Then Exit Sub
        curSelAdvtreeNode = mSelAdvTreeNode
        If TypeOf mSelAdvTreeNode.Header Is SourceWin Then CType(mSelAdvTreeNode.Header, SourceWin).WinActive = True
    End Sub

    ''' <summary>
    ''' Clears curSelAdvtreeNode, which leaves the matrix rolling menu disabled until a source is
    ''' pressed again.
    ''' </summary>
    Private Sub mSelAdvTreeNode_Unselected(sender As Object, e As RoutedEventArgs) Handles mSelAdvTreeNode.Unselected
        If e.OriginalSource IsNot mSelAdvTreeNode Then Exit Sub
        If TypeOf mSelAdvTreeNode.Header Is SourceWin Then CType(mSelAdvTreeNode.Header, SourceWin).WinActive = False
        curSelAdvtreeNode = Nothing
    End Sub

    ''' <summary>
    ''' Raised by both trees; only the source tree needs it. It keeps sv, the tree's scroll viewer
    ''' that BtnSearch_Click scrolls, and has the capture's flags worked out again.
    ''' </summary>
    Private Sub sinal_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        If sender IsNot mNetSignal OrElse Not TypeOf e.OriginalSource Is ScrollViewer Then Exit Sub
        sv = CType(e.OriginalSource, ScrollViewer)
        ' Scrolling changes which tiles are in view, so the decode flags are worked out again.
        RefreshInputDisplayed()
    End Sub

    ''' <summary>
    ''' Tells the capture which inputs to decode: those whose tile is in view, and those shown in a
    ''' wall window. The capture reads a card's flag from its first input (zone inputs stand alone,
    ''' other cards take four places), so that flag is set while any input of the card is shown.
    ''' </summary>
    Private Sub RefreshInputDisplayed()
        If CurWinpCAP Is Nothing Then Exit Sub
        ' One flag per InputPoints position, all False at the start.
        Dim tShownAt(curExternal.InputPoints.Count - 1) As Boolean
        Dim tNodes As ItemCollection
        ' When a local root node exists, its children are the local tiles; otherwise the tree's
        ' top-level items are read.
        If mLocalRootNode IsNot Nothing Then
            tNodes = mLocalRootNode.Items
        Else
            tNodes = mNetSignal.Items
        End If
        For Each tItem As Object In tNodes
            Dim tNode As AdvTreeNode = TryCast(tItem, AdvTreeNode)
            ' Only nodes with a numeric Tag are local inputs, and the Tag is their InputPoints
            ' position.
            If tNode Is Nothing OrElse Not IsNumeric(tNode.Tag) Then Continue For
            Dim tTile As SourceWin = TryCast(tNode.Header, SourceWin)
            If sv IsNot Nothing AndAlso tTile IsNot Nothing AndAlso tTile.IsVisible Then
                Dim tTop As Double = tTile.TranslatePoint(New Point(0, 0), sv).Y
                ' A tile counts as in view if any part of it overlaps the viewer. A tile whose top
                ' is 10 pixels above the viewer still counts while its height is more than 10.
                tShownAt(CInt(tNode.Tag)) = (tTop + LIST_SOURCE_HEIGHT > 0) AndAlso (tTop < sv.ActualHeight)
            End If
        Next
        For p As Integer = 0 To tShownAt.Length - 1
            For Each tWindow As ClassWindows.Window In CurWindows.WindowList
                ' A window's Input is 0-based while Index is 1-based, hence the minus 1.
                If tWindow.Input = curExternal.InputPoints(p).Index - 1 Then tShownAt(p) = True
            Next
            ' For a card input, the flag of the card's first input is also set. Position 6 sets
            ' position 4 as well. That position comes earlier, so the sweep does not need to visit
            ' it again.
            If tShownAt(p) AndAlso curExternal.InputPoints(p).Type < ClassInputPoint.InputPortType.IP_NICCON_ZONEA Then tShownAt(p - p Mod 4) = True
        Next
        For p As Integer = 0 To tShownAt.Length - 1
            ' Every flag is sent, including False, so inputs that are no longer shown stop being
            ' decoded.
            CurWinpCAP.setInputDisplayed(p, tShownAt(p))
        Next
    End Sub

    ''' <summary>
    ''' Editing an input needs admin rights; the matrix rolling settings also need a matrix input
    ''' to be the selected source, since WinMatrixRcycle works on curMatrixIndex.
    ''' </summary>
    Private Sub ContextMenu_Loaded(sender As Object, e As RoutedEventArgs)
        ' These items are enabled again each time the menu opens, so a change of user or of
        ' selection takes effect at once.
        menuModifyOverLapText.IsEnabled = CurUsers.AdminAuthorization
        menuModifyDesText.IsEnabled = CurUsers.AdminAuthorization
        menuMatrixReycleSet.IsEnabled = CurUsers.AdminAuthorization AndAlso curSelAdvtreeNode IsNot Nothing AndAlso "Matrix".Equals(curSelAdvtreeNode.Tag)
    End Sub

    ''' <summary>
    ''' Closes every window of the selected local input on every panel, each as its close button
    ''' would (fixed windows stay).
    ''' </summary>
    Private Sub CloseAllInput_Click(sender As Object, e As RoutedEventArgs)
        Dim tNode As AdvTreeNode = TryCast(mNetSignal.SelectedItem, AdvTreeNode)
        Dim tImageWin As ImageWin = Nothing
        Dim tPanels As New List(Of PanelBackground)
        If tNode Is Nothing OrElse Not IsNumeric(tNode.Tag) Then Exit Sub
        ' The node's Tag is an InputPoints position, and it is turned here into the 0-based input
        ' number that windows store.
        Dim tInput As Integer = curExternal.InputPoints(CInt(tNode.Tag)).Index - 1
        If mPanelBacks IsNot Nothing Then
            tPanels.AddRange(mPanelBacks)
        Else
            tPanels.Add(mCurPanelBack)
        End If
        ' A copy is walked, because Para 2 removes the window from CurWindows.WindowList.
        For Each tWindow As ClassWindows.Window In New List(Of ClassWindows.Window)(CurWindows.WindowList)
            If tWindow.Input = tInput AndAlso Not tWindow.WinFixed Then
                For Each tPanel As PanelBackground In tPanels
                    ' The window is closed on the first panel that holds it, and the search over
                    ' panels ends there.
                    If tPanel.FindImageWin(tWindow.WinID, tImageWin) Then
                        ' The record, the service and the device are told about the close before
                        ' the canvas removes the window.
                        mPanelBack_WinSizePosChanged(tImageWin, 2)
                        tPanel.CloseWindow(tWindow.WinID, True)
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Edits the overlay text of the selected local input and downloads it to the controller.
    ''' </summary>
    Private Sub menuModifyOverLapText_Click(sender As Object, e As RoutedEventArgs) Handles menuModifyOverLapText.Click
        Dim tNode As AdvTreeNode = TryCast(mNetSignal.SelectedItem, AdvTreeNode)
        If tNode Is Nothing OrElse Not IsNumeric(tNode.Tag) Then Exit Sub
        Dim p As Integer = CInt(tNode.Tag)
        Dim mWinInput As New WinInput
        If classServer.LanguageChiness Then
            mWinInput.Title = "修改"
            mWinInput.Message = "请输入叠加文字"
        Else
            mWinInput.Title = "Modify"
            mWinInput.Message = "Please Input The Overlay Text"
        End If
        mWinInput.Text = curExternal.InputPoints(p).OverLapText
        mWinInput.ShowDialog()
        ' Empty input leaves the text unchanged.
        If mWinInput.Text <> "" Then
            curExternal.InputPoints(p).OverLapText = mWinInput.Text
            ' The tile shows the overlay text as its second line.
            CType(tNode.Header, SourceWin).ContentText = mWinInput.Text
            ' The controller is addressed by the 0-based input number.
            curExternal.OverTextDownload(curExternal.InputPoints(p).Index - 1, mWinInput.Text)
        End If
    End Sub

    ''' <summary>
    ''' Edits the name of the selected local input, shown on its tile and as the caption of the
    ''' windows opened from now on.
    ''' </summary>
    Private Sub menuModifyDesText_Click(sender As Object, e As RoutedEventArgs) Handles menuModifyDesText.Click
        Dim tNode As AdvTreeNode = TryCast(mNetSignal.SelectedItem, AdvTreeNode)
        If tNode Is Nothing OrElse Not IsNumeric(tNode.Tag) Then Exit Sub
        Dim p As Integer = CInt(tNode.Tag)
        Dim mWinInput As New WinInput
        If classServer.LanguageChiness Then
            mWinInput.Title = "修改"
            mWinInput.Message = "请输入信号名称"
        Else
            mWinInput.Title = "Modify"
            mWinInput.Message = "Please Input The Input Name"
        End If
        mWinInput.Text = curExternal.InputPoints(p).Name
        mWinInput.ShowDialog()
        ' An empty answer keeps the old name. The name is changed only in the local list and on
        ' the tile.
        If mWinInput.Text <> "" Then
            curExternal.InputPoints(p).Name = mWinInput.Text
            CType(tNode.Header, SourceWin).MainText = mWinInput.Text
        End If
    End Sub

    Private Sub menuMatrixReycleSet_Click(sender As Object, e As RoutedEventArgs) Handles menuMatrixReycleSet.Click
        Dim mWinMatrixRcycle As New WinMatrixRcycle
        ' The dialog is modal, so the page waits until it closes.
        mWinMatrixRcycle.ShowDialog()
    End Sub
End Class
