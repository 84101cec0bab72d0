' Builds camera entries from the dialog's fields, appends them to CurIPCLists.IPCLists and closes
' the window. The number after the address's last dot is a starting value, and each of the
' NumCount entries adds one to it while sharing the port, credentials and protocol.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports NorreRen.ModuleGL
Imports NorreRen.ModuleWSQDecoder
''' <summary>
''' WinIPC.xaml 的交互逻辑
''' </summary>
Partial Public Class WinIPC
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As RoutedEventArgs) Handles BtnAdd.Click
        Dim count As Integer
        Dim i As Integer
        Dim ip As Integer
        Dim pos As Integer
        Dim head As String
        Dim unitnode As ClassIPCNode

        count = CInt(NumCount.Value)
        head = Trim(TxtIPAddr.Text)
        pos = InStrRev(head, ".")
        ' Without a dot, or without a number after the last dot, nothing is added and the window
        ' stays open.
        If pos <= 0 Then Exit Sub

        If Not Integer.TryParse(Mid(head, pos + 1), ip) Then Exit Sub
        head = Mid(head, 1, pos)

        For i = 0 To count - 1
            unitnode = New ClassIPCNode
            unitnode.Port = CInt(NumPort.Value)
            unitnode.UserName = TxtIPName.Text
            unitnode.UserPassword = PassPassword.Password
            ' Any index other than 1, including no selection, gives Onvif.
            If ComProtocol.SelectedIndex = 0 Then
                unitnode.Protocol = IPC_Type.Onvif
            Else
                If ComProtocol.SelectedIndex = 1 Then
                    unitnode.Protocol = IPC_Type.RTSP
                Else
                    unitnode.Protocol = IPC_Type.Onvif
                End If
            End If
            unitnode.XPos = 0.0
            unitnode.YPos = 0.0
            ' With ip 250 and count 10, only .250 through .255 are added, and the rest are
            ' skipped.
            If ip + i < 256 Then
                ' The pause separates the time readings that form each entry's Key.
                System.Threading.Thread.Sleep(1)
                unitnode.Key = "T" & Now.ToFileTime.ToString
                unitnode.IPAddr = head & (ip + i).ToString

                unitnode.Name = "IP_" & unitnode.IPAddr


                ' An Onvif entry with AutoAddr checked gets no StreamAddr.
                If unitnode.Protocol = IPC_Type.Onvif AndAlso AutoAddr.IsChecked Then

                Else
                    unitnode.StreamAddr = TxtDecodeAddr.Text
                End If
                ' Only a single entry takes the typed name in place of "IP_" plus its address.
                If count = 1 Then unitnode.Name = TxtName.Text
                CurIPCLists.IPCLists.Add(unitnode)
            End If
        Next i

        Me.Close()


    End Sub
End Class
