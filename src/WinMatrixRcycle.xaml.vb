' Edits the recycle settings of the matrix at curMatrixIndex. Loading fills OutList with one
' ConMatrixRcycle row per matrix output and shows the stored recycle time. One button sends the
' recycle time, another sends each row's input range as its own packet through SendBytesWithCS,
' and a third copies the rows back into the matrix outputs and saves them with WriteMatrixData.
' The load handler and every button do nothing when the matrix list is empty.
Option Strict Off
Imports System.Windows
Imports DevComponents.WPF.Metro
Imports DevComponents.WPF.Controls
Imports System.Threading
Imports System.Math

Public Class WinMatrixRcycle
    Inherits MetroAppWindow
    Private Sub MetroButton_Click(sender As Object, e As RoutedEventArgs)
        If curMatrixs.curMatrixs.Count > 0 Then
            ' Layout: 0xFF, then byte 1 holds 6, the same value passed as the count, then the
            ' matrix type, the fixed code 0x0B and the recycle time, which is also kept in the
            ' matrix entry.
            Dim sendbytes(100) As Byte
            sendbytes(0) = &HFF
            sendbytes(1) = 6
            sendbytes(2) = curMatrixs.curMatrixs(curMatrixIndex).MatrixType
            sendbytes(3) = &HB
            sendbytes(4) = RcycleTime.Value
            curMatrixs.curMatrixs(curMatrixIndex).RcycleTime = sendbytes(4)
            curExternal.SendBytesWithCS(sendbytes, 6, False)
        End If
    End Sub

    Private Sub MetroButton_Click_1(sender As Object, e As RoutedEventArgs)
        If curMatrixs.curMatrixs.Count > 0 Then
            Dim sendbytes(100) As Byte
            Dim iCount As Integer
            Dim bmoreoutput As Boolean = False
            ' A MatrixInputAnd above 255 switches input numbers to two bytes and the length byte
            ' from 8 to 10.
            If curMatrixs.curMatrixs(curMatrixIndex).MatrixInputAnd > 255 Then
                bmoreoutput = True
            End If
            sendbytes(0) = &HFF
            If bmoreoutput Then
                sendbytes(1) = 10
            Else
                sendbytes(1) = 8
            End If
            sendbytes(2) = curMatrixs.curMatrixs(curMatrixIndex).MatrixType
            sendbytes(3) = &H9

            For iCount = 0 To OutList.Items.Count - 1
                Dim mli = CType(OutList.Items(iCount), ConMatrixRcycle)
                ' The output number is read back from the row's display text, so it must parse as
                ' a Byte.
                Dim tmpInt As Integer = Byte.Parse(mli.MatrixOutNo.Text)
                sendbytes(4) = tmpInt
                tmpInt = mli.MinInput.Value
                ' Wide example: MinInput 300 fills bytes 5 and 6 with 1 and 44, and MaxInput goes
                ' to bytes 7 and 8; in narrow form the minimum sits at byte 5 and the maximum at
                ' byte 6.
                If bmoreoutput Then
                    sendbytes(5) = tmpInt >> 8
                    sendbytes(6) = tmpInt And 255
                Else
                    sendbytes(5) = tmpInt
                End If
                tmpInt = mli.MaxInput.Value
                If bmoreoutput Then
                    sendbytes(7) = tmpInt >> 8
                    sendbytes(8) = tmpInt And 255
                Else
                    sendbytes(6) = tmpInt
                End If
                curExternal.SendBytesWithCS(sendbytes, sendbytes(1), False)
                ' This sleeps on the UI thread, so the window stalls about half a second per row.
                System.Threading.Thread.Sleep(500)
            Next

        End If
    End Sub

    Private Sub MetroButton_Click_2(sender As Object, e As RoutedEventArgs)
        If curMatrixs.curMatrixs.Count > 0 Then
            If OutList.Items.Count > 0 Then
                Dim iCount As Integer

                For iCount = 0 To OutList.Items.Count - 1
                    Dim mli = CType(OutList.Items(iCount), ConMatrixRcycle)
                    ' Rows are matched to outputs by position, which relies on the load handler
                    ' having added them in output order.
                    curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput(iCount).Rcycle = mli.BeRcycle.IsChecked
                    curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput(iCount).MinInput = mli.MinInput.Value
                    curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput(iCount).MaxInput = mli.MaxInput.Value
                Next
            End If
            ' This runs even when OutList is empty, saving the data unchanged.
            curMatrixs.WriteMatrixData()
        End If
    End Sub

    Private Sub MetroAppWindow_Loaded(sender As Object, e As RoutedEventArgs)
        If curMatrixs.curMatrixs.Count > 0 Then
            If curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput.Count > 0 Then
                For iCount = 0 To curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput.Count - 1
                    Dim cmr = New ConMatrixRcycle
                    ' Shown 1-based; the send button parses this text back as the output number.
                    cmr.MatrixOutNo.Text = (iCount + 1).ToString()
                    cmr.MinInput.Value = curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput(iCount).MinInput
                    cmr.MaxInput.Value = curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput(iCount).MaxInput
                    cmr.BeRcycle.IsChecked = curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput(iCount).Rcycle
                    OutList.Items.Add(cmr)
                Next
            End If
            RcycleTime.Value = curMatrixs.curMatrixs(curMatrixIndex).RcycleTime
        End If
    End Sub

    Private Sub MetroAppWindow_Closed(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
End Class
