' Sends a six-byte packet through curExternal, bracketed by switching RS232 output on and off. The
' packet is a &HD5 header, two bytes parsed as hex from the button's Tag around a comma, a range
' pair and a checksum.
Imports DevComponents.WPF.Metro
Imports DevComponents.WPF.Controls
Imports System.Windows.Controls

Public Class WinPanelAdjust
    Inherits MetroAppWindow

    Private Sub BtnMenu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnMenu.Click
        Dim btn As Button, TMP() As Byte, ii, i As Integer, ss As String, ff As Integer
        ReDim TMP(6)
        btn = CType(sender, Button)
        ss = CStr(btn.Tag)
        ff = InStr(ss, ",")
        ' A Tag with no comma sends nothing.
        If ff > 0 Then
            If curExternal.SetRS232OutputOnOff(True) Then
                TMP(0) = &HD5
                If CheAll.IsChecked = True Then
                    TMP(2) = &H11
                    TMP(3) = &HFF
                Else
                    ' Each range byte packs two values into nibbles, for example 2 and 3 become
                    ' &H23.
                    TMP(2) = CByte((NumStart.Value << 4) + NumStartH.Value)
                    TMP(3) = CByte((NumEnd.Value << 4) + NumEndH.Value)
                End If
                TMP(1) = CByte("&h" + Mid(ss, 1, ff - 1))
                TMP(4) = CByte("&h" + Mid(ss, ff + 1))
                ii = 0
                For i = 0 To 4
                    ii = ii + TMP(i)
                Next
                ' Worked checksum for Tag "10,20" with CheAll on: D5+10+11+FF+20 = 533, masked to
                ' 21 (&H15), then 255-21 = 234 (&HEA).
                ii = ii And &HFF
                If ii <> 0 Then
                    ii = 255 - ii
                End If
                TMP(5) = CByte(ii)
                ' TMP holds seven elements but only the first six go out.
                curExternal.SendBytesByPass(TMP, 6)
                curExternal.SetRS232OutputOnOff(False)
            End If
        End If
    End Sub
End Class
