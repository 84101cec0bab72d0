' Draws a video wall as a grid of panels scaled down to canvas pixels, and lets the user create,
' move, resize, stack, maximize and close image windows on it, or drag out a rectangle that
' selects whole panels. Each window has two geometries: its Canvas position and size, and a
' VirtualRect in wall pixels, where every panel is mPSizeX by mPSizeY. SetImageWinVirtualRect
' converts canvas to wall pixels, and AddWindow, MoveWindow and UpdateWinPosSizeByVirtual convert
' back. Mouse handlers record the pressed window's rectangle and hit zone, MouseMove reshapes it
' with half-panel snapping, and MouseUp or MouseLeave commit the change and raise
' WinSizePosChanged. Window IDs come from the slot table mWinIDs and stacking from UserZIndex
' against the counter mMaxZIndex; grid sizes stay zero until DrawRowCols runs on a laid-out
' control.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports DevComponents.WPF.Controls
Imports System.Windows.Media.Imaging
Imports DevComponents.WPF.Metro.AppUIStudio

Partial Public Class PanelBackground
    Inherits UserControl

    ''' <summary>
    ''' The Para of WinSizePosChanged, as PageMain reads it: 0 is create, 3 the fixed flag, 4 a spinner refresh.
    ''' </summary>
    Public Enum WindowOperationMode
        ''' <summary>
        ''' Raised for drags, resizes, maximize toggles and selection changes.
        ''' </summary>
        enumPosSizeChanged = 1
        enumClose = 2
    End Enum

    ''' <summary>
    ''' Smallest width or height, in canvas pixels, that an edge drag can leave (40); MouseMove
    ''' clamps the pointer so the opposite edge stays this far away.
    ''' </summary>
    Private Const MINWINSIZE As Integer = &H28
    ''' <summary>
    ''' Snap distance in canvas pixels: without SnapToGrid, an edge within 8 pixels of a half-panel
    ''' line is pulled onto it.
    ''' </summary>
    Private Const MARGINSIZEWINDOW As Integer = &H8
    ''' <summary>
    ''' Height of the band under a window's top border where a press moves the window instead of
    ''' resizing it.
    ''' </summary>
    Private Const CAPTIONHEIGHT As Integer = &H10
    Private Const DOCKMARGIN As Integer = &H6

    ''' <summary>
    ''' Hit zones stored in mMessage: MouseMove sets one from the pointer's place on a window while
    ''' no button is down, and the Select Case on a held left button uses it to pick which edges
    ''' follow the drag.
    ''' </summary>
    Private Const HTLEFT As Integer = 10 ' Left   边界
    Private Const HTRIGHT As Integer = 11 ' Right Boarder 
    Private Const HTTOP As Integer = &HC 'Top Boarder  
    Private Const HTTOPLEFT As Integer = 13 ' top-left corner 
    Private Const HTTOPRIGHT As Integer = 14 ' top-right corner 
    Private Const HTBOTTOMLEFT As Integer = 16 ' bottom-left corner 
    Private Const HTCAPTION As Integer = 2 '标题栏 
    Private Const HTBOTTOM As Integer = &HF ' Bottom Boarder 
    Private Const HTBOTTOMRIGHT As Integer = 17 ' Bottom-right corner 

    ''' <summary>
    ''' Hit zone of the current drag, one of the HT constants or 0 for none; over a movable window
    ''' it is reassigned only while both buttons are up, so a drag keeps the zone it started with.
    ''' </summary>
    Private mMessage As Integer
    ''' <summary>
    ''' Canvas rectangle of the pressed window at mouse-down; every drag step is computed from it
    ''' plus the pointer's offset from mSelWinHTPoint_IMCanvas, not from the previous step, so steps
    ''' do not add up rounding.
    ''' </summary>
    Private mSelWinPos_IMCanvas As Rect
    ''' <summary>
    ''' Pointer position in canvas coordinates at the mouse-down on a window.
    ''' </summary>
    Private mSelWinHTPoint_IMCanvas As Point
    Private mSubWindowMode As Boolean

    ''' <summary>
    ''' The selected window; the WithEvents handlers below receive close, fix, maximize and menu
    ''' clicks only from the window currently assigned here.
    ''' </summary>
    Public WithEvents mSelImageWindow As ImageWin

    ''' <summary>
    ''' Size of the ID slot table, 500 slots.
    ''' </summary>
    Public Const MAX_WIN_COUNT As Integer = &H1F4

    ''' <summary>
    ''' Slot value marking a free ID; InitWinIDs fills the table with it and closing a window writes
    ''' it back.
    ''' </summary>
    Private Const WIN_FREE_ID As Integer = &HFFFF
    ''' <summary>
    ''' Returned by GetFreeWinIDs when no slot is free; CreateImageWin then creates nothing.
    ''' </summary>
    Private Const WIN_NOFREE_ID As Integer = &HFFFE

    ''' <summary>
    ''' Slot k holds the ID k + _StartWinID while a window uses it, else WIN_FREE_ID.
    ''' </summary>
    Private mWinIDs(MAX_WIN_COUNT) As Integer
    ''' <summary>
    ''' Next Z value to hand out; new and raised windows get it and then it is incremented, so the
    ''' top window sits at mMaxZIndex - 1.
    ''' </summary>
    Private mMaxZIndex As Integer
    Private mRows As UInt32
    Private mCols As UInt32
    ''' <summary>
    ''' Panel size in canvas pixels as DrawRowCols sets it, with the H fields the half sizes used by
    ''' snapping and the dashed midlines; zero until the first DrawRowCols on a laid-out control.
    ''' </summary>
    Public mPGSizeX As UInt32
    Public mHPGSizeX As UInt32
    Public mPGSizeY As UInt32
    Public mHPGSizeY As UInt32

    ''' <summary>
    ''' Address of this group's first panel: the low 4 bits (5 with Hor5Address) hold its 1-based
    ''' column, the bits above its 1-based row, so &amp;H11 is column 1, row 1.
    ''' </summary>
    Private mStartCode As UInt32 = &H11
    ''' <summary>
    ''' Wall-pixel position of the first panel; subtracted from VirtualRect values before scaling to
    ''' canvas and added back after.
    ''' </summary>
    Private mPanelStartVirtualX As Integer
    Private mPanelStartVirtualY As Integer
    Private _Hor5Address As Boolean = False
    ''' <summary>
    ''' 0 selects 1366 by 768 panels, any other value 1920 by 1080.
    ''' </summary>
    Private mPanelResolution As UInt32
    ''' <summary>
    ''' mPSizeX/Y is one panel in wall pixels, mPBSizeX/Y the whole grid in canvas pixels,
    ''' mVPBSizeX/Y the whole grid in wall pixels; canvas to wall scales by mVPBSizeX / mPBSizeX.
    ''' </summary>
    Private mPSizeX As UInt32
    Private mPSizeY As UInt32
    Private mPBSizeX As UInt32
    Private mPBSizeY As UInt32
    Private mVPBSizeX As UInt32
    Private mVPBSizeY As UInt32

    Dim _SourceWinIndex As UInt32
    Dim _SourceWinType As UInt32

    Dim _SnapToGrid As Boolean
    Dim _StartWinID As Integer
    Dim _StartPanelIndex As Integer

    ''' <summary>
    ''' -1 or 0 keep the default panel sizes in DrawRowCols; a positive value makes each panel 32 by
    ''' 18 canvas pixels times this factor.
    ''' </summary>
    Dim _EnlargeTime As Integer = -1
''' <summary>
''' One EnlargeTime unit, a 16:9 panel.
''' </summary>
Private Const BGridSizeX As Integer = 32
Private Const BGirdSizeY As Integer = 18
    ''' <summary>
    ''' Width of the band inside a window's edge where hovering offers a resize.
    ''' </summary>
    Private Const BorderMargin As Integer = 8

    Private mIWCanvasButton As MouseButton

    Private mSelWinSizePosChanged As Boolean = False '窗口位置或者大小是否发生改变 SizePos Changeed 
    ''' <summary>
    ''' Transparency in percent: windows get Opacity (100 - value) / 100, so 0 is opaque and 30
    ''' gives 0.7.
    ''' </summary>
    Private _WinOpacity As Integer
    ''' <summary>
    ''' When True, CloseAllWinByScene clears every window; when False it removes only windows marked
    ''' InsideScene.
    ''' </summary>
    Private _WholePanelScene As Boolean

    ''' <summary>
    ''' Raised after the stacking order changes, with the window canvas, so listeners can reread
    ''' each window's UserZIndex.
    ''' </summary>
    Public Event WinUserZIndexRefreshed(ByVal sender As Canvas)
    ''' <summary>
    ''' Para is a WindowOperationMode value, or 0 when CreateImageWin has just made the window.
    ''' </summary>
    Public Event WinSizePosChanged(ByVal sender As ImageWin, ByVal Para As Integer) '窗口位置或者大小改变了。
    ''' <summary>
    ''' NewSource is either the drag source's index or the drop point packed as (y &lt;&lt; 16) + x
    ''' inside the window, as SourceWinType decides in Drop.
    ''' </summary>
    Public Event WinSourceChanged(ByVal Sender As ImageWin, ByVal NewSource As Integer)

    ''' <summary>
    ''' Set on every left press; a SourceWinType 4 drop only routes the matrix while it is True.
    ''' </summary>
    Dim HasChoose As Boolean = True

    Dim firstdownx As Double
    Dim firstdowny As Double
    Dim lastMoveX As Double
    Dim lastMoveY As Double


    ''' <summary>
    ''' Derives the first panel's wall-pixel origin from StartCode. With &amp;H23 and 1920 by 1080
    ''' panels, column 3 and row 2 give X = (3 - 1) * 1920 = 3840 and Y = (2 - 1) * 1080 = 1080. The
    ''' StartCode and PanelResolution setters call it; changing Hor5Address alone does not.
    ''' </summary>
    Private Sub SetPanelVirtualPos()
        If Hor5Address Then
            mPanelStartVirtualX = (((mStartCode And &H1F) - 1) * mPSizeX)
            mPanelStartVirtualY = (((mStartCode >> 5) - 1) * mPSizeY)
        Else
            mPanelStartVirtualX = (((mStartCode And &HF) - 1) * mPSizeX)
            mPanelStartVirtualY = (((mStartCode >> 4) - 1) * mPSizeY)
        End If
    End Sub
    ''' <summary>
    ''' A change moves the wall origin at once; panel labels show the new codes at the next
    ''' DrawRowCols.
    ''' </summary>
    Public Property StartCode() As UInt32   'from 1 ----- 31( 0x1F) 1-----15(0xF )
        Get
            Return mStartCode
        End Get
        Set(ByVal value As UInt32)
            If Not (value = mStartCode) Then
                mStartCode = value
                SetPanelVirtualPos()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag; set it before StartCode so SetPanelVirtualPos and the labels split the
    ''' code with the matching bit width.
    ''' </summary>
    Public Property Hor5Address As Boolean
        Get
            Return _Hor5Address
        End Get
        Set(ByVal value As Boolean)
            _Hor5Address = value
        End Set
    End Property
    ''' <summary>
    ''' Index of the dragged source; CreateImageWin copies it to the new window's InputIndex and a
    ''' right-button drop with type 0 reports it.
    ''' </summary>
    Property SourceWinIndex As UInt32
        Get
            Return _SourceWinIndex
        End Get
        Set(ByVal value As UInt32)
            _SourceWinIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the drop action in Drop and PreviewDragEnter; any value above 0 makes CreateImageWin
    ''' set IPCMode.
    ''' </summary>
    Property SourceWinType As UInt32
        Get
            Return _SourceWinType
        End Get
        Set(ByVal value As UInt32)
            _SourceWinType = value
        End Set
    End Property

    ''' <summary>
    ''' Picture that follows the pointer during a drag; when Nothing, the plain rectangle mFocusRect
    ''' is used instead, and DragOver, PreviewDragEnter and Drop all choose between them this way.
    ''' </summary>
    Property Source As BitmapSource
        Get
            Return Me.mFocusImage.Source
        End Get
        Set(ByVal value As BitmapSource)
            Me.mFocusImage.Source = value
        End Set
    End Property

    ''' <summary>
    ''' True makes every dragged edge and every move snap to a half-panel line; False snaps only
    ''' within MARGINSIZEWINDOW of one.
    ''' </summary>
    Property SnapToGrid As Boolean
        Get
            Return _SnapToGrid
        End Get
        Set(ByVal value As Boolean)
            _SnapToGrid = value
        End Set
    End Property

    ''' <summary>
    ''' ID of slot 0; a slot's index is the ID minus this value.
    ''' </summary>
    Property StartWinID As Integer
        Get
            Return _StartWinID
        End Get
        Set(ByVal value As Integer)
            _StartWinID = value
        End Set
    End Property

    ''' <summary>
    ''' Number shown on the first panel's label; the rest count up row by row.
    ''' </summary>
    Property StartPanelIndex As Integer
        Get
            Return _StartPanelIndex
        End Get
        Set(ByVal value As Integer)
            _StartPanelIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Rescales the grid and keeps each window on the same wall spot by multiplying its position
    ''' and size by new grid size over old. From the 5 by 5 default of 192 by 96, setting 10 gives
    ''' 320 by 180, so a window at left 96 moves to 160. Before the first layout (mPGSizeX 0) only
    ''' the value is stored.
    ''' </summary>
    Property EnlargeTime As Integer
        Get
            Return _EnlargeTime
        End Get
        Set(ByVal value As Integer)
            Dim CurWin As ImageWin
            Dim TmpX As Double
            Dim TmpY As Double
            Dim tmpsx As Integer
            Dim tmpsy As Integer

            If value <> _EnlargeTime Then
                If mPGSizeX > 0 Then
                    ' The old sizes must be read before DrawRowCols replaces them.
                    Dim oldX As Integer = mPGSizeX
                    Dim oldY As Integer = mPGSizeY
                    _EnlargeTime = value
                    DrawRowCols()

                    For CurWinIndex As Integer = 0 To mIWCanvas.Children.Count - 1
                        If TypeOf mIWCanvas.Children(CurWinIndex) Is ImageWin Then
                            CurWin = mIWCanvas.Children(CurWinIndex)
                            TmpX = Canvas.GetLeft(CurWin)
                            TmpX *= mPGSizeX
                            TmpX /= oldX

                            TmpY = Canvas.GetTop(CurWin)
                            TmpY *= mPGSizeY
                            TmpY /= oldY

                            ' Sizes pass through Integer, so a width loses its fraction on each
                            ' rescale.
                            tmpsx = CInt(CurWin.Width)

                            tmpsx = tmpsx * mPGSizeX / oldX
                            tmpsy = CInt(CurWin.Height)

                            tmpsy = tmpsy * mPGSizeY / oldY
                            CurWin.SetValue(Canvas.LeftProperty, TmpX)
                            CurWin.SetValue(Canvas.TopProperty, TmpY)

                            CurWin.Width = tmpsx
                            CurWin.Height = tmpsy
                        End If

                    Next

                Else
                    _EnlargeTime = value
                End If

                SetLEDImagePosSize()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Values over 100 are ignored; a new value is applied to every existing window, and
    ''' CreateImageWin and AddWindow apply it to later ones.
    ''' </summary>
    Property WinOpacity As Integer
        Get
            Return _WinOpacity
        End Get
        Set(ByVal value As Integer)
            Dim CurWin As ImageWin
            If Not (value = _WinOpacity) Then
                If value <= 100 Then
                    For CurWinIndex As Integer = 0 To mIWCanvas.Children.Count - 1
                        If TypeOf mIWCanvas.Children(CurWinIndex) Is ImageWin Then
                            CurWin = mIWCanvas.Children(CurWinIndex)
                            CurWin.Opacity = ((100 - value) / 100)
                        End If
                    Next

                    _WinOpacity = value
                End If
            End If

        End Set
    End Property

    Property WholePanelScene As Boolean
        Get
            Return _WholePanelScene
        End Get
        Set(ByVal value As Boolean)
            _WholePanelScene = value
        End Set
    End Property


    ''' <summary>
    ''' Changes the panel's size in wall pixels only; the canvas grid stays, so windows keep their
    ''' canvas places while the wall values derived from them change at the next
    ''' SetImageWinVirtualRect.
    ''' </summary>
    Public Property PanelResolution As UInt32
        Get
            Return mPanelResolution
        End Get
        Set(ByVal value As UInt32)
            If Not (mPanelResolution = value) Then
                mPanelResolution = value
                If mPanelResolution = 0 Then
                    mPSizeX = 1366
                    mPSizeY = 768
                ElseIf mPanelResolution = 1 Then
                    mPSizeX = 1920
                    mPSizeY = 1080
                Else
                    mPSizeX = 1920
                    mPSizeY = 1080
                End If
                mVPBSizeX = mPSizeX * mCols
                mVPBSizeY = mPSizeY * mRows
                SetPanelVirtualPos()
            End If
        End Set
    End Property

    Public ReadOnly Property PanelCount As UInt32
        Get
            PanelCount = mRows * mCols
        End Get
    End Property

    ''' <summary>
    ''' Zero is ignored; other values update the wall height and redraw the grid, which resizes the
    ''' control. Existing windows are not moved.
    ''' </summary>
    Public Property Rows As UInt32
        Get
            Rows = mRows
        End Get
        Set(ByVal value As UInt32)
            If value > 0 Then
                mRows = value
                mVPBSizeY = mPSizeY * mRows
                DrawRowCols()
            End If
        End Set
    End Property

    Public Property Cols As UInt32
        Get
            Cols = mCols
        End Get
        Set(ByVal value As UInt32)
            If value > 0 Then
                mCols = value
                mVPBSizeX = mPSizeX * mCols
                DrawRowCols()
            End If

        End Set
    End Property


    Private Sub InitWinIDs()
        For Index As Integer = 0 To (MAX_WIN_COUNT - 1)
            mWinIDs(Index) = WIN_FREE_ID
        Next
    End Sub

    ''' <summary>
    ''' Returns the first free slot's ID without claiming it; the caller writes the ID into mWinIDs,
    ''' so two calls in a row give the same ID. With StartWinID 100 and slots 0 and 1 taken it
    ''' returns 102.
    ''' </summary>
    Public Function GetFreeWinIDs() As Integer
        For Index As Integer = 0 To MAX_WIN_COUNT - 1
            If mWinIDs(Index) = WIN_FREE_ID Then
                Return Index + _StartWinID
            End If
        Next

        Return WIN_NOFREE_ID
    End Function

    ''' <summary>
    ''' Starts as a 5 by 5 wall of 1920 by 1080 panels whose first panel is row 1, column 1; the
    ''' grid itself is drawn in Loaded, once the control has a size.
    ''' </summary>
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        mRows = 5
        mCols = 5
        mPanelResolution = 1
        mPSizeX = 1920
        mPSizeY = 1080
        mVPBSizeX = mPSizeX * mCols
        mVPBSizeY = mPSizeY * mRows
        mStartCode = &H11
        StartWinID = 0
        SnapToGrid = True
        mMaxZIndex = 0
        WholePanelScene = True
        InitWinIDs()
    End Sub

    ''' <summary>
    ''' Places a window on the canvas from its VirtualRect. With 1920 by 1080 panels and a 192 by 96
    ''' grid, X 3840 from origin 0 gives left 384, and width 1920 gives 192. Does nothing before the
    ''' grid exists.
    ''' </summary>
    Private Sub UpdateWinPosSizeByVirtual(ByRef mCurImage As ImageWin)
        If mPGSizeX = 0 Then Exit Sub
        Dim TmpX As Double
        Dim TmpY As Double
        Dim mSizeX As Integer
        Dim mSizeY As Integer
        TmpX = (mPGSizeX * (mCurImage.VirtualRect.X - mPanelStartVirtualX))
        TmpY = (mPGSizeY * (mCurImage.VirtualRect.Y - mPanelStartVirtualY))
        TmpX = (TmpX / mPSizeX)
        TmpY = (TmpY / mPSizeY)
        mSizeX = (mPGSizeX * mCurImage.VirtualRect.Width) / mPSizeX
        mSizeY = (mPGSizeY * mCurImage.VirtualRect.Height) / mPSizeY
        mCurImage.SetValue(Canvas.LeftProperty, TmpX)
        mCurImage.SetValue(Canvas.TopProperty, TmpY)
        mCurImage.Width = mSizeX
        mCurImage.Height = mSizeY
    End Sub

    ''' <summary>
    ''' Draws the grid now that ActualWidth is known, then lays out windows that still have zero
    ''' size, since AddWindow scaled them by a grid that was still zero.
    ''' </summary>
    Private Sub Background_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Dim AddWinCount As Integer = 0
        DrawRowCols()

        For WinIndex As Integer = 0 To mIWCanvas.Children.Count - 1
            If TypeOf mIWCanvas.Children(WinIndex) Is ImageWin Then
                Dim CurWin As ImageWin = mIWCanvas.Children(WinIndex)
                If (CurWin.Width = 0 Or CurWin.Height = 0) Then
                    UpdateWinPosSizeByVirtual(CurWin)
                End If
            End If
        Next
        SetLEDImagePosSize()
        If AddWinCount > 0 Then
            Return
        End If

        Dim mRect As Rect
        mRect.X = 0
        mRect.Y = 0
        mRect.Width = 200
        mRect.Height = 200
    End Sub

    ''' <summary>
    ''' Rebuilds the background: picks the panel size in canvas pixels, sizes the control to the
    ''' whole grid, then draws dashed panel midlines, solid panel borders and one label per panel.
    ''' Windows live on mIWCanvas, which is raised above it.
    ''' </summary>
    Private Sub DrawRowCols()

        Dim CurCol As UInt32
        Dim CurRow As UInt32
        Dim TmpIndex As UInt32
        Dim TmpStartX As Double
        Dim TextTemp As String
        Dim tmpCode As Integer

        Dim TmpStartY As Double
        Dim tmpDoubleCollection As DoubleCollection = New DoubleCollection()
        ' Before layout ActualWidth is 0; returning keeps mPGSizeX at its old value, zero on first
        ' use.
        If Me.ActualWidth <= 0.0 Then
            Return
        End If

        ' Default sizes: 320 by 180 per panel when both rows and columns are under 4, else 192 by
        ' 96. The half sizes set in each branch are recomputed just below.
        If (_EnlargeTime <= 0) Then
            If Rows < &H4 And Cols < &H4 Then
                mPGSizeX = &H140
                mHPGSizeX = &HA0
                
                mPGSizeY = &HB4
                mHPGSizeY = 90
            Else
                mPGSizeX = &HC0
                mHPGSizeX = 108
                
                mPGSizeY = &H60
                mHPGSizeY = 54
            End If

        Else
            mPGSizeX = BGridSizeX * _EnlargeTime
            mPGSizeY = BGirdSizeY * _EnlargeTime
        End If
        mHPGSizeX = (mPGSizeX / 2)
        mHPGSizeY = (mPGSizeY / 2)
        ' The drop indicators are a quarter panel wide and high.
        mFocusRect.Width = (mHPGSizeX / 2)
        mFocusRect.Height = (mHPGSizeY / 2)
        mFocusImage.Width = (mHPGSizeX / 2)
        mFocusImage.Height = (mHPGSizeY / 2)
        mPBSizeX = mPGSizeX * mCols
        mPBSizeY = mPGSizeY * mRows
        Me.Width = mPBSizeX
        Me.Height = mPBSizeY
        ' Keeps the first child of mBGCanvas and removes the lines and labels of the previous
        ' draw, so redraws do not stack up.
        If mBGCanvas.Children.Count > 1 Then
            mBGCanvas.Children.RemoveRange(1, mBGCanvas.Children.Count - 1)
        End If
        tmpDoubleCollection.Add(8)
        tmpDoubleCollection.Add(4)

        ' Odd multiples of the half panel width are panel centres: with 5 columns and 96-pixel
        ' halves, 1, 3, ..., 9 give 96, 288, ..., 864. These dashed lines show the half-panel
        ' lines that snapping uses.
        For CurCol = 1 To mCols * 2 - 1 Step 2
            Dim mLine As Line
            mLine = New Line
            mLine.StrokeThickness = 1
            mLine.Stroke = Brushes.Chocolate
            mLine.StrokeDashArray = tmpDoubleCollection
            mLine.X1 = CurCol * mHPGSizeX
            mLine.Y1 = 0
            mLine.X2 = CurCol * mHPGSizeX
            mLine.Y2 = mPBSizeY
            mBGCanvas.Children.Add(mLine)
        Next
        For CurRow = 1 To mRows * 2 - 1 Step 2
            Dim mLine As Line

            mLine = New Line
            mLine.StrokeThickness = 1
            mLine.Stroke = Brushes.Chocolate
            mLine.StrokeDashArray = tmpDoubleCollection
            mLine.X1 = 0
            mLine.Y1 = CurRow * mHPGSizeY
            mLine.X2 = mPBSizeX
            mLine.Y2 = CurRow * mHPGSizeY
            mBGCanvas.Children.Add(mLine)
        Next

        ' The inclusive bound draws both outer borders, mCols + 1 lines.
        For CurCol = 0 To mCols
            Dim mLine As Line
            mLine = New Line
            mLine.StrokeThickness = 1
            mLine.Stroke = Brushes.White
            mLine.X1 = CurCol * mPGSizeX
            mLine.Y1 = 0
            mLine.X2 = CurCol * mPGSizeX
            mLine.Y2 = mPBSizeY
            mBGCanvas.Children.Add(mLine)
        Next

        For CurRow = 0 To mRows
            Dim mLine As Line
            mLine = New Line
            mLine.StrokeThickness = 1
            mLine.Stroke = Brushes.White
            mLine.X1 = 0
            mLine.Y1 = CurRow * mPGSizeY
            mLine.X2 = mPBSizeX
            mLine.Y2 = CurRow * mPGSizeY
            mBGCanvas.Children.Add(mLine)
        Next
        ' Labels count from StartPanelIndex row by row and show each panel's address code in hex.
        ' With StartCode &H11, row 1 and column 2 give &H11 + &H10 + 2 = &H23, shown as the index
        ' followed by (23).
        TmpIndex = CUInt(StartPanelIndex)
        For CurRow = 0 To mRows - 1
            TmpStartY = ((CurRow * mPGSizeY) + 4)
            For CurCol = 0 To mCols - 1
                Dim mTextBlock As TextBlock
                mTextBlock = New TextBlock
                TmpStartX = ((CurCol * mPGSizeX) + 4)
                If (Hor5Address) Then
                    tmpCode = (StartCode + (CurRow << 5) + CurCol)
                Else
                    tmpCode = (StartCode + (CurRow << 4) + CurCol)
                End If
                TextTemp = (TmpIndex.ToString & "(")
                ' Codes up to &H10 get a 0 before their hex digits.
                If tmpCode > &H10 Then
                    TextTemp = TextTemp + Hex(tmpCode) + ")"
                Else
                    TextTemp = TextTemp + "0" + Hex(tmpCode) + ")"
                End If
                mTextBlock.Foreground = Brushes.DarkGray
                mTextBlock.Text = TextTemp
                mBGCanvas.Children.Add(mTextBlock)
                mTextBlock.Margin = New Thickness(TmpStartX, TmpStartY, 0, 0)
                TmpIndex += 1
            Next
        Next
        ' Puts the window canvas above the background so windows and drop indicators draw over the
        ' grid.
        Canvas.SetZIndex(Me.mIWCanvas, 1)
    End Sub

    ''' <summary>
    ''' Creates a window at the canvas rectangle mRect, makes it the selected top window, and
    ''' derives its VirtualRect and panel span. Returns False when no ID is free.
    ''' </summary>
    Private Function CreateImageWin(ByVal Sender As Canvas, ByVal mRect As Rect) As Boolean
        Dim CurWinID As Integer = GetFreeWinIDs()

        If (Not (CurWinID = WIN_NOFREE_ID)) Then
            If Not mSelImageWindow Is Nothing Then
                mSelImageWindow.Active = False
            End If
            mSelImageWindow = New ImageWin
            mSelImageWindow.Width = mRect.Width
            mSelImageWindow.Height = mRect.Height
            mSelImageWindow.InputIndex = _SourceWinIndex
            ' Top of the stack: the window takes the current mMaxZIndex and the counter moves past
            ' it.
            mSelImageWindow.UserZIndex = mMaxZIndex
            Canvas.SetZIndex(mSelImageWindow, mMaxZIndex)
            mMaxZIndex += 1
            mSelImageWindow.Opacity = ((100 - _WinOpacity) / 100)
            mIWCanvas.Children.Add(mSelImageWindow)
            mSelImageWindow.Active = True
            mSelImageWindow.SetValue(Canvas.LeftProperty, mRect.X)
            mSelImageWindow.SetValue(Canvas.TopProperty, mRect.Y)
            ' Claims the slot that GetFreeWinIDs only found.
            mWinIDs(CurWinID - _StartWinID) = CurWinID
            mSelImageWindow.WinID = CurWinID
            If SourceWinType > 0 Then
                mSelImageWindow.IPCMode = True
            End If
            ' Para 0 tells WinSizePosChanged listeners the window is new.
            SetImageWinVirtualRect(mSelImageWindow, 0)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Resets the Z counter so a caller can restack windows with SetUserIndex. Always returns 0.
    ''' </summary>
    Public Function InitUserIndex() As Integer
        mMaxZIndex = 0
        Return 0
    End Function

    ''' <summary>
    ''' Moves the window with this ID to the top Canvas Z and returns that Z; its UserZIndex
    ''' property is left as it was. Returns 0 when no window matches, which is also the result for a
    ''' match while mMaxZIndex is 0.
    ''' </summary>
    Public Function SetUserIndex(ByVal WinID As Integer) As Integer
        Dim CurImageWin As ImageWin
        For Each Child As Object In mIWCanvas.Children
            If TypeOf Child Is ImageWin Then
                CurImageWin = Child
                If CurImageWin.WinID = WinID Then
                    Canvas.SetZIndex(Child, mMaxZIndex)
                    mMaxZIndex += 1
                    Return (mMaxZIndex - 1)
                End If
            End If

        Next

        Return 0
    End Function

    ''' <summary>
    ''' mRect is in absolute virtual pixels, as VirtualRect holds them, so the panel origin is
    ''' subtracted before scaling, as in AddWindow. Always returns False.
    ''' </summary>
    Public Function SetCurrentWin(ByVal mRect As Rect) As Boolean
         If Not mSelImageWindow Is Nothing Then
            Dim mWidth As Integer
            Dim mHeight As Integer
            ' Same wall-to-canvas scaling as UpdateWinPosSizeByVirtual; VirtualRect is then
            ' derived back from the canvas values, so it carries their rounding.
            Dim TmpLeft As Double = (mPGSizeX * (mRect.X - mPanelStartVirtualX))
            Dim TmpTop As Double = (mPGSizeY * (mRect.Y - mPanelStartVirtualY))
            TmpLeft = (TmpLeft / mPSizeX)
            TmpTop = (TmpTop / mPSizeY)
            mWidth = ((mPGSizeX * mRect.Width) / mPSizeX)
            mHeight = ((mPGSizeY * mRect.Height) / mPSizeY)
            mSelImageWindow.Width = mWidth
            mSelImageWindow.Height = mHeight
            mSelImageWindow.SetValue(Canvas.LeftProperty, TmpLeft)
            mSelImageWindow.SetValue(Canvas.TopProperty, TmpTop)
            SetImageWinVirtualRect(mSelImageWindow, WindowOperationMode.enumPosSizeChanged)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Builds a window from a stored ClassWindows.Window, scaling its wall-pixel rectangle to
    ''' canvas units and copying its flags and part-window settings; no WinSizePosChanged is raised.
    ''' With NewWinID the ID comes from GetFreeWinIDs, otherwise the stored ID is kept, and either
    ''' way its slot is marked taken.
    ''' </summary>
    Public Function AddWindow(ByRef CurWin As ClassWindows.Window, Optional ByVal NewWinID As Boolean = False) As ImageWin
        Dim CurImageWin As ImageWin = New ImageWin
        Dim mSizeX As Integer
        Dim mSizeY As Integer
        Dim CurWinID As Integer

        Dim TmpX As Double = (mPGSizeX * (CurWin.Left - mPanelStartVirtualX))
        Dim TmpY As Double = (mPGSizeY * (CurWin.Top - mPanelStartVirtualY))
        TmpX = (TmpX / mPSizeX)
        TmpY = (TmpY / mPSizeY)
        mSizeX = ((mPGSizeX * CurWin.Width) / mPSizeX)
        mSizeY = ((mPGSizeY * CurWin.Height) / mPSizeY)
        CurImageWin = New ImageWin
        CurImageWin.Width = mSizeX
        CurImageWin.Height = mSizeY
        CurImageWin.InputIndex = CUInt(CurWin.Input)
        ' Keeps the Z counter above every loaded window, so windows made later stack on top.
        If (mMaxZIndex <= CurWin.UserZIndex) Then
            mMaxZIndex = (CurWin.UserZIndex + 1)
        End If
        CurImageWin.LeftTop = CUInt(CurWin.LeftTop)
        CurImageWin.RightBottom = CUInt(CurWin.RightBottom)
        CurImageWin.SetValue(Canvas.LeftProperty, TmpX)
        CurImageWin.SetValue(Canvas.TopProperty, TmpY)
        If NewWinID Then
            CurWinID = GetFreeWinIDs()
        Else
            CurWinID = CurWin.WinID
        End If

        mWinIDs(CurWinID - _StartWinID) = CurWinID
        CurImageWin.WinID = CurWinID
        ' VirtualRect keeps the stored wall rectangle exactly, not a value derived back from the
        ' canvas.
        CurImageWin.VirtualRect = (New Int32Rect(CurWin.Left, CurWin.Top, CurWin.Width, CurWin.Height))
        CurImageWin.Opacity = ((100 - _WinOpacity) / 100)
        CurImageWin.WinFix = CurWin.WinFixed
        CurImageWin.UserZIndex = CurWin.UserZIndex
        CurImageWin.IPCMode = CurWin.IPCMode
        CurImageWin.PartWindowVisible = CurWin.HasPartWindow
        CurImageWin.PartWindowLeft = CurWin.PartWindowLeft
        CurImageWin.PartWindowTop = CurWin.PartWindowTop
        CurImageWin.PartWindowSizeX = CurWin.PartWindowSizeX
        CurImageWin.PartWindowSizeY = CurWin.PartWindowSizeY
        mIWCanvas.Children.Add(CurImageWin)
        ' Part-window data also goes to the output hardware layer through curExternal.
        If CurImageWin.PartWindowVisible Then

            ModuleGL.curExternal.SetOutputCardPartWindow(CurWinID, CurWin.PartWindowLeftData, CurWin.PartWindowTopData, CurWin.PartWindowSizeXData, CurWin.PartWindowSizeYData)
        End If
        ' Stacking follows the stored UserZIndex.
        Canvas.SetZIndex(CurImageWin, CurImageWin.UserZIndex)
        Return CurImageWin
    End Function

    ''' <summary>
    ''' Updates the window with the same WinID from the model, and if another window was selected,
    ''' selects this one and raises it to the top. Returns Nothing when no window matches.
    ''' </summary>
    Public Function MoveWindow(ByVal CurWin As ClassWindows.Window) As ImageWin
        Dim ResultWindow As ImageWin = Nothing
        Dim CurImageWin As ImageWin
        For Each Child As Object In mIWCanvas.Children
            If TypeOf Child Is ImageWin Then
                CurImageWin = Child
                If CurImageWin.winID = CurWin.WinID Then
                    Dim mSizeX As Integer
                    Dim mSizeY As Integer
                    Dim TmpX As Double = (mPGSizeX * (CurWin.Left - mPanelStartVirtualX))
                    Dim TmpY As Double = (mPGSizeY * (CurWin.Top - mPanelStartVirtualY))
                    TmpX = (TmpX / mPSizeX)
                    TmpY = (TmpY / mPSizeY)
                    mSizeX = ((mPGSizeX * CurWin.Width) / mPSizeX)
                    mSizeY = ((mPGSizeY * CurWin.Height) / mPSizeY)
                    ResultWindow = CurImageWin
                    ResultWindow.Width = mSizeX
                    ResultWindow.Height = mSizeY
                    ResultWindow.InputIndex = CUInt(CurWin.Input)
                    ResultWindow.LeftTop = CUInt(CurWin.LeftTop)
                    ResultWindow.RightBottom = CUInt(CurWin.RightBottom)


                    ResultWindow.SetValue(Canvas.LeftProperty, TmpX)
                    ResultWindow.SetValue(Canvas.TopProperty, TmpY)
                    ResultWindow.VirtualRect = (New Int32Rect(CurWin.Left, CurWin.Top, CurWin.Width, CurWin.Height))
                    ' With no prior selection the found window becomes selected without being
                    ' raised.
                    If mSelImageWindow Is Nothing Then mSelImageWindow = ResultWindow
                    If (Not (ResultWindow.WinID = mSelImageWindow.WinID) And (Not mSelImageWindow Is Nothing)) Then
                        mSelImageWindow.Active = False
                        mSelImageWindow = ResultWindow
                        mSelImageWindow.Active = True
                        RefreshWinLayers()
                    End If

                    Return ResultWindow
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Derives VirtualRect from the window's canvas place and the 1-based panel range it covers,
    ''' then raises WinSizePosChanged with Para. Start is floor(X / mPSizeX) + 1; end is the panel
    ''' holding the last pixel. With 1920-wide panels, X 960 and width 1920 reach 2880: start 1, end
    ''' (2880 - 960) / 1920 + 1 = 2. A right edge exactly at 3840 gives 3840 / 1920 = 2.
    ''' </summary>
    Private Function SetImageWinVirtualRect(ByRef mImageWin As ImageWin, ByVal Para As Integer) As Boolean
        Dim mVRect As Int32Rect
        Dim EndPSY As Integer
        Dim StartPSY As Integer
        Dim EndPSX As Integer
        Dim StartPSX As Integer


        If Not mImageWin Is Nothing Then
            ' Canvas to wall pixels by the ratio of whole-wall sizes; with 5 columns that is 9600
            ' / 960 = 10, so left 96 becomes 960. The Int32Rect fields round the results.
            mVRect.X = ((CDbl(mImageWin.GetValue(Canvas.LeftProperty)) * mVPBSizeX) / mPBSizeX)
            mVRect.Y = ((CDbl(mImageWin.GetValue(Canvas.TopProperty)) * mVPBSizeY) / mPBSizeY)
            mVRect.Width = ((mImageWin.Width * mVPBSizeX) / mPBSizeX)
            mVRect.Height = ((mImageWin.Height * mVPBSizeY) / mPBSizeY)
            ' Adds the group's origin so VirtualRect holds absolute wall pixels.
            mVRect.X = (mVRect.X + mPanelStartVirtualX)
            mVRect.Y = (mVRect.Y + mPanelStartVirtualY)
            If (mVRect.X < 0) Then
                mVRect.X = 0
            End If

            If (mVRect.Y < 0) Then
                mVRect.Y = 0
            End If
            mImageWin.VirtualRect = mVRect

            StartPSX = (((mVRect.X - (mVRect.X Mod mPSizeX)) / mPSizeX) + 1)
            StartPSY = (((mVRect.Y - (mVRect.Y Mod mPSizeY)) / mPSizeY) + 1)
            If ((mVRect.Y + mVRect.Height) Mod mPSizeY) = 0 Then
                EndPSY = ((mVRect.Y + mVRect.Height) / mPSizeY)
            Else
                EndPSY = (((mVRect.Y + mVRect.Height - ((mVRect.Y + mVRect.Height) Mod mPSizeY)) / mPSizeY) + 1)
            End If

            If ((mVRect.X + mVRect.Width) Mod mPSizeX) = 0 Then
                EndPSX = ((mVRect.X + mVRect.Width) / mPSizeX)
            Else
                EndPSX = (((mVRect.X + mVRect.Width - ((mVRect.X + mVRect.Width) Mod mPSizeX)) / mPSizeX) + 1)
            End If
            ' Packs row and column as StartCode does, the row above the column's 4 or 5 bits;
            ' panel row 1, column 1 gives &H11.
            If Hor5Address Then
                mImageWin.LeftTop = CUInt(((StartPSY << 5) + StartPSX))
                mImageWin.RightBottom = CUInt(((EndPSY << 5) + EndPSX))
            Else
                mImageWin.LeftTop = CUInt(((StartPSY << 4) + StartPSX))
                mImageWin.RightBottom = CUInt(((EndPSY << 4) + EndPSX))
            End If


            SetImageWinVirtualRect = True
            RaiseEvent WinSizePosChanged(mImageWin, Para)
            Return True
        End If

        Return False

    End Function

    Private Sub mIWCanvas_DragLeave(ByVal sender As Object, ByVal e As DragEventArgs) Handles mIWCanvas.DragLeave
        Me.mFocusRect.Visibility = Visibility.Collapsed
        Me.mFocusImage.Visibility = Visibility.Collapsed
    End Sub


    ''' <summary>
    ''' Renders the window canvas at 96 DPI into a PNG written to Environment.CurrentDirectory
    ''' joined directly with ImageName, so the name must begin with a path separator. The layout
    ''' transform is removed while rendering so the image has the canvas's own size, then put back.
    ''' Returns the bitmap.
    ''' </summary>
    Public Function SaveWindowsAsImage(ImageName As String) As RenderTargetBitmap
        ' Save current canvas transform
        Dim png As New PngBitmapEncoder()
        Dim transform As Transform = Me.mIWCanvas.LayoutTransform
        ' reset current transform (in case it is scaled or rotated)
        Me.mIWCanvas.LayoutTransform = Nothing
        ' Get the size of canvas
        Dim size As New Size(Me.mIWCanvas.ActualWidth, Me.mIWCanvas.ActualHeight)
        ' Measure and arrange the surface
        ' VERY IMPORTANT
        Me.mIWCanvas.Measure(size)
        ' Measure and Arrange lay the canvas out untransformed before Render reads it.
        Me.mIWCanvas.Arrange(New Rect(size))

        ' Create a render bitmap and push the surface to it
        Dim renderBitmap As New RenderTargetBitmap(CInt(size.Width), CInt(size.Height), 96.0, 96.0, PixelFormats.Pbgra32)
        renderBitmap.Render(Me.mIWCanvas)

        ' Create a file stream for saving image
        Dim outStream As New FileStream(Environment.CurrentDirectory & ImageName, FileMode.Create)
        ' push the rendered bitmap to it
        png.Frames.Add(BitmapFrame.Create(renderBitmap))
        ' save the data to the stream
        png.Save(outStream)
        outStream.Close()

        ' Restore previously saved layout
        Me.mIWCanvas.LayoutTransform = transform
        Return renderBitmap
    End Function

    ''' <summary>
    ''' Keeps the drop indicator centred under the pointer: the rectangle when no Source picture is
    ''' set, else the picture.
    ''' </summary>
    Private Sub mIWCanvas_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles mIWCanvas.DragOver
        If (Source Is Nothing) Then
            mFocusRect.SetValue(Canvas.LeftProperty, e.GetPosition(DirectCast(sender, IInputElement)).X - (mFocusRect.Width / 2))
            mFocusRect.SetValue(Canvas.TopProperty, e.GetPosition(DirectCast(sender, IInputElement)).Y - (mFocusRect.Height / 2))
            Return
        End If

        mFocusImage.SetValue(Canvas.LeftProperty, e.GetPosition(DirectCast(sender, IInputElement)).X - (mFocusImage.Width / 2))
        mFocusImage.SetValue(Canvas.TopProperty, e.GetPosition(DirectCast(sender, IInputElement)).Y - (mFocusImage.Height / 2))
    End Sub


    ''' <summary>
    ''' Sends one matrix routing command from the current input to every output whose type equals
    ''' type and whose channel is in output. Bytes 0 and 1 hold the 1-based input number, low byte
    ''' first; each matched output adds its 1-based position in MatrixOutput. With input index 4 and
    ''' matches at positions 2 and 5, the bytes are 5, 0, 3, 6 and countIndex ends at 4. Returns
    ''' early when no tree node is selected.
    ''' </summary>
    Public Sub SwitchMatrix(ByVal output() As Integer, ByVal type As Integer)
        Dim matrixType As Integer
        Dim selNode As AdvTreeNode
        Dim inputNumber As Integer
        ' 256 bytes: two input bytes and room for 254 outputs.
        Dim tem(255) As Byte
        Dim countIndex As Integer

        selNode = mPageMain.curSelAdvtreeNode
        If selNode Is Nothing Then
            Return
        End If
        matrixType = curMatrixs.curMatrixs(curMatrixIndex).MatrixType
        Dim z As Integer = curMatrixInputIndex + 1
        tem(0) = CByte(z And &HFF)
        tem(1) = CByte(z >> 8)


        countIndex = 2

        inputNumber = tem(1)
        inputNumber <<= 8
        inputNumber += tem(0)
        For i As Integer = 0 To output.Length - 1
            For j As Integer = 0 To curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput.Count - 1
                If curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput(j).OutType = type AndAlso curMatrixs.curMatrixs(curMatrixIndex).MatrixOutput(j).OutChannal = output(i) Then
                    tem(countIndex) = CByte(j + 1)
                    countIndex += 1
                End If

            Next


        Next

        ' countIndex is the packet length; 2 means no output matched, so nothing is sent.
        If countIndex > 2 Then

            curMatrixs.curMatrixs(curMatrixIndex).ExecuteArrayCommand(tem, countIndex, matrixType)
        End If

    End Sub

    ''' <summary>
    ''' The drag data string names the button that started the drag, and SourceWinType picks the
    ''' action: a left drop with type 1 on a window reports the drop point, type 4 routes the matrix
    ''' to the window's input, other types create a window snapped to the grid. A right drop on a
    ''' window changes its source. Errors are shown in a message box.
    ''' </summary>
    Private Sub mIWCanvas_Drop(ByVal sender As Object, ByVal e As DragEventArgs) Handles mIWCanvas.Drop
        Dim MoveSource As String = CType(e.Data.GetData(DataFormats.StringFormat), String)
        Dim mRect As Rect
        Dim mLeft As Double
        Dim mTop As Double
        Dim mWidth As Double
        Dim mHeight As Double
        Dim mEndY As Integer
        Dim mEndX As Integer
        Dim mStartX As Integer
        Dim mStartY As Integer
        Dim mEndPosX As Integer
        Dim mEndPosY As Integer
        Try
            If MoveSource = "LeftButton" Then
                If TypeOf e.Source Is ImageWin And SourceWinType = 1 Then
                    Dim SelWindow As ImageWin = e.Source
                    Dim tmpx As Integer = CInt(e.GetPosition(e.Source).X)
                    Dim tmpy As Integer = CInt(e.GetPosition(e.Source).Y)
                    ' Packs the drop point inside the window: y in the high 16 bits, x in the low.
                    Dim tmppos As UInt32 = (tmpy << 16) + tmpx

                    RaiseEvent WinSourceChanged(SelWindow, tmppos)
                    Exit Sub
                ElseIf SourceWinType = 4 Then
                    If HasChoose Then
                        If TypeOf e.Source Is ImageWin Then


                            Dim SelWindow As ImageWin = e.Source

                            ' The window's InputIndex picks an entry of MatrixRealInput, which
                            ' SwitchMatrix takes as the output channel to match with type 1.
                            SwitchMatrix(New Integer() {curMatrixs.curMatrixs(curMatrixIndex).MatrixRealInput(CInt(SelWindow.InputIndex))}, 1)

                        End If
                        Exit Sub
                    End If

                Else

                    ' A type 1 drop that missed every window does nothing.
                    If SourceWinType = 1 Then
                        Exit Sub
                    End If

                    ' The new window starts from the indicator that DragOver last placed.
                    If Source Is Nothing Then
                        mLeft = CDbl(mFocusRect.GetValue(Canvas.LeftProperty))
                        mTop = CDbl(mFocusRect.GetValue(Canvas.TopProperty))
                        mWidth = mFocusRect.Width
                        mHeight = mFocusRect.Height
                    Else
                        mLeft = CDbl(mFocusImage.GetValue(Canvas.LeftProperty))
                        mTop = CDbl(mFocusImage.GetValue(Canvas.TopProperty))
                        mWidth = mFocusImage.Width
                        mHeight = mFocusImage.Height
                    End If

                    ' Right end of the indicator, kept inside the canvas and at least 1.
                    mEndPosX = CInt((mLeft) + mWidth)
                    If mEndPosX > mIWCanvas.ActualWidth Then
                        mEndPosX = CInt(mIWCanvas.ActualWidth - 4)
                    End If
                    If mEndPosX <= 0 Then
                        mEndPosX = 1
                    End If

                    ' If the indicator crosses a panel border the window spans two panels from the
                    ' left one; otherwise, in half-panel steps, it is one panel wide when it
                    ' crosses a half-panel line and half a panel when not. With 192-pixel panels
                    ' and a 48-pixel indicator: left 170 ends at 218, panels 0 and 1, so left 0
                    ' width 384; left 80 ends at 128, halves 0 and 1, so left 0 width 192; left
                    ' 100 ends at 148, half 1 only, so left 96 width 96.
                    mStartX = CInt(CLng(mLeft) \ mPGSizeX)
                    mEndX = (mEndPosX \ mPGSizeX)
                    If (mEndX > mStartX) Then
                        mLeft = (mStartX * mPGSizeX)
                        mWidth = (2 * mPGSizeX)
                    Else
                        mStartX = (CLng(mLeft) \ mHPGSizeX)
                        mEndX = (mEndPosX \ mHPGSizeX)
                        mLeft = (mStartX * mHPGSizeX)
                        If (mEndX > mStartX) Then
                            mWidth = (mPGSizeX)
                        Else
                            If mLeft < 0 Then
                                mLeft = 0
                            End If
                            mWidth = (mHPGSizeX)
                        End If
                    End If

                    ' The same steps on the vertical axis with panel and half-panel heights.
                    mEndPosY = CInt(mTop + mHeight)
                    If mEndPosY > mIWCanvas.ActualHeight Then
                        mEndPosY = CInt(mIWCanvas.ActualHeight - 4)
                    End If
                    If mEndPosY <= 0 Then
                        mEndPosY = 1
                    End If
                    mStartY = ((CLng(mTop) \ mPGSizeY))
                    mEndY = (mEndPosY \ mPGSizeY)
                    If (mEndY > mStartY) Then
                        mTop = (mStartY * mPGSizeY)
                        mHeight = (2 * mPGSizeY)
                    Else
                        mStartY = (CLng(mTop) \ mHPGSizeY)
                        mEndY = (mEndPosY \ mHPGSizeY)
                        mTop = (mStartY * mHPGSizeY)
                        If (mEndY > mStartY) Then
                            mHeight = mPGSizeY
                        Else
                            If mTop < 0 Then
                                mTop = 0
                            End If
                            mHeight = mHPGSizeY
                        End If
                    End If
                    mRect.X = mLeft
                    mRect.Y = mTop
                    mRect.Width = mWidth
                    mRect.Height = mHeight
                    If mFocusRect.Visibility = Visibility.Visible Then
                        mFocusRect.Visibility = Visibility.Collapsed
                    End If

                    If (mFocusImage.Visibility = Visibility.Visible) Then
                        mFocusImage.Visibility = Visibility.Collapsed
                    End If
                    ' When no ID is free, CreateImageWin makes nothing and the drop ends without a
                    ' window.
                    CreateImageWin(DirectCast(sender, Canvas), mRect)
                    Return
                End If

            ElseIf (MoveSource = "RightButton") Then
                If (Not (TypeOf e.Source Is ImageWin)) Then
                    Return
                End If

                Dim SelWindow As ImageWin = e.Source
                ' Type 0 reports the drag source's index, type 1 the packed drop point; other
                ' types do nothing.
                If SourceWinType = 0 Then
                    RaiseEvent WinSourceChanged(SelWindow, _SourceWinIndex)
                ElseIf SourceWinType = 1 Then
                    Dim tmpx As Integer = CInt(e.GetPosition(e.Source).X)
                    Dim tmpy As Integer = CInt(e.GetPosition(e.Source).Y)
                    Dim tmppos As UInt32 = (tmpy << 16) + tmpx
                    RaiseEvent WinSourceChanged(SelWindow, tmppos)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the window with the highest UserZIndex, leaving the selection as it was when there
    ''' are no windows; Active flags are not changed.
    ''' </summary>
    Public Sub GetLastWindow()
        Dim maxIndex As Integer = -1
        Dim curwin As ImageWin

        For winindex As Integer = 0 To mIWCanvas.Children.Count - 1

            If TypeOf mIWCanvas.Children(winindex) Is ImageWin Then
                curwin = mIWCanvas.Children(winindex)
                If curwin.UserZIndex > maxIndex Then
                    mSelImageWindow = curwin
                    maxIndex = curwin.UserZIndex
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Raises the selected window to the top: each window above it moves down one and it takes
    ''' mMaxZIndex - 1. With Z 0, 1, 2, the window at 0 selected and mMaxZIndex 3, the others become
    ''' 0 and 1 and it becomes 2. This relies on mMaxZIndex being one past the highest UserZIndex.
    ''' </summary>
    Public Sub RefreshWinLayers()
        Dim CurImageWin As ImageWin
        If mSelImageWindow Is Nothing Then Exit Sub

        For Each Child As Object In mIWCanvas.Children
            If TypeOf Child Is ImageWin Then
                CurImageWin = Child
                If CurImageWin.UserZIndex > mSelImageWindow.UserZIndex Then
                    CurImageWin.UserZIndex = (CurImageWin.UserZIndex - 1)
                    Canvas.SetZIndex(Child, CurImageWin.UserZIndex)
                End If
            End If
        Next

        mSelImageWindow.UserZIndex = mMaxZIndex - 1
        Canvas.SetZIndex(mSelImageWindow, mSelImageWindow.UserZIndex)

    End Sub

    ''' <summary>
    ''' A left press on a window records its canvas rectangle and the press point that MouseMove
    ''' measures from, selects and raises it if it was not selected, and dims it to 0.7 until
    ''' MouseUp or MouseLeave restores WinOpacity. A right press on another window switches the
    ''' selection only when one was already selected. Presses on bare canvas also reach
    ''' MouseLeftButtonDown for panel selection.
    ''' </summary>
    Private Sub mIWCanvas_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles mIWCanvas.MouseDown
        Try

            If e.LeftButton = MouseButtonState.Pressed Then
                HasChoose = True
                If e.Source Is mIWCanvas Then
                    Dim rpos_c As Point = e.GetPosition(DirectCast(sender, IInputElement))
                    firstdownx = rpos_c.X
                    firstdowny = rpos_c.Y
                    Dim PosRect As Rect
                    PosRect.X = (rpos_c.X - (rpos_c.X Mod mPGSizeX))
                    PosRect.Y = (rpos_c.Y - (rpos_c.Y Mod mPGSizeY))

                ElseIf (e.Source.GetType.Name = "ImageWin") Then
                    Dim mImageWin As ImageWin = CType(e.Source, ImageWin)

                    ModuleGL.WriteLog("1")
                    mSelWinPos_IMCanvas.X = mImageWin.GetValue(Canvas.LeftProperty)
                    ModuleGL.WriteLog("2")
                    mSelWinPos_IMCanvas.Y = mImageWin.GetValue(Canvas.TopProperty)
                    ModuleGL.WriteLog("3")
                    mSelWinPos_IMCanvas.Width = mImageWin.Width
                    ModuleGL.WriteLog("4")
                    mSelWinPos_IMCanvas.Height = mImageWin.Height
                    ModuleGL.WriteLog("5")
                    mSelWinHTPoint_IMCanvas.X = e.GetPosition(DirectCast(sender, IInputElement)).X
                    ModuleGL.WriteLog("6")
                    mSelWinHTPoint_IMCanvas.Y = e.GetPosition(DirectCast(sender, IInputElement)).Y
                    ModuleGL.WriteLog("7")
                    If (Not (mImageWin Is mSelImageWindow)) Then

                        If mSelImageWindow IsNot Nothing Then
                            mSelImageWindow.Active = False
                            mSelImageWindow = mImageWin
                            mSelImageWindow.Active = True

                            RefreshWinLayers()
                            RaiseEvent WinUserZIndexRefreshed(mIWCanvas)
                        Else
                            mSelImageWindow = mImageWin
                            mSelImageWindow.Active = True
                            RefreshWinLayers()
                            RaiseEvent WinUserZIndexRefreshed(mIWCanvas)
                        End If
                        ' Listeners also learn of the new selection through the position event.
                        RaiseEvent WinSizePosChanged(mSelImageWindow, WindowOperationMode.enumPosSizeChanged)
                    End If
                    ModuleGL.WriteLog("8")
                    mSelImageWindow.Opacity = 0.7
                    ModuleGL.WriteLog("9")

                End If


            ElseIf e.RightButton = MouseButtonState.Pressed Then

                If (e.Source.GetType.Name = "ImageWin") Then
                    If Not (e.Source Is mSelImageWindow) Then
                        If mSelImageWindow IsNot Nothing Then
                            mSelImageWindow.Active = False
                            mSelImageWindow = CType(e.Source, ImageWin)
                            mSelImageWindow.Active = True
                            RefreshWinLayers()
                            RaiseEvent WinUserZIndexRefreshed(mIWCanvas)
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' A left drag that leaves the canvas commits the window's new place here, as MouseUp does. The
    ''' rectangle derived from the canvas lacks the wall origin, so the stored VirtualRect is
    ''' compared after subtracting it; only a difference rewrites VirtualRect and raises the event.
    ''' </summary>
    Private Sub mIWCanvas_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mIWCanvas.MouseLeave
        Dim mVRect As Int32Rect

        If (e.LeftButton = MouseButtonState.Pressed) Then


            If (Not (mSelImageWindow Is Nothing)) Then

                mVRect.X = ((CDbl(mSelImageWindow.GetValue(Canvas.LeftProperty)) * mVPBSizeX) / mPBSizeX)
                mVRect.Y = ((CDbl(mSelImageWindow.GetValue(Canvas.TopProperty)) * mVPBSizeY) / mPBSizeY)
                mVRect.Width = ((mSelImageWindow.Width * mVPBSizeX) / mPBSizeX)
                mVRect.Height = ((mSelImageWindow.Height * mVPBSizeY) / mPBSizeY)

                If ((mVRect.X <> (mSelImageWindow.VirtualRect.X - mPanelStartVirtualX)) Or (mVRect.Y <> (mSelImageWindow.VirtualRect.Y - mPanelStartVirtualY)) Or (mVRect.Width <> mSelImageWindow.VirtualRect.Width) Or (mVRect.Height <> mSelImageWindow.VirtualRect.Height)) Then
                    SetImageWinVirtualRect(mSelImageWindow, WindowOperationMode.enumPosSizeChanged)
                    mSelImageWindow.Opacity = ((100 - _WinOpacity) / 100)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' While both buttons are up, the pointer's spot on a window sets the cursor and hit zone:
    ''' within BorderMargin of an edge a resize zone, corners first, and the top CAPTIONHEIGHT
    ''' pixels a move zone. While the left button is down with a zone set, the selected window is
    ''' reshaped from its mouse-down rectangle and snapped to half-panel lines. SelectMouseMove also
    ''' handles this event.
    ''' </summary>
    Private Sub mIWCanvas_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mIWCanvas.MouseMove
        Try

            Dim WinPosY As Integer
            Dim WinPosX As Integer

            If TypeOf (e.Source) Is ImageWin Then
                Dim mImageWin As ImageWin = CType(e.Source, ImageWin)
                WinPosX = e.GetPosition(e.Source).X
                WinPosY = e.GetPosition(e.Source).Y
                ' Fixed windows never get a zone, so they cannot be dragged.
                If (mImageWin.WinFix) Then
                    mImageWin.Cursor = System.Windows.Input.Cursors.Arrow
                    mMessage = 0
                Else
                    If ((e.LeftButton = MouseButtonState.Released) And (e.RightButton = MouseButtonState.Released)) Then
                        If WinPosX > (mImageWin.Width) - BorderMargin Then
                            If WinPosY > (mImageWin.Height) - BorderMargin Then
                                e.Source.Cursor = Cursors.SizeNWSE
                                mMessage = HTBOTTOMRIGHT
                            ElseIf WinPosY < BorderMargin Then
                                e.Source.Cursor = Cursors.SizeNESW
                                mMessage = HTTOPRIGHT
                            ElseIf (WinPosY > 2) Then
                                e.Source.Cursor = Cursors.SizeWE
                                mMessage = HTRIGHT
                            Else
                                e.Source.Cursor = Cursors.Arrow
                                mMessage = 0
                            End If

                        ElseIf WinPosX < BorderMargin Then
                            If (WinPosY > (mImageWin.Height) - BorderMargin) Then
                                e.Source.Cursor = Cursors.SizeNESW
                                mMessage = HTBOTTOMLEFT
                            ElseIf (WinPosY < BorderMargin) Then
                                e.Source.Cursor = Cursors.SizeNWSE
                                mMessage = HTTOPLEFT
                            ElseIf (WinPosY > 2) Then
                                e.Source.Cursor = Cursors.SizeWE
                                mMessage = HTLEFT
                            Else
                                e.Source.Cursor = Cursors.Arrow
                                mMessage = 0
                            End If
                        ElseIf WinPosY > (mImageWin.Height) - BorderMargin Then
                            e.Source.Cursor = Cursors.SizeNS
                            mMessage = HTBOTTOM
                        ElseIf WinPosY < BorderMargin Then
                            e.Source.Cursor = Cursors.SizeNS
                            mMessage = HTTOP
                        Else
                            If WinPosY < CAPTIONHEIGHT Then
                                e.Source.Cursor = Cursors.Arrow
                                mMessage = HTCAPTION
                            Else
                                e.Source.Cursor = Cursors.Arrow
                                mMessage = 0
                            End If
                        End If
                    End If

                End If
            Else
                ' Over empty canvas the zone is cleared only once the left button is up, so a drag
                ' that outruns its window keeps going.
                If (e.LeftButton = MouseButtonState.Released) Then
                    mMessage = 0
                End If
            End If


            ' The Booleans act as -1 in the bitwise And, so the test holds only with the left
            ' button down, a nonzero mMessage and a selected window.
            If (e.LeftButton = MouseButtonState.Pressed And mMessage And Not (mSelImageWindow Is Nothing)) Then
                Dim mCanvas As Canvas = sender
                Dim PosX As Double = e.GetPosition(DirectCast(sender, IInputElement)).X
                Dim PosY As Double = e.GetPosition(DirectCast(sender, IInputElement)).Y
                Dim mWinLeft As Double
                Dim mWinRight As Double
                Dim mWinTop As Double
                Dim mWinBootom As Double
                Dim MarginX As Double
                Dim MarginY As Double
                Dim mWinWidth As Integer
                Dim mWinHeight As Integer

                Select Case mMessage

                    ' Left edge: width grows by how far the pointer moved left, with PosX clamped
                    ' so at least MINWINSIZE remains. Snapping pulls the left edge down to the
                    ' half-panel line below: with 96-pixel halves, left 100 becomes 96 and width
                    ' grows by 4. Without SnapToGrid only remainders under MARGINSIZEWINDOW snap,
                    ' so left 150, remainder 54, stays.
                    Case HTLEFT

                        If (PosX > (mSelWinPos_IMCanvas.Right - MINWINSIZE)) Then
                            PosX = (mSelWinPos_IMCanvas.Right - MINWINSIZE)
                        End If

                        mWinWidth = CInt(mSelWinHTPoint_IMCanvas.X - PosX + mSelWinPos_IMCanvas.Width)
                        mWinLeft = (mSelWinPos_IMCanvas.X + PosX - mSelWinHTPoint_IMCanvas.X)

                        If (((mWinLeft Mod mHPGSizeX) < MARGINSIZEWINDOW) Or SnapToGrid) Then
                            MarginX = (mWinLeft Mod mHPGSizeX)
                        Else
                            MarginX = 0
                        End If

                        If (MarginX > 0) Then
                            mWinLeft = (mWinLeft - MarginX)
                            mWinWidth = CInt((mWinWidth + MarginX))

                        End If

                        If (mWinLeft < 0) Then
                            mWinLeft = 0
                        End If


                        ' Width never exceeds the canvas.
                        If (mWinWidth > mCanvas.ActualWidth) Then
                            mWinWidth = CInt(mCanvas.ActualWidth)
                        End If

                        mSelImageWindow.SetValue(Canvas.LeftProperty, mWinLeft)
                        mSelImageWindow.Width = mWinWidth


                    ' Right edge: snapping pushes the right edge up to the next half-panel line.
                    ' With 96-pixel halves a right edge at 180 has remainder 84, so width grows by
                    ' 12 to end at 192; an edge already on a line gives 96, reset to 0. Width is
                    ' then capped to the room right of the window's left.
                    Case HTRIGHT

                        If (PosX < mSelWinPos_IMCanvas.X + MINWINSIZE) Then
                            PosX = (mSelWinPos_IMCanvas.X + MINWINSIZE)
                        End If

                        mWinRight = (mSelWinPos_IMCanvas.Right + PosX - mSelWinHTPoint_IMCanvas.X)
                        mWinWidth = CInt((PosX - mSelWinHTPoint_IMCanvas.X + mSelWinPos_IMCanvas.Width))
                        If (((mWinRight Mod mHPGSizeX) > (mHPGSizeX - MARGINSIZEWINDOW)) Or SnapToGrid) Then
                            MarginX = (mHPGSizeX - (mWinRight Mod mHPGSizeX))
                            If (MarginX = mHPGSizeX) Then
                                MarginX = 0
                            End If
                        Else
                            MarginX = 0
                        End If
                        mWinWidth = CInt((mWinWidth + MarginX))

                        If mWinWidth > mCanvas.ActualWidth Then

                            mWinWidth = CInt(mCanvas.ActualWidth)

                        End If
                        If mWinWidth > mCanvas.ActualWidth - mSelImageWindow.GetValue(Canvas.LeftProperty) Then
                            mWinWidth = mCanvas.ActualWidth - mSelImageWindow.GetValue(Canvas.LeftProperty)
                        End If


                        mSelImageWindow.Width = mWinWidth


                    ' Top edge: the vertical form of the left-edge step, on half-panel heights.
                    Case HTTOP
                        If (PosY > (mSelWinPos_IMCanvas.Bottom - MINWINSIZE)) Then
                            PosY = (mSelWinPos_IMCanvas.Bottom - MINWINSIZE)
                        End If


                        mWinTop = mSelWinPos_IMCanvas.Y + PosY - mSelWinHTPoint_IMCanvas.Y
                        mWinHeight = CInt((mSelWinHTPoint_IMCanvas.Y - PosY + mSelWinPos_IMCanvas.Height))

                        If ((mWinTop Mod mHPGSizeY) < MARGINSIZEWINDOW) Or SnapToGrid Then
                            MarginY = (mWinTop Mod mHPGSizeY)
                        Else
                            MarginY = 0
                        End If

                        If (MarginY > 0) Then
                            mWinTop = mWinTop - MarginY
                            mWinHeight = CInt((mWinHeight + MarginY))
                        End If

                        If (mWinTop < 0) Then
                            mWinTop = 0
                        End If


                        If (mWinHeight > mCanvas.ActualHeight) Then
                            mWinHeight = CInt(mCanvas.ActualHeight)
                        End If

                        mSelImageWindow.SetValue(Canvas.TopProperty, mWinTop)
                        mSelImageWindow.Height = (mWinHeight)

                    ' Bottom edge: the vertical form of the right-edge step; height is capped to
                    ' the room below the window's top.
                    Case HTBOTTOM 'Bottom Boarder

                        If (PosY < (mSelWinPos_IMCanvas.Y + MINWINSIZE)) Then
                            PosY = (mSelWinPos_IMCanvas.Y + MINWINSIZE)
                        End If

                        mWinBootom = ((mSelWinPos_IMCanvas.Bottom + PosY) - mSelWinHTPoint_IMCanvas.Y)
                        mWinHeight = CInt((PosY - mSelWinHTPoint_IMCanvas.Y + mSelWinPos_IMCanvas.Height))
                        If (((mWinBootom Mod mHPGSizeY) > (mHPGSizeY - MARGINSIZEWINDOW)) Or SnapToGrid) Then
                            MarginY = (mHPGSizeY - (mWinBootom Mod mHPGSizeY))
                            If MarginY = mHPGSizeY Then
                                MarginY = 0
                            End If
                        Else
                            MarginY = 0
                        End If
                        mWinHeight = CInt((mWinHeight + MarginY))

                        If mWinHeight > mCanvas.ActualHeight Then

                            mWinHeight = CInt(mCanvas.ActualHeight)

                        End If
                        If mWinHeight > mCanvas.ActualHeight - mSelImageWindow.GetValue(Canvas.TopProperty) Then

                            mWinHeight = mCanvas.ActualHeight - mSelImageWindow.GetValue(Canvas.TopProperty)
                        End If
                        mSelImageWindow.Height = (mWinHeight)

                    ' A corner runs the matching horizontal and vertical edge steps one after the
                    ' other.
                    Case HTTOPLEFT 'top-left corner 

                        If (PosX > (mSelWinPos_IMCanvas.Right - MINWINSIZE)) Then
                            PosX = (mSelWinPos_IMCanvas.Right - MINWINSIZE)
                        End If

                        mWinLeft = (mSelWinPos_IMCanvas.X + PosX - mSelWinHTPoint_IMCanvas.X)
                        mWinWidth = CInt((mSelWinHTPoint_IMCanvas.X - PosX + mSelWinPos_IMCanvas.Width))

                        If (((mWinLeft Mod mHPGSizeX) < MARGINSIZEWINDOW) Or SnapToGrid) Then
                            MarginX = (mWinLeft Mod mHPGSizeX)
                        Else
                            MarginX = 0
                        End If

                        If (MarginX > 0) Then
                            mWinLeft = (mWinLeft - MarginX)
                            mWinWidth = CInt((mWinWidth + MarginX))

                        End If

                        If (mWinLeft < 0) Then
                            mWinLeft = 0
                        End If

                        If (mWinWidth > mCanvas.ActualWidth) Then
                            mWinWidth = CInt(mCanvas.ActualWidth)
                        End If

                        mSelImageWindow.SetValue(Canvas.LeftProperty, mWinLeft)
                        mSelImageWindow.Width = (mWinWidth)

                        If (PosY > (mSelWinPos_IMCanvas.Bottom - MINWINSIZE)) Then
                            PosY = (mSelWinPos_IMCanvas.Bottom - MINWINSIZE)
                        End If

                        mWinTop = (mSelWinPos_IMCanvas.Y + PosY - mSelWinHTPoint_IMCanvas.Y)
                        mWinHeight = CInt((mSelWinHTPoint_IMCanvas.Y - PosY + mSelWinPos_IMCanvas.Height))

                        If (((mWinTop Mod mHPGSizeY) < MARGINSIZEWINDOW) Or SnapToGrid) Then
                            MarginY = (mWinTop Mod mHPGSizeY)
                        Else
                            MarginY = 0
                        End If

                        If (MarginY > 0) Then
                            mWinTop = (mWinTop - MarginY)
                            mWinHeight = CInt((mWinHeight + MarginY))

                        End If

                        If (mWinTop < 0) Then
                            mWinTop = 0
                        End If

                        If (mWinHeight > mCanvas.ActualHeight) Then
                            mWinHeight = CInt(mCanvas.ActualHeight)
                        End If

                        mSelImageWindow.SetValue(Canvas.TopProperty, mWinTop)
                        mSelImageWindow.Height = (mWinHeight)

                        Exit Select

                    Case HTBOTTOMLEFT 'bottom-left corner 

                        If (PosX > (mSelWinPos_IMCanvas.Right - MINWINSIZE)) Then
                            PosX = (mSelWinPos_IMCanvas.Right - MINWINSIZE)
                        End If

                        mWinLeft = ((mSelWinPos_IMCanvas.X + PosX) - mSelWinHTPoint_IMCanvas.X)
                        mWinWidth = CInt((mSelWinHTPoint_IMCanvas.X - PosX + mSelWinPos_IMCanvas.Width))
                        If (((mWinLeft Mod mHPGSizeX) < MARGINSIZEWINDOW) Or SnapToGrid) Then
                            MarginX = (mWinLeft Mod mHPGSizeX)
                        Else
                            MarginX = 0
                        End If

                        If (MarginX > 0) Then
                            mWinLeft = (mWinLeft - MarginX)
                            mWinWidth = CInt((mWinWidth + MarginX))

                        End If

                        If (mWinLeft < 0) Then
                            mWinLeft = 0
                        End If

                        If (mWinWidth > mCanvas.ActualWidth) Then
                            mWinWidth = CInt(mCanvas.ActualWidth)
                        End If

                        mSelImageWindow.SetValue(Canvas.LeftProperty, mWinLeft)
                        mSelImageWindow.Width = (mWinWidth)

                        If (PosY < (mSelWinPos_IMCanvas.Y + MINWINSIZE)) Then
                            PosY = (mSelWinPos_IMCanvas.Y + MINWINSIZE)
                        End If

                        mWinBootom = ((mSelWinPos_IMCanvas.Bottom + PosY) - mSelWinHTPoint_IMCanvas.Y)
                        mWinHeight = CInt((PosY - mSelWinHTPoint_IMCanvas.Y + mSelWinPos_IMCanvas.Height))

                        If (((mWinBootom Mod mHPGSizeY) > (mHPGSizeY - MARGINSIZEWINDOW)) Or SnapToGrid) Then
                            MarginY = (mHPGSizeY - (mWinBootom Mod mHPGSizeY))
                            If MarginY = mHPGSizeY Then
                                MarginY = 0
                            End If
                        Else
                            MarginY = 0
                        End If

                        mWinHeight = CInt((mWinHeight + MarginY))

                        If (mWinHeight > mCanvas.ActualHeight) Then

                            mWinHeight = CInt(mCanvas.ActualHeight)

                        End If

                        If (mWinHeight > mCanvas.ActualHeight - mSelImageWindow.GetValue(Canvas.TopProperty)) Then

                            mWinHeight = mCanvas.ActualHeight - mSelImageWindow.GetValue(Canvas.TopProperty)
                        End If

                        mSelImageWindow.Height = (mWinHeight)
                        Exit Select

                    Case HTBOTTOMRIGHT

                        If (PosX < (mSelWinPos_IMCanvas.X + MINWINSIZE)) Then
                            PosX = (mSelWinPos_IMCanvas.X + MINWINSIZE)
                        End If

                        mWinRight = ((mSelWinPos_IMCanvas.Right + PosX) - mSelWinHTPoint_IMCanvas.X)
                        mWinWidth = CInt((PosX - mSelWinHTPoint_IMCanvas.X + mSelWinPos_IMCanvas.Width))
                        If (((mWinRight Mod mHPGSizeX) > (mHPGSizeX - MARGINSIZEWINDOW)) Or SnapToGrid) Then
                            MarginX = (mHPGSizeX - (mWinRight Mod mHPGSizeX))
                            If MarginX = mHPGSizeX Then
                                MarginX = 0
                            End If
                        Else
                            MarginX = 0
                        End If

                        mWinWidth = CInt((mWinWidth + MarginX))


                        If (mWinWidth > mCanvas.ActualWidth) Then

                            mWinWidth = CInt(mCanvas.ActualWidth)
                        End If

                        If (mWinWidth > mCanvas.ActualWidth - mSelImageWindow.GetValue(Canvas.LeftProperty)) Then
                            mWinWidth = mCanvas.ActualWidth - mSelImageWindow.GetValue(Canvas.LeftProperty)
                        End If

                        mSelImageWindow.Width = (mWinWidth)

                        If (PosY < (mSelWinPos_IMCanvas.Y + MINWINSIZE)) Then
                            PosY = (mSelWinPos_IMCanvas.Y + MINWINSIZE)
                        End If

                        mWinBootom = ((mSelWinPos_IMCanvas.Bottom + PosY) - mSelWinHTPoint_IMCanvas.Y)
                        mWinHeight = CInt((PosY - mSelWinHTPoint_IMCanvas.Y + mSelWinPos_IMCanvas.Height))

                        If (((mWinBootom Mod mHPGSizeY) > (mHPGSizeY - MARGINSIZEWINDOW)) Or SnapToGrid) Then
                            MarginY = (mHPGSizeY - (mWinBootom Mod mHPGSizeY))
                            If MarginY = mHPGSizeY Then
                                MarginY = 0
                            End If
                        Else
                            MarginY = 0
                        End If

                        mWinHeight = CInt((mWinHeight + MarginY))

                        If (mWinHeight > mCanvas.ActualHeight) Then

                            mWinHeight = CInt(mCanvas.ActualHeight)

                        End If

                        If (mWinHeight > mCanvas.ActualHeight - mSelImageWindow.GetValue(Canvas.TopProperty)) Then

                            mWinHeight = mCanvas.ActualHeight - mSelImageWindow.GetValue(Canvas.TopProperty)
                        End If

                        mSelImageWindow.Height = (mWinHeight)

                    Case HTTOPRIGHT 'top-right corner 

                        If (PosY > (mSelWinPos_IMCanvas.Bottom - MINWINSIZE)) Then
                            PosY = (mSelWinPos_IMCanvas.Bottom - MINWINSIZE)
                        End If

                        mWinTop = (mSelWinPos_IMCanvas.Y + PosY - mSelWinHTPoint_IMCanvas.Y)
                        mWinHeight = CInt(((mSelWinHTPoint_IMCanvas.Y - PosY) + mSelWinPos_IMCanvas.Height))
                        If (((mWinTop Mod mHPGSizeY) < MARGINSIZEWINDOW) Or SnapToGrid) Then
                            MarginY = (mWinTop Mod mHPGSizeY)
                        Else
                            MarginY = 0
                        End If


                        If (MarginY > 0) Then
                            mWinTop = (mWinTop - MarginY)
                            mWinHeight = CInt((mWinHeight + MarginY))

                        End If

                        If (mWinTop < 0) Then
                            mWinTop = 0
                        End If

                        If (mWinHeight > mCanvas.ActualHeight) Then
                            mWinHeight = CInt(mCanvas.ActualHeight)
                        End If


                        mSelImageWindow.SetValue(Canvas.TopProperty, mWinTop)
                        mSelImageWindow.Height = (mWinHeight)

                        If (PosX < (mSelWinPos_IMCanvas.X + MINWINSIZE)) Then
                            PosX = (mSelWinPos_IMCanvas.X + MINWINSIZE)
                        End If

                        mWinRight = ((mSelWinPos_IMCanvas.Right + PosX) - mSelWinHTPoint_IMCanvas.X)
                        mWinWidth = CInt((PosX - mSelWinHTPoint_IMCanvas.X + mSelWinPos_IMCanvas.Width))
                        If (((mWinRight Mod mHPGSizeX) > (mHPGSizeX - MARGINSIZEWINDOW)) Or SnapToGrid) Then
                            MarginX = (mHPGSizeX - (mWinRight Mod mHPGSizeX))
                            If MarginX = mHPGSizeX Then
                                MarginX = 0
                            End If
                        Else
                            MarginX = 0
                        End If

                        mWinWidth = CInt((mWinWidth + MarginX))

                        If (mWinWidth > mCanvas.ActualWidth) Then
                            mWinWidth = CInt(mCanvas.ActualWidth)
                        End If


                        If (mWinWidth > mCanvas.ActualWidth - mSelImageWindow.GetValue(Canvas.LeftProperty)) Then
                            mWinWidth = mCanvas.ActualWidth - mSelImageWindow.GetValue(Canvas.LeftProperty)
                        End If

                        mSelImageWindow.Width = (mWinWidth)

                    ' Move: the window follows the pointer's offset from the press point, clamped
                    ' inside the canvas. The left edge snaps down to a half-panel line, or else,
                    ' when the right edge is near one, the window shifts right onto it. With
                    ' SnapToGrid the first branch is always taken, so only left and top snap. The
                    ' size does not change.
                    Case HTCAPTION

                        mWinLeft = ((PosX - mSelWinHTPoint_IMCanvas.X) + mSelWinPos_IMCanvas.X)
                        mWinTop = ((PosY - mSelWinHTPoint_IMCanvas.Y) + mSelWinPos_IMCanvas.Y)
                        If (mWinLeft < 0) Then
                            mWinLeft = 0
                        End If
                        If (mWinTop < 0) Then
                            mWinTop = 0
                        End If
                        If (mWinLeft > (mCanvas.ActualWidth - mSelWinPos_IMCanvas.Width)) Then
                            mWinLeft = mCanvas.ActualWidth - mSelWinPos_IMCanvas.Width
                        End If
                        If (mWinTop > (mCanvas.ActualHeight - mSelWinPos_IMCanvas.Height)) Then
                            mWinTop = (mCanvas.ActualHeight - mSelWinPos_IMCanvas.Height)

                        End If

                        If ((mWinLeft Mod mHPGSizeX) < MARGINSIZEWINDOW) Or SnapToGrid Then
                            MarginX = (mWinLeft Mod mHPGSizeX)
                            mWinLeft = (mWinLeft - MarginX)
                        ElseIf (((mWinLeft + mSelWinPos_IMCanvas.Width) Mod mHPGSizeX) > (mHPGSizeX - MARGINSIZEWINDOW)) Or SnapToGrid Then
                            MarginX = (mHPGSizeX - ((mWinLeft + mSelWinPos_IMCanvas.Width) Mod mHPGSizeX))
                            mWinLeft = (mWinLeft + MarginX)
                        Else
                            MarginX = 0
                        End If

                        If ((mWinTop Mod mHPGSizeY) < MARGINSIZEWINDOW) Or SnapToGrid Then
                            MarginY = (mWinTop Mod mHPGSizeY)
                            mWinTop = (mWinTop - MarginY)
                        ElseIf (((mWinTop + mSelWinPos_IMCanvas.Height) Mod mHPGSizeY) > (mHPGSizeY - MARGINSIZEWINDOW)) Or SnapToGrid Then
                            MarginY = (mHPGSizeY - ((mWinTop + mSelWinPos_IMCanvas.Height) Mod mHPGSizeY))
                            mWinTop = (mWinTop + MarginY)
                        Else
                            MarginY = 0
                        End If
                        mSelImageWindow.SetValue(Canvas.LeftProperty, mWinLeft)
                        mSelImageWindow.SetValue(Canvas.TopProperty, mWinTop)

                        Exit Select

                End Select

                ' Any drag ends a maximized state, so the maximize button maximizes again next
                ' time.
                If mMessage <> 0 Then
                    If (Not (mSelImageWindow Is Nothing)) Then
                        mSelImageWindow.WinState = ImageWin.enumWinState.Win_Normal
                    End If
                End If
                Exit Sub
            End If

        Catch ex As Exception
            MsgBox(ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Closes the selected window unless it is fixed: frees its ID, raises the close event, removes
    ''' it, closes the gap in the stack, and selects the window that is then on top at mMaxZIndex -
    ''' 1.
    ''' </summary>
    Private Sub mSelImageWindow_BtnClose_Click(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles mSelImageWindow.BtnClose_Click
        Dim CurImageWin As ImageWin
        If (Not (mSelImageWindow Is Nothing)) Then
            If (mSelImageWindow.WinFix = False) Then
                mWinIDs((mSelImageWindow.WinID - _StartWinID)) = WIN_FREE_ID
                Dim CloseWindowZIndex As Integer = mSelImageWindow.UserZIndex
                ' Listeners get the window while it is still on the canvas.
                RaiseEvent WinSizePosChanged(mSelImageWindow, WindowOperationMode.enumClose)
                mIWCanvas.Children.Remove(mSelImageWindow)
                mSelImageWindow = Nothing
                CurImageWin = Nothing
                mMaxZIndex = mMaxZIndex - 1
                ' Windows above the closed one move down one so the stack has no gap.
                For WinIndex As Integer = 0 To mIWCanvas.Children.Count - 1
                    If (TypeOf (mIWCanvas.Children(WinIndex)) Is ImageWin) Then
                        CurImageWin = mIWCanvas.Children(WinIndex)
                        If (CurImageWin.UserZIndex > CloseWindowZIndex) Then
                            CurImageWin.UserZIndex = CurImageWin.UserZIndex - 1
                            Canvas.SetZIndex(CurImageWin, CurImageWin.UserZIndex)
                        End If
                    End If
                Next

                For WinIndex As Integer = 0 To mIWCanvas.Children.Count - 1
                    If (TypeOf (mIWCanvas.Children(WinIndex)) Is ImageWin) Then
                        CurImageWin = mIWCanvas.Children(WinIndex)
                        If (CurImageWin.UserZIndex = (mMaxZIndex - 1)) Then
                            mSelImageWindow = CurImageWin
                            mSelImageWindow.Active = True
                        End If
                    End If
                Next

                RaiseEvent WinUserZIndexRefreshed(mIWCanvas)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clearing also removes the indicators and LED image, so they are added back; the selection
    ''' rectangle returns at the next panel selection. IDs and the Z counter restart.
    ''' </summary>
    Public Sub CloseAllWindow()
        mIWCanvas.Children.Clear()
        mIWCanvas.Children.Add(mFocusRect)
        mIWCanvas.Children.Add(mFocusImage)
        mIWCanvas.Children.Add(mLEDImage)
        SetLEDImagePosSize()
        mSelImageWindow = Nothing
        InitWinIDs()
        mMaxZIndex = 0
    End Sub

    ''' <summary>
    ''' Removes every unfixed window, telling curExternal to close each; fixed windows keep their
    ''' IDs and Z values and mMaxZIndex is unchanged. The index only moves past kept children,
    ''' because removing one shifts the rest down.
    ''' </summary>
    Public Sub CloseAllWindow(ByVal a As Boolean)
        Dim i As Integer = 0
        While i < mIWCanvas.Children.Count
            If TypeOf (mIWCanvas.Children(i)) Is ImageWin Then
                Dim curwindow As ImageWin = CType(mIWCanvas.Children(i), ImageWin)
                If curwindow.WinFix = False Then
                    mWinIDs(CInt((curwindow.WinID - _StartWinID))) = WIN_FREE_ID
                    curExternal.ProcessWindow(ClassExternal.WindowOperation.enumClose, curwindow)
                    mIWCanvas.Children.Remove(curwindow)
                Else
                    i += 1

                End If
            Else
                i += 1

            End If
        End While

        mSelImageWindow = Nothing
    End Sub

    ''' <summary>
    ''' Finds a window by ID; CurImage is left as it was when False is returned.
    ''' </summary>
    Public Function FindImageWin(ByVal WinID As Integer, ByRef CurImage As ImageWin) As Boolean
        Dim CurImageWin As ImageWin
        For Each Child As Object In mIWCanvas.Children
            If TypeOf (Child) Is ImageWin Then
                CurImageWin = Child
                If (CurImageWin.WinID = WinID) Then
                    CurImage = CurImageWin
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes the first window with this ID and frees its slot; returning straight after the
    ''' removal ends the For Each before it reads the changed collection. Other windows' Z values
    ''' and mMaxZIndex are not adjusted; with RefreshUserIndex the selected window is raised.
    ''' </summary>
    Public Function CloseWindow(ByVal WinID As Integer, Optional ByVal RefreshUserIndex As Boolean = False, Optional ByVal LEDWindow As Boolean = False) As Boolean
        For Each Child As Object In mIWCanvas.Children

            If (TypeOf (Child) Is ImageWin AndAlso Child.winID = WinID) Then
                mWinIDs((WinID - _StartWinID)) = WIN_FREE_ID
                mIWCanvas.Children.Remove(Child)
                If (RefreshUserIndex) Then
                    RefreshWinLayers()
                End If
                Return True
            End If

        Next
        Return False

    End Function

    ''' <summary>
    ''' A whole-wall scene clears everything as CloseAllWindow does; otherwise only windows marked
    ''' InsideScene go, with their slots freed and the selection cleared if it was one of them.
    ''' </summary>
    Public Sub CloseAllWinByScene()
        If (WholePanelScene) Then
            mIWCanvas.Children.Clear()
            mIWCanvas.Children.Add(mFocusRect)
            mIWCanvas.Children.Add(mFocusImage)
            mIWCanvas.Children.Add(mLEDImage)
            SetLEDImagePosSize()
            mSelImageWindow = Nothing
            InitWinIDs()
            mMaxZIndex = 0
        Else
            Dim i As Integer = 0
            While i < mIWCanvas.Children.Count
                If TypeOf (mIWCanvas.Children(i)) Is ImageWin Then
                    Dim curwindow As ImageWin = CType(mIWCanvas.Children(i), ImageWin)
                    If curwindow.InsideScene Then
                        mWinIDs(CInt((curwindow.WinID - _StartWinID))) = WIN_FREE_ID
                        If curwindow Is mSelImageWindow Then mSelImageWindow = Nothing
                        mIWCanvas.Children.RemoveAt(i)
                    Else
                        i += 1

                    End If
                Else
                    i += 1

                End If
            End While
        End If
    End Sub
    Property ActiveWindow() As ImageWin
        Get
            Return mSelImageWindow
        End Get
        Set(ByVal Value As ImageWin)
            mSelImageWindow = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies the selected window's fixed flag to each entry of curWindows.WindowList with the same
    ''' WinID.
    ''' </summary>
    Private Sub mSelImageWindow_BtnFix_Click(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles mSelImageWindow.BtnFix_Click
        For i As Integer = 0 To curWindows.WindowList.Count - 1
            If curWindows.WindowList(i).WinID = mSelImageWindow.WinID Then
                curWindows.WindowList(i).winfixed = mSelImageWindow.WinFix
            End If
        Next

    End Sub


    ''' <summary>
    ''' Toggles maximize: saves the canvas rectangle in PreWinRect and fills the whole grid, or
    ''' restores the saved rectangle; either way VirtualRect, the panel span and the position event
    ''' follow.
    ''' </summary>
    Private Sub mSelImageWindow_BtnMax_Click(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles mSelImageWindow.BtnMax_Click
        Dim mRect As New Int32Rect

        If (Not (mSelImageWindow Is Nothing)) Then

            If mSelImageWindow.WinState <> ImageWin.enumWinState.Win_Maximum Then
                mRect.X = CInt(mSelImageWindow.GetValue(Canvas.LeftProperty))
                mRect.Y = CInt(mSelImageWindow.GetValue(Canvas.TopProperty))
                mRect.Width = CInt(mSelImageWindow.Width)
                mRect.Height = CInt(mSelImageWindow.Height)
                mSelImageWindow.SetValue(Canvas.LeftProperty, CDbl(0))
                mSelImageWindow.SetValue(Canvas.TopProperty, CDbl(0))
                mSelImageWindow.Width = CDbl(mPBSizeX)
                mSelImageWindow.Height = CDbl(mPBSizeY)
                mSelImageWindow.WinState = ImageWin.enumWinState.Win_Maximum
                mSelImageWindow.PreWinRect = mRect

            Else
                mSelImageWindow.SetValue(Canvas.LeftProperty, CDbl(mSelImageWindow.PreWinRect.X))
                mSelImageWindow.SetValue(Canvas.TopProperty, CDbl(mSelImageWindow.PreWinRect.Y))

                mSelImageWindow.Width = CDbl(mSelImageWindow.PreWinRect.Width)
                mSelImageWindow.Height = CDbl(mSelImageWindow.PreWinRect.Height)
                mSelImageWindow.WinState = ImageWin.enumWinState.Win_Normal
            End If
            SetImageWinVirtualRect(mSelImageWindow, WindowOperationMode.enumPosSizeChanged)
        End If
    End Sub

    ''' <summary>
    ''' Ends a press on a window or a drag: if the window's wall rectangle, taken relative to the
    ''' group origin, differs from its VirtualRect, it is derived again and WinSizePosChanged
    ''' raised, and opacity goes back to WinOpacity. The Or with mMessage lets a zone left set by
    ''' MouseMove count as a drag even off a window.
    ''' </summary>
    Private Sub mIWCanvas_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles mIWCanvas.MouseUp
        Dim mVRect As Int32Rect

        Try

            If (TypeOf (e.Source) Is ImageWin Or mMessage) Then

                If (Not (mSelImageWindow Is Nothing)) Then


                    mVRect.X = ((CDbl(mSelImageWindow.GetValue(Canvas.LeftProperty)) * mVPBSizeX) / mPBSizeX)
                    mVRect.Y = ((CDbl(mSelImageWindow.GetValue(Canvas.TopProperty)) * mVPBSizeY) / mPBSizeY)
                    mVRect.Width = ((mSelImageWindow.Width * mVPBSizeX) / mPBSizeX)
                    mVRect.Height = ((mSelImageWindow.Height * mVPBSizeY) / mPBSizeY)

                    If ((mVRect.X <> (mSelImageWindow.VirtualRect.X - mPanelStartVirtualX)) Or (mVRect.Y <> (mSelImageWindow.VirtualRect.Y - mPanelStartVirtualY)) Or (mVRect.Width <> mSelImageWindow.VirtualRect.Width) Or (mVRect.Height <> mSelImageWindow.VirtualRect.Height)) Then
                        SetImageWinVirtualRect(mSelImageWindow, WindowOperationMode.enumPosSizeChanged)
                    End If
                    mSelImageWindow.Opacity = ((100 - _WinOpacity) / 100)
                End If

            Else


                lastMoveX = -1
                lastMoveY = -1

            End If
        Catch ex As Exception
            MsgBox(ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the drop indicator at the pointer when a left-button drag that creates windows enters;
    ''' types 1 and 4 act on existing windows, so they get none.
    ''' </summary>
    Private Sub mIWCanvas_PreviewDragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles mIWCanvas.PreviewDragEnter
        Try


            Dim MoveSource As String = CType(e.Data.GetData(DataFormats.StringFormat), String)
            If (MoveSource = "LeftButton") Then
                If Not SourceWinType = 1 And Not SourceWinType = 4 Then




                    If (Source Is Nothing) Then
                        mFocusRect.SetValue(Canvas.LeftProperty, e.GetPosition(DirectCast(sender, IInputElement)).X - (mFocusRect.Width / 2))
                        mFocusRect.SetValue(Canvas.TopProperty, e.GetPosition(DirectCast(sender, IInputElement)).Y - (mFocusRect.Height / 2))
                        mFocusRect.Visibility = Visibility.Visible
                    Else
                        mFocusImage.SetValue(Canvas.LeftProperty, e.GetPosition(DirectCast(sender, IInputElement)).X - (mFocusImage.Width / 2))
                        mFocusImage.SetValue(Canvas.TopProperty, e.GetPosition(DirectCast(sender, IInputElement)).Y - (mFocusImage.Height / 2))
                        mFocusImage.Visibility = Visibility.Visible
                    End If

                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message & ex.StackTrace)
        End Try

    End Sub

    Public Event ImageContentMenuClick(ByVal sender As ImageWin, ByVal WinID As Integer, ByVal MenuIndex As Integer)

    Private Sub mSelImageWindow_ContentMenu_Click(ByVal Sender As Object, ByVal WinID As Integer, ByVal MenuIndex As Integer) Handles mSelImageWindow.ContentMenu_Click
        Dim mImageWin As ImageWin
        ' The sender takes Z 0, drawn beneath the rest, and the windows that were below it move up
        ' by one.
        If (MenuIndex = ImageWin.CMenuIndex.LayerTop) Then
            mImageWin = DirectCast(Sender, ImageWin)
            Dim SenderZIndex As Integer = mImageWin.UserZIndex
            Canvas.SetZIndex(mImageWin, 0)
            mImageWin.UserZIndex = 0
            For Each Child As Object In mIWCanvas.Children
                If TypeOf Child Is ImageWin Then

                    mImageWin = DirectCast(Child, ImageWin)
                    If (mImageWin IsNot Sender) AndAlso mImageWin.UserZIndex < SenderZIndex Then
                        mImageWin.UserZIndex = mImageWin.UserZIndex + 1
                        Canvas.SetZIndex(mImageWin, mImageWin.UserZIndex)
                    End If

                End If
            Next
            RaiseEvent WinUserZIndexRefreshed(mIWCanvas)
        Else
            ' Other menu items go out unchanged through ImageContentMenuClick.
            RaiseEvent ImageContentMenuClick(DirectCast(Sender, ImageWin), WinID, MenuIndex)
        End If
    End Sub

    Dim mLEDWindowOn As Boolean = False
    Dim mLEDSource As ImageSource
    Dim mLEDSizeX As Integer
    Dim mLEDSizeY As Integer
    ''' <summary>
    ''' While False, SetLEDImagePosSize leaves the LED image as it is.
    ''' </summary>
    Dim mLEDOnOff As Boolean = False
    ''' <summary>
    ''' Press point of a panel selection, in canvas coordinates.
    ''' </summary>
    Private mSelStart As Point = New Point()
    Public BackID As Integer
    Private Shared _ID As Integer
    Public Property LEDSource As ImageSource
        Get
            Return mLEDSource
        End Get

        Set(ByVal Value As ImageSource)
            ' The image shows the new source at once; SetLEDImagePosSize sets it again on
            ' relayout.
            mLEDSource = Value
            mLEDImage.Source = Value

        End Set
    End Property

    Public Property LEDSizeX As Integer
        Get
            Return mLEDSizeX
        End Get
        Set(ByVal Value As Integer)
            ' The stored size is used by SetLEDImagePosSize; this setter sets the image width to
            ' the canvas's current ActualWidth.
            mLEDSizeX = Value
            mLEDImage.Width = mIWCanvas.ActualWidth
        End Set
    End Property

    Public Property LEDSizeY As Integer
        Get
            Return mLEDSizeY
        End Get
        Set(ByVal Value As Integer)
            mLEDSizeY = Value
            ' Wall pixels to canvas: an LED height of 1080 on 1080-high panels with a 96-pixel
            ' grid gives 96.
            mLEDImage.Height = ((mLEDSizeY * mPGSizeY) / mPSizeY)
        End Set
    End Property

    ''' <summary>
    ''' Pins the LED image to the canvas origin and scales its wall-pixel size to canvas units; it
    ''' runs after the grid or the canvas children change.
    ''' </summary>
    Private Sub SetLEDImagePosSize()
        If mLEDOnOff Then
            mLEDImage.SetValue(Canvas.LeftProperty, CDbl(0))
            mLEDImage.SetValue(Canvas.TopProperty, CDbl(0))
            mLEDImage.Width = ((mLEDSizeX * mPGSizeX) / mPSizeX)
            mLEDImage.Height = ((mLEDSizeY * mPGSizeY) / mPSizeY)
            mLEDImage.Source = mLEDSource
        End If
    End Sub

    ''' <summary>
    ''' Hidden keeps the image's layout slot. Size is not recomputed here, only at the next
    ''' SetLEDImagePosSize. Always returns True.
    ''' </summary>
    Public Function SetLEDOnOff(ByVal OnOff As Boolean) As Boolean
        If OnOff Then
            mLEDImage.Visibility = Visibility.Visible
        Else
            mLEDImage.Visibility = Visibility.Hidden
        End If
        Me.mLEDOnOff = OnOff
        Return True
    End Function
    Private Sub mIWCanvas_PreviewDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles mIWCanvas.PreviewDrop


    End Sub

    ''' <summary>
    ''' Panel selection: a drag on the empty wall selects every panel the dragged rectangle
    ''' touches. mSelectRect shows it until CloseSelectRect; mSelRow0..mSelCol1 are its first and
    ''' last panel, 0-based within this wall. PageMain.SelectScreenPower powers those panels.
    ''' </summary>
    Private mSelectRect As New Rectangle With {.Stroke = Brushes.Orange, .StrokeThickness = 2, .Fill = New SolidColorBrush(Color.FromArgb(48, 255, 165, 0)), .IsHitTestVisible = False, .Visibility = Visibility.Collapsed}
    ''' <summary>
    ''' True from a press on bare canvas until the button is released or the drag is ended.
    ''' </summary>
    Private mSelecting As Boolean = False
    Private mSelRow0, mSelCol0, mSelRow1, mSelCol1 As Integer

    Private Sub mIWCanvas_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles mIWCanvas.MouseLeftButtonDown
        ' Only a press on the bare canvas starts a selection; a press on a window moves it.
        If e.Source Is mIWCanvas Then
            mSelStart = e.GetPosition(mIWCanvas)
            ' CloseAllWindow clears the canvas children, so the rectangle is put back when needed.
            If Not mIWCanvas.Children.Contains(mSelectRect) Then mIWCanvas.Children.Add(mSelectRect)
            ' The highest Z keeps the selection drawn above every window.
            Canvas.SetZIndex(mSelectRect, Integer.MaxValue)
            mSelectRect.SetValue(Canvas.LeftProperty, mSelStart.X)
            mSelectRect.SetValue(Canvas.TopProperty, mSelStart.Y)
            mSelectRect.Width = 0
            mSelectRect.Height = 0
            mSelectRect.Visibility = Visibility.Visible
            mSelecting = True
            ' Capture keeps move and up events arriving while the pointer is off the canvas.
            mIWCanvas.CaptureMouse()
        End If
    End Sub

    Private Sub mIWCanvas_SelectMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mIWCanvas.MouseMove
        If Not mSelecting Then Exit Sub
        ' A release seen here, without an up event, still ends the selection.
        If e.LeftButton = MouseButtonState.Released Then
            EndSelectRect()
            Exit Sub
        End If
        ' The mouse is captured, so it may be outside the wall; the rectangle stays on it.
        Dim tPos As Point = e.GetPosition(mIWCanvas)
        tPos.X = Math.Max(0, Math.Min(tPos.X, mIWCanvas.ActualWidth))
        tPos.Y = Math.Max(0, Math.Min(tPos.Y, mIWCanvas.ActualHeight))
        ' Left and top take the smaller coordinates and sizes the distance, so the rectangle stays
        ' valid whichever way it is dragged.
        mSelectRect.SetValue(Canvas.LeftProperty, Math.Min(mSelStart.X, tPos.X))
        mSelectRect.SetValue(Canvas.TopProperty, Math.Min(mSelStart.Y, tPos.Y))
        mSelectRect.Width = Math.Abs(tPos.X - mSelStart.X)
        mSelectRect.Height = Math.Abs(tPos.Y - mSelStart.Y)
    End Sub

    ''' <summary>
    ''' Runs alongside mIWCanvas_MouseUp for the same release.
    ''' </summary>
    Private Sub mIWCanvas_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles mIWCanvas.MouseLeftButtonUp
        EndSelectRect()
    End Sub

    ''' <summary>
    ''' Ends the drag: the selection grows to the whole panels it touches. A click without a drag
    ''' selects nothing.
    ''' </summary>
    Private Sub EndSelectRect()
        If Not mSelecting Then Exit Sub
        mSelecting = False
        mIWCanvas.ReleaseMouseCapture()
        ' Under 4 pixels both ways counts as a click; before the grid exists there are no panels
        ' to select.
        If (mSelectRect.Width < 4 AndAlso mSelectRect.Height < 4) OrElse mPGSizeX = 0 Then
            CloseSelectRect()
            Exit Sub
        End If
        Dim tLeft As Double = Canvas.GetLeft(mSelectRect)
        Dim tTop As Double = Canvas.GetTop(mSelectRect)
        ' Panel indexes of the first and last covered pixel; the -1 keeps an edge lying on a
        ' border from taking the next panel. With 192 by 96 panels, left 100 and width 200 give
        ' columns 0 to floor(299 / 192) = 1, and the rectangle snaps to 0..384.
        mSelCol0 = CInt(Math.Floor(tLeft / mPGSizeX))
        mSelRow0 = CInt(Math.Floor(tTop / mPGSizeY))
        mSelCol1 = CInt(Math.Min(Math.Floor((tLeft + mSelectRect.Width - 1) / mPGSizeX), mCols - 1))
        mSelRow1 = CInt(Math.Min(Math.Floor((tTop + mSelectRect.Height - 1) / mPGSizeY), mRows - 1))
        mSelectRect.SetValue(Canvas.LeftProperty, CDbl(mSelCol0 * mPGSizeX))
        mSelectRect.SetValue(Canvas.TopProperty, CDbl(mSelRow0 * mPGSizeY))
        mSelectRect.Width = (mSelCol1 - mSelCol0 + 1) * mPGSizeX
        mSelectRect.Height = (mSelRow1 - mSelRow0 + 1) * mPGSizeY
    End Sub

    ''' <summary>
    ''' Gives the selected panels as 1-based wall rows and columns, offset by this group's first
    ''' panel as StartCode holds it (SetPanelVirtualPos). False when no selection is shown.
    ''' </summary>
    Public Function GetSelectPanels(ByRef StartRow As Integer, ByRef StartCol As Integer, ByRef EndRow As Integer, ByRef EndCol As Integer) As Boolean
        Dim FirstRow, FirstCol As Integer
        ' No result while a drag is in progress or once the rectangle is hidden or gone from the
        ' canvas.
        If mSelecting OrElse mSelectRect.Visibility <> Visibility.Visible OrElse Not mIWCanvas.Children.Contains(mSelectRect) Then Return False
        If Hor5Address Then
            FirstCol = mStartCode And &H1F
            FirstRow = mStartCode >> 5
        Else
            FirstCol = mStartCode And &HF
            FirstRow = mStartCode >> 4
        End If
        ' With StartCode &H11 the first panel is row 1, column 1, so selected rows 0..1 and
        ' columns 2..3 give rows 1..2 and columns 3..4.
        StartRow = FirstRow + mSelRow0
        StartCol = FirstCol + mSelCol0
        EndRow = FirstRow + mSelRow1
        EndCol = FirstCol + mSelCol1
        Return True
    End Function

    ''' <summary>
    ''' GetSelectPanels returns False until a new selection is drawn.
    ''' </summary>
    Public Sub CloseSelectRect()
        mSelecting = False
        mSelectRect.Visibility = Visibility.Collapsed
    End Sub

End Class
