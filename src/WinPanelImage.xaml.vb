Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports DevComponents.WPF.Metro

''' <summary>
''' Panel Image > Panel Image Settings: a picture is scaled to the panel resolution of the chosen
''' panel group and downloaded to the panels as their background image, row by row, the way
''' WinLED downloads its text image. Panel Image On/Off shows or hides it afterwards.
''' </summary>
Public Class WinPanelImage
    Inherits MetroAppWindow

    Private WithEvents mDownloadBGWorker As New System.ComponentModel.BackgroundWorker
    Dim mSourceImage As BitmapSource
    Dim mImageBitmap As RenderTargetBitmap
    Dim mRect As Int32Rect
    ''' <summary>
    ''' Holds one row of Pbgra32 pixels, as WinLED's buffer does.
    ''' </summary>
    Dim mPixels(115200) As Byte
    Dim mImageSizeX As Integer
    Dim mImageSizeY As Integer
    Dim mStepIndex As Integer

    Private Sub WinPanelImage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If classServer.LanguageChiness Then
            Me.Title = "屏幕背景图片"
            LabPanelGroup.Text = "屏组"
            BtnOpen.Content = "打开图片"
            BtnDownload.Content = "下载"
            BtnClose.Content = "关闭"
        End If
        For i As Integer = 0 To CurPanelGroup.PanelGroup.Count - 1
            ComPanelGroup.Items.Add(CurPanelGroup.PanelGroup(i).Description)
        Next
        If ComPanelGroup.Items.Count > 0 Then ComPanelGroup.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The image takes the resolution of one panel of the chosen group.
    ''' </summary>
    Private Sub ComPanelGroup_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComPanelGroup.SelectionChanged
        If ComPanelGroup.SelectedIndex < 0 Then Exit Sub
        If CurPanelGroup.PanelGroup(ComPanelGroup.SelectedIndex).panelResolution = ClassOutputPoint.OutputResolutionType.Resolution_1366_768 Then
            mImageSizeX = 1366
            mImageSizeY = 768
        Else
            mImageSizeX = 1920
            mImageSizeY = 1080
        End If
        TxtSize.Text = mImageSizeX.ToString & " × " & mImageSizeY.ToString
    End Sub

    Private Sub BtnOpen_Click(sender As Object, e As RoutedEventArgs) Handles BtnOpen.Click
        Dim aDlg As New Microsoft.Win32.OpenFileDialog
        aDlg.Filter = "Pictures|*.bmp;*.jpg;*.jpeg;*.png;*.gif|*.*|*.*"
        If aDlg.ShowDialog(Me) = True Then
            Try
                Dim aImage As New BitmapImage
                aImage.BeginInit()
                ' OnLoad reads the file at once, so it is not kept open.
                aImage.CacheOption = BitmapCacheOption.OnLoad
                aImage.UriSource = New Uri(aDlg.FileName, UriKind.Absolute)
                aImage.EndInit()
                mSourceImage = aImage
                mImagePreview.Source = aImage
            Catch ex As Exception
                ShowMetroDlg(Me.FindResource("ERROR").ToString, ex.Message, Me.FindResource("OK").ToString, Nothing)
            End Try
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Download mode and the image size go first; if the controller refuses either, nothing more
    ''' is sent. The picture is drawn stretched into a bitmap of the panel size, whose rows the
    ''' worker sends.
    ''' </summary>
    Private Sub BtnDownload_Click(sender As Object, e As RoutedEventArgs) Handles BtnDownload.Click
        If mSourceImage Is Nothing Or ComPanelGroup.SelectedIndex < 0 Then
            If classServer.LanguageChiness Then
                ShowMetroDlg("警告", "请先打开图片", "确定", Nothing)
            Else
                ShowMetroDlg("Warning", "Please open a picture first", "OK", Nothing)
            End If
            Exit Sub
        End If
        Try
            If Not curExternal.SetPanelImageDownloadOnOff(True) Then
                ShowMetroDlg(Me.FindResource("WARNNING").ToString, Me.FindResource("Winled_NoOutput").ToString, Me.FindResource("OK").ToString, Nothing)
                Exit Sub
            End If
            If Not curExternal.SetPanelImageSize(mImageSizeX, mImageSizeY) Then
                curExternal.SetPanelImageDownloadOnOff(False)
                ShowMetroDlg(Me.FindResource("WARNNING").ToString, Me.FindResource("Winled_NoOutput").ToString, Me.FindResource("OK").ToString, Nothing)
                Exit Sub
            End If
            Dim aVisual As New DrawingVisual
            Using aContext As DrawingContext = aVisual.RenderOpen()
                aContext.DrawImage(mSourceImage, New Rect(0, 0, mImageSizeX, mImageSizeY))
            End Using
            mImageBitmap = New RenderTargetBitmap(mImageSizeX, mImageSizeY, 96, 96, PixelFormats.Pbgra32)
            mImageBitmap.Render(aVisual)
            mRect = New Int32Rect(0, 0, mImageSizeX, 1)
            mProgressBar.Maximum = mImageSizeY
            mProgressBar.Value = 0
            mDownloadBGWorker.WorkerReportsProgress = True
            ' Blocks a second RunWorkerAsync while the worker runs; RunWorkerCompleted re-enables it.
            BtnDownload.IsEnabled = False
            mDownloadBGWorker.RunWorkerAsync()
        Catch ex As Exception
            ShowMetroDlg(Me.FindResource("WARNNING").ToString, ex.Message, Me.FindResource("OK").ToString, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Converts one Pbgra32 row to YUV422 with the weights and alternating U/V of WinLED's
    ''' DownLoadBackImageOneLine and sends it in chunks of at most 700 pixels. LineIndex is
    ''' 1-based. Returns False when the controller refuses a chunk or the conversion fails; this
    ''' runs on the worker thread, so it shows no message itself.
    ''' </summary>
    Private Function DownLoadBackImageOneLine(ByVal LineIndex As Integer, ByRef RGBData() As Byte) As Boolean
        Try
            Dim yuvData(2000) As Byte
            Dim ii As Integer = 0
            Dim jj As Integer = 0
            Dim InterLace As Boolean = (LineIndex Mod 2 <> 0)
            Dim Count As Integer
            Do While ii < mImageSizeX
                Dim Cnt As Integer
                If mImageSizeX > ii + 700 Then
                    Cnt = 700
                Else
                    Cnt = mImageSizeX - ii
                End If
                Count = 0
                ii = ii + Cnt
                For ll As Integer = 1 To Cnt
                    ' jj runs over the whole row, so KK is the pixel's offset in RGBData (B, G, R, A).
                    Dim KK As Integer = jj * 4
                    Dim ySum As Integer = (16 + RGBData(KK) * 0.062 + 0.614 * RGBData(KK + 1) + 0.183 * RGBData(KK + 2))
                    yuvData(Count) = ySum And &HFF
                    Count += 1
                    If InterLace Xor jj Mod 2 = 1 Then
                        Dim uSum As Integer = (128 - 0.101 * RGBData(KK + 2) - 0.338 * RGBData(KK + 1) + 0.439 * RGBData(KK))
                        yuvData(Count) = uSum And &HFF
                    Else
                        Dim vSum As Integer = (128 + 0.439 * RGBData(KK + 2) - 0.399 * RGBData(KK + 1) - 0.04 * RGBData(KK))
                        yuvData(Count) = vSum And &HFF
                    End If
                    Count += 1
                    jj += 1
                Next
                If Not curExternal.SetPanelImageDates(Cnt * 2, yuvData, 0) Then Return False
            Loop
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub UpdateImageData()
        ' Copies row mRect.Y into the start of mPixels, 4 bytes per pixel.
        mImageBitmap.CopyPixels(mRect, mPixels, mImageSizeX * 4, 0)
    End Sub

    ''' <summary>
    ''' Runs off the UI thread. Each row is copied on the UI thread, which owns the bitmap, then
    ''' converted and sent here. e.Result tells RunWorkerCompleted whether every row went out.
    ''' </summary>
    Private Sub mDownloadBGWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mDownloadBGWorker.DoWork
        Dim up As New System.Action(AddressOf UpdateImageData)
        mShowMessage = False
        ' Stays set until RunWorkerCompleted clears it.
        curExternal.ExternalBusy = True
        e.Result = True
        For i As Integer = 0 To mImageSizeY - 1
            mRect.Y = i
            mImageBitmap.Dispatcher.Invoke(up)
            mStepIndex = i + 1
            If Not DownLoadBackImageOneLine(mStepIndex, mPixels) Then
                e.Result = False
                Exit For
            End If
            mDownloadBGWorker.ReportProgress(1)
        Next
        mShowMessage = True
    End Sub

    Private Sub mDownloadBGWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles mDownloadBGWorker.ProgressChanged
        mProgressBar.Value = mStepIndex
    End Sub

    Private Sub mDownloadBGWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mDownloadBGWorker.RunWorkerCompleted
        BtnDownload.IsEnabled = True
        curExternal.SetPanelImageDownloadOnOff(False)
        curExternal.ExternalBusy = False
        If e.Error Is Nothing AndAlso CBool(e.Result) Then
            ShowMetroDlg(Me.FindResource("Remind").ToString, Me.FindResource("Winled_end").ToString, Me.FindResource("OK").ToString, Nothing)
        Else
            ShowMetroDlg(Me.FindResource("WARNNING").ToString, Me.FindResource("Winled_NoOutput").ToString, Me.FindResource("OK").ToString, Nothing)
        End If
    End Sub
End Class
