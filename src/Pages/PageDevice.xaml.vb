' Shows the external device's input points, output points and decoders in three grids, and runs a
' step-by-step detection of the device driven by a one-second DispatcherTimer. The check button
' resets a set of stage flags and starts the timer. Each tick then handles a reply signalled by
' curExternal.DataReceived, sends the next request, or gives up with an error dialog after
' mCheckMaxCount ticks. Stages run in a fixed order: input cards, output cards, the IP address of
' each IP_CAMERA4 card, then device type, after which the external data is saved. The input and
' output grids are unbound while their requests are outstanding and rebound afterwards; the
' decoder buttons build and open the decoder list from the detected IP_CAMERA4 inputs.
Imports System.Windows
Imports DevComponents.WPF.Metro
Imports System.Threading


Class PagePoints


    Dim mInputBinding As New Data.Binding
    Dim mOutBinding As New Data.Binding
    ''' <summary>
    ''' Created only when a decoder object exists, either at load or by the decoder-detect button,
    ''' so it stays Nothing until then.
    ''' </summary>
    Dim mDecoderBinding As Data.Binding

    ''' <summary>
    ''' Started by the check button and not stopped here, so ticks keep coming after a run ends and
    ''' mStartDetect decides whether a tick does anything.
    ''' </summary>
    Dim WithEvents mDispatchTimer As New Windows.Threading.DispatcherTimer
    Dim mStartDetect As Boolean = False
    ''' <summary>
    ''' Set on the first connected tick of a run, so the image switch-off and the first device-type
    ''' query happen once per run.
    ''' </summary>
    Dim mTurnOffFeedBack As Boolean = False
    ''' <summary>
    ''' Ticks since the current request was sent; it is reset whenever a request goes out, and
    ''' reaching mCheckMaxCount ends detection as a timeout, about ten seconds at the one-second
    ''' interval.
    ''' </summary>
    Dim mCheckTick As Integer
    ''' <summary>
    ''' Ticks spent offline during a run; at 5 the run stops with an offline dialog.
    ''' </summary>
    Dim mConnectTick As Integer
    Const mCheckMaxCount As Integer = 10
    ''' <summary>
    ''' Stage flags: during a run at most one of input, output, IP-card and device-type is set,
    ''' naming the reply the next tick waits for.
    ''' </summary>
    Dim mInputDataCheck As Boolean = False
    Dim mOutputDataCheck As Boolean = False
    Dim mExternalTypeCheck As Boolean = False
    Dim mDecodeTypeCheck As Boolean = False

    Dim mIpCardAddrCheck As Boolean = False
    ''' <summary>
    ''' Position of the IP_CAMERA4 scan in InputPoints; it is kept across ticks so each IP-card
    ''' reply resumes the scan after the card last requested.
    ''' </summary>
    Dim mInputIndex As Integer = 0


    Private Sub PagePoints_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
       ' Lets the page load even if a binding step fails, skipping just that step.
       On Error Resume Next
        mOutBinding.Source = curExternal
        mOutBinding.Path = New PropertyPath("OutputPoints")
        AdvGridOutputPoint.DataContext = curExternal
        AdvGridOutputPoint.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mOutBinding)

        mInputBinding.Source = curExternal
        mInputBinding.Path = New PropertyPath("InputPoints")
        AdvGridInputPoint.DataContext = curExternal
        AdvGridInputPoint.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mInputBinding)

        ' The decoder grid is bound here only when a decoder object already exists; otherwise
        ' BtnDecodeDetect_Click creates and binds it.
        If curDecoder IsNot Nothing Then
            mDecoderBinding = New Data.Binding
            mDecoderBinding.Source = curDecoder
            mDecoderBinding.Path = New PropertyPath("WSQDecoders")
            AdvGridDecoder.DataContext = curDecoder
            AdvGridDecoder.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mDecoderBinding)
        End If

        ' One-second ticks; together with mCheckMaxCount and the 5-tick offline limit, this sets
        ' every timeout of a run.
        mDispatchTimer.Interval = New TimeSpan(0, 0, 1)

    End Sub

    ''' <summary>
    ''' Starts a detection run. When offline it calls Connect and blocks the UI thread for one
    ''' second before arming the timer; a connection still not up is then left to the tick handler,
    ''' which gives up after 5 offline ticks.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

        If Not curExternal.ExternalConnected Then
            curExternal.Connect()
            System.Threading.Thread.Sleep(1000)
        End If

        mConnectTick = 0
        mTurnOffFeedBack = False
        mStartDetect = True
        mInputDataCheck = False
        mOutputDataCheck = False
        mExternalTypeCheck = False
        mIpCardAddrCheck = False
        ' ExternalBusy is cleared again on each offline tick and whenever the run ends;
        ' DataReceived is cleared so no earlier reply counts as an answer.
        curExternal.ExternalBusy = True
        curExternal.DataReceived = False
        mInputIndex = 0
        mDispatchTimer.Start()

        ' Disabled so a second run cannot start; every path that clears mStartDetect enables it
        ' again.
        BtnCheck.IsEnabled = False

    End Sub



    Private Sub PagePoints_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

        ' Assigns the current value back through InputBaseMACAddr, so any setter logic runs again
        ' with an unchanged value.
        curExternal.InputBaseMACAddr = curExternal.InputBaseMACAddr
    End Sub


    ''' <summary>
    ''' Gives each output point the panel ID of its position, walking panel groups in order, then
    ''' rows, then columns, and filling OutputPoints from index 0. The ID is StartCode plus the row
    ''' shifted left 4 bits and the column masked to 4 bits when HorAddress4 is set, otherwise
    ''' shifted 5 and masked to 5 bits. Example: StartCode 256, HorAddress4, row 2, column 3 gives
    ''' 256 + 32 + 3 = 291; without HorAddress4 it gives 256 + 64 + 3 = 323.
    ''' </summary>
    Private Sub RefreshOutputPoints()
        Dim iPanelX, iPanelY, index, iGroup, iPanelID As Integer

        index = 0
        For iGroup = 0 To CurPanelGroup.PanelGroup.Count - 1
            For iPanelY = 0 To CurPanelGroup.PanelGroup(iGroup).Row - 1
                For iPanelX = 0 To CurPanelGroup.PanelGroup(iGroup).Col - 1
                    iPanelID = CurPanelGroup.PanelGroup(iGroup).StartCode

                    If CurPanelGroup.PanelGroup(iGroup).HorAddress4 Then
                        iPanelID = iPanelID + (iPanelY << 4) + (iPanelX And &HF)
                    Else
                        iPanelID = iPanelID + (iPanelY << 5) + (iPanelX And &H1F)
                    End If


                    ' Stops once the panels outnumber the output points; any output points left
                    ' over keep their old PanelID.
                    If index > curExternal.OutputPoints.Count - 1 Then Exit Sub
                    curExternal.OutputPoints(index).PanelID = iPanelID
                    index = index + 1
                Next

            Next

        Next

    End Sub

    ''' <summary>
    ''' Bubble sort by Index, ascending. It stops early after a pass with no swap, since swapped is
    ''' set only when a swap happens.
    ''' </summary>
    Private Sub SortInputPointsByInput()

        Dim i, j As Integer
        Dim iInput As ClassInputPoint
        Dim swapped As Boolean = False

        If curExternal.InputPoints.Count > 0 Then

            For i = 0 To curExternal.InputPoints.Count - 1
                swapped = False
                j = 0

                For j = 0 To curExternal.InputPoints.Count - 1

                    ' The inner loop runs to the last index, so the j < Count - 1 test keeps j + 1
                    ' inside the list.
                    If (j < curExternal.InputPoints.Count - 1) AndAlso (curExternal.InputPoints(j).Index > curExternal.InputPoints(j + 1).Index) Then
                        iInput = curExternal.InputPoints(j)
                        curExternal.InputPoints(j) = curExternal.InputPoints(j + 1)
                        curExternal.InputPoints(j + 1) = iInput
                        swapped = True
                    End If
                Next

                If swapped = False Then Exit For

            Next
        End If

    End Sub

    ''' <summary>
    ''' Runs one detection step per tick. It waits until the device is connected; after that, each
    ''' tick either moves to the next stage when DataReceived shows a reply, sends the first
    ''' request, or counts toward the timeout.
    ''' </summary>
    Private Sub mDispatchTimer_Tick(sender As Object, e As EventArgs) Handles mDispatchTimer.Tick

        If Not mStartDetect Then
            Return
        End If

        If curExternal.ExternalConnected Then
            If Not mTurnOffFeedBack Then
                ' The last stage makes the matching call with True when BackImgOn is set; the
                ' device-type reply asked for here is dropped by the final Else branch.
                curExternal.SetInputCardImageOnOff(65535, False)
                mTurnOffFeedBack = True
                curExternal.GetDeviceType()
                ' Blocks the UI thread for one second so the reply can arrive before this same
                ' tick goes on to check DataReceived.
                System.Threading.Thread.Sleep(1000)
            End If

        Else
            ' Not connected: mConnectTick is not reset on reconnect, so the limit counts all
            ' offline ticks in the run.
            mConnectTick = mConnectTick + 1
            If mConnectTick >= 5 Then
                mStartDetect = False
                BtnCheck.IsEnabled = True
                If classServer.LanguageChiness Then
                    ShowMetroDlg("出错", "设备还没有连接，无法进行检测", "确定")
                Else
                    ShowMetroDlg("Error", "The Device is offline", "OK")
                End If
            End If
            curExternal.ExternalBusy = False
            Return
        End If

        mCheckTick = mCheckTick + 1


        If Not curExternal.DataReceived Then
            ' No reply and no stage pending means the run is just starting, so the input grid is
            ' unbound while the CheckInOutCards(True) request is outstanding.
            If Not mInputDataCheck And Not mOutputDataCheck And Not mExternalTypeCheck And Not mIpCardAddrCheck Then
                AdvGridInputPoint.ClearBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty)
                curExternal.CheckInOutCards(True)
                mCheckTick = 0
                mInputDataCheck = True
            ElseIf mCheckTick >= mCheckMaxCount Then
                mStartDetect = False
                BtnCheck.IsEnabled = True
                If mOutputDataCheck Then
                    If classServer.LanguageChiness Then
                        ShowMetroDlg("出错", "无法检测到正确的输出信息", "确定")
                    Else
                        ShowMetroDlg("Warnning", "Coun't get the Output Configure", "OK")
                    End If
                ElseIf mInputDataCheck Then
                    If classServer.LanguageChiness Then
                        ShowMetroDlg("出错", "无法检测到正确的输入信息", "确定")
                    Else
                        ShowMetroDlg("Warnning", "Coun't get the Input Configure", "OK")
                    End If
                ElseIf mIpCardAddrCheck Then
                    If classServer.LanguageChiness Then
                        ShowMetroDlg("出错", "无法检测到正确的IP解码卡IP地址", "确定")
                    Else
                        ShowMetroDlg("Warnning", "Coun't get the Decoder's Configure", "OK")
                    End If
                ElseIf mExternalTypeCheck Then
                    If classServer.LanguageChiness Then
                        ShowMetroDlg("出错", "无法检测到正确的设备类型", "确定")
                    Else
                        ShowMetroDlg("Warnning", "Coun't get the Device Configure", "OK")
                    End If
                End If
                curExternal.ExternalBusy = False
            End If
        Else

            ' Input reply: points are sorted by Index before the later IP_CAMERA4 scan walks them;
            ' the input grid is rebound and output cards are requested with
            ' CheckInOutCards(False).
            If mInputDataCheck Then
                mInputDataCheck = False
                SortInputPointsByInput()
                AdvGridInputPoint.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mInputBinding)
                AdvGridOutputPoint.ClearBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty)
                curExternal.DataReceived = False
                curExternal.CheckInOutCards(False)
                mCheckTick = 0
                mOutputDataCheck = True
            ElseIf mOutputDataCheck Then
                mOutputDataCheck = False
                RefreshOutputPoints()
                AdvGridOutputPoint.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mOutBinding)

                curExternal.ExternalExist = True
                ' The scan starts from the first point. The first IP_CAMERA4 point found sends an
                ' IP-address request for card Index \ 4 and moves the scan 4 points on; for
                ' example, Index 8 asks for card 2.
                mInputIndex = 0
                While mInputIndex < curExternal.InputPoints.Count
                    If curExternal.InputPoints(mInputIndex).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then

                        curExternal.DataReceived = False
                        curExternal.GetIPCardIPAddr(curExternal.InputPoints(mInputIndex).Index \ 4)
                        mCheckTick = 0
                        mIpCardAddrCheck = True
                        mInputIndex = mInputIndex + 4
                        Exit Sub
                    End If
                    mInputIndex = mInputIndex + 1
                End While

                ' No IP_CAMERA4 input was found, so the run goes straight to the device-type
                ' stage.
                mExternalTypeCheck = True
                curExternal.DataReceived = False
                curExternal.GetDeviceType()
                mCheckTick = 0
            ElseIf mIpCardAddrCheck Then
                ' IP-card reply: the scan resumes from mInputIndex and requests the next card's
                ' address the same way. Once it passes the end, the input grid is rebound to
                ' refresh it and the device type is requested.
                While mInputIndex < curExternal.InputPoints.Count
                    If mInputIndex < curExternal.InputPoints.Count Then
                        If curExternal.InputPoints(mInputIndex).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                            curExternal.DataReceived = False
                            curExternal.GetIPCardIPAddr(curExternal.InputPoints(mInputIndex).Index \ 4)
                            mCheckTick = 0
                            mInputIndex = mInputIndex + 4
                            Exit Sub
                        End If
                        mInputIndex = mInputIndex + 1
                    End If
                End While
                If mInputIndex >= curExternal.InputPoints.Count Then

                    mIpCardAddrCheck = False
                    mExternalTypeCheck = True
                    curExternal.DataReceived = False
                    AdvGridInputPoint.ClearBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty)
                    AdvGridInputPoint.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mInputBinding)

                    curExternal.GetDeviceType()
                    mCheckTick = 0
                End If

            ElseIf mExternalTypeCheck Then
                ' Last stage: save the results, end detection and restore the input card images if
                ' BackImgOn is set. If SaveExternal throws, detection ends with the error shown and
                ' the images are not restored.
                Try
                    curExternal.SaveExternal()
                    mStartDetect = False
                    curExternal.ExternalBusy = False
                    BtnCheck.IsEnabled = True
                    If curExternal.BackImgOn Then curExternal.SetInputCardImageOnOff(65535, True)
                    curExternal.DataReceived = False
                Catch ex As Exception
                    mStartDetect = False
                    curExternal.ExternalBusy = False
                    BtnCheck.IsEnabled = True
                    If classServer.LanguageChiness Then
                        ShowMetroDlg("出错", ex.Message, "确定")
                    Else
                        ShowMetroDlg("Error", ex.Message, "OK")
                    End If
                End Try
            Else
                ' A reply with no stage waiting, such as the first tick's device type, is dropped so
                ' the next tick sends the input-card request.
                curExternal.DataReceived = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens WinDecoder modally for the decoder selected in the grid, then clears and resets the
    ''' binding so the grid reloads WSQDecoders after the dialog closes; with no selection (index
    ''' below 0) an error dialog is shown instead.
    ''' </summary>
    Private Sub BtnModifyIP_Click(sender As Object, e As RoutedEventArgs) Handles BtnModifyIP.Click
        Dim NewWin As WinDecoder
        Dim mIndex As Integer

        NewWin = New WinDecoder
        mIndex = AdvGridDecoder.IndexFromItem(AdvGridDecoder.ActiveItem)

        If mIndex >= 0 Then
            NewWin.DecodeIndex = mIndex
            NewWin.Type = 0
            NewWin.ShowDialog()

            AdvGridDecoder.ClearBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty)
            AdvGridDecoder.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mDecoderBinding)


        Else
            If classServer.LanguageChiness Then
                ShowMetroDlg(Me.FindResource("ERROR").ToString, "当前没有选择任何需要修改的解码器", "确定")
            Else
                ShowMetroDlg("Error", "You have not choose the decoder", "OK")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the decoder list from the detected inputs, adding one ClassDecoderPoint with fixed
    ''' default network and login settings for each IP_CAMERA4 point met, then opens them all; it
    ''' does nothing unless IPCExist is set.
    ''' </summary>
    Private Sub BtnDecodeDetect_Click(sender As Object, e As RoutedEventArgs) Handles BtnDecodeDetect.Click
        Dim iDecodeIndex, iInputPointIndex, iNumber As Integer

        Try


            If Not curExternal.IPCExist Then Exit Sub

            BtnDecodeDetect.IsEnabled = False

            If curDecoder Is Nothing Then
                curDecoder = New ClassDecoder
                curDecoder.InitDecoder()
            End If

            curDecoder.WSQDecoders.Clear()
            iDecodeIndex = 0

            ' The grid is unbound while WSQDecoders is rebuilt and bound again below.
            AdvGridDecoder.ClearBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty)
            For iInputPointIndex = 0 To curExternal.InputPoints.Count - 1
                ' Positions count groups of 4 indexes from 1: Index 1 to 4 give 1, and Index 5
                ' gives (5 - 1) \ 4 + 1 = 2.
                iNumber = (curExternal.InputPoints(iInputPointIndex).Index - 1) \ 4 + 1
                If curExternal.InputPoints(iInputPointIndex).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                    curDecoder.WSQDecoders.Add(New ClassDecoderPoint With {.IpAddr = curExternal.InputPoints(iInputPointIndex).DecoderIPAddr, .Port = 8000, .Mask = "255.255.255.0", .GateWay = "", .UserName = "admin", .UserPassword = "12345", .Position = iNumber, .DNS = "192.168.1.1"})
                    ' Adding 3 here plus 1 from Next moves 4 points past an IP_CAMERA4 point, the
                    ' same step the tick handler's scan uses.
                    iInputPointIndex = iInputPointIndex + 3
                End If
            Next

            If mDecoderBinding Is Nothing Then
                mDecoderBinding = New Data.Binding
                mDecoderBinding.Source = curDecoder
                mDecoderBinding.Path = New PropertyPath("WSQDecoders")
                AdvGridDecoder.DataContext = curDecoder
                AdvGridDecoder.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mDecoderBinding)
            End If

            ' Binds again even when the binding was just created, which also restores the binding
            ' cleared above.
            AdvGridDecoder.SetBinding(DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mDecoderBinding)

            BtnDecodeDetect.IsEnabled = True
            If curDecoder.WSQDecoders.Count > 0 Then
                curDecoder.OpenAllDecoders()

            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the existing decoder list again without rebuilding it; nothing happens when there is
    ''' no decoder object or the list is empty.
    ''' </summary>
    Private Sub BtnDecodeLogin_Click(sender As Object, e As RoutedEventArgs)
        If curDecoder IsNot Nothing AndAlso curDecoder.WSQDecoders.Count > 0 Then
            curDecoder.OpenAllDecoders()
        End If
    End Sub

End Class
