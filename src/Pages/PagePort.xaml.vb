Imports System.Windows
Imports System.Net

''' <summary>
''' Pages > Port: the controller link ClassExternal connects with, either the network (controller
''' address and port, local address) or RS232 (serial port and baud rate). Saving stores it with
''' SaveExternal and connects again.
''' </summary>
Class PagePort

    ''' <summary>
    ''' Fills the captions, lists this machine's IPv4 addresses and serial ports, then shows the
    ''' link stored in curExternal and ticks the radio of its type.
    ''' </summary>
    Private Sub PagePort_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If classServer.LanguageChiness Then
            RadioIntranet.Content = "网络"
            LabRemoteIP.Text = "控制器地址"
            LabRemotePort.Text = "控制器端口"
            LabLocalIP.Text = "本机地址"
            LabComPort.Text = "串口"
            LabBaudRate.Text = "波特率"
            BtnSave.Content = "保存并连接"
        End If
        ComLocalIP.Items.Clear()
        ' If the host lookup fails, the address list stays empty and the page still loads.
        Try
            For Each aAddr As IPAddress In Dns.GetHostAddresses(Dns.GetHostName())
                ' Only IPv4 addresses are listed; IPv6 entries from the lookup are skipped.
                If aAddr.AddressFamily = Sockets.AddressFamily.InterNetwork Then ComLocalIP.Items.Add(aAddr.ToString)
            Next
        Catch ex As Exception
        End Try
        ComPort.Items.Clear()
        For Each aName As String In System.IO.Ports.SerialPort.GetPortNames()
            ComPort.Items.Add(aName)
        Next
        TxtRemoteIP.Text = curExternal.RemoteIpAddr
        NumRemotePort.Value = curExternal.RemotePort
        ComLocalIP.Text = curExternal.LocalIpAddr
        ComPort.Text = curExternal.ComPort
        ComBaudRate.Text = curExternal.BaudRate.ToString
        If curExternal.Select_Port = ClassExternal.enumClassPortType.PORT_RS232 Then
            RadioRS232.IsChecked = True
        Else
            RadioIntranet.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Only the fields of the chosen link can be edited.
    ''' </summary>
    Private Sub Radio_Checked(sender As Object, e As RoutedEventArgs) Handles RadioIntranet.Checked, RadioRS232.Checked
        ' IsChecked is a nullable Boolean, so it is compared with True; an unset radio counts as
        ' not network.
        Dim aNet As Boolean = (RadioIntranet.IsChecked = True)
        TxtRemoteIP.IsEnabled = aNet
        NumRemotePort.IsEnabled = aNet
        ComLocalIP.IsEnabled = aNet
        ComPort.IsEnabled = Not aNet
        ComBaudRate.IsEnabled = Not aNet
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As RoutedEventArgs) Handles BtnSave.Click
        Dim aAddr As IPAddress = Nothing
        ' The controller address is checked only for the network link; "abc" shows an error and
        ' nothing is stored, while RS232 saves without this check.
        If RadioIntranet.IsChecked = True AndAlso Not IPAddress.TryParse(Trim(TxtRemoteIP.Text), aAddr) Then
            If classServer.LanguageChiness Then
                ShowMetroDlg(Me.FindResource("ERROR").ToString, "控制器地址无效", "确定", Nothing)
            Else
                ShowMetroDlg("Error", "The controller address is not valid", "OK", Nothing)
            End If
            Exit Sub
        End If
        If RadioRS232.IsChecked = True Then
            curExternal.Select_Port = ClassExternal.enumClassPortType.PORT_RS232
        Else
            curExternal.Select_Port = ClassExternal.enumClassPortType.PORT_Intranet
        End If
        ' The fields of both links are stored whichever link is chosen, so switching back later
        ' keeps the other link's values.
        curExternal.RemoteIpAddr = Trim(TxtRemoteIP.Text)
        curExternal.RemotePort = CInt(NumRemotePort.Value)
        curExternal.LocalIpAddr = Trim(ComLocalIP.Text)
        curExternal.ComPort = Trim(ComPort.Text)
        ' A non-numeric baud rate keeps the previously stored value instead of raising an error.
        If IsNumeric(ComBaudRate.Text) Then curExternal.BaudRate = CInt(ComBaudRate.Text)
        ' The settings are saved first, then the background worker is reset and the link
        ' reconnects with the new values.
        curExternal.SaveExternal()
        curExternal.ResetSocketBGWorker()
        curExternal.Connect()
        If classServer.LanguageChiness Then
            ShowMetroDlg("提示", "端口设置已保存", "确定", Nothing)
        Else
            ShowMetroDlg("Notice", "The port settings are saved", "OK", Nothing)
        End If
    End Sub
End Class
