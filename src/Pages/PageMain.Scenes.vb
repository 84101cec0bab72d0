' Handles the scene panel of the main page: saving the open window layout as a numbered scene, and
' overwriting, deleting, renaming, sorting and recalling scenes, plus matrix scenes held by the
' matrix device. A source scene is kept in four places that must stay in step. These are a tile in
' SourceSceneArea, an entry at the same position in CurScenes.SceneList, the device through
' curExternal, and files under the Scene folder named from 10000 + SceneNo (a png preview, a
' window-layout bin and, when a decoder exists, a Dec bin). Matrix scenes are tiles under
' per-matrix nodes of MatrixSceneArea, backed by curMatrixs(curMatrixIndex).Scene and written with
' WriteMatrixData; ProcessBatch tells the device to store one with a six-byte frame. The menu
' actions first locate the selected tile's parent node and its position, then branch on whether
' that node is SourceSceneArea.
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports ClassOdinMatrixs
Partial Public Class PageMain
    Inherits System.Windows.Controls.Page


    ''' <summary>
    ''' Copies each window's UserZIndex from its ImageWin on the canvas into the CurWindows record
    ''' with the same WinID, so the window list follows the stacking shown on screen. Only the first
    ''' record with a matching WinID is updated. Any exception is swallowed, and the records not yet
    ''' reached stay unchanged.
    ''' </summary>
    Private Sub mPanelBack_WinUserZIndexRefreshed(sender As System.Windows.Controls.Canvas) Handles mPanelBack.WinUserZIndexRefreshed
        Try
            Dim mCanvas As Canvas = sender
            For i = 0 To mCanvas.Children.Count - 1
                If TypeOf mCanvas.Children(i) Is ImageWin Then
                    Dim mImageWin As ImageWin = mCanvas.Children(i)
                    For c = 0 To CurWindows.WindowList.Count - 1
                        If mImageWin.WinID = CurWindows.WindowList(c).WinID Then
                            CurWindows.WindowList(c).UserZIndex = mImageWin.UserZIndex
                            Exit For
                        End If
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Creates a source scene from the windows now open. Nothing changes while a decoder load is
    ''' still running or when no window is open. The device must accept the scene number before any
    ''' tile, list entry or file is made. On success the steps run in this order: preview image,
    ''' tile with its press handler, CurScenes entry, window-layout file, service notice, then
    ''' decoder file.
    ''' </summary>
    Private Sub MenuAddScene_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim mScene As New ClassScenes.Scene
        Dim mSourceSceneControl As New ControlScene
        If ClassDecoder.LoadCompeleted = False Then
            If classServer.LanguageChiness Then
                Call ShowMetroDlg("警告", "前一个操作尚未结束，请稍后", "确定", Nothing)
            Else
                Call ShowMetroDlg("Warnning", "One operation has not yet been completed, please wait a moment", "Sure", Nothing)
            End If
            Return
        End If
        Try
            If CurWindows.WindowList.Count > 0 Then
                ' Worked number: a free SceneNo of 5 gives the preview name \Scene\10005.png, the
                ' layout file 10005.bin and the decoder file Dec10005.bin.
                mScene.SceneNo = CurScenes.GetFreeSceneNo
                Dim PicFile As String = "\Scene\" & (10000 + mScene.SceneNo).ToString & ".png"
                Dim CompoundName As String
                If classServer.LanguageChiness Then
                    CompoundName = "没有设定"
                Else
                    CompoundName = "No Set"
                End If
                ' Index is the list count before adding, so the new scene takes the last position,
                ' matching the tile appended to SourceSceneArea below.
                mScene.Index = CurScenes.SceneList.Count
                mScene.Frequency = 0
                mScene.Name = CompoundName
                mScene.Picture = PicFile
                If curExternal.AddScene(mScene.SceneNo) Then
                    Dim mSourceImage As RenderTargetBitmap = mCurPanelBack.SaveWindowsAsImage(mScene.Picture)
                    mSourceSceneControl.Description = CompoundName
                    mSourceSceneControl.Frequency = 0
                    mSourceSceneControl.Width = 240
                    mSourceSceneControl.SceneNo = mScene.SceneNo
                    mSourceSceneControl.Source = mSourceImage
                    mSourceSceneControl.SceneType = "云图"
                    ' The handler makes a press on this tile select it in the tree, so the scene
                    ' menus act on this tile.
                    AddHandler mSourceSceneControl.PreviewMouseDown, AddressOf mSceneControl_PreviewMouseDown
                    Me.SourceSceneArea.Items.Add(mSourceSceneControl)
                    CurScenes.AddScene(mScene)
                    PicFile = Environment.CurrentDirectory & "\Scene\" & (10000 + mScene.SceneNo).ToString & ".bin"
                    CurWindows.SaveWindows(PicFile)
                    Service_AddScene(mScene)
                Else
                    If classServer.LanguageChiness Then
                        Call ShowMetroDlg("添加预案", "无法添加该预案，设备没有连接", "确定", Nothing)
                    Else
                        Call ShowMetroDlg("Add Scene", "Can Not Add The Scene,No Connecting", "Sure", Nothing)
                    End If
                    Return
                End If
                ' Reached only after the device accepted the scene, because the refusal path
                ' returns above.
                If curDecoder IsNot Nothing Then
                    PicFile = Environment.CurrentDirectory & "\Scene\Dec" & (10000 + mScene.SceneNo).ToString & ".bin"
                    curDecoder.SaveDecoders(PicFile)
                End If
            Else
                If classServer.LanguageChiness Then
                    Call ShowMetroDlg("添加预案", "没有任何打开的窗口，无效预案，无法添加", "确定", Nothing)
                Else
                    Call ShowMetroDlg("Add Scene", "No Window，Invalid Scene", "Sure", Nothing)
                End If
            End If
        Catch ex As Exception
            ' Any exception is shown with its stack trace and message; steps that ran before it
            ' are not undone.
            MsgBox(ex.StackTrace & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Overwrites the selected scene with the present state, behind the same decoder-load guard as
    ''' adding. A source scene gets a new preview, layout and decoder file; a matrix scene gets a
    ''' store command sent to the device.
    ''' </summary>
    Private Sub MenuReplaceScene_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If ClassDecoder.LoadCompeleted = False Then
            If classServer.LanguageChiness Then
                Call ShowMetroDlg("警告", "前一个操作尚未结束，请稍后", "确定", Nothing)
            Else
                Call ShowMetroDlg("Warnning", "One operation has not yet been completed, please wait a moment", "Sure", Nothing)
            End If
            Return
        End If
        Dim mSourceSceneControl As ControlScene
        Dim mModifyScene As ClassScenes.Scene
        Dim mTreeNode As DevComponents.WPF.Controls.AdvTreeNode = Nothing
        Dim index As Integer
        Dim TreeNode As DevComponents.WPF.Controls.AdvTreeNode
        Dim n As Integer
        Dim SceneNode As DevComponents.WPF.Controls.AdvTreeNode
        Dim i As Integer
        ' Finds the selected tile's parent node and its position inside that node. For
        ' SourceSceneArea the scan checks its tiles directly; for any other top-level node it
        ' checks every matrix node under MatrixSceneArea. The scan stops at the first node holding
        ' the tile. If nothing is found, mTreeNode stays Nothing and the final warning is shown.
        For n = 0 To mListScenes.Items.Count - 1
            TreeNode = mListScenes.Items(n)
            If TreeNode Is SourceSceneArea Then
                For i = 0 To SourceSceneArea.Items.Count - 1
                    If SourceSceneArea.Items(i) Is mListScenes.SelectedItem Then
                        mTreeNode = SourceSceneArea
                        index = i
                        Exit For
                    End If
                Next
            Else
                For i = 0 To MatrixSceneArea.Items.Count - 1
                    SceneNode = MatrixSceneArea.Items(i)
                    Dim c As Integer
                    For c = 0 To SceneNode.Items.Count - 1
                        If SceneNode.Items(c) Is mListScenes.SelectedItem Then
                            mSourceSceneControl = SceneNode.Items(c)
                            mTreeNode = SceneNode
                            index = c
                            Exit For
                        End If
                    Next
                    If mSourceSceneControl IsNot Nothing Then
                        Exit For
                    End If
                Next

            End If
            If mTreeNode IsNot Nothing Then
                Exit For
            End If
        Next
        If mTreeNode Is SourceSceneArea Then
            If CurWindows.WindowList.Count > 0 Then
                ' The tile's position in SourceSceneArea is used as the scene's position in
                ' CurScenes.SceneList; SortScenes keeps the two in the same order.
                mSourceSceneControl = SourceSceneArea.Items(index)
                If index >= 0 Then
                    mModifyScene = CurScenes.SceneList(index)
                    ' Overwriting resets the use count to 0 on both the scene and its tile.
                    mModifyScene.Frequency = 0
                    If curExternal.AddScene(mModifyScene.SceneNo) Then
                        ' The image is written under the scene's existing Picture name, so the
                        ' scene number and file names stay the same.
                        Dim mSourceImage As RenderTargetBitmap = mCurPanelBack.SaveWindowsAsImage(mModifyScene.Picture)
                        mSourceSceneControl.Frequency = 0
                        mSourceSceneControl.Source = mSourceImage
                        Dim PicFile As String = Environment.CurrentDirectory & "\Scene\" & (10000 + mModifyScene.SceneNo).ToString & ".bin"
                        CurWindows.SaveWindows(PicFile)
                    Else
                        If classServer.LanguageChiness Then
                            Call ShowMetroDlg("修改预案", "无法修改该预案，设备没有连接", "确定", Nothing)
                        Else
                            Call ShowMetroDlg("Modify Scene", "The Device Is Not Connected", "Sure", Nothing)
                        End If
                    End If

                    If curDecoder IsNot Nothing Then
                        Dim PicFile As String = Environment.CurrentDirectory & "\Scene\Dec" & (10000 + mModifyScene.SceneNo).ToString & ".bin"
                        curDecoder.SaveDecoders(PicFile)
                    End If
                End If
            Else
                If classServer.LanguageChiness Then
                    Call ShowMetroDlg("修改预案", "没有任何打开的窗口，无效预案，无法修改", "确定", Nothing)
                Else
                    Call ShowMetroDlg("Modify Scene", "No Window", "Sure", Nothing)
                End If
            End If
        ElseIf mTreeNode IsNot Nothing Then
            ' A matrix scene: mTreeNode is its matrix's node under MatrixSceneArea.
            Try
                ' Sends the store command (Read = False) for the scene at the tile's position in
                ' the current matrix's list. This requires the node's children to follow
                ' curMatrixs(curMatrixIndex).Scene in the same order. An index outside that list
                ' lands in the Catch and shows the select-first warning.
                ProcessBatch(False, curMatrixs.curMatrixs(curMatrixIndex).Scene(index).SceneNo)
            Catch ex As Exception
                If classServer.LanguageChiness Then
                    Call ShowMetroDlg("警告：", "请先选择需要替换的预案", "确定", Nothing)
                Else
                    Call ShowMetroDlg("Warnning：", "Please Select The Scene First", "Sure", Nothing)
                End If
            End Try
        Else
            If classServer.LanguageChiness Then
                Call ShowMetroDlg("警告：", "请先选择需要替换的预案", "确定", Nothing)
            Else
                Call ShowMetroDlg("Warnning：", "Please Select The Scene First", "Sure", Nothing)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Deleting and renaming need a selection and admin rights; running a scene needs only a
    ''' selection.
    ''' </summary>
    Private Sub mListScenes_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs)
        MenuDelScene.IsEnabled = (mListScenes.SelectedItem IsNot Nothing) And CurUsers.AdminAuthorization
        MenuRunScene.IsEnabled = (mListScenes.SelectedItem IsNot Nothing)
        MenuRenameScene.IsEnabled = (mListScenes.SelectedItem IsNot Nothing) And CurUsers.AdminAuthorization
    End Sub
   
    ''' <summary>
    ''' Hides the hover preview when the mouse leaves the list, and clears the flag so the next
    ''' image entered shows it again.
    ''' </summary>
    Private Sub mListScenes_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        If mSceneImageEnter Then
            ImagePre.Visibility = Visibility.Hidden
            mSceneImageEnter = False
        End If
    End Sub
    ''' <summary>
    ''' Shows a large preview of the scene image under the mouse. mSceneImageEnter makes the preview
    ''' start once per entry into an image, so moving within the same image does not restart the
    ''' fade. Moving onto anything that is not an image hides it.
    ''' </summary>
    Private Sub mListScenes_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim result = mListScenes.InputHitTest(e.GetPosition(sender))
        If result IsNot Nothing Then
            If TypeOf e.OriginalSource Is Image Then
                If mSceneImageEnter = False Then
                    mSceneImageEnter = True
                    Dim mImg As Image = e.OriginalSource
                    ImagePre.Visibility = Visibility.Visible
                    ImagePre.Source = mImg.Source
                    Dim x As Integer, y As Integer
                    x = 100
                    ' The preview sits 100 units from the left at the mouse height, pulled up so
                    ' its bottom stays inside GridMain. With GridMain 800 high, ImagePre 200 high
                    ' and the mouse at 700, the test 700 + 200 > 800 holds, so y becomes 600.
                    y = e.GetPosition(GridMain).Y
                    If (y + ImagePre.Height) > GridMain.ActualHeight Then
                        y = GridMain.ActualHeight - ImagePre.Height

                    End If
                    ImagePre.SetValue(Image.MarginProperty, New Thickness(x, y, 0, 0))
                    ' Fades in from fully transparent to opaque over one second each time the
                    ' preview opens.
                    Dim fadeInAnimation As New DoubleAnimation(0, 1, New Duration(TimeSpan.FromSeconds(1.0)))
                    ImagePre.BeginAnimation(Image.OpacityProperty, fadeInAnimation)
                End If
            Else
                If mSceneImageEnter Then
                    ImagePre.Visibility = Visibility.Hidden
                    mSceneImageEnter = False
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' With several panels, snapping is set on each of them; otherwise only the current panel
    ''' changes. The Unchecked handler mirrors this.
    ''' </summary>
    Private Sub mSnopGrid_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles mSnopGrid.Checked
        If mPanelBacks IsNot Nothing Then
            For Each mPanelBack As PanelBackground In mPanelBacks
                mPanelBack.SnapToGrid = True
            Next
        Else
            mCurPanelBack.SnapToGrid = True
        End If
    End Sub
    Private Sub mSnopGrid_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles mSnopGrid.Unchecked
        If mPanelBacks IsNot Nothing Then
            For Each mPanelBack As PanelBackground In mPanelBacks
                mPanelBack.SnapToGrid = False
            Next
        Else
            mCurPanelBack.SnapToGrid = False
        End If
    End Sub
    ''' <summary>
    ''' Under On Error Resume Next, a failing step is skipped and the next one runs, so a removal
    ''' can end up partly done.
    ''' </summary>
    Private Sub MenuDelScene_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        Dim mSourceSceneControl As ControlScene
        Dim mTreeNode As DevComponents.WPF.Controls.AdvTreeNode = Nothing
        Dim index As Integer
        ' Only a scene tile can be deleted; a selected tree node does nothing.
        If mListScenes.SelectedItem Is Nothing Then
            Return
        End If
        If (TypeOf mListScenes.SelectedItem Is ControlScene) = False Then
            Return
        End If
        Dim TreeNode As DevComponents.WPF.Controls.AdvTreeNode
        Dim n As Integer
        Dim SceneNode As DevComponents.WPF.Controls.AdvTreeNode
        Dim i As Integer
        ' Same search as in MenuReplaceScene_Click: the parent node of the selected tile and the
        ' tile's position inside it.
        For n = 0 To mListScenes.Items.Count - 1
            TreeNode = mListScenes.Items(n)
            If TreeNode Is SourceSceneArea Then
                For i = 0 To SourceSceneArea.Items.Count - 1
                    If SourceSceneArea.Items(i) Is mListScenes.SelectedItem Then
                        mTreeNode = SourceSceneArea
                        index = i
                        Exit For
                    End If
                Next
            Else
                For i = 0 To MatrixSceneArea.Items.Count - 1
                    SceneNode = MatrixSceneArea.Items(i)
                    Dim c As Integer
                    For c = 0 To SceneNode.Items.Count - 1
                        If SceneNode.Items(c) Is mListScenes.SelectedItem Then
                            mSourceSceneControl = SceneNode.Items(c)
                            mTreeNode = SceneNode
                            index = c
                            Exit For
                        End If
                    Next
                    If mSourceSceneControl IsNot Nothing Then
                        Exit For
                    End If
                Next
            End If
            If mTreeNode IsNot Nothing Then
                Exit For
            End If
        Next
        If mTreeNode Is SourceSceneArea Then
            Dim mDlg As New DevComponents.WPF.Metro.MetroDialogWindow
            If classServer.LanguageChiness Then
                mDlg.Title = "删除"
                mDlg.Content = "确定要删除该预案吗？"
                mDlg.OkButtonContent = "确定"
                mDlg.CancelButtonContent = Me.FindResource("NO").ToString
            Else
                mDlg.Title = "Remove"
                mDlg.Content = "Sure to Remove This Scene？"
                mDlg.OkButtonContent = "Sure"
                mDlg.CancelButtonContent = "Cancel"
            End If
            mDlg.ShowDialog()
            If mDlg.Ok Then
                ' The device, the service, CurScenes and the tile are all removed by the same
                ' position, which keeps the tiles and the scene list aligned. The decoder file is
                ' deleted only when a decoder is present.
                mSourceSceneControl = SourceSceneArea.Items(index)
                If curDecoder IsNot Nothing Then
                    Dim PicFile As String = Environment.CurrentDirectory & "\Scene\Dec" & (10000 + mSourceSceneControl.SceneNo).ToString & ".bin"
                    If File.Exists(PicFile) Then
                        File.Delete(PicFile)
                    End If
                End If
                mSourceSceneControl.Source = Nothing
                curExternal.DelScene(mSourceSceneControl.SceneNo)
                Service_DelScene(mSourceSceneControl.SceneNo)
                CurScenes.DelScene(index)
                SourceSceneArea.Items.RemoveAt(index)
            End If
        Else
            Dim mDlg As New DevComponents.WPF.Metro.MetroDialogWindow
            mDlg.Title = "删除"
            mDlg.Content = "确定要删除该预案吗？"
            mDlg.OkButtonContent = "确定"
            mDlg.CancelButtonContent = Me.FindResource("NO").ToString
            mDlg.ShowDialog()
            If mDlg.Ok Then
                ' The tree item and the matrix scene at the same position in the current matrix
                ' are removed together. The matrix data is then written so the removal persists.
                mTreeNode.Items.RemoveAt(index)
                curMatrixs.curMatrixs(curMatrixIndex).Scene.RemoveAt(index)
                curMatrixs.WriteMatrixData()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Renames the selected scene tile. An empty entry from the input window leaves everything as
    ''' it was.
    ''' </summary>
    Private Sub MenuRenameScene_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim mSourceSceneControl As ControlScene
        Dim mTreeNode As DevComponents.WPF.Controls.AdvTreeNode = Nothing
        Dim index As Integer
        If mListScenes.SelectedItem Is Nothing Then
            Return
        End If
        If (TypeOf mListScenes.SelectedItem Is ControlScene) = False Then
            Return
        End If

        Dim TreeNode As DevComponents.WPF.Controls.AdvTreeNode
        Dim n As Integer
        Dim SceneNode As DevComponents.WPF.Controls.AdvTreeNode
        Dim i As Integer
        For n = 0 To mListScenes.Items.Count - 1
            TreeNode = mListScenes.Items(n)
            If TreeNode Is SourceSceneArea Then
                For i = 0 To SourceSceneArea.Items.Count - 1
                    If SourceSceneArea.Items(i) Is mListScenes.SelectedItem Then
                        mTreeNode = SourceSceneArea
                        Exit For
                    End If
                Next
            Else
                For i = 0 To MatrixSceneArea.Items.Count - 1
                    SceneNode = MatrixSceneArea.Items(i)
                    Dim c As Integer
                    For c = 0 To SceneNode.Items.Count - 1
                        If SceneNode.Items(c) Is mListScenes.SelectedItem Then
                            mSourceSceneControl = SceneNode.Items(c)
                            mTreeNode = SceneNode
                            index = c
                            Exit For
                        End If
                    Next
                    If mSourceSceneControl IsNot Nothing Then
                        Exit For
                    End If
                Next

            End If
            If mTreeNode IsNot Nothing Then
                Exit For
            End If
        Next
        If mTreeNode Is SourceSceneArea Then
            Dim mWinInput As New WinInput
            If classServer.LanguageChiness Then
                mWinInput.Title = "修改"
                mWinInput.Message = "请输入预案名称"
            Else
                mWinInput.Title = "Modify"
                mWinInput.Message = "Please Input Scene Name"
            End If
            mWinInput.ShowDialog()
            ' For a source scene, the tile's text changes at once, and the list entry is found by
            ' SceneNo, not by position. Only the first match is renamed and reported to the
            ' service.
            If mWinInput.Text <> "" Then
                Dim mSceneControl As ControlScene = mListScenes.SelectedItem
                mSceneControl.Description = mWinInput.Text
                Dim j As Integer
                For j = 0 To CurScenes.SceneList.Count - 1
                    If mSceneControl.SceneNo = CurScenes.SceneList(j).SceneNo Then
                        CurScenes.SceneList(j).Name = mWinInput.Text
                        Service_ReNameScene(mSceneControl.SceneNo, CurScenes.SceneList(j).Name)
                        Exit For
                    End If
                Next

            End If
        Else
            Dim mWinInput As New WinInput
            If classServer.LanguageChiness Then
                mWinInput.Title = "修改"
                mWinInput.Message = "请输入预案名称"
            Else
                mWinInput.Title = "Modify"
                mWinInput.Message = "Please Input Scene Name"
            End If
            mWinInput.ShowDialog()
            If mWinInput.Text <> "" Then
                Dim mSceneControl As ControlScene = mListScenes.SelectedItem
                mSceneControl.Description = mWinInput.Text
                ' For a matrix scene, the name is stored at the tile's position in the current
                ' matrix, and the matrix data is written.
                curMatrixs.curMatrixs(curMatrixIndex).Scene(index).SceneName = mWinInput.Text
                curMatrixs.WriteMatrixData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds and sends a six-byte frame: header, command 9 when Read is True or 8 when False,
    ''' module type, module ID, scene number, and checksum.
    ''' </summary>
    Private Sub ProcessBatch(ByVal Read As Boolean, ByVal SceneNo As Integer)
        Dim strCmd(5) As Byte
        strCmd(0) = &HD5              '帧头 
        If Read Then
            strCmd(1) = 9
        Else
            strCmd(1) = 8
        End If
        strCmd(2) = 17            '模块类型
        strCmd(3) = &HFF          '模块ID 
        ' The scene number is stored as one byte, so only values 0 to 255 fit here.
        strCmd(4) = SceneNo   '序列号 
        ' The checksum is 255 minus the low byte of the sum of the first five bytes. For scene 3
        ' with command 8: 213 + 8 + 17 + 255 + 3 = 496, the low byte is 240, and the checksum is
        ' 255 − 240 = 15.
        Dim CheckSum As Integer = 0
        For i = 0 To 4
            CheckSum += strCmd(i)
        Next
        CheckSum = CheckSum And &HFF
        CheckSum = &HFF - CheckSum

        strCmd(5) = CheckSum

        Try
            ' A send failure is shown with its message and is not retried.
            curExternal.mSocket.Send(strCmd, 6, SocketFlags.None)
        Catch ex As Exception
            If classServer.LanguageChiness Then
                Call ShowMetroDlg("警告", ex.Message, "确定", Nothing)
            Else
                Call ShowMetroDlg("Warnning", ex.Message, "Sure", Nothing)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Recalls a scene in a fixed order. The device closes all windows, every panel closes its
    ''' windows, and the device runs the scene. The window list is then rebuilt from the scene's
    ''' layout file and redrawn.
    ''' </summary>
    Private Sub CallScene(ByVal SceneNo As Integer)
        Dim i As Integer
        Dim mPath As String
        curExternal.ProcessWindow(ClassExternal.WindowOperation.enumCloseAll, Nothing)
        If mPanelBacks IsNot Nothing Then
            For Each mPanelBack As PanelBackground In mPanelBacks
                mPanelBack.CloseAllWindow()
            Next
        Else
            mCurPanelBack.CloseAllWindow()
        End If
        curExternal.RunScene(SceneNo)
        mPath = Environment.CurrentDirectory & "\Scene\" & (10000 + SceneNo).ToString & ".bin"
        ' Drops every window not marked WinFixed and keeps the fixed ones. i advances only when a
        ' window stays, because RemoveAt shifts the next window into position i. For [fixed A, B,
        ' fixed C]: A is kept, B is removed at position 1, then C, now at 1, is kept.
        i = 0
        Do While i < CurWindows.WindowList.Count
            If CurWindows.WindowList(i).WinFixed = True Then
                i += 1
            Else
                CurWindows.WindowList.RemoveAt(i)
            End If
        Loop
        ' Loads the scene's layout (scene 5 reads 10005.bin) on top of the fixed windows, then
        ' LoadWindows redraws the panels.
        CurWindows.LoadWindows(mPath)
        LoadWindows()
    End Sub
    ''' <summary>
    ''' Returns the Key of the camera entry matching a stream. The loop does not stop at a match, so
    ''' the last matching entry wins. With no list, an empty list or no match, the result is an
    ''' empty string.
    ''' </summary>
    Public Function GetIPCNameByAddr(ByVal addr As String, ip As String, protocol As Integer) As String
        Dim mStr() As String
        Dim i As Integer
        GetIPCNameByAddr = ""
        If CurIPCLists Is Nothing Then
            Return ""
        End If
        If CurIPCLists.IPCLists.Count = 0 Then
            Return ""
        End If
        For i = 0 To CurIPCLists.IPCLists.Count - 1
            ' RTSP entries match on StreamAddr, either with the whole addr or with its first
            ' comma-separated part when the first two parts are equal ("X,X" compares X). Other
            ' protocols match IPAddr against ip.
            If protocol = IPC_Type.RTSP Then
                If CurIPCLists.IPCLists(i).StreamAddr = addr Then
                    GetIPCNameByAddr = CurIPCLists.IPCLists(i).Key
                Else

                    If addr.Contains(",") Then
                        mStr = addr.Split(",")
                        If mStr(0) = mStr(1) Then
                            If CurIPCLists.IPCLists(i).StreamAddr = mStr(0) Then
                                GetIPCNameByAddr = CurIPCLists.IPCLists(i).Key
                            End If
                        End If
                    End If
                End If
            Else
                If CurIPCLists.IPCLists(i).IPAddr = ip Then
                    GetIPCNameByAddr = CurIPCLists.IPCLists(i).Key
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Press on a scene tile, left or right: its tree item becomes the selected scene, so the scene
    ''' menu acts on the tile under the mouse (a right press alone selects no tree item).
    ''' </summary>
    Private Sub mSceneControl_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Climbs the visual tree from the tile until a TreeViewItem or the root is reached.
        ' mCurSceneWin and sceneIsSelected are set even when no TreeViewItem is found.
        Dim tItem As DependencyObject = CType(sender, DependencyObject)
        mCurSceneWin = CType(sender, ControlScene)
        Do While tItem IsNot Nothing AndAlso Not TypeOf tItem Is TreeViewItem
            tItem = System.Windows.Media.VisualTreeHelper.GetParent(tItem)
        Loop
        If tItem IsNot Nothing Then CType(tItem, TreeViewItem).IsSelected = True
        sceneIsSelected = True
    End Sub

    ''' <summary>
    ''' Overwriting a scene or a matrix scene needs admin rights, like deleting and renaming
    ''' (mListScenes_ContextMenuOpening).
    ''' </summary>
    Private Sub ContextMenu_Loaded_1(sender As Object, e As RoutedEventArgs)
        MenuReplaceScene.IsEnabled = CurUsers.AdminAuthorization
        MenuSaveMatrixScene.IsEnabled = CurUsers.AdminAuthorization
    End Sub

    ''' <summary>
    ''' Makes the matrix store its present switching as the selected matrix scene.
    ''' </summary>
    Private Sub MenuSaveMatrixScene_Click(sender As Object, e As RoutedEventArgs) Handles MenuSaveMatrixScene.Click
        ' Only a tile outside SourceSceneArea, that is a matrix scene tile, qualifies. Its own
        ' SceneNo goes into the store frame, whereas MenuReplaceScene_Click reads the number from
        ' the matrix scene list.
        If TypeOf mListScenes.SelectedItem Is ControlScene AndAlso Not SourceSceneArea.Items.Contains(mListScenes.SelectedItem) Then
            ProcessBatch(False, CType(mListScenes.SelectedItem, ControlScene).SceneNo)
        Else
            If classServer.LanguageChiness Then
                Call ShowMetroDlg("警告：", "请先选择需要替换的预案", "确定", Nothing)
            Else
                Call ShowMetroDlg("Warnning：", "Please Select The Scene First", "Sure", Nothing)
            End If
        End If
    End Sub

    Private Sub MenuSceneSoryByFrequency_Click(sender As Object, e As RoutedEventArgs) Handles MenuSceneSoryByFrequency.Click
        ' Most used first. OrderByDescending is a stable sort, so scenes with equal Frequency keep
        ' their current relative order.
        SortScenes(CurScenes.SceneList.OrderByDescending(Function(mScene) mScene.Frequency).ToList())
    End Sub

    Private Sub MenuSceneSoryByIndex_Click(sender As Object, e As RoutedEventArgs) Handles MenuSceneSoryByIndex.Click
        ' Ascending SceneNo, whatever the current order or use counts.
        SortScenes(CurScenes.SceneList.OrderBy(Function(mScene) mScene.SceneNo).ToList())
    End Sub

    ''' <summary>
    ''' Puts the scenes in the given order. Each scene moves together with its tile, because the
    ''' scene menus take a tile's place in SourceSceneArea as its place in CurScenes.SceneList.
    ''' The order is saved.
    ''' </summary>
    Private Sub SortScenes(ByVal mOrder As List(Of ClassScenes.Scene))
        ' Each pass puts the scene due at position i there. Positions before i are already
        ' settled, so the j found is never below i. Sorting [S3, S1, S2] to [S1, S2, S3]: S1 moves
        ' from 1 to 0, giving [S1, S3, S2]; then S2 moves from 2 to 1, and S3 stays.
        For i = 0 To mOrder.Count - 1
            Dim j As Integer = CurScenes.SceneList.IndexOf(mOrder(i))
            If j <> i Then
                CurScenes.SceneList.Move(j, i)
                Dim mSceneControl As Object = SourceSceneArea.Items(j)
                SourceSceneArea.Items.RemoveAt(j)
                SourceSceneArea.Items.Insert(i, mSceneControl)
            End If
        Next
        ' The new order is saved once, after all moves.
        CurScenes.SaveScenes()
    End Sub
End Class
