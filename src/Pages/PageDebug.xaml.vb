' Debug page that shows messages and sends raw commands. When it loads, it hands its list box and
' text box to the shared mListMessage and mTxtMessage references, so other code can write output
' here. One button sends the trimmed text command through CurSwitcher. Another parses
' space-separated hex bytes and sends them through CurWinpCAP. Selecting a list line copies its
' text into the hex box so it can be resent.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Data.OleDb
Imports System.IO.Ports
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Public Class PageDebug
    Private Sub BtnClearList_Click(sender As Object, e As RoutedEventArgs) Handles BtnClearList.Click
        mListInfo.Items.Clear()
    End Sub


    Private Sub PageDebug_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Other code writing through these shared references reaches this page's controls only
        ' after the page has loaded.
        mListMessage = mListInfo
        mTxtMessage = TxtMessage
    End Sub

    Private Sub BtnClearTxt_Click(sender As Object, e As RoutedEventArgs) Handles BtnClearTxt.Click
        TxtMessage.Clear()
    End Sub

    Private Sub BtnSwitchCmd_Click(sender As Object, e As RoutedEventArgs) Handles BtnSwitchCmd.Click
        Dim buff As String
        ' Only the outer spaces are removed. An empty box still calls SendSockedData with an empty
        ' string.
        buff = Trim$(TxtSwitchCmd.Text)
        CurSwitcher.SendSockedData(buff, True)
    End Sub

    Private Sub BtnWinpCmd_Click(sender As Object, e As RoutedEventArgs) Handles BtnWinpCmd.Click
        Dim p As Integer
        ' Buff(100) has 101 elements, indexes 0 to 100, so at most 101 bytes can be collected.
        Dim Buff(100) As Byte
        ' A failed conversion sets Err.Number instead of throwing. The check after CByte depends
        ' on this.
        On Error Resume Next
        Dim bufmp As String
        Dim pos As Integer
        Dim strTmp As String
        bufmp = Trim$(TxtWinCapCmd.Text)
        p = 0
        Do
            If bufmp = "" Then Exit Do

            ' The text before the first space becomes the token and the rest is kept. The last
            ' token has no trailing space, so the Else branch takes it and empties bufmp.
            pos = InStr(bufmp, " ")
            If pos > 0 Then
                strTmp = Left$(bufmp, pos - 1)
                bufmp = Mid$(bufmp, pos + 1)
            Else
                strTmp = bufmp
                bufmp = ""
            End If
            ' Each space-separated token is read as hex, so "0A 1F" gives Buff(0)=&H0A,
            ' Buff(1)=&H1F and p=2. The empty token between two spaces is skipped, and a token
            ' that is not a hex byte is reported and nothing is sent.
            If strTmp = "" Then Continue Do
            Buff(p) = CByte("&h" + strTmp)
            If Err.Number <> 0 Then
                If classServer.LanguageChiness Then
                    ShowMetroDlg(FindResource("ERROR").ToString, "输入的必须为十六进制数", "确定", Nothing)
                Else
                    ShowMetroDlg("Error", "Please Input Hex Number", "Sure", Nothing)
                End If
                Exit Sub
            End If
            p = p + 1
        Loop
        ' p is the count of parsed bytes. At most 101, it fits in a Byte. Empty input sends
        ' nothing.
        If p > 0 Then CurWinpCAP.SendWipCapData(Buff, CByte(p))
    End Sub

    Private Sub mListInfo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles mListInfo.SelectionChanged
        If Me.mListInfo.SelectedItem IsNot Nothing Then
            ' The selected line lands in the hex box, where BtnWinpCmd parses it on the next
            ' click.
            TxtWinCapCmd.Text = mListInfo.SelectedItem.ToString
        End If
    End Sub
End Class
