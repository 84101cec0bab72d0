' A WPF window that draws one line of text on a canvas as a preview, sizes the canvas to the text,
' and sends the picture to an LED output device row by row as YUV bytes. Text, font, margin and
' alignment changes all go the same way: the width is rounded up to a multiple of 16 and
' SetTxtPrePosH places the text. A download renders the canvas to a bitmap. A background worker
' then copies each row on the UI thread, converts it in DownLoadBackImageOneLine and sends it in
' chunks. The completion handler saves the settings and switches the LED back on. Saved text
' scenes live in ClassLED.ContentList, and ComboboxLED keeps a parallel list by index.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class WinLED
    Inherits DevComponents.WPF.Metro.MetroAppWindow

    ''' <summary>
    ''' Last font picked in the font dialog; its size, weight, style and family name are copied onto
    ''' the preview text.
    ''' </summary>
    Dim mFont As System.Drawing.Font
    ''' <summary>
    ''' Stays False until the Loaded handler has filled and sized the preview; TextChanged and
    ''' SetTxtPrePosH do nothing while it is False.
    ''' </summary>
    Dim mFrmLoaded As Boolean = False
    Private WithEvents mDownloadBGWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' One-row source rectangle for CopyPixels. The download click sets its width and its height of
    ''' 1, the worker moves Y for each row, and X stays 0.
    ''' </summary>
    Dim mRect As Int32Rect
    ''' <summary>
    ''' Row buffer that CopyPixels fills with Pbgra32 bytes, 4 per pixel; its 115,201 bytes hold one
    ''' row up to 28,800 pixels wide.
    ''' </summary>
    Dim mPixels(115200) As Byte
    ''' <summary>
    ''' Picture size captured when a download starts; the worker and the completion handler read
    ''' these fields rather than the canvas.
    ''' </summary>
    Dim mImageSizeX As Integer
    Dim mImageSizeY As Integer
    ''' <summary>
    ''' 1-based number of the row just sent, written by the worker and read by ProgressChanged.
    ''' </summary>
    Dim mStepIndex As Integer

    Private Sub WinLED_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            For i As Integer = 0 To CurPanelGroup.PanelGroup.Count - 1
                ListPanelGroup.Items.Add(CurPanelGroup.PanelGroup(i).Description)
            Next

            mTxtPre.Text = TxtContent.Text
            If ListPanelGroup.Items.Count > 0 Then
                ListPanelGroup.SelectedIndex = 0
            End If
            ' UpdateLayout forces a measure pass so ActualWidth reflects the new text before the
            ' canvas width is derived from it.
            mTxtPre.UpdateLayout()
            Dim canvasWidth As Integer = mTxtPre.ActualWidth + NumMargin.Value * 2

            mCanvas.Width = canvasWidth
            ' Rounds the width up to a multiple of 16, for example 203 → 203 + 16 - 11 = 208.
            ' canvasWidth is an Integer, so the width is first rounded to a whole pixel.
            If canvasWidth Mod 16 <> 0 Then
                mCanvas.Width = canvasWidth + 16 - canvasWidth Mod 16
            End If

            SetTxtPrePosH()

            mFrmLoaded = True

            ' ReadLedScene fills ClassLED.ContentList, and each entry's text goes into the combo
            ' box in the same order, so combo index i matches ContentList(i); Save, Modify and
            ' Delete keep that pairing.
            ReadLedScene()
            If ClassLED.ContentList.Count > 0 Then
                For i As Integer = 0 To ClassLED.ContentList.Count - 1
                    ComboboxLED.Items.Add(ClassLED.ContentList(i).FontContent)
                Next
            End If

        Catch ex As Exception
            ModuleGL.ShowMetroDlg(Me.FindResource("WARNNING").ToString(), ex.Message, Me.FindResource("OK").ToString(), Nothing)
        End Try
    End Sub

    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnOK.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Converts one row of Pbgra32 pixels into YUV bytes: a Y byte for every pixel, followed by one
    ''' chroma byte that alternates between U and V. Rows wider than 700 pixels are sent in several
    ''' chunks through SetLEDImageDates. The result is True after the loop, and also after a caught
    ''' exception has been shown in a dialog.
    ''' </summary>
    Private Function DownLoadBackImageOneLine(ByVal LineIndex As Integer, ByRef RGBData() As Byte) As Boolean
        Try
            Dim yuvData(2000) As Byte
            Dim ii As Integer
            Dim jj As Integer
            Dim InterLace As Boolean
            Dim ySum As Integer
            Dim uSum As Integer
            Dim vSum As Integer
            Dim Count As Integer

            ii = 0
            jj = 0
            ' Row parity picks which chroma comes first. The worker passes 1-based row numbers, so
            ' row 1 starts with U and row 2 starts with V.
            If LineIndex Mod 2 <> 0 Then
                InterLace = True
            Else
                InterLace = False
            End If

            ' Each pass takes up to 700 pixels. For a width of 1600 the chunks are 700, 700 and
            ' 200 pixels, which send 1400, 1400 and 400 bytes; 1400 bytes fit in yuvData's 2001
            ' slots.
            Do While ii < mImageSizeX
                Dim Cnt As Integer
                If mImageSizeX > ii + 700 Then
                    Cnt = 700
                Else
                    Cnt = mImageSizeX - ii
                End If
                Count = 0

                ii = ii + Cnt
                Dim yuvLength As Integer = Cnt * 2
                ' The For step is 0, so the loop advances only through the ll += 4 in its body,
                ' giving exactly Cnt passes. jj is not reset per chunk, so it keeps counting
                ' pixels across the whole row.
                For ll As Integer = 0 To Cnt * 4 - 1 Step 0
                    Dim KK As Integer = jj * 4
                    ' Pbgra32 stores each pixel as B, G, R, A, so KK is blue, KK+1 green and KK+2
                    ' red. The weighted sum is a Double, and assigning it to the Integer rounds it
                    ' to a whole number before the low byte is kept.
                    ySum = (16 + +RGBData(KK) * 0.062 + 0.614 * RGBData(KK + 1) +
                                0.183 * RGBData(KK + 2))

                    yuvData(Count) = ySum And &HFF
                    Count += 1
                    ' Mod and = bind tighter than Xor, so this reads InterLace Xor (jj Mod 2 = 1).
                    ' On row 1, pixel 0 gives True Xor False, which sends U; pixel 1 gives True
                    ' Xor True, which sends V.
                    If InterLace Xor jj Mod 2 = 1 Then
                        uSum = (128 - 0.101 * RGBData(KK + 2) - 0.338 * RGBData(KK + 1) +
                                 0.439 * RGBData(KK))
                        yuvData(Count) = uSum And &HFF
                    Else

                        vSum = (128 + 0.439 * RGBData(KK + 2) - 0.399 * RGBData(KK + 1) - 0.04 * RGBData(KK))
                        yuvData(Count) = vSum And &HFF
                    End If

                    Count += 1

                    ll += 4
                    jj += 1

                Next
                ' Count has reached Cnt*2 at this point, which equals yuvLength, so the whole
                ' chunk filled above is sent starting at offset 0.
                curExternal.SetLEDImageDates(yuvLength, yuvData, 0)

            Loop
        Catch ex As Exception
            ModuleGL.ShowMetroDlg(Me.FindResource("WARNNING").ToString(), ex.Message + " " + ex.StackTrace, Me.FindResource("OK").ToString(), Nothing)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Uses the same YUV weights as the row conversion to send the text colour to the device. For
    ''' white (255,255,255), Y = 16 + 255 × 0.859 ≈ 235, and U and V stay at 128 because their
    ''' weights sum to 0. The preview takes the same RGB values as an opaque brush.
    ''' </summary>
    Private Sub BtnSetColor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnSetColor.Click
        Dim yuvY As Integer
        Dim yuvU As Integer
        Dim yuvV As Integer

        Dim ii As System.Windows.Media.Color = Me.ColorInputColor.Value.Value
        Dim rVal As Integer = ii.R
        Dim gVal As Integer = ii.G
        Dim bVal As Integer = ii.B
        yuvY = (16 + +bVal * 0.062 + 0.614 * gVal +
                                    0.183 * rVal)
        yuvU = (128 - 0.101 * rVal - 0.338 * gVal +
                                     0.439 * bVal)
        yuvV = (128 + 0.439 * rVal - 0.399 * gVal - 0.04 * bVal)
        curExternal.SetLEDColor(yuvY, yuvU, yuvV)
        mTxtPre.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(rVal, gVal, bVal))
    End Sub

    Private Sub BtnSetScrollTime_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnSetScrollTime.Click
        curExternal.SetLEDScrollTime(NumTime.Value)
    End Sub

    ''' <summary>
    ''' Only an OK result from the WinForms dialog changes the preview. The canvas height is then
    ''' the text height plus 4, and the width is rounded as in the Loaded handler.
    ''' </summary>
    Private Sub BtnFont_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnFont.Click
        Dim frmFont As New System.Windows.Forms.FontDialog

        If frmFont.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            mFont = frmFont.Font
            mTxtPre.FontSize = mFont.Size
            mTxtPre.Text = TxtContent.Text
            If (mFont.Bold) Then
                mTxtPre.FontWeight = FontWeights.Bold
            Else
                mTxtPre.FontWeight = FontWeights.Normal
            End If
            If (mFont.Italic) Then
                mTxtPre.FontStyle = FontStyles.Italic
            Else
                mTxtPre.FontStyle = FontStyles.Normal
            End If

            mTxtPre.FontFamily = New FontFamily(mFont.FontFamily.Name)

            mTxtPre.UpdateLayout()
            mCanvas.Height = mTxtPre.ActualHeight + 4

            Dim canvasWidth As Integer = mTxtPre.ActualWidth + NumMargin.Value * 2
            mCanvas.Width = canvasWidth

            If canvasWidth Mod 16 <> 0 Then
                mCanvas.Width = canvasWidth + 16 - canvasWidth Mod 16
            End If

            SetTxtPrePosH()
        End If
    End Sub

    ''' <summary>
    ''' Ignored until Loaded has finished, since Loaded sets up the preview itself. Afterwards each
    ''' edit re-measures the text, resizes the canvas to a multiple of 16, and re-aligns the text.
    ''' </summary>
    Private Sub TxtContent_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TxtContent.TextChanged
        If mFrmLoaded Then
            mTxtPre.Text = TxtContent.Text
            mTxtPre.UpdateLayout()
            mCanvas.Width = mTxtPre.ActualWidth + NumMargin.Value * 2
            Dim canvasWidth As Integer = mTxtPre.ActualWidth + NumMargin.Value * 2
            mCanvas.Width = canvasWidth
            If canvasWidth Mod 16 <> 0 Then
                mCanvas.Width = canvasWidth + 16 - canvasWidth Mod 16
            End If

            SetTxtPrePosH()
        End If
    End Sub

    Private Sub ListPanelGroup_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ListPanelGroup.SelectionChanged
    End Sub

    ''' <summary>
    ''' The text must fit the canvas width. The click then turns on download mode, sets the device
    ''' size, renders the canvas, and hands the rows to the worker. Button clicks are blocked until
    ''' the worker completes.
    ''' </summary>
    Private Sub BtnDownload_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnDownload.Click
        If mTxtPre.ActualWidth > mCanvas.ActualWidth Then
            ModuleGL.ShowMetroDlg(Me.FindResource("ERROR").ToString(), Me.FindResource("Winled_TooLong").ToString(), Me.FindResource("OK").ToString(), Nothing)
            Exit Sub
        End If
        Try
            ' For a 1366×768 output, a canvas wider than Cols × 1366 is cut to Cols times the
            ' panel width, and the layout is refreshed so ActualWidth uses the new value.
            If curExternal.OutputPoints(0).Resolution = ClassOutputPoint.OutputResolutionType.Resolution_1366_768 AndAlso mCanvas.Width > (mPageMain.mCurPanelBack.Cols * 1366) Then
                mCanvas.Width = mPageMain.mCurPanelBack.Cols * mPageMain.mCurPanelBack.Width
                mCanvas.UpdateLayout()
            End If
            Dim PixelCount As Integer = mCanvas.ActualWidth * mCanvas.ActualHeight
            ' Canvases with more than 2,073,600 pixels are refused before anything is sent to the
            ' device.
            If PixelCount > 2073600 Then
                ModuleGL.ShowMetroDlg(Me.FindResource("ERROR").ToString(), Me.FindResource("Winled_TooBig").ToString(), Me.FindResource("OK").ToString(), Nothing)
                Exit Sub
            End If
            mImageSizeX = CInt(mCanvas.ActualWidth)
            mImageSizeY = CInt(mCanvas.ActualHeight)
            ' If the device refuses download mode or the size, the click ends with no image
            ' sent; a refused size turns download mode off again.
            If Not curExternal.SetLEDDownloadOnOff(True) Then
                Exit Sub
            End If
            If Not curExternal.SetLEDSize(mImageSizeX, mImageSizeY) Then
                curExternal.SetLEDDownloadOnOff(False)
                Exit Sub
            End If

            mScrollView.ScrollToHome()
            mScrollView.UpdateLayout()
            ' At 96 dpi one device-independent unit is one pixel, so the bitmap matches the canvas
            ' size. Pbgra32 gives the B,G,R,A byte order that DownLoadBackImageOneLine reads.
            mRenderBitmap = New System.Windows.Media.Imaging.RenderTargetBitmap(CInt(mCanvas.ActualWidth), CInt(mCanvas.ActualHeight), 96, 96, Media.PixelFormats.Pbgra32)

            mRenderBitmap.Render(mCanvas)
            mProgressBar.Maximum = mCanvas.ActualHeight
            mProgressBar.Value = 0
            mDownloadBGWorker.WorkerReportsProgress = True
            ' The worker's first Dispatcher.Invoke can only run after this handler gives back the
            ' UI thread. By then mRect's width and height below have already been set.
            mDownloadBGWorker.RunWorkerAsync()
            BtnDownload.IsEnabled = False
            mRect.Height = 1
            mRect.Width = mCanvas.ActualWidth
            Dim pngEncoder As New Imaging.PngBitmapEncoder
            ' A copy of the rendered picture is written to LED.png in the current directory,
            ' replacing any earlier file.
            Dim strm As New IO.FileStream("LED.png", IO.FileMode.Create)
            pngEncoder.Frames.Add(Imaging.BitmapFrame.Create(mRenderBitmap))
            pngEncoder.Save(strm)
            strm.Close()
            ' The LED is switched off during the transfer; RunWorkerCompleted switches it back on.
            LEDOff()
        Catch ex As Exception
            ' Any exception in this block, including a missing output point, ends with the same
            ' no-output message.
            ModuleGL.ShowMetroDlg(Me.FindResource("WARNNING").ToString(), Me.FindResource("Winled_NoOutput").ToString(), Me.FindResource("OK").ToString(), Nothing)
        End Try


    End Sub

    Private Sub RadioLeft_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioLeft.Checked
        SetTxtPrePosH()
    End Sub

    Private Sub RadioMid_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioMid.Checked
        SetTxtPrePosH()
    End Sub

    ''' <summary>
    ''' Places the text horizontally: left puts it 2 px in, mid centres it, and right puts it 2 px
    ''' from the right edge. With a 208-wide canvas and 180-wide text, mid gives 14 and right gives
    ''' 26.
    ''' </summary>
    Private Sub SetTxtPrePosH()
        If mFrmLoaded Then
            mCanvas.UpdateLayout()
            Dim pos As Double
            If RadioLeft.IsChecked Then
                pos = 2
            ElseIf RadioMid.IsChecked Then
                pos = (mCanvas.ActualWidth - mTxtPre.ActualWidth) / 2
            Else
                pos = mCanvas.ActualWidth - mTxtPre.ActualWidth - 2
            End If
            ' A zero or negative position, which happens when the text is as wide as the canvas or
            ' wider, leaves the previous Canvas.Left in place.
            If pos > 0 Then
                mTxtPre.SetValue(Canvas.LeftProperty, pos)
            End If

        End If
    End Sub

    Private Sub RadioRight_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioRight.Checked
        SetTxtPrePosH()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, which owns mRenderBitmap, and copies the row at mRect.Y into mPixels
    ''' with a stride of 4 bytes per pixel.
    ''' </summary>
    Private Sub UpdateImageData(Optional ByVal ImageIndex As Integer = 0)
        mRenderBitmap.CopyPixels(mRect, mPixels, mImageSizeX * 4, 0)

    End Sub

#Region "LED下载"
    ''' <summary>
    ''' Runs on a worker thread. For each row it has the UI thread copy the pixels, then converts
    ''' and sends them. mShowMessage is False while rows are in flight and becomes True at the end
    ''' or on an early exit.
    ''' </summary>
    Private Sub mDownloadBGWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mDownloadBGWorker.DoWork
        Dim up As New System.Action(AddressOf UpdateImageData)

        mShowMessage = False
        curExternal.ExternalBusy = True


        For i As Integer = 0 To mImageSizeY - 1
            mRect.Y = i

            ' Dispatcher.Invoke blocks until the copy is done, so mPixels holds this row before
            ' the conversion reads it.
            mRenderBitmap.Dispatcher.Invoke(up)

            mStepIndex = i + 1
            If Not DownLoadBackImageOneLine(mStepIndex, mPixels) Then
                mShowMessage = True
                Exit Sub
            End If
            mDownloadBGWorker.ReportProgress(1)
        Next
        mShowMessage = True
    End Sub

    ''' <summary>
    ''' Uses mStepIndex rather than the reported percentage. The bar's maximum is the canvas height,
    ''' so it reaches full on the last row.
    ''' </summary>
    Private Sub mDownloadBGWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles mDownloadBGWorker.ProgressChanged
        mProgressBar.Value = mStepIndex
    End Sub

    ''' <summary>
    ''' Runs on the UI thread when the worker ends. It turns download mode off and stores the text,
    ''' size, style and panel group through SaveGlobal. It then clears ExternalBusy, switches the
    ''' LED back on and reports the end.
    ''' </summary>
    Private Sub mDownloadBGWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mDownloadBGWorker.RunWorkerCompleted
        BtnDownload.IsEnabled = True
        curExternal.SetLEDDownloadOnOff(False)
        CurGlobalConfigure.LEDContent = TxtContent.Text
        CurGlobalConfigure.LEDSizeX = mImageSizeX
        CurGlobalConfigure.LEDSizeY = mImageSizeY
        If mTxtPre.FontStyle = FontStyles.Italic Then
            CurGlobalConfigure.LEDFontItalia = True
        Else
            CurGlobalConfigure.LEDFontItalia = False
        End If
        If mTxtPre.FontWeight = FontWeights.Bold Then
            CurGlobalConfigure.LEDFontBold = True
        Else
            CurGlobalConfigure.LEDFontBold = False
        End If
        CurGlobalConfigure.LEDPanelGroup = ListPanelGroup.SelectedIndex
        CurGlobalConfigure.SaveGlobal()
        curExternal.ExternalBusy = False
        LEDOn()
        ModuleGL.ShowMetroDlg(Me.FindResource("Remind").ToString(), Me.FindResource("Winled_end").ToString(), Me.FindResource("OK").ToString(), Nothing)


    End Sub

#End Region

    ''' <summary>
    ''' When checked, the canvas background becomes black, so the rendered rows carry black wherever
    ''' there is no text.
    ''' </summary>
    Private Sub CheTransparent_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheTransparent.Checked
        mCanvas.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(0, 0, 0))
    End Sub

    Private Sub CheTransparent_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheTransparent.Unchecked
        Dim ii As System.Windows.Media.Color = Me.ColorBackInputColor.Value
        Dim rVal As Integer = ii.R
        Dim gVal As Integer = ii.G
        Dim bVal As Integer = ii.B
        mCanvas.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(rVal, gVal, bVal))
    End Sub

    Private Sub BtnSetBackColor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnSetBackColor.Click
        ' The chosen background colour applies only while the transparent box is unchecked;
        ' otherwise the canvas stays black.
        If Me.CheTransparent.IsChecked = False Then
            Dim ii As System.Windows.Media.Color = Me.ColorBackInputColor.Value
            Dim rVal As Integer = ii.R
            Dim gVal As Integer = ii.G
            Dim bVal As Integer = ii.B
            mCanvas.Background = New SolidColorBrush(System.Windows.Media.Color.FromRgb(rVal, gVal, bVal))

        End If

    End Sub

    Private Sub NumMargin_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NumMargin.ValueChanged
    End Sub

    ''' <summary>
    ''' Re-applies the margin on each side, with the same multiple-of-16 rounding, and then
    ''' re-aligns the text.
    ''' </summary>
    Private Sub BtnSetMargin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnSetMargin.Click
        Dim canvasWidth As Integer = mTxtPre.ActualWidth + NumMargin.Value * 2
        mCanvas.Width = canvasWidth
        If canvasWidth Mod 16 <> 0 Then
            mCanvas.Width = canvasWidth + 16 - canvasWidth Mod 16
        End If
        SetTxtPrePosH()
    End Sub

    ''' <summary>
    ''' Both LED switches do nothing while mPageMain is Nothing.
    ''' </summary>
    Private Sub LEDOff()
        If Not mPageMain Is Nothing Then
            mPageMain.SetLEDOnOff(False)
        End If
    End Sub

    Public Sub LEDOn()
        If Not mPageMain Is Nothing Then
            mPageMain.SetLEDOnOff(True)
        End If
    End Sub

    ''' <summary>
    ''' Captures the current preview as a new scene and appends it to ContentList and to the combo
    ''' box together, so their indexes stay paired.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnSave.Click
        Try
            Dim mLed As New ModuleGL.LedContent.LedProperty
            ' Every brush this window assigns is a SolidColorBrush. Any other brush fails this
            ' cast and goes to the message box in the Catch.
            Dim ii As SolidColorBrush = CType(mTxtPre.Foreground, SolidColorBrush)
            mLed.FontColor.A = ii.Color.A
            mLed.FontColor.B = ii.Color.B
            mLed.FontColor.G = ii.Color.G
            mLed.FontColor.R = ii.Color.R

            ii = CType(mCanvas.Background, SolidColorBrush)
            mLed.FontBackColor.A = ii.Color.A
            mLed.FontBackColor.B = ii.Color.B
            mLed.FontBackColor.G = ii.Color.G
            mLed.FontBackColor.R = ii.Color.R
            If mTxtPre.FontWeight = FontWeights.Bold Then
                mLed.FontBold = True
            Else
                mLed.FontBold = False
            End If
            If mTxtPre.FontStyle = FontStyles.Italic Then
                mLed.FontItalic = True
            Else
                mLed.FontItalic = False
            End If
            mLed.FontContent = mTxtPre.Text
            mLed.FontFamily = mTxtPre.FontFamily.Source
            ' Alignment is stored as 0 for left, 1 for mid and 2 for right; the combo selection
            ' handler reads the same codes back.
            If Me.RadioLeft.IsChecked Then
                mLed.FontHorAliment = 0
            ElseIf Me.RadioMid.IsChecked Then
                mLed.FontHorAliment = 1
            Else
                mLed.FontHorAliment = 2
            End If
            mLed.FontSize = mTxtPre.FontSize
            mLed.FontSpaceCount = NumMargin.Value
            mLed.FontTime = NumTime.Value
            mLed.FontPanelIndex = ListPanelGroup.SelectedIndex
            ClassLED.ContentList.Add(mLed)
            ComboboxLED.Items.Add(mLed.FontContent)
        Catch ex As Exception
            MsgBox(ex.Message() + ex.StackTrace())
        End Try


    End Sub

    ''' <summary>
    ''' Writes the scene list through WriteLedScene, the counterpart of the ReadLedScene call in
    ''' Loaded.
    ''' </summary>
    Private Sub MetroAppWindow_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        WriteLedScene()
    End Sub

    ''' <summary>
    ''' Removes the selected scene from ContentList and the combo box at the same index. The combo
    ''' box is still unchanged when its own RemoveAt reads SelectedIndex.
    ''' </summary>
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnDelete.Click
        If (Me.ComboboxLED.SelectedIndex = -1) Then
            Exit Sub
        End If
        Try
            ClassLED.ContentList.RemoveAt(Me.ComboboxLED.SelectedIndex)
            ComboboxLED.Items.RemoveAt(Me.ComboboxLED.SelectedIndex)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the scene from the preview exactly as Save does, then replaces the entry at the
    ''' selected index in both lists.
    ''' </summary>
    Private Sub BtnModify_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnModify.Click
        Try
            If (Me.ComboboxLED.SelectedIndex = -1) Then
                Exit Sub
            End If
            Dim mLed As New ModuleGL.LedContent.LedProperty
            Dim ii As SolidColorBrush = CType(mTxtPre.Foreground, SolidColorBrush)
            mLed.FontColor.A = ii.Color.A
            mLed.FontColor.B = ii.Color.B
            mLed.FontColor.G = ii.Color.G
            mLed.FontColor.R = ii.Color.R

            ii = CType(mCanvas.Background, SolidColorBrush)
            mLed.FontBackColor.A = ii.Color.A
            mLed.FontBackColor.B = ii.Color.B
            mLed.FontBackColor.G = ii.Color.G
            mLed.FontBackColor.R = ii.Color.R
            If mTxtPre.FontWeight = FontWeights.Bold Then
                mLed.FontBold = True
            Else
                mLed.FontBold = False
            End If
            If mTxtPre.FontStyle = FontStyles.Italic Then
                mLed.FontItalic = True
            Else
                mLed.FontItalic = False
            End If
            mLed.FontContent = mTxtPre.Text
            mLed.FontFamily = mTxtPre.FontFamily.Source
            If Me.RadioLeft.IsChecked Then
                mLed.FontHorAliment = 0
            ElseIf Me.RadioMid.IsChecked Then
                mLed.FontHorAliment = 1
            Else
                mLed.FontHorAliment = 2
            End If
            mLed.FontSize = mTxtPre.FontSize
            mLed.FontSpaceCount = NumMargin.Value
            mLed.FontTime = NumTime.Value
            mLed.FontPanelIndex = ListPanelGroup.SelectedIndex
            ClassLED.ContentList.Item(ComboboxLED.SelectedIndex) = mLed
            ComboboxLED.Items.Item(ComboboxLED.SelectedIndex) = mLed.FontContent
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Loads the selected scene back into the text, font, colours, margin, time, alignment and
    ''' panel group. A cleared selection (index -1) makes the list lookup throw, and the empty Catch
    ''' then leaves the rest of the preview as it was.
    ''' </summary>
    Private Sub ComboboxLED_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboboxLED.SelectionChanged
        Try
            ' Setting TxtContent fires TextChanged, which resizes with the old font before the
            ' scene's font is applied below.
            Me.TxtContent.Text = CStr(ComboboxLED.SelectedItem)
            Dim mLed As ModuleGL.LedContent.LedProperty = ClassLED.ContentList(ComboboxLED.SelectedIndex)
            mTxtPre.FontSize = mLed.FontSize
            mTxtPre.Text = mLed.FontContent
            If mLed.FontBold Then
                mTxtPre.FontWeight = FontWeights.Bold
            Else
                mTxtPre.FontWeight = FontWeights.Normal
            End If
            If mLed.FontItalic Then
                mTxtPre.FontStyle = FontStyles.Italic
            Else
                mTxtPre.FontStyle = FontStyles.Normal
            End If

            Dim tmpFont As FontFamily = New FontFamily(mLed.FontFamily)
            mTxtPre.FontFamily = tmpFont

            mTxtPre.UpdateLayout()
            mCanvas.Height = mTxtPre.ActualHeight + 4

            mCanvas.Width = mTxtPre.ActualWidth + NumMargin.Value * 2

            ' Here Width is a Double, so fractions are kept. 203.5 Mod 16 is 11.5, which gives
            ' 203.5 + 16 − 11.5 = 208.
            If mCanvas.Width Mod 16 <> 0 Then
                mCanvas.Width = mCanvas.Width + 16 - mCanvas.Width Mod 16
            End If

            SetTxtPrePosH()
            ColorInputColor.Value = Color.FromArgb(mLed.FontColor.A, mLed.FontColor.R, mLed.FontColor.G, mLed.FontColor.B)

            mTxtPre.Foreground = New SolidColorBrush(ColorInputColor.Value.Value)

            ColorBackInputColor.Value = Color.FromArgb(mLed.FontBackColor.A, mLed.FontBackColor.R, mLed.FontBackColor.G, mLed.FontBackColor.B)
            mCanvas.Background = New SolidColorBrush(ColorBackInputColor.Value.Value)
            NumMargin.Value = mLed.FontSpaceCount

            NumTime.Value = mLed.FontTime
            ' Any code other than 0 or 1 selects right alignment.
            If mLed.FontHorAliment = 0 Then
                RadioLeft.IsChecked = True
                RadioMid.IsChecked = False
                RadioRight.IsChecked = False
            ElseIf mLed.FontHorAliment = 1 Then
                RadioLeft.IsChecked = False
                RadioMid.IsChecked = True
                RadioRight.IsChecked = False
            Else
                RadioLeft.IsChecked = False
                RadioMid.IsChecked = False
                RadioRight.IsChecked = True
            End If
            ListPanelGroup.SelectedIndex = mLed.FontPanelIndex

        Catch ex As Exception

        End Try

    End Sub

End Class
