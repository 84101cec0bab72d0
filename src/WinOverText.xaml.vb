' Window that sends overlay-text commands through curExternal: position buttons move the text to a
' fixed coordinate chosen by each button's Tag, and the color button applies the picked color at
' full opacity.
Imports DevComponents.WPF.Metro
Imports DevComponents.WpfEditors
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class WinOverText
    Inherits MetroAppWindow

    Private Sub Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Close()
    End Sub

    Private Sub Button_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub


    ''' <summary>
    ''' Tags 0 to 3 map to (1,1), (600,1), (1,500) and (600,500); any other tag falls back to
    ''' (1,10).
    ''' </summary>
    Private Sub BtnPos_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnPos.Click
        Dim nX, nY As Integer
        Select Case CInt(sender.tag)
            Case 0
                nX = 1 : nY = 1
            Case 1
                nX = 600 : nY = 1
            Case 2
                nX = 1 : nY = 500
            Case 3
                nX = 600 : nY = 500
            Case Else
                nX = 1 : nY = 10
        End Select
        curExternal.OverTextPos(65535, nX, nY)
    End Sub


    ''' <summary>
    ''' Nothing is sent while the color input is empty; the alpha argument is always 255.
    ''' </summary>
    Private Sub BtnSetColor_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnSetColor.Click
        If mColorInput.Value.HasValue Then
            Dim val As Color = mColorInput.Value
            curExternal.OverTextColor(65535, val.R, val.G, val.B, 255)

        End If
    End Sub
End Class
