' Drives the main page's video-wall view, loading saved windows onto the wall panels, keeping the
' position spinners in step with the active window, and passing source drops, power, LED and
' part-window changes to the external device object and the Service_ calls. Most routines branch
' on whether mPanelBacks is set (several panel groups) or only mCurPanelBack is used, and that
' pair is the state they all share. Loaded must run first: it binds the settings, loads the panels
' and matrix data, then calls InitPageMain(True), which rebuilds the windows through LoadWindows.
' Window controls and CurWindows.WindowList records are matched by WinID, and an input is matched
' by its InputPoints Index being one more than the 0-based input number.
Imports System
Imports System.IO
Imports System.Resources
Imports System.Windows.Media
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports System.Threading.Thread
Imports System.Threading.Timer
Imports System.Runtime.Serialization.Formatters.Binary
Imports NorreRen.ModuleGL
Imports NorreRen.ClassWindows
Imports NorreRen.ClassInputPoint
Imports NorreRen.PanelBackground
Imports NorreRen.ModuleMsg
Imports DevComponents.WPF.Controls


Partial Public Class PageMain
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Clears the signal tree and scene list, refills the source list and resets the selected
    ''' window index. With PageLoad the windows are rebuilt from CurWindows by LoadWindows;
    ''' otherwise the panels are only emptied and WindowList is left as it is.
    ''' </summary>
    Public Sub InitPageMain(Optional PageLoad As Boolean = False)
        mNetSignal.Items.Clear()
        mListScenes.Items.Clear()
        FillSourceSignal(False)
        mSelWindowIndex = &HFFFF

        ' Kept so mGridSplitter_MouseLeave can put the splitter's original brush back after the
        ' hover colour.
        mBackGround = mGridSplitter.Background
        '第一次加载主窗口，删除窗口
        If PageLoad Then
            LoadWindows()
        Else
            '关闭和清除全部窗口
            If mPanelBacks IsNot Nothing Then
                For Each tPanel As PanelBackground In mPanelBacks
                    tPanel.CloseAllWindow()
                Next
            Else
                mCurPanelBack.CloseAllWindow()
            End If

        End If
    End Sub
    Private Sub PageMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim b1 As New Binding("EnlargeTimes")
        Dim b2 As New Binding("SnopToGrid")
        Dim b3 As New Binding("WinOpacity")


        ' From here on, a failing binding or setup step is skipped and the rest of the load still
        ' runs.
        On Error Resume Next

        b1.Source = CurGlobalConfigure
        b2.Source = CurGlobalConfigure
        b3.Source = CurGlobalConfigure
        mSnopGrid.SetBinding(CheckBox.IsCheckedProperty, b2)
        mSliderOpacity.SetBinding(Primitives.RangeBase.ValueProperty, b3)
        mSlider.SetBinding(Primitives.RangeBase.ValueProperty, b1)


        ' LoadPanelBacks runs first because it decides whether mPanelBacks is set, which the loop
        ' below tests.
        LoadPanelBacks()
        If mPanelBacks IsNot Nothing Then
            For Each tPanel As PanelBackground In mPanelBacks
                ' The first values are copied straight into the panels; later slider changes reach
                ' them through mSlider_ValueChanged.
                tPanel.EnlargeTime = CurGlobalConfigure.EnlargeTimes
                tPanel.SnapToGrid = CurGlobalConfigure.SnopToGrid

            Next
        Else
            mCurPanelBack.EnlargeTime = CurGlobalConfigure.EnlargeTimes
            mCurPanelBack.SnapToGrid = CurGlobalConfigure.SnopToGrid

        End If

        curMatrixs.ReadMatrixData()
        ' PageLoad True makes InitPageMain rebuild the windows through LoadWindows.
        InitPageMain(True)
        ' Capture frames start flowing only after the windows exist; Unloaded switches this off
        ' again.
        If CurWinpCAP IsNot Nothing Then CurWinpCAP.WinCapReceiveData = True
        SetLEDOnOff(CurGlobalConfigure.LEDOnOff)

        ' One-second tick; Unloaded stops the timer and drops the reference.
        mDispatchTimer.Interval = New TimeSpan(0, 0, 1)
        mDispatchTimer.Start()
        mPageMain = sender
        ' Restores the signal column width that Unloaded saved into classServer.
        cdSignal.Width = New GridLength(classServer.cdSignalWidth)

        mMainWin.mWinAbout.Close()
    End Sub
    ''' <summary>
    ''' With all True, every panel is emptied, the service and the external device are told to close
    ''' everything, and WindowList is cleared. With all False, only windows whose WinFixed is False
    ''' are closed and removed from WindowList, each reported to the service by its WinID.
    ''' </summary>
    Public Sub CloseAllWindow(all As Boolean)
        Dim i As Integer
        If all Then

            If mPanelBacks IsNot Nothing Then
                For Each tPanel As PanelBackground In mPanelBacks
                    tPanel.CloseAllWindow()
                Next
            Else
                mCurPanelBack.CloseAllWindow()
            End If
            ' Passes 65535 instead of a WinID when every window is closed.
            Service_CloseWindow(65535)
            CurWindows.WindowList.Clear()
            curExternal.ProcessWindow(ClassExternal.WindowOperation.enumCloseAll, Nothing)
        Else
            If mPanelBacks IsNot Nothing Then
                For Each tPanel As PanelBackground In mPanelBacks
                    tPanel.CloseAllWindow(True)
                Next
            Else
                mCurPanelBack.CloseAllWindow(True)
            End If

            ' i advances only past kept windows, because RemoveAt shifts the next entry into slot
            ' i. Example: [fixed, loose, loose] keeps slot 0, removes slot 1 twice and ends with
            ' Count 1.
            i = 0
            While i < CurWindows.WindowList.Count
                If CurWindows.WindowList(i).WinFixed Then
                    i += 1
                Else
                    Service_CloseWindow(CurWindows.WindowList(i).WinID)
                    CurWindows.WindowList.RemoveAt(i)

                End If
            End While
        End If
    End Sub

    ''' <summary>
    ''' Powers the panels selected on the wall (a drag on the empty wall) on or off. Each panel
    ''' group with a selection sends one range, its corners packed as (row &lt;&lt; 4) + column like
    ''' the whole-wall frame's &amp;H11.
    ''' </summary>
    Public Sub SelectScreenPower(PowerOn As Boolean)
        ' Both layouts become one list, so the loop below treats a single panel like a group of
        ' one.
        Dim tPanels As New List(Of PanelBackground)
        Dim StartRow, StartCol, EndRow, EndCol As Integer
        If mPanelBacks IsNot Nothing Then
            tPanels.AddRange(mPanelBacks)
        Else
            tPanels.Add(mCurPanelBack)
        End If
        For Each tPanel As PanelBackground In tPanels
            If tPanel.GetSelectPanels(StartRow, StartCol, EndRow, EndCol) Then
                ' Index 1 selects the panel-range case of PowerOnOff. Example: row 2, column 3
                ' packs to &H23. A row of 16 or more gives a value over 255, and CByte then throws
                ' OverflowException.
                PowerOnOff(PowerOn, 1, CByte((StartRow << 4) + StartCol), CByte((EndRow << 4) + EndCol))
            End If
        Next
    End Sub


    ''' <summary>
    ''' Index picks the scope. Case 0 powers the device and records the state only if curExternal
    ''' accepts the command. Case 1 powers the packed panel range. Case 2 sets the state first, then
    ''' powers the panels and the device whatever the device answers. The decoder is switched off
    ''' only when powering off, and nothing happens while curExternal is Nothing.
    ''' </summary>
    Private Sub PowerOnOff(PowerOn As Boolean, Index As Integer, StartIndex As Byte, EndIndex As Byte)
        If curExternal IsNot Nothing Then
            Select Case Index
                Case 0
                    If curExternal.PowerOnOff(PowerOn) Then
                        SystemPowerOn = PowerOn
                        SystemPowerTick = 20
                        If curDecoder IsNot Nothing AndAlso PowerOn = False Then curDecoder.PowerOffDecoder()
                    End If
                Case 1
                    PowerOnOffPanels(PowerOn, StartIndex, EndIndex)
                Case 2
                    SystemPowerOn = PowerOn
                    PowerOnOffPanels(PowerOn)
                    curExternal.PowerOnOff(PowerOn)
                    ' In case 2 the tick is set only on power-on, so powering off leaves its
                    ' current value.
                    If PowerOn Then SystemPowerTick = SYSTEM_POWER_ONTIME
                    If curDecoder IsNot Nothing AndAlso PowerOn = False Then curDecoder.PowerOffDecoder()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Clears the drag-selection rectangle on every panel.
    ''' </summary>
    Public Sub CloseSelectRect()
        If mPanelBacks IsNot Nothing Then
            For Each tPanel As PanelBackground In mPanelBacks
                tPanel.CloseSelectRect()
            Next
        Else
            mCurPanelBack.CloseSelectRect()
        End If
    End Sub
    ''' <summary>
    ''' Turns the device's RS232 output on, sends the same 16-byte frame twice with 200 ms pauses,
    ''' then turns the output off. PowerOn is added into two bytes of the frame. Each Sleep blocks
    ''' the calling thread, about 600 ms in all.
    ''' </summary>
    Public Sub PowerOnOffDLP(PowerOn As Byte)
        If curExternal IsNot Nothing Then
            '关机时，显示方向设置为初始状态,要等待RS232输出状态切换已经完成
            curExternal.SetRS232OutputOnOff(True)

            Sleep(200)
            Try
                ' A failed send only shows a message box, so the second send and the switch back
                ' to RS232 output off still happen.
                Dim DisplayDir() As Byte = New Byte(15) {&H5A, &HFF, &HFF, &H0, &H10, &H0, 0 + PowerOn, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H10 + PowerOn, &H5A}
                curExternal.SendBytesByPass(DisplayDir, 16)
            Catch ex As Exception
                MsgBox(ex.Message + ex.StackTrace)
            End Try
            Sleep(200)

            Try
                ' The identical frame is sent a second time.
                Dim DisplayDir() As Byte = New Byte(15) {&H5A, &HFF, &HFF, &H0, &H10, &H0, 0 + PowerOn, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H10 + PowerOn, &H5A}

                curExternal.SendBytesByPass(DisplayDir, 16)
            Catch ex As Exception
                MsgBox(ex.Message + ex.StackTrace)
            End Try
            Sleep(200)
            curExternal.SetRS232OutputOnOff(False)

        End If
    End Sub
    Public Sub MouseDownCloseSelectRect()

    End Sub
    Private Sub mGridSplitter_MouseEnter(sender As Object, e As MouseEventArgs)
        ' Hover colour; MouseLeave restores the brush saved in InitPageMain.
        mGridSplitter.Background = New SolidColorBrush(Color.FromArgb(239, 250, 189, 27))
    End Sub
    Private Sub mGridSplitter_MouseLeave(sender As Object, e As MouseEventArgs)
        mGridSplitter.Background = mBackGround
    End Sub
    ''' <summary>
    ''' Rebuilds the window controls from CurWindows.WindowList. With several groups, a first pass
    ''' picks each group's window with the highest UserZIndex to become active. A second pass adds
    ''' every window, sets its caption, camera mode, scene flag and capture bitmap, then each panel
    ''' refreshes its layers.
    ''' </summary>
    Private Sub LoadWindows()
        Dim i, j As Integer
        Dim tImageWin As ImageWin = Nothing
        Dim MaxZindex As Integer
        Dim BestGroupID As New List(Of Integer)

        '关闭和清除全部窗口
        If mPanelBacks IsNot Nothing Then
            For Each tPanel As PanelBackground In mPanelBacks
                tPanel.CloseAllWindow()
            Next
        Else
            mCurPanelBack.CloseAllWindow()
        End If
        If mPanelBacks IsNot Nothing Then
            ' One BestGroupID entry is added per group, so entry i belongs to group i. A group
            ' with no windows keeps -1, and ties keep the first window found because the test is
            ' strictly greater.
            For i = 0 To CurPanelGroup.PanelGroup.Count - 1
                MaxZindex = -1
                BestGroupID.Add(-1)
                For j = 0 To CurWindows.WindowList.Count - 1

                    If CurWindows.WindowList(j).PanelGroupID = i Then
                        If CurWindows.WindowList(j).UserZIndex > MaxZindex Then
                            BestGroupID.Item(i) = CurWindows.WindowList(j).WinID
                            MaxZindex = CurWindows.WindowList(j).UserZIndex
                        End If

                    End If
                Next
            Next

        End If
        For i = 0 To CurWindows.WindowList.Count - 1

            ' Windows whose PanelGroupID is not below the group count are never shown, but they
            ' stay in WindowList.
            If CurWindows.WindowList(i).PanelGroupID < CurPanelGroup.PanelGroup.Count Then
                If mPanelBacks IsNot Nothing Then
                    tImageWin = mPanelBacks(CurWindows.WindowList(i).PanelGroupID).AddWindow(CurWindows.WindowList(i), False)
                    If tImageWin.WinID = BestGroupID.Item(CurWindows.WindowList(i).PanelGroupID) Then
                        tImageWin.Active = True
                        mPanelBacks(CurWindows.WindowList(i).PanelGroupID).ActiveWindow = tImageWin
                        ' Spinners are filled only for the group on the tab shown in
                        ' mPanelContain. mAdjustWinPosSize is held False while the four values are
                        ' set and is made True again afterwards.
                        If mPanelContain.SelectedIndex = CurWindows.WindowList(i).PanelGroupID Then
                            mAdjustWinPosSize = False
                            NumHPos.Value = tImageWin.VirtualRect.X
                            NumVPos.Value = tImageWin.VirtualRect.Y
                            NumHSize.Value = tImageWin.VirtualRect.Width
                            NumVSize.Value = tImageWin.VirtualRect.Height
                            mAdjustWinPosSize = True
                        End If
                    End If

                Else

                    tImageWin = mCurPanelBack.AddWindow(CurWindows.WindowList(i), False)
                    ' WinFix is copied into the control only in the single-panel layout.
                    tImageWin.WinFix = CurWindows.WindowList(i).WinFixed
                End If
                ' Looks for the input whose 1-based Index equals the window's 0-based Input; Input
                ' 2 matches Index 3. If none matches, j ends at Count and the caption stays
                ' unchanged.
                For j = 0 To curExternal.InputPoints.Count - 1
                    If CurWindows.WindowList(i).Input = curExternal.InputPoints.Item(j).Index - 1 Then Exit For
                Next
                If j < curExternal.InputPoints.Count Then
                    tImageWin.Caption = curExternal.InputPoints.Item(j).Name
                    If curExternal.InputPoints.Item(j).Type = InputPortType.IP_CAMERA4 Then tImageWin.IPCMode = True
                End If

                tImageWin.InsideScene = IsWinInsideScene(CurWindows.WindowList(i))
                If mPanelBacks Is Nothing Then
                    ' In the single-panel layout the active window is the one whose UserZIndex
                    ' equals Count - 1; if none has that value, no window is made active.
                    If tImageWin.UserZIndex = CurWindows.WindowList.Count - 1 Then
                        tImageWin.Active = True
                        mCurPanelBack.ActiveWindow = tImageWin
                        mAdjustWinPosSize = False
                        NumHPos.Value = tImageWin.VirtualRect.X
                        NumVPos.Value = tImageWin.VirtualRect.Y
                        NumHSize.Value = tImageWin.VirtualRect.Width
                        NumVSize.Value = tImageWin.VirtualRect.Height
                        mAdjustWinPosSize = True
                    End If
                End If
                ' The capture bitmap is chosen by the input's position j in InputPoints, not by
                ' its Index.
                If CurWinpCAP IsNot Nothing AndAlso j < CurWinpCAP.InputPointCount Then
                    tImageWin.Source = CurWinpCAP.GetWriteableBitmap(j)

                End If
            End If

        Next
        ' Each panel recomputes its last window and redraws its layers only after all windows have
        ' been added.
        If mPanelBacks IsNot Nothing Then
            For j = 0 To CurPanelGroup.PanelGroup.Count - 1
                mPanelBacks.Item(j).GetLastWindow()
                mPanelBacks.Item(j).RefreshWinLayers()
            Next
        Else
            mCurPanelBack.GetLastWindow()
            mCurPanelBack.RefreshWinLayers()
        End If
        ' Refreshes the source list's shown-input state once the wall is rebuilt.
        RefreshInputDisplayed()
    End Sub
    Private Sub PageMain_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If CurWinpCAP IsNot Nothing Then CurWinpCAP.WinCapReceiveData = False
        ' A failure to stop the timer is ignored, so the settings below are still saved.
        Try
            mDispatchTimer.Stop()
        Catch ex As Exception

        End Try

        mDispatchTimer = Nothing
        mPageMain = Nothing
        Dim tFormatter As New BinaryFormatter
        Dim serializeStream As FileStream = Nothing
        Try
            classServer.cdSignalWidth = cdSignal.Width.Value
            ' asServer is always stored as False, and the column width is saved for the next
            ' Loaded.
            classServer.asServer = False
            serializeStream = New FileStream(AsServerFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            tFormatter.Serialize(serializeStream, classServer)
            serializeStream.Close()
        Catch ex As Exception
            ' On any failure the stream is closed and the error is dropped without a message.
            If serializeStream IsNot Nothing Then serializeStream.Close()
        End Try
    End Sub
    Private Sub mSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles mSlider.ValueChanged
        Dim i As Integer

        ' Branches on the group count, not on mPanelBacks, so with one group only mCurPanelBack is
        ' zoomed.
        If CurPanelGroup.PanelGroup.Count > 1 Then
            For i = 0 To CurPanelGroup.PanelGroup.Count - 1
                Me.mPanelBacks.Item(i).EnlargeTime = mSlider.Value
            Next

        Else
            mCurPanelBack.EnlargeTime = mSlider.Value
        End If
    End Sub
    Private Sub BtnSceneRecycle_Click(sender As Object, e As RoutedEventArgs)
        ' Collapses the recycle area to height 1 or expands it to a fixed height, then flips the
        ' flag; the two buttons below work the same way.
        If mSceneRecycleExpend Then
            mBorderRecycle.Height = 1
        Else
            mBorderRecycle.Height = 98
        End If
        mSceneRecycleExpend = Not mSceneRecycleExpend
    End Sub
    Private Sub BtnWindowAdjustment_Click(sender As Object, e As RoutedEventArgs)
        If mWinAdjustExpend Then
            mWinAdjustment.Height = 1
        Else
            mWinAdjustment.Height = 167
        End If
        mWinAdjustExpend = Not mWinAdjustExpend
    End Sub
    Private Sub BtnPanelSet_Click(sender As Object, e As RoutedEventArgs) Handles BtnPanelSet.Click
        If mPanelExpend Then
            mBorderPanel.Height = 1
        Else
            mBorderPanel.Height = 91
        End If
        mPanelExpend = Not mPanelExpend
    End Sub

    Private Sub BtnSetWin_Click(sender As Object, e As RoutedEventArgs) Handles BtnSetWin.Click
        Dim tRect As Rect
        ' Applies the four spinners to the active window of mCurPanelBack only, and only when that
        ' panel has an active window.
        If mCurPanelBack.ActiveWindow IsNot Nothing Then
            tRect.X = NumHPos.Value
            tRect.Y = NumVPos.Value
            tRect.Width = NumHSize.Value
            tRect.Height = NumVSize.Value
            mCurPanelBack.SetCurrentWin(tRect)
        End If

    End Sub
    ''' <summary>
    ''' Finds the first input whose name contains the trimmed text, ignoring case, then selects,
    ''' shows and scrolls to its tree item. It relies on tree item i being InputPoints item i. Empty
    ''' or blank text does nothing.
    ''' </summary>
    Private Sub BtnSearch_Click(sender As Object, e As RoutedEventArgs)
        Dim i As Integer
        Dim mText As String
        Dim tNode As AdvTreeNode

        mText = Trim(mTxtSearch.Text)
        If mText <> "" Then
            For i = 0 To curExternal.InputPoints.Count - 1
                If InStr(curExternal.InputPoints(i).Name, mText, CompareMethod.Text) > 0 Then
                    If mLocalRootNode Is Nothing Then
                        ' Without a local root node, the inputs are top-level tree items; with
                        ' one, they are its children and it is expanded so the item can be seen.
                        tNode = CType(mNetSignal.Items(i), AdvTreeNode)
                    Else
                        tNode = CType(mLocalRootNode.Items(i), AdvTreeNode)
                        mLocalRootNode.IsExpanded = True
                    End If
                    tNode.IsSelected = True
                    tNode.BringIntoView()

                    ' Scroll offset is the list position times the fixed row height; example:
                    ' position 5 scrolls to 5 * LIST_SOURCE_HEIGHT.
                    sv.ScrollToVerticalOffset(i * LIST_SOURCE_HEIGHT)
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Finds the control by WinID, sets its input, and takes its caption and capture bitmap from
    ''' the matching input. Returns True only when both the window and an input with Index NewInput
    ''' + 1 exist.
    ''' </summary>
    Public Function SetWinInput(WinID As Integer, NewInput As Integer) As Boolean
        Dim tImageWin As ImageWin = Nothing
        Dim InputIndex As Integer

        ' InputIndex counts the inputs before the match, so it ends as the match's position.
        ' Example: Indices [1, 3, 5] and NewInput 2 match Index 3 and use bitmap 1.
        InputIndex = 0
        If mPanelBacks IsNot Nothing Then
            For Each tPanelBack In mPanelBacks
                If tPanelBack.FindImageWin(WinID, tImageWin) Then
                    tImageWin.InputIndex = NewInput
                    For Each tClassInputPoint As ClassInputPoint In curExternal.InputPoints
                        If tClassInputPoint.Index = NewInput + 1 Then
                            tImageWin.Caption = tClassInputPoint.Name
                            If CurWinpCAP IsNot Nothing Then
                                tImageWin.Source = CurWinpCAP.GetWriteableBitmap(InputIndex)

                            End If
                            Return True
                        Else
                            InputIndex += 1
                        End If
                    Next
                    ' The window was found but no input matched. Exit Function returns the Boolean
                    ' default, False, without searching further panels.
                    Exit Function
                End If
            Next

        Else
            If mCurPanelBack.FindImageWin(WinID, tImageWin) Then
                tImageWin.InputIndex = NewInput
                For Each tClassInputPoint As ClassInputPoint In curExternal.InputPoints
                    If tClassInputPoint.Index = NewInput + 1 Then
                        tImageWin.Caption = tClassInputPoint.Name
                        If CurWinpCAP IsNot Nothing Then
                            tImageWin.Source = CurWinpCAP.GetWriteableBitmap(InputIndex)

                        End If

                        Return True
                    Else
                        InputIndex += 1
                    End If
                Next
            End If

        End If


        Return False

    End Function
    ''' <summary>
    ''' Handles a source dropped on a window from the selected tree node. For camera nodes,
    ''' NewSource carries the drop point (y in the high 16 bits, x in the low 16) and picks a
    ''' decoder sub-window. For other nodes, it is the 0-based input number sent to the device. Any
    ''' exception ends the handler silently, so steps already done stay done.
    ''' </summary>
    Private Sub mPanelBack_WinSourceChanged(Sender As ImageWin, NewSource As Integer) Handles mPanelBack.WinSourceChanged
        Dim tAdvTree As AdvTreeNode = mNetSignal.SelectedItem
        Dim DecoderIndex As Integer
        Dim DecodeChannel As Integer
        Dim VideoChannel As Integer
        Dim tDecoderConfig As ModuleWSQDecoder.DecoderChannelConfig
        Dim IsLocal As Boolean
        Dim WinWith As Integer
        Dim WinHeight As Integer
        Dim tIPCNode As ClassIPCNode
        Dim SubWinPos As Integer
        Dim SubWidth, SubHeight As Integer
        Dim y, x As Integer
        Dim tWin As Window
        Dim iSource As String
        Dim InputIndex As Integer
        Dim tWindow As Window
        Dim tInputPoint As ClassInputPoint

        Dim SplitMode As Integer
        Dim tWindow1 As Window
        Dim tInputPoint1 As ClassInputPoint

        Try
            If tAdvTree IsNot Nothing Then
                If tAdvTree.Tag = "IPC" Then
                    If Sender.IPCMode And curDecoder IsNot Nothing Then
                        ' Example: InputIndex 9 gives video channel 2 and decode channel 1. The
                        ' decoder whose 1-based Position equals 3 is chosen; if none matches,
                        ' DecoderIndex ends at Count and nothing is done.
                        VideoChannel = Sender.InputIndex \ 4
                        DecodeChannel = Sender.InputIndex Mod 4
                        For DecoderIndex = 0 To curDecoder.WSQDecoders.Count - 1
                            If VideoChannel = curDecoder.WSQDecoders.Item(DecoderIndex).Position - 1 Then
                                Exit For
                            End If
                        Next
                        If DecoderIndex < curDecoder.WSQDecoders.Count Then
                            SplitMode = 1
                            IsLocal = False
                            tDecoderConfig = curDecoder.GetDecoderConfig(DecoderIndex, DecodeChannel)
                            SplitMode = tDecoderConfig.SplitMode
                            ' SplitMode 0 is treated as a single view. Any mode other than 1, 4 or
                            ' 9 is treated as a 4x4 grid below.
                            If SplitMode = 0 Then SplitMode = 1
                            WinWith = Sender.ActualWidth
                            WinHeight = Sender.ActualHeight
                            y = NewSource >> 16
                            x = NewSource And &HFFFF
                            If SplitMode = 1 Then
                                SubWinPos = 0
                            ElseIf SplitMode = 4 Then
                                SubWidth = WinWith \ 2
                                SubHeight = WinHeight \ 2
                                ' Example: a 1920x1080 window in mode 4 has 960x540 cells; a drop
                                ' at (1000, 600) gives (600 \ 540) * 2 + 1000 \ 960 = 3.
                                SubWinPos = (y \ SubHeight) * 2 + (x \ SubWidth)
                            ElseIf SplitMode = 9 Then
                                SubWidth = WinWith \ 3
                                SubHeight = WinHeight \ 3
                                SubWinPos = (y \ SubHeight) * 3 + (x \ SubWidth)
                            Else
                                SubWidth = WinWith \ 4
                                SubHeight = WinHeight \ 4
                                SubWinPos = (y \ SubHeight) * 4 + (x \ SubWidth)
                            End If
                            ' IsLocal is set True just before the test, so the camera node lookup
                            ' always runs.
                            IsLocal = True
                            If IsLocal Then
                                ' The camera is looked up by the tree node's Name; an unknown name
                                ' leaves the decoder and the window unchanged.
                                tIPCNode = CurIPCLists.GetIPCNodeByKey(tAdvTree.Name)
                                If tIPCNode IsNot Nothing Then
                                    curDecoder.SetDecoderInputByIPCNode(DecoderIndex, DecodeChannel, SubWinPos, tIPCNode, tAdvTree.Name)

                                    ' The window record is only reported again to the service; its
                                    ' Input and WindowList are not changed for a camera source.
                                    For Each tWin In CurWindows.WindowList
                                        If tWin.WinID = Sender.WinID Then

                                            Service_AddWindow(tWin)
                                            Exit For
                                        End If

                                    Next
                                End If
                            End If
                        End If
                    Else
                        ' Shown when the target window is not in camera mode or no decoder exists;
                        ' the text language follows LanguageChiness.
                        If classServer.LanguageChiness Then
                            ShowMetroDlg(FindResource("ERROR").ToString(), "该窗口上面无法接入网络摄像机信号", "确定", Nothing)
                        Else
                            ShowMetroDlg("Error", "Local Input ,Can not Add IPC Source", "Sure", Nothing)
                        End If

                        Exit Sub
                    End If

                Else
                    If TypeOf tAdvTree.Tag Is String Then
                        iSource = CType(tAdvTree.Tag, String)
                        ' Only tags without a space are taken as local inputs; a tag that contains
                        ' a space is ignored.
                        If Not iSource.Contains(" ") Then
                            ' The record is updated only after the device accepts the new source.
                            ' The caption and bitmap follow the input at position InputIndex, then
                            ' Input is stored, the windows are saved and the record is reported.
                            If curExternal.ChangeWinSource(Sender.WinID, NewSource) Then
                                InputIndex = 0
                                For Each tWindow In CurWindows.WindowList
                                    If tWindow.WinID = Sender.WinID Then
                                        For Each tInputPoint In curExternal.InputPoints
                                            If tInputPoint.Index = NewSource + 1 Then
                                                Sender.InputIndex = NewSource
                                                Sender.Caption = tInputPoint.Name
                                                If CurWinpCAP IsNot Nothing Then Sender.Source = CurWinpCAP.GetWriteableBitmap(InputIndex)
                                                Exit For
                                            End If
                                            InputIndex += 1
                                        Next
                                        tWindow.Input = NewSource
                                        CurWindows.SaveWindows(Nothing)
                                        Service_AddWindow(tWindow)
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Else
                        ' Nodes with a non-string tag follow the same local-input path without the
                        ' space check.
                        If curExternal.ChangeWinSource(Sender.WinID, NewSource) Then
                            InputIndex = 0
                            For Each tWindow1 In CurWindows.WindowList
                                If tWindow1.WinID = Sender.WinID Then

                                    For Each tInputPoint1 In curExternal.InputPoints
                                        If tInputPoint1.Index = NewSource + 1 Then
                                            Sender.InputIndex = NewSource
                                            Sender.Caption = tInputPoint1.Name
                                            If CurWinpCAP IsNot Nothing Then Sender.Source = CurWinpCAP.GetWriteableBitmap(InputIndex)
                                            Exit For
                                        End If
                                        InputIndex += 1
                                    Next
                                    tWindow1.Input = NewSource
                                    CurWindows.SaveWindows(Nothing)
                                    Service_AddWindow(tWindow1)
                                    Exit For

                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows or hides the LED caption image on every wall panel: LED.png, which WinLED writes, at
    ''' the LED size kept in CurGlobalConfigure.
    ''' </summary>
    Public Sub SetLEDOnOff(OnOff As Boolean)
        Dim tPanels As New List(Of PanelBackground)
        Dim tImage As System.Windows.Media.Imaging.BitmapImage = Nothing
        ' The path depends on the process's current directory, not on the program's folder.
        Dim tFile As String = Environment.CurrentDirectory & "\LED.png"
        If OnOff AndAlso File.Exists(tFile) Then
            ' OnLoad reads the file at once, so WinLED can write it again while it is shown.
            tImage = New System.Windows.Media.Imaging.BitmapImage
            tImage.BeginInit()
            tImage.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
            tImage.UriSource = New Uri(tFile, UriKind.Absolute)
            tImage.EndInit()
        End If
        ' If the file is missing, tImage stays Nothing and the panels are still switched on with
        ' no picture.
        If mPanelBacks IsNot Nothing Then
            tPanels.AddRange(mPanelBacks)
        Else
            tPanels.Add(mCurPanelBack)
        End If
        For Each tPanel As PanelBackground In tPanels
            ' Source and sizes are assigned only when turning on; turning off leaves the last
            ' values on each panel.
            If OnOff Then
                tPanel.LEDSource = tImage
                tPanel.LEDSizeX = CurGlobalConfigure.LEDSizeX
                tPanel.LEDSizeY = CurGlobalConfigure.LEDSizeY
            End If
            tPanel.SetLEDOnOff(OnOff)
        Next
    End Sub

    ''' <summary>
    ''' Manufacturing input test: closes all windows and opens the input at InputPoints position
    ''' Index over the whole wall of the current panel group. Returns the next position, 0 after
    ''' the last input, so each press shows the next input.
    ''' </summary>
    Public Function OpenQuickWindow(Index As Integer) As Integer
        ' An out-of-range Index restarts at 0. Example with 3 inputs: Index 2 opens the third
        ' input and returns 0. The input number passed is Index - 1, the 0-based form.
        If curExternal.InputPoints.Count = 0 Then Return 0
        If Index >= curExternal.InputPoints.Count Then Index = 0
        ' Starts at panel (0, 0) and spans all Rows x Cols panels of the group.
        OpenTestWindow(curExternal.InputPoints(Index).Index - 1, 0, 0, mCurPanelBack.Rows, mCurPanelBack.Cols)
        Return (Index + 1) Mod curExternal.InputPoints.Count
    End Function

    ''' <summary>
    ''' Manufacturing panel test: closes all windows and opens the last pressed local input on
    ''' panel Index (counted row by row) of the current panel group alone. Returns the next panel,
    ''' 0 after the last.
    ''' </summary>
    Public Function OpenPanelQuickWindow(Index As Integer) As Integer
        If Index >= mCurPanelBack.PanelCount Then Index = 0
        ' Panel number to position: with 4 columns, Index 6 is row 1, column 2. A PanelCount of 0
        ' makes Mod throw DivideByZeroException.
        OpenTestWindow(mCurPanelBack.SourceWinIndex, Index \ mCurPanelBack.Cols, Index Mod mCurPanelBack.Cols, 1, 1)
        Return (Index + 1) Mod mCurPanelBack.PanelCount
    End Function

    ''' <summary>
    ''' Closes all windows, then opens one window of Input (0-based, as Window.Input) covering Rows
    ''' x Cols panels of mCurPanelBack from its panel (Row, Col), both 0-based. The window is
    ''' recorded, reported and sent to the device as a dropped source is (WinSizePosChanged Para 0).
    ''' </summary>
    Private Sub OpenTestWindow(Input As Integer, Row As Integer, Col As Integer, Rows As Integer, Cols As Integer)
        Dim tWindow As New ClassWindows.Window
        ' Each panel counts as 1920x1080 unless the group's resolution is 1366x768.
        Dim SizeX As Integer = 1920
        Dim SizeY As Integer = 1080
        Dim FirstRow, FirstCol, Shift As Integer
        If mCurPanelBack.PanelResolution = ClassOutputPoint.OutputResolutionType.Resolution_1366_768 Then
            SizeX = 1366
            SizeY = 768
        End If
        ' The group's first panel, 1-based, as PanelBackground.SetPanelVirtualPos reads StartCode.
        If mCurPanelBack.Hor5Address Then
            ' The column takes 5 bits when Hor5Address is set and 4 bits otherwise; in 4-bit form,
            ' StartCode &H23 means row 2, column 3.
            FirstCol = mCurPanelBack.StartCode And &H1F
            FirstRow = mCurPanelBack.StartCode >> 5
            Shift = 5
        Else
            FirstCol = mCurPanelBack.StartCode And &HF
            FirstRow = mCurPanelBack.StartCode >> 4
            Shift = 4
        End If
        ' Example: FirstCol 1, Col 2, 1920-wide panels give Left 3840; Width is the panel count
        ' times the panel size.
        tWindow.Left = (FirstCol - 1 + Col) * SizeX
        tWindow.Top = (FirstRow - 1 + Row) * SizeY
        tWindow.Width = Cols * SizeX
        tWindow.Height = Rows * SizeY
        ' Corners use the same packing as StartCode. Example with 4-bit codes: FirstRow 1,
        ' FirstCol 1, Row 0, Col 0, Rows 2, Cols 3 give LeftTop &H11 and RightBottom &H23.
        tWindow.LeftTop = ((FirstRow + Row) << Shift) + FirstCol + Col
        tWindow.RightBottom = ((FirstRow + Row + Rows - 1) << Shift) + FirstCol + Col + Cols - 1
        tWindow.Input = Input
        ' Closing everything first leaves the test window as the only one on the wall.
        CloseAllWindow(True)
        Dim tImageWin As ImageWin = mCurPanelBack.AddWindow(tWindow, True)
        tImageWin.Active = True
        mCurPanelBack.ActiveWindow = tImageWin
        ' Reuses the move/resize handler with Para 0 so the new window is recorded and sent to the
        ' device.
        mPanelBack_WinSizePosChanged(tImageWin, 0)
    End Sub

    Private Sub BtnPartWindowAdjustment_Click(sender As Object, e As RoutedEventArgs) Handles BtnPartWindowAdjustment.Click
        ' Same collapse/expand toggle as the other panel buttons.
        If mPartWinAdjsutExpend Then
            mPartWinAdjustment.Height = 1
        Else
            mPartWinAdjustment.Height = 167
        End If
        mPartWinAdjsutExpend = Not mPartWinAdjsutExpend
    End Sub

    ''' <summary>
    ''' Applies the part spinners to the active window. While ChePartWin is unchecked, checking it
    ''' applies them (ChePartWin_Checked).
    ''' </summary>
    Private Sub BtnPartSetWin_Click(sender As Object, e As RoutedEventArgs) Handles BtnPartSetWin.Click
        If ChePartWin.IsChecked Then
            SetPartWindow(True)
        Else
            ' Setting IsChecked raises ChePartWin_Checked, which applies the part window, so this
            ' path does not call SetPartWindow a second time.
            ChePartWin.IsChecked = True
        End If
    End Sub

    Private Sub ChePartWin_Checked(sender As Object, e As RoutedEventArgs) Handles ChePartWin.Checked
        SetPartWindow(True)
    End Sub

    Private Sub ChePartWin_Unchecked(sender As Object, e As RoutedEventArgs) Handles ChePartWin.Unchecked
        ' Unchecking sends the full frame to the device and hides the part frame.
        SetPartWindow(False)
    End Sub

    ''' <summary>
    ''' The part window is the piece of the source frame (1920x1080 units) that the active window
    ''' shows. On, it is taken from NumPartHPos/VPos/HSize/VSize; off, the full frame is sent. The
    ''' window record keeps it in frame units (PartWindow*Data) and in window pixels, from which
    ''' PanelBackground.AddWindow restores it, and the windows are saved.
    ''' </summary>
    Private Sub SetPartWindow(PartOn As Boolean)
        ' Does nothing when there is no active window on mCurPanelBack or its WinID has no record
        ' in WindowList.
        Dim tImageWin As ImageWin = mCurPanelBack.ActiveWindow
        If tImageWin Is Nothing Then Exit Sub
        Dim index As Int32 = GetWindowIndexByID(tImageWin.WinID)
        If index < 0 Then Exit Sub
        Dim tWindow As ClassWindows.Window = CurWindows.WindowList(index)
        If PartOn Then
            tWindow.PartWindowLeftData = NumPartHPos.Value
            tWindow.PartWindowTopData = NumPartVPos.Value
            tWindow.PartWindowSizeXData = NumPartHSize.Value
            tWindow.PartWindowSizeYData = NumPartVSize.Value
            ' The reverse of the &HFFFF conversion in mPanelBack_ImageContentMenuClick.
            tImageWin.PartWindowLeft = NumPartHPos.Value / 1920 * tImageWin.Width
            ' Example: NumPartHPos 960 on a 400-pixel-wide window gives a left edge of 200 pixels.
            tImageWin.PartWindowTop = NumPartVPos.Value / 1080 * tImageWin.Height
            tImageWin.PartWindowSizeX = NumPartHSize.Value / 1920 * tImageWin.Width
            tImageWin.PartWindowSizeY = NumPartVSize.Value / 1080 * tImageWin.Height
            tWindow.PartWindowLeft = tImageWin.PartWindowLeft
            tWindow.PartWindowTop = tImageWin.PartWindowTop
            tWindow.PartWindowSizeX = tImageWin.PartWindowSizeX
            tWindow.PartWindowSizeY = tImageWin.PartWindowSizeY
            ' The device gets the frame-unit values, not the pixel ones.
            curExternal.SetOutputCardPartWindow(tWindow.WinID, tWindow.PartWindowLeftData, tWindow.PartWindowTopData, tWindow.PartWindowSizeXData, tWindow.PartWindowSizeYData)
        Else
            ' Turning off keeps the stored part values; only HasPartWindow is cleared, and the
            ' next Checked reads the spinners again.
            curExternal.SetOutputCardPartWindow(tWindow.WinID, 0, 0, 1920, 1080)
        End If
        tWindow.HasPartWindow = PartOn
        tImageWin.PartWindowVisible = PartOn
        ' Saved for both on and off, so the HasPartWindow flag survives a restart.
        CurWindows.SaveWindows(Nothing)
    End Sub
End Class
