' Displays one input's picture as a tile. The tile has a caption bar, command buttons that appear
' on hover, an inner rectangle (mPartWin) that can be moved and resized, and a context menu, and
' it turns user actions into events for the hosting code. Button and menu handlers raise
' BtnClose_Click, BtnMax_Click, BtnFix_Click or ContentMenu_Click with an integer index, and the
' WinFix lock disables the close and maximum buttons. Dragging the inner rectangle takes three
' steps that share state: MouseDown records the rectangle and the press point, MouseMove chooses a
' drag mode in mMessage while no button is down and applies it while the left button is held, and
' MouseUp reports the end with index 65535. The context-menu handlers find this tile's input point
' through InputIndex plus one and ask the shared decoder collection to close a whole channel, or
' the sub-window under the last mouse press.
Imports System.ComponentModel
Imports System.Threading.Thread
Imports System.Threading
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class ImageWin

    ''' <summary>
    ''' Tag values for btnClose and btnMaximum: the highlight colour name on enter and the normal
    ''' one on leave, written only while the tile is not locked by WinFix.
    ''' </summary>
    Const mNorBtnColor As String = "White"
    Const mSelBtnColor As String = "Yellow"
    Const mDisBtnColor As String = "Black"

    ''' <summary>
    ''' Sent as the WinID argument of every ContentMenu_Click raised here, and passed to
    ''' ChangeWinSource when a double-click assigns a new input.
    ''' </summary>
    Public Property WinID As UInteger
    ''' <summary>
    ''' A 0-based input number: the menu handlers look for the input point whose 1-based Index
    ''' equals InputIndex + 1, and a double-click sets it to the matched Index minus one.
    ''' </summary>
    Public Property InputIndex As UInteger
    Public Property InputDescription As String

    Public Property LeftTop As UInteger
    Public Property RightBottom As UInteger
    Public Property VirtualRect As System.Windows.Int32Rect
    Public Property PreWinRect As System.Windows.Int32Rect

    Private _Stamp As Boolean
    Public Property Stamp As Boolean
        Get
            Return _Stamp
        End Get
        Set(ByVal value As Boolean)
            _Stamp = value
        End Set
    End Property

    Private _InsideScene As Boolean
    Public Property InsideScene As Boolean
        Get
            Return _InsideScene
        End Get
        Set(ByVal value As Boolean)
            _InsideScene = value
        End Set
    End Property


    'IPC模式：
    'IPCMode=true 正常分割
    'IPCMode=false 软件拖拽
    Public Property IPCMode As Boolean = False

    Private mLED As Boolean
    ''' <summary>
    ''' When True, hovering over a tile that has a picture leaves both the caption and the command
    ''' strip hidden.
    ''' </summary>
    Public Property LED As Boolean
        Get
            Return mLED
        End Get
        Set(ByVal value As Boolean)
            mLED = value
        End Set
    End Property

    'Z轴赋值
    Private _UserZIndex As Integer
    ''' <summary>
    ''' Only a changed value is stored and shown as text in mTxtBlock. The constructor writes -1 to
    ''' the field directly, so the text block is not updated at construction, and a later assignment
    ''' of -1 changes nothing.
    ''' </summary>
    Public Property UserZIndex As Integer
        Get
            Return _UserZIndex
        End Get
        Set(ByVal value As Integer)
            If value <> _UserZIndex Then
                _UserZIndex = value
                mTxtBlock.Text = value
            End If
        End Set
    End Property


    '画面
    Public Property Source As System.Windows.Media.ImageSource
        Get
            ' Setting Nothing makes MouseEnter show the caption whatever LED and IPCMode hold. Any
            ' exception while assigning the image source is swallowed.
            Return mImage.Source
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            Try
                mImage.Source = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    '设置标题
    Public Property Caption As String
        Get
            ' Reads and writes the caption label's Content. A failed write is swallowed and the
            ' previous caption stays.
            Return LabCaption.Content
        End Get
        Set(ByVal value As String)
            Try
                LabCaption.Content = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    '设置焦点
    Private mActive As Boolean
    ''' <summary>
    ''' The caption background is repainted only when the value changes: green for active, black
    ''' otherwise. Because the field starts False, assigning False first leaves the background as
    ''' the layout set it.
    ''' </summary>
    Public Property Active As Boolean
        Get
            Return mActive
        End Get
        Set(ByVal value As Boolean)
            If mActive <> value Then
                mActive = value
                If mActive Then
                    GridCaption.Background = Brushes.Green
                Else
                    GridCaption.Background = Brushes.Black
                End If
            End If
        End Set
    End Property

    '设置双击放大锁定
    Private _WinFix As Boolean

    ''' <summary>
    ''' Swaps the lock icon path in btnLock.Tag only on a change. While the value is True, the close
    ''' and maximum buttons neither highlight nor raise their click events. btnLock's own click
    ''' flips the field directly and does not go through this setter.
    ''' </summary>
    Public Property WinFix As Boolean
        Get
            Return _WinFix
        End Get
        Set(ByVal value As Boolean)
            If value <> _WinFix Then
                _WinFix = value
                If _WinFix Then
                    btnLock.Tag = "/NorreRen;component/Images/Lock.png"
                Else
                    btnLock.Tag = "/NorreRen;component/Images/UnLock.png"
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Menu indexes of ContentMenu_Click: the menu and buttons raise 0-3, 5-10 and &HFFFF; LayerTop takes the free 4.
    ''' </summary>
    Public Enum CMenuIndex As Integer
        LayerTop = 4
    End Enum

    ''' <summary>
    ''' The states kept in WinState; this class stores the value and does not act on it.
    ''' </summary>
    Public Enum enumWinState As Integer
        Win_Maximum = 0
        Win_Normal = 1
    End Enum

    '设置全屏状态
    Private _WinState As enumWinState
    Public Property WinState As enumWinState
        Get
            Return _WinState
        End Get
        Set(ByVal value As enumWinState)
            _WinState = value
        End Set
    End Property


    ''' <summary>
    ''' InitializeComponent must run first, because the Source setter used below touches mImage. The
    ''' remaining fields are then set directly, so the UserZIndex setter does not write -1 into
    ''' mTxtBlock.
    ''' </summary>
    Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        _WinState = enumWinState.Win_Normal
        Me.Source = Nothing
        _Stamp = False
        _UserZIndex = -1
        _InsideScene = True
    End Sub

#Region "按键"
    ''' <summary>
    ''' The handlers here raise these with the clicked button as sender, except BtnFix_Click, which
    ''' passes the tile itself.
    ''' </summary>
    Public Event BtnClose_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    Public Event BtnMax_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    Public Event BtnMaxRange_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    Public Event BtnFix_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    Public Event PartWinChanged(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    ''' <summary>
    ''' MenuIndex comes from a menu item's Tag, or is 5 to 10 for the command buttons, or is 65535
    ''' when a mouse button is released over the inner rectangle or while a drag mode is set.
    ''' </summary>
    Public Event ContentMenu_Click(ByVal Sender As Object, ByVal WinID As Integer, ByVal MenuIndex As Integer)

    ''' <summary>
    ''' The hover highlight and the click of both the close and the maximum button all check
    ''' _WinFix, so a locked tile ignores both buttons.
    ''' </summary>
    Private Sub btnClose_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnClose.MouseEnter
        If Not _WinFix Then btnClose.Tag = mSelBtnColor
    End Sub

    Private Sub btnClose_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnClose.MouseLeave
        If Not _WinFix Then btnClose.Tag = mNorBtnColor
    End Sub

    Private Sub btnMaximum_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnMaximum.MouseEnter
        If Not _WinFix Then btnMaximum.Tag = mSelBtnColor
    End Sub

    Private Sub btnClose_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles btnClose.MouseLeftButtonUp
        If Not _WinFix Then
            RaiseEvent BtnClose_Click(sender, e)
        End If
    End Sub

    Private Sub btnMaximum_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnMaximum.MouseLeave
        If Not _WinFix Then btnMaximum.Tag = mNorBtnColor
    End Sub

    Private Sub btnMaximum_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles btnMaximum.MouseLeftButtonUp
        If Not _WinFix Then
            RaiseEvent BtnMax_Click(sender, e)
        End If
    End Sub

#End Region

#Region "窗口变大"
    ''' <summary>
    ''' Gives the close and maximum buttons a higher z-index than the image in the same panel, so
    ''' they are drawn over the picture.
    ''' </summary>
    Private Sub mImageWin_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mImageWin.Loaded
        Panel.SetZIndex(btnClose, 1)
        Panel.SetZIndex(btnMaximum, 1)
        Panel.SetZIndex(mImage, 0)
    End Sub

    ''' <summary>
    ''' Position and size of mPartWin at the moment of the left press, taken from its margin and its
    ''' Width and Height. MouseMove derives every new edge from this snapshot rather than from the
    ''' live element.
    ''' </summary>
    Private mSelWinPos_IMCanvas As System.Windows.Rect
    ''' <summary>
    ''' Press point in the tile's coordinates. MouseMove subtracts it from the current pointer
    ''' position to get the drag offset.
    ''' </summary>
    Private mSelWinHTPoint_IMCanvas As System.Windows.Point
    Private mCaptureImageBrush As System.Windows.Media.ImageBrush = New System.Windows.Media.ImageBrush

    Private Sub ImageWin_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

    End Sub

    ''' <summary>
    ''' The snapshot is taken only for a left press directly on mPartWin; presses anywhere else
    ''' leave the previous snapshot as it was.
    ''' </summary>
    Private Sub ImageWin_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        Dim selWinRect As Border
        Try
            If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
                If e.OriginalSource Is mPartWin Then
                    selWinRect = e.OriginalSource
                    mSelWinPos_IMCanvas.X = mPartWin.Margin.Left
                    mSelWinPos_IMCanvas.Y = mPartWin.Margin.Top
                    mSelWinPos_IMCanvas.Width = selWinRect.Width
                    mSelWinPos_IMCanvas.Height = selWinRect.Height
                    mSelWinHTPoint_IMCanvas.X = e.GetPosition(sender).X
                    mSelWinHTPoint_IMCanvas.Y = e.GetPosition(sender).Y
                End If
            End If
            ' Read later by CloseIPC_Click to pick a sub-window; any press updates it, so the
            ' right-click that opens the menu gives the point of the sub-window to close.
            mouseDownX = e.GetPosition(Me).X
            mouseDownY = e.GetPosition(Me).Y
        Catch ex As Exception
            ' Any failure is shown to the user in a message box with its stack trace instead of
            ' propagating.
            MsgBox(ex.Message & ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "窗显示右上角"

    ''' <summary>
    ''' With a picture, the caption appears only when LED is off, and the command strip only when
    ''' IPCMode is on as well. With no picture, the caption always appears.
    ''' </summary>
    Private Sub ImageWin_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        If Me.Source IsNot Nothing Then
            If Not mLED Then
                GridCaption.Visibility = Windows.Visibility.Visible
                If IPCMode Then
                    GridCmds.Visibility = Windows.Visibility.Visible
                End If
            End If
        Else
            GridCaption.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Leaving hides the caption in both cases; the command strip is hidden only when a picture is
    ''' set.
    ''' </summary>
    Private Sub ImageWin_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        If Me.Source IsNot Nothing Then
            GridCaption.Visibility = Windows.Visibility.Hidden
            GridCmds.Visibility = Windows.Visibility.Hidden
        Else
            GridCaption.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

#End Region

#Region "锁定，解锁问题；删除，还原问题；"

    ''' <summary>
    ''' Sets the icon for the new state before flipping _WinFix, bypassing the WinFix setter. The
    ''' toggle is reported with the tile as sender, and its WinFix already holds the new value.
    ''' </summary>
    Private Sub btnLock_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles btnLock.MouseLeftButtonUp
        If _WinFix Then
            btnLock.Tag = "/NorreRen;component/Images/UnLock.png"
        Else
            btnLock.Tag = "/NorreRen;component/Images/Lock.png"
        End If
        _WinFix = Not _WinFix
        RaiseEvent BtnFix_Click(Me, e)
    End Sub
#End Region

    '*****************************点击各种按键**************************************

    Private Sub MenuContentButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuContentButton.Click
        ' The item's Tag string becomes the Integer menu index, e.g. "2" for the rolling channels;
        ' handled here, so a submenu child's click does not bubble up to its parent as index 0.
        RaiseEvent ContentMenu_Click(Me, WinID, sender.tag)
        e.Handled = True
    End Sub

#Region "Capture按键"
    ''' <summary>
    ''' The hover icon is not switched while the tile's cursor is SizeNWSE; leaving always restores
    ''' the normal icon.
    ''' </summary>
    Private Sub BtnCapture_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnCapture.MouseEnter
        If Me.Cursor IsNot Cursors.SizeNWSE Then BtnCapture.Tag = "/NorreRen;component/Images/Camera_Select.png"
    End Sub

    Private Sub BtnCapture_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnCapture.MouseLeave
        BtnCapture.Tag = "/NorreRen;component/Images/Camera_Normal.png"
    End Sub

    ''' <summary>
    ''' Maps the sender to a ContentMenu_Click index: 5 for capture, 6 for video, and 7 to 10 for
    ''' split 1, 4, 9 and 16. A sender that matches none leaves the index at 0. Nothing is raised
    ''' while the tile's cursor is SizeNWSE.
    ''' </summary>
    Private Sub BtnCapture_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles BtnCapture.MouseLeftButtonUp
        If Me.Cursor IsNot Cursors.SizeNWSE Then
            Dim selCommand As Integer

            If sender Is BtnCapture Then
                selCommand = 5
            ElseIf sender Is BtnVideo Then
                selCommand = 6
            ElseIf sender Is BtnSplit01 Then
                selCommand = 7
            ElseIf sender Is BtnSplit04 Then
                selCommand = 8
            ElseIf sender Is BtnSplit09 Then
                selCommand = 9
            ElseIf sender Is BtnSplit16 Then
                selCommand = 10
            End If
            RaiseEvent ContentMenu_Click(Me, WinID, selCommand)
        End If
    End Sub

    'PartWindow 是滚动画面
    Private _PartWindowVisible As Boolean = False
    ''' <summary>
    ''' Applied only on a change. False uses Hidden rather than Collapsed, so mPartWin keeps its
    ''' layout space while invisible.
    ''' </summary>
    Public Property PartWindowVisible As Boolean
        Get
            Return _PartWindowVisible
        End Get
        Set(ByVal value As Boolean)
            If _PartWindowVisible <> value Then
                If value = vbTrue Then
                    mPartWin.Visibility = Windows.Visibility.Visible
                Else
                    mPartWin.Visibility = Windows.Visibility.Hidden
                End If
                _PartWindowVisible = value
            End If
        End Set
    End Property

    Private mPartWindowInitPosX As Double

    ''' <summary>
    ''' The position is stored in mPartWin.Margin. Each write rebuilds the Thickness with a right
    ''' and bottom of 0, so only the left and top margins place the rectangle.
    ''' </summary>
    Public Property PartWindowLeft As Double
        Get
            Return mPartWin.Margin.Left
        End Get
        Set(ByVal value As Double)
            If value <> mPartWin.Margin.Left Then
                mPartWin.Margin = New System.Windows.Thickness(value, mPartWin.Margin.Top, 0, 0)
            End If
        End Set
    End Property

    Private mPartWindowInitPosY As Double

    ''' <summary>
    ''' Typed Integer, so the getter rounds the Double top margin (for example, 10.6 reads back as
    ''' 11), and writes can only place the rectangle on whole pixels.
    ''' </summary>
    Public Property PartWindowTop As Integer
        Get
            Return mPartWin.Margin.Top
        End Get
        Set(ByVal value As Integer)
            If value <> mPartWin.Margin.Top Then
                mPartWin.Margin = New System.Windows.Thickness(mPartWin.Margin.Left, value, 0, 0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Written straight to mPartWin with no bounds check, unlike drag resizing, which clamps
    ''' against MINWINSIZE and the grid size.
    ''' </summary>
    Public Property PartWindowSizeX As Double
        Get
            Return mPartWin.Width
        End Get
        Set(ByVal value As Double)
            mPartWin.Width = value
        End Set
    End Property

    Public Property PartWindowSizeY As Double
        Get
            Return mPartWin.Height
        End Get
        Set(ByVal value As Double)
            mPartWin.Height = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' The split and video buttons follow the capture button's pattern: a highlighted icon on enter
    ''' unless the cursor is SizeNWSE, and the normal icon on leave.
    ''' </summary>
    Private Sub BtnSplit01_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnSplit01.MouseEnter
        If Me.Cursor IsNot Cursors.SizeNWSE Then BtnSplit01.Tag = "/NorreRen;component/Images/Split01_Select.png"
    End Sub

    Private Sub BtnSplit01_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnSplit01.MouseLeave
        BtnSplit01.Tag = "/NorreRen;component/Images/Split01_Normal.png"
    End Sub

    Private Sub BtnSplit04_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnSplit04.MouseEnter
        If Me.Cursor IsNot Cursors.SizeNWSE Then BtnSplit04.Tag = "/NorreRen;component/Images/Split04_Select.png"
    End Sub

    Private Sub BtnSplit04_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnSplit04.MouseLeave
        BtnSplit04.Tag = "/NorreRen;component/Images/Split04_Normal.png"
    End Sub

    Private Sub BtnSplit09_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnSplit09.MouseEnter
        If Me.Cursor IsNot Cursors.SizeNWSE Then BtnSplit09.Tag = "/NorreRen;component/Images/Split09_Select.png"
    End Sub

    Private Sub BtnSplit09_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnSplit09.MouseLeave
        BtnSplit09.Tag = "/NorreRen;component/Images/Split09_Normal.png"
    End Sub

    Private Sub BtnSplit16_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnSplit16.MouseEnter
        If Me.Cursor IsNot Cursors.SizeNWSE Then BtnSplit16.Tag = "/NorreRen;component/Images/Split16_Select.png"
    End Sub

    Private Sub BtnSplit16_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnSplit16.MouseLeave
        BtnSplit16.Tag = "/NorreRen;component/Images/Split16_Normal.png"
    End Sub

    Private Sub BtnVideo_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnVideo.MouseEnter
        If Me.Cursor IsNot Cursors.SizeNWSE Then BtnVideo.Tag = "/NorreRen;component/Images/Video_Select.png"
    End Sub

    Private Sub BtnVideo_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles BtnVideo.MouseLeave
        BtnVideo.Tag = "/NorreRen;component/Images/Video_Normal.png"
    End Sub


#Region "ImageWin_MouseMove,ImageWin_MouseUp"
    ''' <summary>
    ''' Drag modes stored in mMessage. The values match the Win32 hit-test codes but are only
    ''' compared within this class, with 0 meaning no drag.
    ''' </summary>
    Const HTLEFT As Integer = 10
    Const HTRIGHT As Integer = 11
    Const HTTOP As Integer = 12
    Const HTTOPLEFT As Integer = 13
    Const HTTOPRIGHT As Integer = 14
    Const HTBOTTOMLEFT As Integer = 16
    Const HTCAPTION As Integer = 2
    Const HTBOTTOM As Integer = 15
    Const HTBOTTOMRIGHT As Integer = 17

    ''' <summary>
    ''' Width in pixels of the band along each edge of mPartWin where a press starts a resize
    ''' instead of a move.
    ''' </summary>
    Const MARGINSIZEWINDOW As Integer = 8 ' 缩放时候可以被接受的边缘大小
    ''' <summary>
    ''' Smallest width or height an edge drag aims for, enforced by keeping the pointer at least
    ''' this far from the opposite edge rather than by checking the result.
    ''' </summary>
    Const MINWINSIZE As Integer = 40      '最小窗口大小

    ''' <summary>
    ''' The current drag mode, chosen by MouseMove while no button is pressed and applied while the
    ''' left button is held. It is also used as a Boolean, with any nonzero value counting as true
    ''' in MouseMove and MouseUp.
    ''' </summary>
    Private mMessage As Integer = 0
    ''' <summary>
    ''' Last press position in the tile's coordinates, set by MouseDown and read by CloseIPC_Click
    ''' to choose a sub-window.
    ''' </summary>
    Private mouseDownX As Double
    Private mouseDownY As Double

    ''' <summary>
    ''' Hit testing and dragging are separate phases. The mode is chosen only while both buttons are
    ''' up, so it cannot change during a drag. Movement outside mPartWin clears the mode only when
    ''' the left button is up, so a fast drag that leaves the rectangle keeps working.
    ''' </summary>
    Private Sub ImageWin_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        Dim selWinRect As Border
        Dim selX As Integer, selY As Integer
        Dim newWinHeight As Integer, newWinWidth As Integer
        Dim newPosition_IMCanvasX As Double, newPosition_IMCanvasY As Double
        Dim newWinPosX As Double, newWinPosY As Double
        Try
            ' selX and selY are Integers, so the pointer position inside the border is rounded to
            ' whole pixels before classification.
            If e.OriginalSource Is mPartWin Then
                selWinRect = e.OriginalSource
                selX = e.GetPosition(e.OriginalSource).X
                selY = e.GetPosition(e.OriginalSource).Y

                If (e.LeftButton = System.Windows.Input.MouseButtonState.Released) And _
                    (e.RightButton = System.Windows.Input.MouseButtonState.Released) Then
                    ' Classifies the pointer by its position inside the border. For a 200×100
                    ' rectangle, (195, 96) is past both 192 and 92, giving bottom-right; (195, 50)
                    ' gives right; and (100, 50) lies in no band, giving HTCAPTION, which is a
                    ' move.
                    If selX > (selWinRect.Width - MARGINSIZEWINDOW) Then
                        If selY > (selWinRect.Height - MARGINSIZEWINDOW) Then
                            e.OriginalSource.Cursor = Cursors.SizeNWSE
                            mMessage = HTBOTTOMRIGHT
                        Else
                            If selY < MARGINSIZEWINDOW Then
                                e.OriginalSource.Cursor = Cursors.SizeNESW
                                mMessage = HTTOPRIGHT
                            Else
                                If selY > 2 Then
                                    e.OriginalSource.Cursor = Cursors.SizeWE
                                    mMessage = HTRIGHT
                                Else
                                    e.OriginalSource.Cursor = Cursors.Arrow
                                    mMessage = 0
                                End If
                            End If
                        End If
                    Else
                        If selX < MARGINSIZEWINDOW Then
                            If selY > (selWinRect.Height - MARGINSIZEWINDOW) Then
                                e.OriginalSource.Cursor = Cursors.SizeNESW
                                mMessage = HTBOTTOMLEFT
                            Else
                                If selY < MARGINSIZEWINDOW Then
                                    e.OriginalSource.Cursor = Cursors.SizeNWSE
                                    mMessage = HTTOPLEFT
                                Else
                                    If selY > 2 Then
                                        e.OriginalSource.Cursor = Cursors.SizeWE
                                        mMessage = HTLEFT
                                    Else
                                        e.OriginalSource.Cursor = Cursors.Arrow
                                        mMessage = 0
                                    End If
                                End If
                            End If
                        Else
                            If selY > selWinRect.Height - MARGINSIZEWINDOW Then
                                e.OriginalSource.Cursor = Cursors.SizeNS
                                mMessage = HTBOTTOM
                            Else
                                If selY < MARGINSIZEWINDOW Then
                                    e.OriginalSource.Cursor = Cursors.SizeNS
                                    mMessage = HTTOP
                                Else
                                    e.OriginalSource.Cursor = Cursors.Arrow
                                    mMessage = HTCAPTION
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                If e.LeftButton = System.Windows.Input.MouseButtonState.Released Then mMessage = 0
            End If

            ' The pointer is read in the tile's coordinates, the same frame as the MouseDown
            ' snapshot, so pointer minus press point is the drag offset.
            If (e.LeftButton = System.Windows.Input.MouseButtonState.Pressed) And mMessage Then
                newPosition_IMCanvasX = e.GetPosition(sender).X
                newPosition_IMCanvasY = e.GetPosition(sender).Y
                Select Case mMessage
                    ' The right edge stays fixed. For example, with snapshot X 100 and width 200
                    ' (right 300), a press at 102 and the pointer at 80 give a left of 78 and a
                    ' width of 222. The left is clamped at 0 and the width at the grid width, and
                    ' Canvas.Left is set along with the margin.
                    Case HTLEFT
                        If newPosition_IMCanvasX > (mSelWinPos_IMCanvas.Right - MINWINSIZE) Then newPosition_IMCanvasX = (mSelWinPos_IMCanvas.Right - MINWINSIZE)
                        newWinPosX = mSelWinPos_IMCanvas.X + newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X
                        newWinWidth = mSelWinHTPoint_IMCanvas.X - newPosition_IMCanvasX + mSelWinPos_IMCanvas.Width
                        If newWinPosX < 0 Then newWinPosX = 0
                        If newWinWidth > mImageWinGrid.ActualWidth Then newWinWidth = mImageWinGrid.ActualWidth
                        mPartWin.Margin = New System.Windows.Thickness(newWinPosX, mPartWin.Margin.Top, 0, 0)
                        mPartWin.SetValue(Canvas.LeftProperty, newWinPosX)
                        mPartWin.Width = newWinWidth
                    ' The left edge stays fixed: the width is the original width plus the drag
                    ' offset, capped so the right edge stays within mImageWinGrid. For example,
                    ' left 100, width 200, press at 298 and pointer at 450 give 352, which a
                    ' 400-wide grid cuts to 300.
                    Case HTRIGHT
                        If newPosition_IMCanvasX < (mSelWinPos_IMCanvas.X + MINWINSIZE) Then newPosition_IMCanvasX = (mSelWinPos_IMCanvas.X + MINWINSIZE)
                        newWinPosX = mSelWinPos_IMCanvas.Right + newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X
                        newWinWidth = newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X + mSelWinPos_IMCanvas.Width
                        If newWinWidth > mImageWinGrid.ActualWidth Then newWinWidth = mImageWinGrid.ActualWidth
                        If newWinWidth > (mImageWinGrid.ActualWidth - mPartWin.Margin.Left) Then newWinWidth = mImageWinGrid.ActualWidth - mPartWin.Margin.Left
                        mPartWin.Width = newWinWidth
                    ' Vertical counterpart of HTLEFT: the bottom edge stays put while the top and
                    ' the height change together by the drag offset.
                    Case HTTOP
                        If newPosition_IMCanvasY > (mSelWinPos_IMCanvas.Bottom - MINWINSIZE) Then newPosition_IMCanvasY = (mSelWinPos_IMCanvas.Bottom - MINWINSIZE)
                        newWinPosY = mSelWinPos_IMCanvas.Y + newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y
                        newWinHeight = mSelWinHTPoint_IMCanvas.Y - newPosition_IMCanvasY + mSelWinPos_IMCanvas.Height
                        mPartWin.Height = newWinHeight
                        mPartWin.Margin = New System.Windows.Thickness(mPartWin.Margin.Left, newWinPosY, 0, 0)
                    ' Vertical counterpart of HTRIGHT: the top stays fixed, and the height grows
                    ' with the offset, capped so the bottom stays within mImageWinGrid.
                    Case HTBOTTOM
                        If newPosition_IMCanvasY < (mSelWinPos_IMCanvas.Y + MINWINSIZE) Then newPosition_IMCanvasY = (mSelWinPos_IMCanvas.Y + MINWINSIZE)
                        newWinPosY = mSelWinPos_IMCanvas.Bottom + newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y
                        newWinHeight = newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y + mSelWinPos_IMCanvas.Height
                        If newWinHeight > mImageWinGrid.ActualHeight Then newWinHeight = mImageWinGrid.ActualHeight
                        If newWinHeight > (mImageWinGrid.ActualHeight - mPartWin.Margin.Top) Then newWinHeight = mImageWinGrid.ActualHeight - mPartWin.Margin.Top
                        mPartWin.Height = newWinHeight
                    ' Combines the HTLEFT and HTTOP rules, clamps both the left and the top at 0,
                    ' and sets the width, height and margin together.
                    Case HTTOPLEFT
                        If newPosition_IMCanvasX > (mSelWinPos_IMCanvas.Right - MINWINSIZE) Then newPosition_IMCanvasX = (mSelWinPos_IMCanvas.Right - MINWINSIZE)
                        newWinPosX = mSelWinPos_IMCanvas.X + newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X
                        newWinWidth = mSelWinHTPoint_IMCanvas.X - newPosition_IMCanvasX + mSelWinPos_IMCanvas.Width
                        If newWinPosX < 0 Then newWinPosX = 0
                        If newPosition_IMCanvasY > (mSelWinPos_IMCanvas.Bottom - MINWINSIZE) Then newPosition_IMCanvasY = (mSelWinPos_IMCanvas.Bottom - MINWINSIZE)
                        newWinPosY = mSelWinPos_IMCanvas.Y + newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y
                        newWinHeight = mSelWinHTPoint_IMCanvas.Y - newPosition_IMCanvasY + mSelWinPos_IMCanvas.Height
                        If newWinPosY < 0 Then newWinPosY = 0
                        mPartWin.Width = newWinWidth
                        mPartWin.Height = newWinHeight
                        mPartWin.Margin = New System.Windows.Thickness(newWinPosX, newWinPosY, 0, 0)
                    ' The width and left follow the HTLEFT rule and the height follows the
                    ' HTBOTTOM rule, without its grid cap; the top margin is kept.
                    Case HTBOTTOMLEFT
                        If newPosition_IMCanvasX > (mSelWinPos_IMCanvas.Right - MINWINSIZE) Then newPosition_IMCanvasX = (mSelWinPos_IMCanvas.Right - MINWINSIZE)
                        newWinPosX = mSelWinPos_IMCanvas.X + newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X
                        newWinWidth = mSelWinHTPoint_IMCanvas.X - newPosition_IMCanvasX + mSelWinPos_IMCanvas.Width
                        If newWinPosX < 0 Then newWinPosX = 0
                        If newPosition_IMCanvasY < (mSelWinPos_IMCanvas.Y + MINWINSIZE) Then newPosition_IMCanvasY = (mSelWinPos_IMCanvas.Y + MINWINSIZE)

                        newWinPosY = mSelWinPos_IMCanvas.Bottom + newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y
                        newWinHeight = newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y + mSelWinPos_IMCanvas.Height
                        mPartWin.Width = newWinWidth
                        mPartWin.Height = newWinHeight
                        mPartWin.Margin = New System.Windows.Thickness(newWinPosX, mPartWin.Margin.Top, 0, 0)
                    ' The height and top follow the HTTOP rule, with the top clamped at 0, and the
                    ' width follows the HTRIGHT rule; the left margin is kept.
                    Case HTTOPRIGHT
                        If newPosition_IMCanvasY > (mSelWinPos_IMCanvas.Bottom - MINWINSIZE) Then newPosition_IMCanvasY = (mSelWinPos_IMCanvas.Bottom - MINWINSIZE)
                        newWinPosY = mSelWinPos_IMCanvas.Y + newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y
                        newWinHeight = mSelWinHTPoint_IMCanvas.Y - newPosition_IMCanvasY + mSelWinPos_IMCanvas.Height
                        If newWinPosY < 0 Then newWinPosY = 0
                        If newPosition_IMCanvasX < (mSelWinPos_IMCanvas.X + MINWINSIZE) Then newPosition_IMCanvasX = (mSelWinPos_IMCanvas.X + MINWINSIZE)
                        newWinPosX = mSelWinPos_IMCanvas.Right + newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X
                        newWinWidth = newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X + mSelWinPos_IMCanvas.Width
                        mPartWin.Width = newWinWidth
                        mPartWin.Height = newWinHeight
                        mPartWin.Margin = New System.Windows.Thickness(mPartWin.Margin.Left, newWinPosY, 0, 0)
                    ' Both far edges move with the offset, each capped so the rectangle stays
                    ' inside mImageWinGrid; the left and top stay fixed.
                    Case HTBOTTOMRIGHT
                        If newPosition_IMCanvasX < (mSelWinPos_IMCanvas.X + MINWINSIZE) Then newPosition_IMCanvasX = (mSelWinPos_IMCanvas.X + MINWINSIZE)
                        newWinPosX = mSelWinPos_IMCanvas.Right + newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X
                        newWinWidth = newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X + mSelWinPos_IMCanvas.Width
                        If newWinWidth > mImageWinGrid.ActualWidth Then newWinWidth = mImageWinGrid.ActualWidth
                        If newWinWidth > (mImageWinGrid.ActualWidth - mPartWin.Margin.Left) Then newWinWidth = mImageWinGrid.ActualWidth - mPartWin.Margin.Left
                        mPartWin.Width = newWinWidth

                        If newPosition_IMCanvasY < (mSelWinPos_IMCanvas.Y + MINWINSIZE) Then newPosition_IMCanvasY = (mSelWinPos_IMCanvas.Y + MINWINSIZE)

                        newWinPosY = mSelWinPos_IMCanvas.Bottom + newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y
                        newWinHeight = newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y + mSelWinPos_IMCanvas.Height
                        If newWinHeight > mImageWinGrid.ActualHeight Then newWinHeight = mImageWinGrid.ActualHeight
                        If newWinHeight > (mImageWinGrid.ActualHeight - mPartWin.Margin.Top) Then newWinHeight = mImageWinGrid.ActualHeight - mPartWin.Margin.Top

                        mPartWin.Height = newWinHeight
                    ' Moves without resizing: the new position is the snapshot position plus
                    ' pointer minus press point, kept inside the grid. For example, with a 400×300
                    ' grid, a 200×100 rectangle at (100, 50), a press at (150, 80) and the pointer
                    ' at (420, 90), X of 370 is cut to 200 and Y becomes 60.
                    Case HTCAPTION  '移动窗口
                        newWinPosX = newPosition_IMCanvasX - mSelWinHTPoint_IMCanvas.X + mSelWinPos_IMCanvas.X
                        newWinPosY = newPosition_IMCanvasY - mSelWinHTPoint_IMCanvas.Y + mSelWinPos_IMCanvas.Y
                        If newWinPosX < 0 Then newWinPosX = 0
                        If newWinPosY < 0 Then newWinPosY = 0
                        If newWinPosX > (mImageWinGrid.ActualWidth - mPartWin.Width) Then newWinPosX = mImageWinGrid.ActualWidth - mPartWin.Width
                        If newWinPosY > (mImageWinGrid.ActualHeight - mPartWin.Height) Then newWinPosY = mImageWinGrid.ActualHeight - mPartWin.Height
                        mPartWin.Margin = New System.Windows.Thickness(newWinPosX, newWinPosY, 0, 0)
                End Select
            End If

        Catch ex As Exception
            MsgBox(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Raises index 65535 when the release happens over mPartWin or while a drag mode is set.
    ''' mMessage is not cleared here; the next MouseMove reassigns or clears it.
    ''' </summary>
    Private Sub ImageWin_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If (e.OriginalSource Is mPartWin) Or mMessage Then RaiseEvent ContentMenu_Click(Me, WinID, 65535)
    End Sub

    ''' <summary>
    ''' Applies the pending input choice held in DoubleSource (-1 means none) to this tile, then
    ''' resets it to -1 so the choice is used once. On Error Resume Next skips any failing statement
    ''' and carries on with the next one.
    ''' </summary>
    Private Sub mImageWin_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        On Error Resume Next
        If DoubleSource > -1 Then
            Dim selIndex As Integer = 0
            Dim selWin As ClassWindows.Window
            For Each selWin In CurWindows.WindowList
                ' sender must expose a WinID member, which is resolved at run time.
                If selWin.WinID = sender.WinID Then
                    Dim selExternalInput As ClassInputPoint
                    For Each selExternalInput In curExternal.InputPoints
                        If selExternalInput.Index = DoubleSource Then
                            Me.InputIndex = DoubleSource - 1
                            Me.Caption = selExternalInput.Name
                            ' The bitmap is fetched by the position of the matching input point in
                            ' InputPoints, not by its Index. For example, if Index 3 is the third
                            ' entry, InputIndex becomes 2 and bitmap 2 is shown.
                            Me.Source = CurWinpCAP.GetWriteableBitmap(selIndex)
                            Exit For
                        End If
                        selIndex += 1
                    Next
                    ' The window's input is stored and saved even when no input point matched.
                    selWin.Input = DoubleSource - 1
                    CurWindows.SaveWindows(Nothing)
                    ' Input, InputIndex and ChangeWinSource are 0-based, one below the Index matched above.
                    curExternal.ChangeWinSource(WinID, DoubleSource - 1)
                    Exit For
                End If
            Next

            DoubleSource = -1
        End If
    End Sub

    ''' <summary>
    ''' CloseAllIPC is shown when this tile's input point has type IP_CAMERA4 and collapsed for any
    ''' other type. If no input point matches, its visibility stays as it was.
    ''' </summary>
    Private Sub ContextMenu_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        For selInputNum As Integer = 0 To curExternal.InputPoints.Count - 1
            If curExternal.InputPoints(selInputNum).Index = InputIndex + 1 Then
                If curExternal.InputPoints(selInputNum).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                    CloseAllIPC.Visibility = Windows.Visibility.Visible
                Else
                    CloseAllIPC.Visibility = Windows.Visibility.Collapsed
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Closes the source under the last press in the tile. It finds this tile's input point; for an
    ''' IP_CAMERA4 input it finds the decoder and channel, then picks a sub-window according to that
    ''' channel's split mode. Any other input type or split mode closes nothing.
    ''' </summary>
    Private Sub CloseIPC_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        For selInputNum As Integer = 0 To curExternal.InputPoints.Count - 1
            If curExternal.InputPoints(selInputNum).Index = InputIndex + 1 Then
                If curExternal.InputPoints(selInputNum).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                    ' Input points come in groups of four, and the decoder address is read from
                    ' the first entry of the group; for example, list position 6 gives 4.
                    Dim selIPCInter As Integer = selInputNum - selInputNum Mod 4
                    Dim selDecoderNum As Integer
                    For selDecoderNum = 0 To curDecoder.WSQDecoders.Count - 1
                        If curDecoder.WSQDecoders(selDecoderNum).IpAddr = curExternal.InputPoints(selIPCInter).DecoderIPAddr Then
                            ' Channel within the group, 0 to 3, from the 1-based Index, e.g. Index
                            ' 7 gives 2; CloseDecoderInput receives it as it is.
                            Dim selVideoChannel As Integer = (curExternal.InputPoints(selInputNum).Index - 1) Mod 4
                            Dim selConfig As ModuleWSQDecoder.DecoderChannelConfig
                            selConfig = curDecoder.GetDecoderConfig(selDecoderNum, selVideoChannel)

                            ' An unsplit channel has only sub-window 0.
                            If selConfig.SplitMode = 1 Then
                                curDecoder.CloseDecoderInput(selDecoderNum, selVideoChannel, 0)
                            ElseIf selConfig.SplitMode = 4 Then
                                ' The tile is split into a 2×2 grid and the cell is picked from
                                ' the last press; e.g. a 400×300 tile pressed at (250,
                                ' 100) gives cells of 200×150, column 1, row 0, sub-window 1.
                                Dim selSubWidth As Integer = Me.ActualWidth / 2
                                Dim selSubHeight As Integer = Me.ActualHeight / 2
                                Dim selSubCol As Integer = (mouseDownX) \ selSubWidth
                                Dim selSubRow As Integer = (mouseDownY) \ selSubHeight

                                Dim selSubNum As Integer = (selSubRow) * 2 + selSubCol
                                curDecoder.CloseDecoderInput(selDecoderNum, selVideoChannel, selSubNum)
                            ElseIf selConfig.SplitMode = 9 Then
                                Dim selSubWidth As Integer = Me.ActualWidth / 3
                                Dim selSubHeight As Integer = Me.ActualHeight / 3
                                Dim selSubCol As Integer = (mouseDownX) \ selSubWidth
                                Dim selSubRow As Integer = (mouseDownY) \ selSubHeight

                                Dim selSubNum As Integer = (selSubRow) * 3 + selSubCol
                                curDecoder.CloseDecoderInput(selDecoderNum, selVideoChannel, selSubNum)
                            ElseIf selConfig.SplitMode = 16 Then
                                Dim selSubWidth As Integer = Me.ActualWidth / 4
                                Dim selSubHeight As Integer = Me.ActualHeight / 4
                                Dim selSubCol As Integer = (mouseDownX) \ selSubWidth
                                Dim selSubRow As Integer = (mouseDownY) \ selSubHeight

                                Dim selSubNum As Integer = (selSubRow) * 4 + selSubCol
                                curDecoder.CloseDecoderInput(selDecoderNum, selVideoChannel, selSubNum)
                            End If
                            ' Only the first decoder with a matching address is used.
                            Exit For
                        End If
                    Next
                End If
                ' The search stops at the first input point whose Index matches, whatever its
                ' type.
                Exit For
            End If
        Next


    End Sub

    ''' <summary>
    ''' Uses the same lookup as CloseIPC_Click, but calls CloseDecoderInput without a sub-window
    ''' number and returns after the first matching decoder. An input of any type other than
    ''' IP_CAMERA4 ends the search with nothing closed.
    ''' </summary>
    Private Sub CloseAllIPC_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        For selInputNum As Integer = 0 To curExternal.InputPoints.Count - 1
            If curExternal.InputPoints(selInputNum).Index = InputIndex + 1 Then
                If curExternal.InputPoints(selInputNum).Type <> ClassInputPoint.InputPortType.IP_CAMERA4 Then
                    Exit For
                End If
                Dim selIPCInter As Integer = selInputNum - (selInputNum Mod 4)
                Dim selDecoderNum As Integer
                For selDecoderNum = 0 To curDecoder.WSQDecoders.Count - 1
                    If curDecoder.WSQDecoders(selDecoderNum).IpAddr = curExternal.InputPoints(selIPCInter).DecoderIPAddr Then
                        Dim selVideoChannel As Integer = (curExternal.InputPoints(selInputNum).Index - 1) Mod 4
                        curDecoder.CloseDecoderInput(selDecoderNum, selVideoChannel)
                        Exit Sub
                    End If
                Next
                Exit For
            End If
        Next
    End Sub
#End Region

End Class
