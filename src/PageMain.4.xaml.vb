Partial Public Class PageMain
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set at the start of InitializeComponent, so a second call returns at once instead of loading
    ''' the markup again and repeating every Connect call.
    ''' </summary>
    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/NorreRen;component/pages/pagemain.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)

    End Sub

    ''' <summary>
    ''' Called once for each element the loaded markup tags with an id, so every id here must match
    ''' the markup. Each branch returns, so one call sets at most one field or handler.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' The ids run 1 to 49 with no gaps, and each one is bound to exactly one element.
        If (connectionId = 1) Then
            Me.GridMain = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 2) Then
            Me.cdSignal = CType(target, System.Windows.Controls.ColumnDefinition)
            Return
        End If
        If (connectionId = 3) Then
            Me.ImagePre = CType(target, System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 4) Then
            Me.mGridSplitter = CType(target, System.Windows.Controls.GridSplitter)
            Return
        End If
        If (connectionId = 5) Then
            Me.mContain = CType(target, DevComponents.WPF.Controls.TransitioningSelector)
            Return
        End If
        If (connectionId = 6) Then
            Me.mNetSignal = CType(target, DevComponents.WPF.Controls.AdvTree)

            ' AdvTree has no ScrollChanged member of its own, so the routed
            ' ScrollViewer.ScrollChanged event is caught through UIElement.AddHandler as it
            ' bubbles up from the inner scroll viewer.
            CType(Me.mNetSignal, System.Windows.UIElement).AddHandler(System.Windows.Controls.ScrollViewer.ScrollChangedEvent, New System.Windows.Controls.ScrollChangedEventHandler(AddressOf Me.sinal_ScrollChanged))

            Return
        End If
        If (connectionId = 7) Then

            ' This context menu is not kept in a field; only its Loaded event is hooked. It is a
            ' different menu from cmScene, which uses ContextMenu_Loaded_1.
            AddHandler CType(target, System.Windows.Controls.ContextMenu).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.ContextMenu_Loaded)

            Return
        End If
        If (connectionId = 8) Then
            Me.menuModifyOverLapText = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 9) Then
            Me.menuModifyDesText = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 10) Then
            Me.menuMatrixReycleSet = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 11) Then
            Me.CloseAllInput = CType(target, System.Windows.Controls.MenuItem)

            ' CloseAllInput is the only menu item whose Click is attached here. Other items get
            ' their handlers only through Handles clauses on their WithEvents fields, if they have
            ' any.
            AddHandler Me.CloseAllInput.Click, New System.Windows.RoutedEventHandler(AddressOf Me.CloseAllInput_Click)

            Return
        End If
        If (connectionId = 12) Then
            Me.menuModifyResolution = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 13) Then
            Me.mTxtSearch = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.BtnSearch = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 15) Then
            Me.BtnSceneRecycle = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 16) Then
            Me.mBorderRecycle = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 17) Then
            Me.NumSceneInternal = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 18) Then
            Me.NumSceneTimes = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 19) Then
            Me.BtnStartRecycle = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 20) Then
            Me.mListScenes = CType(target, DevComponents.WPF.Controls.AdvTree)

            ' The scene list uses the same sinal_ScrollChanged handler as the signal tree, so that
            ' handler is reached from both trees and must tell them apart by its sender or source
            ' if their behavior differs.
            CType(Me.mListScenes, System.Windows.UIElement).AddHandler(System.Windows.Controls.ScrollViewer.ScrollChangedEvent, New System.Windows.Controls.ScrollChangedEventHandler(AddressOf Me.sinal_ScrollChanged))

            Return
        End If
        If (connectionId = 21) Then
            Me.cmScene = CType(target, System.Windows.Controls.ContextMenu)

            ' The scene context menu has its own Loaded handler, separate from the one hooked for
            ' id 7.
            AddHandler Me.cmScene.Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.ContextMenu_Loaded_1)

            Return
        End If
        If (connectionId = 22) Then
            Me.MenuDelScene = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 23) Then
            Me.MenuRunScene = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 24) Then
            Me.MenuRenameScene = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 25) Then
            Me.MenuAddScene = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 26) Then
            Me.MenuReplaceScene = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 27) Then
            Me.MenuSaveMatrixScene = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 28) Then
            Me.MenuSceneSoryByFrequency = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 29) Then
            Me.MenuSceneSoryByIndex = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 30) Then
            Me.BtnWindowAdjustment = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 31) Then
            Me.mWinAdjustment = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 32) Then
            Me.NumHPos = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 33) Then
            Me.NumVPos = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 34) Then
            Me.NumHSize = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 35) Then
            Me.NumVSize = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 36) Then
            Me.BtnSetWin = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 37) Then
            Me.BtnPartWindowAdjustment = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 38) Then
            Me.mPartWinAdjustment = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 39) Then
            Me.NumPartHPos = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 40) Then
            Me.NumPartVPos = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 41) Then
            Me.NumPartHSize = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 42) Then
            Me.NumPartVSize = CType(target, DevComponents.WPF.Controls.NumericSpinner)
            Return
        End If
        If (connectionId = 43) Then
            Me.BtnPartSetWin = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 44) Then
            Me.ChePartWin = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 45) Then
            Me.BtnPanelSet = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 46) Then
            Me.mBorderPanel = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 47) Then
            Me.mSlider = CType(target, System.Windows.Controls.Slider)
            Return
        End If
        If (connectionId = 48) Then
            Me.mSnopGrid = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 49) Then
            Me.mSliderOpacity = CType(target, System.Windows.Controls.Slider)
            Return
        End If
        ' Reached only for an id outside 1 to 49, which none of the branches above handles.
        Me._contentLoaded = True
    End Sub
End Class
