' Production-test actions. Two buttons send CurWinpCAP a set-MAC command with a buffer whose first
' six bytes are 0xFF and whose next six carry either a fixed address or one built from the clock
' and a station number. Other buttons open quick windows on the external device, once per press or
' cyclically from a one-second dispatcher timer that the start and end buttons control.
Option Strict Off
Imports System.Windows
Imports DevComponents.WPF.Metro
Imports System.IO.Ports
Imports System.Math
Public Class WinManufacting
    Inherits MetroAppWindow

    ''' <summary>
    ''' True while the timed cycle runs; it stops a second start from restarting the timer.
    ''' </summary>
    Private mStartAuto As Boolean = False
    ''' <summary>
    ''' Ticks counted since the last window opened, compared against NumInternal on each tick.
    ''' </summary>
    Private mTimeTick As Integer = 0
    ''' <summary>
    ''' Next 1-based input to open; it wraps within NumMinInput..NumMaxInput.
    ''' </summary>
    Private mInputIndex As Integer
    Private mAllTestIndex As Integer = 0
    Private mAllPanelIndex As Integer = 0
    Private Sub BtnWriteEnMAC_Click(sender As Object, e As RoutedEventArgs) Handles BtnWriteEnMAC.Click
        If CurWinpCAP IsNot Nothing Then
            ' Bounds 50 give 51 bytes, indexes 0 to 50; only the first twelve are set and the rest
            ' stay zero.
            Dim newdata(50) As Byte
            For icount As Integer = 0 To 5
                newdata(icount) = &HFF
            Next
            Dim dNow = Now
            newdata(6) = &HAA
            newdata(7) = &HCD
            newdata(8) = &HEF
            newdata(9) = &H12
            newdata(10) = &H34
            newdata(11) = &H55
            CurWinpCAP.WinpCapSendCmds(ClassWinpCAP.WinpCAPCmds.Cmd_SetMACAddress, newdata)
        End If
    End Sub

    Private Sub BtnWriteDecMAC_Click(sender As Object, e As RoutedEventArgs) Handles BtnWriteDecMAC.Click
        If CurWinpCAP IsNot Nothing Then
            Dim newdata(50) As Byte
            For icount As Integer = 0 To 5
                newdata(icount) = &HFF
            Next
            Dim dNow = Now
            ' Year is stored as an offset from 2000, and each field is masked to one byte.
            newdata(6) = dNow.Year - 2000 And 255
            newdata(7) = dNow.Month And 255
            newdata(8) = dNow.Day And 255
            newdata(9) = dNow.Hour And 255
            ' The doubled station is split big-endian, e.g. NumDecode 300 gives 600, written as 2
            ' then 88.
            Dim Station As Integer = NumDecode.Value * 2
            newdata(10) = (Station And 65280) >> 8
            newdata(11) = (Station And 255)
            CurWinpCAP.WinpCapSendCmds(ClassWinpCAP.WinpCAPCmds.Cmd_SetMACAddress, newdata)
        End If
    End Sub

    Private Sub BtnQuickOpenWin_Click(sender As Object, e As RoutedEventArgs) Handles BtnQuickOpenWin.Click
        If curExternal IsNot Nothing Then
            ' Inputs are 1-based on screen and 0-based in the call; advancing the box lets
            ' repeated presses step through the inputs.
            curExternal.QuickOpenWindows(NumInputChannel.Value - 1)
            NumInputChannel.Value = NumInputChannel.Value + 1
        End If
    End Sub

    Private WithEvents mDispatchTimer As Windows.Threading.DispatcherTimer = New System.Windows.Threading.DispatcherTimer
    Private Sub WinManufacting_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Only the interval is set here; the timer is started by the start button.
        mDispatchTimer.Interval = New TimeSpan(0, 0, 1)
    End Sub

    Private Sub BtnStartQuickOpenWin_Click(sender As Object, e As RoutedEventArgs) Handles BtnStartQuickOpenWin.Click
        If Not mStartAuto AndAlso curExternal IsNot Nothing Then
            BtnStartQuickOpenWin.IsEnabled = False
            BtnQuickOpenWin.IsEnabled = False
            BtnEndQuickOpenWin.IsEnabled = True
            mStartAuto = True
            mDispatchTimer.Start()
            mTimeTick = 0
            mInputIndex = NumMinInput.Value
        End If
    End Sub


    Private Sub mDispatchTimer_Tick(sender As Object, e As EventArgs) Handles mDispatchTimer.Tick
        ' With NumInternal 3 the counter runs 0,1,2,3, so a window opens every fourth tick, about
        ' every four seconds.
        If mTimeTick = NumInternal.Value Then
            curExternal.QuickOpenWindows(mInputIndex - 1)
            If mInputIndex < NumMaxInput.Value Then
                mInputIndex = mInputIndex + 1
            Else
                ' After NumMaxInput has been opened, the cycle wraps back to NumMinInput.
                mInputIndex = NumMinInput.Value
            End If
            mTimeTick = 0
        Else
            mTimeTick = mTimeTick + 1
        End If
    End Sub

    Private Sub BtnEndQuickOpenWin_Click(sender As Object, e As RoutedEventArgs) Handles BtnEndQuickOpenWin.Click
        mDispatchTimer.Stop()
        mStartAuto = False
        BtnStartQuickOpenWin.IsEnabled = True
        BtnQuickOpenWin.IsEnabled = True
        BtnEndQuickOpenWin.IsEnabled = False
    End Sub

    Private Sub BtnAllTestStart_Click(sender As Object, e As RoutedEventArgs) Handles BtnAllTestStart.Click
        ' The index returned by OpenQuickWindow is kept, so each press continues from where the
        ' previous one stopped.
        CurWindows.WindowList.Clear()
        If mPageMain IsNot Nothing Then
            mAllTestIndex = mPageMain.OpenQuickWindow(mAllTestIndex)
        End If
    End Sub

    Private Sub BtnAllPanelTest_Click(sender As Object, e As RoutedEventArgs) Handles BtnAllPanelTest.Click
        ' Same resume pattern as the all-test button, with its own separate index.
        CurWindows.WindowList.Clear()
        If mPageMain IsNot Nothing Then
            mAllPanelIndex = mPageMain.OpenPanelQuickWindow(mAllPanelIndex)
        End If
    End Sub
End Class
