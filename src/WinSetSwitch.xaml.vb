Imports DevComponents.WPF.Metro

''' <summary>
''' Settings > Switch Settings: edits CurSwitcher's address, login and interface mapping, saves
''' them to Switch.bin and connects. The state line shows whether the switch is connected.
''' </summary>
Public Class WinSetSwitch
    Inherits MetroAppWindow

    Private Sub WinSetSwitch_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not classServer.LanguageChiness Then
            Title = "Switch Settings"
            labIPAddr.Content = "IP address"
            labPort.Content = "Port"
            labUserName.Content = "User"
            labPassword.Content = "Password"
            labInterface.Content = "Output interface"
            labPortOffset.Content = "Interface offset"
            btnConnect.Content = "Save and connect"
            btnClose.Content = "Close"
        End If
        ' Creates a default switcher the first time the window opens, so the fields below never
        ' read from Nothing; it is stored in CurSwitcher, so later opens show the values saved
        ' earlier.
        If CurSwitcher Is Nothing Then CurSwitcher = New SwitcherH3C
        txtIPAddr.Text = CurSwitcher.IPAddr
        numPort.Value = CurSwitcher.Port
        txtUserName.Text = CurSwitcher.UserName
        txtPassword.Password = CurSwitcher.Password
        numVlan.Value = CurSwitcher.Vlan
        txtInterface.Text = CurSwitcher.InterfaceName
        numPortOffset.Value = CurSwitcher.PortOffset
        ShowState()
    End Sub

    ''' <summary>
    ''' Reads Connected only when called, which is on load and after the connect button, so the
    ''' label does not follow later changes in the connection.
    ''' </summary>
    Private Sub ShowState()
        If classServer.LanguageChiness Then
            labState.Content = If(CurSwitcher.Connected, "已连接", "未连接")
        Else
            labState.Content = If(CurSwitcher.Connected, "Connected", "Not connected")
        End If
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnConnect.Click
        ' Only the address and the interface name are trimmed; the user name and password keep any
        ' spaces as typed.
        CurSwitcher.IPAddr = Trim(txtIPAddr.Text)
        CurSwitcher.Port = CInt(numPort.Value)
        CurSwitcher.UserName = txtUserName.Text
        CurSwitcher.Password = txtPassword.Password
        CurSwitcher.Vlan = CInt(numVlan.Value)
        CurSwitcher.InterfaceName = Trim(txtInterface.Text)
        CurSwitcher.PortOffset = CInt(numPortOffset.Value)
        ' Saving comes before connecting, so the new settings are kept even when the connection
        ' fails.
        CurSwitcher.SaveSwitch()
        CurSwitcher.Connect()
        ' Refreshes the label from the Connected value left by Connect.
        ShowState()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
