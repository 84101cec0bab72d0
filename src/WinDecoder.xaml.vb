Imports System.Windows
Imports DevComponents.WPF.Metro

''' <summary>
''' PageDevice's Modify IP: edits the network settings of curDecoder.WSQDecoders(DecodeIndex)
''' (Type 0 = modify), sends them with SetDecodePara and, when the decoder accepts them, stores
''' them in the decoder list and saves it, as SetDecodePara's remarks ask of the caller.
''' </summary>
Public Class WinDecoder
    Inherits MetroAppWindow

    Public DecodeIndex As Integer
    Public Type As Integer

    Private Sub WinDecoder_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If classServer.LanguageChiness Then
            Me.Title = "修改解码器"
            LabIP.Text = "IP地址"
            LabMask.Text = "子网掩码"
            LabGateWay.Text = "网关"
            LabPort.Text = "端口"
            BtnOK.Content = "确定"
            BtnCancel.Content = "取消"
        End If
        If Type = 0 Then
            With curDecoder.WSQDecoders(DecodeIndex)
                TxtIPAddr.Text = .IpAddr
                TxtMask.Text = .Mask
                TxtGateWay.Text = .GateWay
                NumPort.Value = .Port
            End With
        End If
    End Sub

    ''' <summary>
    ''' SetDecodePara compares the new values with the stored ones, so the point is updated only
    ''' after the call. A new address or port clears the login ID, so the next command logs in
    ''' at the new address.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Dim aIPAddr As String = Trim(TxtIPAddr.Text)
        Dim aMask As String = Trim(TxtMask.Text)
        Dim aGateWay As String = Trim(TxtGateWay.Text)
        Dim aPort As Integer = CInt(NumPort.Value)
        Dim aResult As Integer = -1
        With curDecoder.WSQDecoders(DecodeIndex)
            Try
                aResult = curDecoder.SetDecodePara(1, DecodeIndex, aIPAddr, aMask, aGateWay, aPort, .DNS, .UserName, .UserPassword)
            Catch ex As Exception
                ShowMetroDlg(Me.FindResource("ERROR").ToString, ex.Message, Me.FindResource("OK").ToString, Nothing)
                Exit Sub
            End Try
            If aResult < 0 Then
                If classServer.LanguageChiness Then
                    ShowMetroDlg(Me.FindResource("ERROR").ToString, "解码器设置失败", "确定", Nothing)
                Else
                    ShowMetroDlg("Error", "The decoder did not accept the settings", "OK", Nothing)
                End If
                Exit Sub
            End If
            If .IpAddr <> aIPAddr Or .Port <> aPort Then .ID = -1
            .IpAddr = aIPAddr
            .Mask = aMask
            .GateWay = aGateWay
            .Port = aPort
        End With
        curDecoder.SaveDecoders()
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub
End Class
