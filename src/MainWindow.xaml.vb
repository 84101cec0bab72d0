' Main window that connects the UI to the shared controller objects and drives them on a
' one-second timer. On load it sets up IPC lists and decoders when IPC exists, registers input
' points with ClassWinpCAP for intranet feedback, binds labels and control enabling to CurUsers,
' connects and starts the timer. Each tick runs UpdateTime, which counts down the power-on delay,
' cycles window sources through HandleWinRecycle, sends heartbeats and reconnects after a drop or
' silence. Menu handlers forward commands to the same objects, many only while the frame shows
' PageMain. On close everything, including classServer, is saved.
Imports System.Threading
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevComponents.WPF.Controls
Class MainWindow
    Dim mBinding As New System.Windows.Data.Binding
    ''' <summary>
    ''' Ticks on the dispatcher (UI) thread once a second after Loaded starts it; every tick runs
    ''' UpdateTime, so all countdowns below are in ticks.
    ''' </summary>
    Private WithEvents mOneSecondTimer As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Created once in Loaded with the True argument and then reused; BtnAbout opens separate
    ''' instances instead.
    ''' </summary>
    Public mWinAbout As WinAbout
    ''' <summary>
    ''' Splitter brush captured in Loaded and put back on MouseLeave.
    ''' </summary>
    Dim mBackGround As Brush
    ''' <summary>
    ''' Ticks since the last heartbeat answer: an even value sends a heartbeat, reaching
    ''' SystemBeatCount forces a reconnect, and it is held at 0 while the controller is busy or
    ''' after a drop.
    ''' </summary>
    Dim mHeartBeatTick As Integer = 0
    ''' <summary>
    ''' True while UpdateTime has seen the link up; a drop is acted on only on the tick this goes
    ''' from True to False.
    ''' </summary>
    Dim mNETConnected As Boolean = False
    ''' <summary>
    ''' Set on a drop when GetNetPorts returned nonzero; after reconnection the ports are read again
    ''' and ClassWinpCAP is reinitialised if that read returns 0.
    ''' </summary>
    Dim mNetConnectDisconnect As Boolean = False
    ''' <summary>
    ''' Switches feedback images off first, then saves windows, scenes, external and global
    ''' settings; decoders are closed and cleaned before their list is saved, and only when Loaded
    ''' created them. classServer is written last.
    ''' </summary>
    Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        curExternal.SetInputCardImageOnOff(65535, False)
        CurWindows.SaveWindows(Nothing)
        CurScenes.SaveScenes()
        curExternal.SaveExternal()
        CurGlobalConfigure.SaveGlobal()
        If (curDecoder IsNot Nothing) Then
            curDecoder.CloseAllDecoders()
            curDecoder.CleanDecoder()
            curDecoder.SaveDecoders()
        End If
        Dim aBinary As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim aStream As FileStream
        Try
            ' The splitter column width is stored only when positive, so a zero width keeps the
            ' value saved before.
            If (mPageMain.cdSignal.Width.Value > 0) Then classServer.cdSignalWidth = mPageMain.cdSignal.Width.Value
            ' A failure while writing is swallowed; the stream is closed if it was opened, and
            ' closing carries on.
            aStream = New FileStream(AsServerFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            aBinary.Serialize(aStream, classServer)
            aStream.Close()
        Catch ex As Exception
            If (aStream Is Nothing) Then
            Else
                aStream.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Ties IsEnabled of each privileged control to a CurUsers flag through data bindings, so
    ''' enabling comes from the flag rather than being set here. One binding to AdminAuthorization
    ''' serves the configuration items; a second to OperatorAuthorization serves window closing,
    ''' preview and the power and over-text items.
    ''' </summary>
    Private Sub SetEnable()
        Dim aBinding As New System.Windows.Data.Binding("AdminAuthorization")
        aBinding.Source = CurUsers
        Me.MenuItemDevice.SetBinding(IsEnabledProperty, aBinding)
        Me.BtnDownLoad.SetBinding(IsEnabledProperty, aBinding)
        Me.BtnInputCard.SetBinding(IsEnabledProperty, aBinding)
        Me.BtnWizard.SetBinding(IsEnabledProperty, aBinding)
        Me.menuDownLoadAllOverText.SetBinding(IsEnabledProperty, aBinding)
        Me.menuDownLoadSelectOverText.SetBinding(IsEnabledProperty, aBinding)
        Me.MenuItemPort.SetBinding(IsEnabledProperty, aBinding)
        Me.MenuItemPanelStructure.SetBinding(IsEnabledProperty, aBinding)
        menuPanelAdjust.SetBinding(IsEnabledProperty, aBinding)
        menuUser.SetBinding(IsEnabledProperty, aBinding)
        menuSetSwitch.SetBinding(IsEnabledProperty, aBinding)
        ' A new Binding object is needed because a WPF Binding cannot be changed once it has been
        ' used by the controls above.
        aBinding = New System.Windows.Data.Binding("OperatorAuthorization")
        aBinding.Source = CurUsers
        BtnCloseAllWindow.SetBinding(IsEnabledProperty, aBinding)
        Me.BtnCloseAllWin.SetBinding(IsEnabledProperty, aBinding)
        chePreMode.SetBinding(IsEnabledProperty, aBinding)
        btnRelasePreView.SetBinding(IsEnabledProperty, aBinding)

        menuAllPowerOff.SetBinding(IsEnabledProperty, aBinding)
        menuAllPowerOn.SetBinding(IsEnabledProperty, aBinding)
        BtnPowerOn.SetBinding(IsEnabledProperty, aBinding)
        BtnPowerOff.SetBinding(IsEnabledProperty, aBinding)
        menuExternalPwrOff.SetBinding(IsEnabledProperty, aBinding)
        menuExternalPwrOn.SetBinding(IsEnabledProperty, aBinding)
        menuPanelPowerOn.SetBinding(IsEnabledProperty, aBinding)
        menuPanelPowerOff.SetBinding(IsEnabledProperty, aBinding)
        menuOverTextOn.SetBinding(IsEnabledProperty, aBinding)
        menuOverTextOff.SetBinding(IsEnabledProperty, aBinding)
        ' The Tools menu shows only for the LoginAsOdin login; this is set when the method runs,
        ' not bound, and Loaded is its only caller here.
        If CurUsers.LoginAsOdin = False Then
            menuTools.Visibility = Windows.Visibility.Collapsed
        Else
            menuTools.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' firstTime and secondTime pace the trial time query in UpdateTime: secondTime counts
    ''' heartbeats sent, and firstTime marks the one of the last query.
    ''' </summary>
    Private firstTime As Long
    Private secondTime As Long
    Private timercount As Long
    ''' <summary>
    ''' Runs start-up. An exception in the first Try shows a warning and skips every later step in
    ''' it, including Connect, SetEnable and the timer start; the server-mode header is set in its
    ''' own Try either way.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim aCout As Integer
        Try
            ' The owner is assigned after Show; an existing about window is reused.
            If (mWinAbout Is Nothing) Then mWinAbout = New WinAbout(True)
            mWinAbout.Show()
            mWinAbout.Owner = Me
            ' IPC lists and decoders exist only when IPC is reported; a decoder failure shows the
            ' stack trace but loading continues, and decoders are opened only when LoadDecoders
            ' returns True.
            If (curExternal.IPCExist) = True Then
                CurIPCLists = New ClassIPCLists
                CurIPCLists.LoadIPCLists()
                Try
                    curDecoder = New ClassDecoder
                    curDecoder.InitDecoder()
                    If (curDecoder.LoadDecoders()) Then
                        curDecoder.OpenAllDecoders()
                    End If
                Catch ex As Exception
                    ShowMetroDlg("Warnning", ex.StackTrace + ex.Message, "OK", Nothing)
                End Try
            End If
            Dim aBindConnectContent As New System.Windows.Data.Binding("ConnectName")
            Dim aBindUserContent As New System.Windows.Data.Binding("UserName")
            aBindConnectContent.Source = CurGlobalConfigure
            LabConnect.SetBinding(ContentProperty, aBindConnectContent)
            aBindUserContent.Source = CurUsers
            LabUser.SetBinding(ContentProperty, aBindUserContent)
            ' Capture setup runs only for the intranet port type with feedback images present.
            If (curExternal.Select_Port = ClassExternal.enumClassPortType.PORT_Intranet) Then
                ' aCout carries the GetNetPorts result only until it is passed as ErrorIndex; when
                ' ports were obtained earlier it stays at its default 0. The loop then reuses it
                ' as the input index.
                If (curExternal.NetPortsObtained = False) Then aCout = curExternal.GetNetPorts()
                If (curExternal.FeedbackImageExist = True) Then
                    ' aSelfMACAddr has 13 slots (0 to 12); after the copy loop its slots 6 to 11
                    ' hold the first six bytes of the SubMACAddr conversion.
                    Dim aSelfMACAddr(12) As Byte
                    Dim aMACAddr(6) As Byte
                    CurWinpCAP = New ClassWinpCAP()
                    CurWinpCAP.ErrorIndex = aCout
                    ' Both arrays are created once before the loop, so a point whose conversion
                    ' throws is added with whatever the arrays still hold from before.
                    For aCout = 0 To curExternal.InputPortCount - 1
                        Try
                            MACToBytes(curExternal.InputPoints(aCout).MACAddr, aSelfMACAddr)
                        Catch ex As Exception
                            ' Warnings appear only for points 0, 4, 8 and so on; other conversion
                            ' failures pass silently. Both warnings show MACAddr.
                            If (aCout Mod 4 = 0) Then ShowMetroDlg(Me.FindResource("WARNNING").ToString, curExternal.InputPoints(aCout).MACAddr, Me.FindResource("OK").ToString, Nothing)
                        End Try
                        Try
                            MACToBytes(curExternal.InputPoints(aCout).SubMACAddr, aMACAddr)
                        Catch ex As Exception
                            If (aCout Mod 4 = 0) Then ShowMetroDlg(Me.FindResource("WARNNING").ToString, curExternal.InputPoints(aCout).MACAddr, Me.FindResource("OK").ToString, Nothing)
                        End Try
                        ' Copies indices 0 to 5, six bytes, into slots 6 to 11.
                        Dim b As Integer = 0
                        Do While (b <= 5)
                            aSelfMACAddr(6 + b) = aMACAddr(b)
                            b += 1
                        Loop
                        CurWinpCAP.AddInputPoint(curExternal.InputPoints(aCout).Type, curExternal.InputPoints(aCout).FeedBackSize, aSelfMACAddr)
                        ' Points are added in the same order as curExternal's, so CurWinpCAP point
                        ' aCout matches curExternal point aCout.
                        CurWinpCAP.PortConnected(aCout) = curExternal.InputPoints(aCout).PortConnected
                        ' IP inputs are also registered with the switcher, and the multicast
                        ' addresses it returns for index aCout go into the matching capture point;
                        ' a failure here leaves them unset.
                        If GetInputType(aCout) = InputType.Input_IP Then
                            Try
                                CurSwitcher.AddInputPort(curExternal.InputPoints(aCout).Index, curExternal.InputPoints(aCout).SubIndex, curExternal.InputPoints(aCout).MACAddr, curExternal.InputPoints(aCout).SubMACAddr)
                                MACToBytes(CurSwitcher.GetInputMultiCastMainMACAddr(aCout), CurWinpCAP.InputPoints(aCout).MulticastMainMACAddr)
                                MACToBytes(CurSwitcher.GetInputMultiCastSubMACAddr(aCout), CurWinpCAP.InputPoints(aCout).MulticastSubMACAddr)
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                    ' Copies six per-port entries, 0 to 5, for intranet input use, capture index
                    ' and port.
                    For aCout = 0 To 5
                        CurWinpCAP.IntranetInputUse(aCout) = curExternal.IntranetInputUse(aCout)
                        CurWinpCAP.NIXWinpCAPIndex(aCout) = curExternal.NIXWinpCAPIndex(aCout)
                        CurWinpCAP.NIXPorts(aCout) = curExternal.Input_Port(aCout)
                    Next
                    ' Connected is set only when InitWinpCap(False) returns True; UpdateTime calls
                    ' InitWinpCap(True) after a reconnect.
                    If (CurWinpCAP.InitWinpCap(False) = True) Then CurWinpCAP.Connected = True
                End If
            End If
            ' When absent the file is created holding an IPCLists root; an existing file is left
            ' alone.
            Dim aXMLIPCFileName As String = Environment.CurrentDirectory + "\IPCList.xml"
            If (IO.File.Exists(aXMLIPCFileName) = False) Then
                Dim aXMLIPCTextWriter As New XmlTextWriter(aXMLIPCFileName, Nothing)
                aXMLIPCTextWriter.WriteStartElement("IPCLists")
                aXMLIPCTextWriter.Close()
            End If
            curExternal.Connect()
            If (CurUsers.LoginAsOdin = False) Then
                mGridSplitter.Visibility = Windows.Visibility.Collapsed
            Else
                mGridSplitter.Visibility = Windows.Visibility.Visible
            End If
            mShowMessage = True
            ' Taken before any MouseEnter can replace the splitter brush.
            mBackGround = mGridSplitter.Background
            SetEnable()
            CurGlobalConfigure.MainWinLoaded = True
            ' The TCP message object gets the controller's local address and server mode; its
            ' UDP/TCP start runs only when WITH_SERVER is set.
            mClassTCPMessage.LocalIPAddr = curExternal.LocalIpAddr
            mClassTCPMessage.WorkAsServerMode = True
            If WITH_SERVER Then
                mClassTCPMessage.InitalizeUDPTCP()
            End If
            ' Both LED items are set from the one stored flag, so exactly one is checked.
            menuLEDOn.IsChecked = CurGlobalConfigure.LEDOnOff
            menuLEDOff.IsChecked = (CurGlobalConfigure.LEDOnOff = False)
            mOneSecondTimer.Interval = New System.TimeSpan(0, 0, 1)
            mOneSecondTimer.Start()
        Catch ex As Exception
            ShowMetroDlg(Me.FindResource("WARNNING").ToString, ex.Message + ex.StackTrace, Me.FindResource("OK").ToString, Nothing)
        End Try
        Try
            ' The header names the mode the item switches to: NormalMode when running as server,
            ' ServerMode otherwise; MenuItem_Click compares against this text.
            If (classServer.asServer = True) Then
                Me.MIServer.Header = Me.FindResource("WinMain_NormalMode").ToString
            Else
                Me.MIServer.Header = Me.FindResource("WinMain_ServerMode").ToString
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Shows the start time at once; UpdateTime refreshes it each tick after Loaded.
    ''' </summary>
    Public Sub New()

        ' This call is required by the InitializeComponent method.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LabNow.Content = Now.ToString
    End Sub
#Region "Menu"
#Region "Menu Tool"
#Region "Menu System MainPage..."

    ''' <summary>
    ''' A click on MenuItemMain itself (e.Source) puts Pages/PageMain.xaml back into its Tag when
    ''' the Tag holds another value.
    ''' </summary>
    Private Sub MenuItemMain_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItemMain.Click
        Dim aTag As Object
        Dim aMenuItem As Controls.MenuItem
        Dim aFileName As String
        Try
            If TypeOf (sender) Is Controls.MenuItem Then
                aMenuItem = CType(sender, Controls.MenuItem)
                If (e.Source Is MenuItemMain) Then
                    aTag = aMenuItem.Tag
                    If (aTag <> "Pages/PageMain.xaml") Then
                        MenuItemMain.Tag = "Pages/PageMain.xaml"
                    Else
                    End If
                Else
                    If (aMenuItem.Tag <> MenuItemMain.Tag) Then MenuItemMain.Tag = aMenuItem.Tag
                End If
            End If
        Catch aException As Exception
            ShowMetroDlg(Me.FindResource("WARNNING").ToString, aException.Message + aException.StackTrace, Me.FindResource("OK").ToString, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while PageMain is shown. The dialog answer is passed to CloseAllWindow; when
    ''' DistributeExist is set, the switcher and any ClassWinpCAP also get the close-all, and
    ''' ClassWinpCAP's input multicast addresses are initialised again, whatever the answer.
    ''' </summary>
    Private Sub BtnCloseAllWindow_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnCloseAllWindow.Click
        If TypeOf (mMainFrame.Content) Is PageMain Then
            Dim aPageMain As PageMain = CType(Me.mMainFrame.Content, PageMain)
            Dim aOK As Boolean = ShowMetroDlg(Me.FindResource("WARNNING").ToString, Me.FindResource("WinMain_CloseAllWarnning").ToString, Me.FindResource("WinMain_CloseAllWin").ToString, Nothing)
            aPageMain.CloseAllWindow(aOK)
            If (curExternal.DistributeExist) Then
                CurSwitcher.ProcessWindow(ClassExternal.WindowOperation.enumCloseAll, Nothing)
                If (CurWinpCAP IsNot Nothing) Then
                    CurWinpCAP.ProcessWindow(ClassExternal.WindowOperation.enumCloseAll, Nothing, Nothing)
                    CurWinpCAP.InitalizeInputMulticastMACAddr()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Modeless, with the owner set after Show; each click opens a new instance, as do the other
    ''' Show-based windows below.
    ''' </summary>
    Private Sub BtnInputCard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnInputCard.Click
        Dim aWinAdjust As New frmInputAdjust
        aWinAdjust.Show()
        aWinAdjust.Owner = Me
    End Sub


    Private Sub MenuItemManufacting_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MenuItemManufacting.Click
        Dim aWinManufacting As New WinManufacting
        aWinManufacting.Show()
        aWinManufacting.Owner = Me
    End Sub
    Private Sub BtnAbout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnAbout.Click
        Dim aWinAbout As New WinAbout
        aWinAbout.Show()
        aWinAbout.Owner = Me
    End Sub
    ''' <summary>
    ''' Uses a fixed colour while hovered; MouseLeave restores the brush saved in Loaded.
    ''' </summary>
    Private Sub mGridSplitter_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles mGridSplitter.MouseEnter
        Dim aColor As System.Windows.Media.Color = New Color
        Dim aPointBrush As New SolidColorBrush
        aColor = Color.FromArgb(239, 250, 189, 27)
        mGridSplitter.Background = New SolidColorBrush(aColor)
    End Sub

    Private Sub mGridSplitter_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles mGridSplitter.MouseLeave
        Dim aColor As Color = New Color
        Dim aPointBrush As New SolidColorBrush
        aColor = Color.FromArgb(239, 250, 189, 27)
        mGridSplitter.Background = mBackGround
    End Sub

    Private Sub MainWindow_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded

    End Sub

    ''' <summary>
    ''' Modal; after it closes, and only while PageMain is shown, the page is rebuilt with
    ''' InitPageMain(False) and then the controller gets the close-all command.
    ''' </summary>
    Private Sub BtnWizard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnWizard.Click
        Dim dlg As New WindowWizard
        dlg.ShowDialog()
        If (curExternal IsNot Nothing) Then
            If TypeOf (Me.mMainFrame.Content) Is PageMain Then
                Dim aPageMain As PageMain = CType(Me.mMainFrame.Content, PageMain)
                aPageMain.InitPageMain(False)
                curExternal.ProcessWindow(ClassExternal.WindowOperation.enumCloseAll, Nothing)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Index picks the target: 0 the controller alone, 1 the panels alone, 2 both; any other value,
    ''' or no curExternal, does nothing. SystemPowerTick starts a countdown in UpdateTime that holds
    ''' back heartbeats and recycling until it reaches 0.
    ''' </summary>
    Private Sub PowerOnOff(ByVal PowerOn As Boolean, ByVal Index As Integer)
        If curExternal IsNot Nothing Then
            Select Case Index
                Case 0
                    ' For index 0 the state and the 20-tick countdown change only when the
                    ' controller call returns True; decoders are powered off only after a
                    ' successful power-off.
                    If (curExternal.PowerOnOff(PowerOn) = True) Then
                        SystemPowerOn = PowerOn
                        SystemPowerTick = 20
                        If curDecoder IsNot Nothing Then
                            If PowerOn = False Then
                                curDecoder.PowerOffDecoder()
                            End If
                        End If
                    End If
                ' Panels only: SystemPowerOn and the countdown stay as they are.
                Case 1
                    PowerOnOffPanels(PowerOn)
                Case 2
                    ' For index 2 the state is set before sending, whatever the controller
                    ' returns; panels go first, then the controller. The countdown restarts only
                    ' on power-on, with SYSTEM_POWER_ONTIME.
                    SystemPowerOn = PowerOn
                    PowerOnOffPanels(PowerOn)
                    curExternal.PowerOnOff(PowerOn)

                    If PowerOn Then
                        SystemPowerTick = SYSTEM_POWER_ONTIME
                    End If
                    If curDecoder IsNot Nothing Then
                        If PowerOn = False Then
                            curDecoder.PowerOffDecoder()
                        End If
                    End If

            End Select
        End If
    End Sub
    ''' <summary>
    ''' External items use PowerOnOff index 0, panel items index 1, the toolbar and All items index
    ''' 2.
    ''' </summary>
    Private Sub menuExternalPwrOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuExternalPwrOn.Click
        PowerOnOff(True, 0)
    End Sub

    Private Sub menuExternalPwrOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuExternalPwrOff.Click
        PowerOnOff(False, 0)
    End Sub

    Private Sub menuPanelAdjust_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuPanelAdjust.Click
        Dim aWinPanelAdjust As New WinPanelAdjust
        aWinPanelAdjust.Show()
        aWinPanelAdjust.Owner = Me
    End Sub

    ''' <summary>
    ''' The checkbox mirrors curExternal.PreMode; Unchecked clears it.
    ''' </summary>
    Private Sub chePreMode_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chePreMode.Checked
        curExternal.PreMode = True
    End Sub

    ''' <summary>
    ''' Closes every window on the controller, then creates them again from CurWindows, also in
    ''' preview mode, which stays as it was. Nothing happens while disconnected.
    ''' </summary>
    Private Sub ReleasePre()
        ' One ImageWin is reused: every create call gets the same object with its fields
        ' overwritten from the next WindowList entry.
        Dim aWindow As New ImageWin
        If curExternal.ExternalConnected = True Then
            Dim aPreMode As Boolean = curExternal.PreMode
            ' PreMode is held off for the close and the creates, then the saved value is put back.
            curExternal.PreMode = False
            curExternal.ProcessWindow(ClassExternal.WindowOperation.enumCloseAll, Nothing)
            Dim aCount As Integer = 0
            For b As Integer = 0 To CurWindows.WindowList.Count - 1
                aWindow.WinID = CurWindows.WindowList(b).WinID
                aWindow.InputIndex = CurWindows.WindowList(b).Input
                aWindow.LeftTop = CurWindows.WindowList(b).LeftTop
                aWindow.RightBottom = CurWindows.WindowList(b).RightBottom
                ' VirtualRect is built from Left, Top, Width and Height, while LeftTop and
                ' RightBottom carry the corner values.
                Dim aPre As System.Windows.Int32Rect
                aPre.X = CurWindows.WindowList(b).Left
                aPre.Y = CurWindows.WindowList(b).Top
                aPre.Width = CurWindows.WindowList(b).Width
                aPre.Height = CurWindows.WindowList(b).Height
                aWindow.VirtualRect = aPre
                aCount += 1
                curExternal.ProcessWindow(ClassExternal.WindowOperation.enumCreate, aWindow)
                ' After every 10 creates the UI thread sleeps 300 ms; 25 windows give two pauses,
                ' after the 10th and 20th.
                If (aCount = 10) Then
                    Thread.Sleep(300)
                    aCount = 0
                End If
            Next
            curExternal.PreMode = aPreMode
        End If
    End Sub
    Private Sub btnRelasePreView_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRelasePreView.Click
        ReleasePre()
    End Sub
    Private Sub chePreMode_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chePreMode.Unchecked
        curExternal.PreMode = False
    End Sub
    Private Sub BtnPowerOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnPowerOn.Click
        PowerOnOff(True, 2)
    End Sub
    ''' <summary>
    ''' Powering everything off asks for confirmation; powering on does not.
    ''' </summary>
    Private Sub BtnPowerOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnPowerOff.Click
        If (ShowMetroDlg(Me.FindResource("OK").ToString, Me.FindResource("WinMain_CloseAllPowerWarnning").ToString, Me.FindResource("OK").ToString, Me.FindResource("NO").ToString)) Then
            PowerOnOff(False, 2)
        End If
    End Sub
    Private Sub menuPanelPowerOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuPanelPowerOn.Click
        PowerOnOff(True, 1)
    End Sub

    Private Sub menuAllPowerOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuAllPowerOn.Click
        PowerOnOff(True, 2)
    End Sub

    Private Sub menuPanelPowerOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuPanelPowerOff.Click
        PowerOnOff(False, 1)
    End Sub

    Private Sub menuAllPowerOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuAllPowerOff.Click
        PowerOnOff(False, 2)
    End Sub

    ''' <summary>
    ''' Sends on or off with 65535 as the first argument; nothing happens without curExternal.
    ''' </summary>
    Private Sub menuOverTextOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuOverTextOn.Click
        If curExternal IsNot Nothing Then
            curExternal.OverTextOnOff(65535, True)
        End If
    End Sub

    Private Sub menuOverTextOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuOverTextOff.Click
        If curExternal IsNot Nothing Then
            curExternal.OverTextOnOff(65535, False)
        End If
    End Sub

    ''' <summary>
    ''' Downloads the over text of the input selected in PageMain's signal tree. The node Tag must
    ''' be numeric and not negative; it is the position in InputPoints, while the controller gets
    ''' that point's Index minus one, so Index 3 goes out as 2.
    ''' </summary>
    Private Sub menuDownLoadSelectOverText_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuDownLoadSelectOverText.Click
        If Not curExternal Is Nothing Then
            If TypeOf (Me.mMainFrame.Content) Is PageMain Then
                Dim mPageMain As PageMain = CType(Me.mMainFrame.Content, PageMain)
                If (mPageMain.mNetSignal.SelectedItem) IsNot Nothing Then
                    Dim aNode As AdvTreeNode = CType(mPageMain.mNetSignal.SelectedItem, AdvTreeNode)
                    If (IsNumeric(aNode.Tag)) Then
                        Dim aIndex As Integer = CInt(aNode.Tag)
                        If (aIndex >= 0) Then
                            Dim bIndex As Integer = curExternal.InputPoints.Item(aIndex).Index
                            Dim aText As String = curExternal.InputPoints.Item(aIndex).OverLapText
                            curExternal.OverTextDownload(bIndex - 1, aText)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub BtnDownLoad_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnDownLoad.Click
        DownConfigureAll()
    End Sub

    ''' <summary>
    ''' Shared by the menu and the toolbar Lock. Left and Top are screen coordinates, so the dialog
    ''' is placed from the window width alone: a 1920-wide window puts it at x 1420, y 7.
    ''' </summary>
    Private Sub menuLocked_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuLocked.Click, BtnLock.Click
        Dim aLoginW As New WinLock
        aLoginW.Left = Me.ActualWidth - 500
        aLoginW.Top = 7
        aLoginW.ShowDialog()
    End Sub

    ''' <summary>
    ''' Sends every input's over text in list order, sleeping 50 ms on the UI thread between them,
    ''' so 32 inputs hold the window about 1.6 s. Runs only while PageMain is shown, though the page
    ''' itself is not used.
    ''' </summary>
    Private Sub menuDownLoadAllOverText_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuDownLoadAllOverText.Click

        If Not curExternal Is Nothing Then
            If TypeOf (Me.mMainFrame.Content) Is PageMain Then
                For aIndex As Integer = 0 To curExternal.InputPoints.Count - 1
                    Dim bIndex As Integer = curExternal.InputPoints.Item(aIndex).Index
                    Dim aText As String = curExternal.InputPoints.Item(aIndex).OverLapText
                    curExternal.OverTextDownload(bIndex - 1, aText)
                    Thread.Sleep(50)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Modal login; SetEnable is not run again, so enabling follows the bindings while the Tools
    ''' menu visibility stays as set in Loaded.
    ''' </summary>
    Private Sub menuSwitchUser_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuSwitchUser.Click
        Dim aPageUser As New WinLogin
        aPageUser.ShowDialog()
    End Sub


#End Region
#End Region
#Region "Menu Setting"
    Private Sub menuSetSwitch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuSetSwitch.Click
        Dim aSetSwitch As New WinSetSwitch
        aSetSwitch.ShowDialog()
    End Sub

#End Region
#End Region
#Region "Front"

    ''' <summary>
    ''' Timer work. While connected: after a drop flagged in mNetConnectDisconnect the ports are
    ''' read again and capture reinitialised; while the controller is not busy it either counts down
    ''' SystemPowerTick or runs recycling and the heartbeat. While disconnected it reconnects once
    ''' per drop. Exceptions show a dialog tagged updatetime and the next tick runs again.
    ''' </summary>
    Private Sub UpdateTime()
        Try
            LabNow.Content = Now.ToString
            If curExternal.ExternalConnected = True Then
                mNETConnected = True
                If mNetConnectDisconnect = True Then
                    If (curExternal.GetNetPorts() = 0) Then
                        If (CurWinpCAP IsNot Nothing) Then CurWinpCAP.InitWinpCap(True)
                    End If
                    mNetConnectDisconnect = False
                End If
                If curExternal.ExternalBusy = False Then
                    ' During the power countdown nothing else runs. On the tick it reaches 0 the
                    ' feedback image goes back on when BackImgOn is set, and that tick ends. After
                    ' PowerOnOff(True, 0) heartbeats resume on the 21st connected, non-busy tick.
                    If SystemPowerTick <> 0 Then
                        SystemPowerTick -= 1
                        If SystemPowerTick = 0 Then
                            If curExternal.BackImgOn Then
                                curExternal.SetInputCardImageOnOff(65535, True)
                            End If
                            Exit Sub
                        End If
                    Else
                        HandleWinRecycle()

                        ' Heartbeats go out when the counter is even. An answer resets it to 0
                        ' right after the increment, so answers every tick give a heartbeat every
                        ' tick; with no answers it is every second tick.
                        If mHeartBeatTick Mod 2 = 0 Then
                            curExternal.SendHeardBeat()
                            ' Query on the first heartbeat (both counters 0) and then when
                            ' secondTime is 60 past firstTime: the first heartbeat queries and
                            ' secondTime becomes 1; at the 61st heartbeat secondTime is 60, so it
                            ' queries again and firstTime becomes 60.
                            If firstTime = 0 And secondTime = 0 Then
                                ' Each query is preceded by a 300 ms sleep that blocks the UI
                                ' thread.
                                System.Threading.Thread.Sleep(300)
                                GetTrialTimeLeast()
                            Else
                                If (secondTime - firstTime = 60) Then
                                    System.Threading.Thread.Sleep(300)
                                    GetTrialTimeLeast()
                                    firstTime = secondTime
                                End If
                            End If
                            secondTime = secondTime + 1
                        End If
                        mHeartBeatTick += 1
                        ' The answer flag is consumed here and the count restarts.
                        If (curExternal.HeartBeatOK = True) Then
                            curExternal.HeartBeatOK = False
                            mHeartBeatTick = 0

                        End If
                        ' Equality means this fires once as the count passes SystemBeatCount; the
                        ' count keeps growing afterwards until an answer, a busy controller or a
                        ' drop resets it.
                        If mHeartBeatTick = SystemBeatCount Then
                            curExternal.ResetSocketBGWorker()
                            curExternal.Connect()
                        End If
                    End If
                Else
                    ' A busy controller keeps the counter at 0, so busy time is not counted as
                    ' missing answers.
                    mHeartBeatTick = 0
                End If
            Else
                ' Only the first tick after a drop acts, since mNETConnected turns False here;
                ' later reconnects come from the timer only after the link is seen up again, or
                ' from menuConnect.
                If (mNETConnected = True) Then
                    If (curExternal.GetNetPorts() <> 0) Then mNetConnectDisconnect = True
                    mNETConnected = False
                    mHeartBeatTick = 0
                    curExternal.ResetSocketBGWorker()
                    curExternal.Connect()
                End If
            End If
        Catch ex As Exception
            ShowMetroDlg(Me.FindResource("WARNNING").ToString, ex.Message + ex.StackTrace + " updatetime", Me.FindResource("OK").ToString, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Cycles window sources. Only windows with RecycleSarted and a nonzero RecycleTick count down;
    ''' at 0 the entry at RecycleIndex is taken. If an input point has that Index, Input is stored
    ''' one lower, Index takes the point's list position, the controller and PageMain get the
    ''' source, RecycleIndex moves on with wrap and the tick restarts at RecycleInternal.
    ''' </summary>
    Private Sub HandleWinRecycle()
        Dim aCount As Integer = 0
        Dim aIndex As Integer
        Dim aInputPoint As ClassInputPoint
        Dim aPage As PageMain
        If (CurWindows.RecycleStart) Then
            For Each aWindow In CurWindows.WindowList
                If (aWindow.RecycleSarted AndAlso aWindow.RecycleTick <> 0) Then
                    aWindow.RecycleTick -= 1
                    If (aWindow.RecycleTick = 0) Then
                        ' List {3, 5}, RecycleIndex 1, RecycleInternal 10: Input becomes 5, a
                        ' point with Index 5 is found, Input is stored as 4, RecycleIndex wraps to
                        ' 0 and the next change comes in 10 ticks.
                        aWindow.Input = aWindow.RecycleLists(aWindow.RecycleIndex)
                        aCount = 0
                        ' aCount ends as the position of the first point whose Index matches, or
                        ' equals Count when none does.
                        For Each aInputPoint In curExternal.InputPoints
                            If (aWindow.Input = aInputPoint.Index) Then Exit For
                            aCount += 1
                        Next
                        ' A missing input or an input of 0 is skipped: the next entry is tried on
                        ' the next tick.
                        If (aCount < curExternal.InputPoints.Count AndAlso
                            aWindow.Input > 0) Then
                            aWindow.Input -= 1
                            aWindow.Index = aCount
                            curExternal.ChangeWinSource(aWindow.WinID, aWindow.Input)
                            If (aWindow.RecycleIndex < aWindow.RecycleLists.Count - 1) Then
                                aWindow.RecycleIndex += 1
                            Else
                                aWindow.RecycleIndex = 0
                            End If
                            If (TypeOf (mMainFrame.Content) Is PageMain) Then
                                aPage = CType(mMainFrame.Content, PageMain)
                                aPage.SetWinInput(aWindow.WinID, aWindow.Input)
                            End If
                            aWindow.RecycleTick = aWindow.RecycleInternal
                        Else
                            ' With 3 entries, index 2 moves to (2 + 1) Mod 3 = 0; a tick of 1
                            ' makes the next timer tick try it.
                            aWindow.RecycleIndex = (aWindow.RecycleIndex + 1) Mod aWindow.RecycleLists.Count
                            aWindow.RecycleTick = 1
                        End If
                    End If
                End If
            Next
        End If
    End Sub


    Private Sub menuQuit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuQuit.Click
        Me.Close()
    End Sub
    Private Sub mOneSecondTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mOneSecondTimer.Tick
        UpdateTime()
    End Sub
#Region "Send"
    ''' <summary>
    ''' Sends the fixed 8-byte command below through SendBytesWithCS with length 8; slot 7 is left
    ''' at 0.
    ''' </summary>
    Public Sub GetTrialTimeLeast()
        Dim aCMD(7) As Byte
        aCMD(0) = 126
        aCMD(1) = 8
        aCMD(2) = 0
        aCMD(3) = 0
        aCMD(4) = 96
        aCMD(5) = 14
        aCMD(6) = 2
        curExternal.SendBytesWithCS(aCMD, 8, False)
    End Sub
    Private Sub menuPanelImage_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuPanelImage.Click
        Dim aPanelImage As New WinPanelImage
        aPanelImage.ShowDialog()
    End Sub

    ''' <summary>
    ''' Panel background image on and off go straight to curExternal, with no check for Nothing.
    ''' </summary>
    Private Sub menuPanelImageOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuPanelImageOn.Click
        curExternal.PanelBackImageOnOff(True)
    End Sub

    Private Sub menuPanelImageOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuPanelImageOff.Click
        curExternal.PanelBackImageOnOff(False)
    End Sub

    Private Sub menuOverTextConfigure_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuOverTextConfigure.Click
        Dim aOverText As New WinOverText
        aOverText.Show()
        aOverText.Owner = Me
    End Sub

    ''' <summary>
    ''' Reconnects only when not connected, and the socket worker is reset first. The toolbar
    ''' Connect button does the same.
    ''' </summary>
    Private Sub menuConnect_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuConnect.Click, BtnConnect.Click
        If (curExternal IsNot Nothing) Then
            If (curExternal.ExternalConnected = False) Then
                curExternal.ResetSocketBGWorker()
                curExternal.Connect()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the controller link. mNETConnected is cleared first, so UpdateTime does not take
    ''' the closed link for a lost one and connect again; Connect opens it again.
    ''' </summary>
    Private Sub menuDisconnect_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuDisconnect.Click
        If (curExternal IsNot Nothing) Then
            mNETConnected = False
            curExternal.ResetSocketBGWorker()
        End If
    End Sub

    ''' <summary>
    ''' Sends with 65535 as the first argument and records BackImgOn, which UpdateTime reads to
    ''' switch the image back on when a power countdown ends.
    ''' </summary>
    Private Sub BtnFeedbackImageOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnFeedbackImageOn.Click
        If (curExternal IsNot Nothing) Then
            curExternal.SetInputCardImageOnOff(65535, True)
            curExternal.BackImgOn = True
        End If
    End Sub

    Private Sub BtnFeedbackImageOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnFeedbackImageOff.Click
        If (curExternal IsNot Nothing) Then
            curExternal.SetInputCardImageOnOff(65535, False)
            curExternal.BackImgOn = False
        End If
    End Sub

#End Region
#End Region

    Private Sub menuSystem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuSystem.Click
        Dim aSystemW As New WinSystem
        aSystemW.Show()
        aSystemW.Owner = Me
    End Sub

    ''' <summary>
    ''' Chooses Help.pdf when LanguageChiness is set, Help_en-US.pdf otherwise, both in the current
    ''' directory; Process.Start opens the file with its associated program.
    ''' </summary>
    Private Sub MenuContent_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MenuContent.Click
        Dim aStrFileName As String
        If (classServer.LanguageChiness) Then
            aStrFileName = Environment.CurrentDirectory + "\Help.pdf"
        Else
            aStrFileName = Environment.CurrentDirectory + "\Help_en-US.pdf"
        End If
        If (File.Exists(aStrFileName) = True) Then
            System.Diagnostics.Process.Start(aStrFileName)
        Else
            ShowMetroDlg(Me.FindResource("ERROR").ToString, Me.FindResource("WinMain_NotFindFile").ToString, Me.FindResource("OK").ToString, Nothing)
        End If
    End Sub

    Private Sub menuSetLED_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuSetLED.Click
        Dim aLEDWin As New WinLED
        aLEDWin.ShowDialog()

    End Sub

    ''' <summary>
    ''' Acts only while PageMain is shown and the item is unchecked, so clicking the checked item
    ''' changes nothing. The pair is kept exclusive by hand, the page is told through mPageMain, and
    ''' the flag is stored in CurGlobalConfigure, which Loaded reads. menuLEDOff mirrors this.
    ''' </summary>
    Private Sub menuLEDOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuLEDOn.Click
        If (TypeOf (mMainFrame.Content) Is PageMain) Then
            If (menuLEDOn.IsChecked = False) Then
                menuLEDOff.IsChecked = False
                menuLEDOn.IsChecked = True
                mPageMain.SetLEDOnOff(True)
                CurGlobalConfigure.LEDOnOff = True
            End If
        Else
            ShowMetroDlg(Me.FindResource("ERROR").ToString, Me.FindResource("WinMain_OnlyMainPageCanLED").ToString, Me.FindResource("OK").ToString, Nothing)
        End If

    End Sub

    Private Sub menuLEDOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuLEDOff.Click
        If (TypeOf (mMainFrame.Content) Is PageMain) Then
            If (menuLEDOff.IsChecked = False) Then
                menuLEDOff.IsChecked = True
                menuLEDOn.IsChecked = False
                mPageMain.SetLEDOnOff(False)
                CurGlobalConfigure.LEDOnOff = False
            End If
        Else
            ShowMetroDlg(Me.FindResource("ERROR").ToString, Me.FindResource("WinMain_OnlyMainPageCanLED").ToString, Me.FindResource("OK").ToString, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Converts InputBaseMACAddr into a 7-slot array (0 to 6) and sends it with 65535 as the first
    ''' argument.
    ''' </summary>
    Private Sub BtnSetMACAddr_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnSetMACAddr.Click
        Dim aMACAddr(6) As Byte
        MACToBytes(curExternal.InputBaseMACAddr, aMACAddr)
        curExternal.SetInputCardImageSelfMAC(65535, aMACAddr)
    End Sub

    Private Sub BtnSetFeedBackPC_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BtnSetFeedBackPC.Click
        curExternal.SetInputCardImageFeedBackMAC(65535)
    End Sub

    Private Sub menuFormat_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuFormat.Click
        curExternal.FormatBackImage()
    End Sub

    Private Sub menuVersion_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuVersion.Click
        ' One window is created and kept, and later clicks show the same instance; the trial
        ' window below works the same way.
        If (mVersionWin Is Nothing) Then mVersionWin = New WinVersion
        mVersionWin.Show()
    End Sub

    Private Sub menuTrialOpen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuOpenTrialTime.Click
        If (mTrialTime Is Nothing) Then mTrialTime = New WinTrialTime
        mTrialTime.Show()
    End Sub

    ''' <summary>
    ''' Sends the fixed command below through SendBytesByPass rather than SendBytesWithCS, then
    ''' clears HasSetTrialTime, hides the remaining-time label and saves the external settings.
    ''' </summary>
    Private Sub menuTrialClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuCloseTrialTime.Click
        Dim acmd(7) As Byte
        acmd(0) = &H7E
        acmd(1) = &H8
        acmd(2) = &H0
        acmd(3) = &H0
        acmd(4) = &H60
        acmd(5) = &HE
        acmd(6) = &H0
        curExternal.SendBytesByPass(acmd, 8)
        curExternal.HasSetTrialTime = False
        TimeLeast.Visibility = Windows.Visibility.Hidden
        curExternal.SaveExternal()
    End Sub
    ''' <summary>
    ''' Text built by SetSerialTime and shown by _setTime.
    ''' </summary>
    Dim strTimeLeast As String = ""
    Public Sub _setTime()
        If (TimeLeast.Visibility = Windows.Visibility.Hidden) Then
            TimeLeast.Visibility = Windows.Visibility.Visible
        End If
        TimeLeast.Content = strTimeLeast
    End Sub
    ''' <summary>
    ''' Turns a number of seconds into the remaining trial text and updates the label through
    ''' Dispatcher.Invoke, so worker threads may call it; Invoke waits for the update. 100000 s
    ''' gives 100000 \ 86400 = 1 day and (100000 \ 3600) Mod 24 = 27 Mod 24 = 3 hours; exactly 0
    ''' gives the expired text.
    ''' </summary>
    Public Sub SetSerialTime(_time As Integer)
        Dim strDay As String
        Dim strHour As String
        Dim strDayTimeHour As Integer
        strDay = (_time \ (60 * 60 * 24))
        strDayTimeHour = (_time \ (60 * 60))
        strHour = strDayTimeHour Mod 24
        strTimeLeast = "剩余试用时间：" + strDay + "天" + strHour + "小时"
        If (_time = 0) Then
            strTimeLeast = "试用期已过"
        End If
        Me.Dispatcher.Invoke(New Action(AddressOf _setTime))
    End Sub
    ''' <summary>
    ''' Hides the label without marshalling, so it has to run on the UI thread, as WPF controls
    ''' require.
    ''' </summary>
    Public Sub _closeTime()
        If (TimeLeast.Visibility = Windows.Visibility.Visible) Then
            TimeLeast.Visibility = Windows.Visibility.Hidden
        End If
    End Sub


    Private Sub MenuItemManufacting_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MenuItemManufacting.Loaded

    End Sub

    ''' <summary>
    ''' A header equal to the WinMain_ServerMode text sets asServer, any other header clears it.
    ''' classServer is written to AsServerFile as on close, write failures are swallowed, and a
    ''' dialog asks for a restart; the header is not changed here.
    ''' </summary>
    Private Sub MenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim aBinary As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim aStream As FileStream
        Dim aMenu As MenuItem = CType(sender, MenuItem)
        Dim serverMode As String
        Dim normalMode As String
        serverMode = Me.FindResource("WinMain_ServerMode").ToString
        normalMode = Me.FindResource("WinMain_NormalMode").ToString
        If (aMenu.Header.ToString() = serverMode) Then
            classServer.asServer = True
        Else
            classServer.asServer = False
        End If
        Try
            aStream = New FileStream(AsServerFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            aBinary.Serialize(aStream, classServer)
            aStream.Close()
        Catch ex As Exception
            If (aStream IsNot Nothing) Then aStream.Close()
        End Try

        ShowMetroDlg(Me.FindResource("Remind").ToString, Me.FindResource("WinMain_PleaseRestart").ToString, Me.FindResource("OK").ToString, Nothing)
    End Sub

    ''' <summary>
    ''' Clears asServer whatever was set, saves it the same way and asks for a restart.
    ''' </summary>
    Private Sub MenuItem_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim aBinary As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim aStream As FileStream
        Try
            classServer.asServer = False
            aStream = New FileStream(AsServerFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            aBinary.Serialize(aStream, classServer)
            aStream.Close()
        Catch ex As Exception
            If (aStream IsNot Nothing) Then aStream.Close()
        End Try
        ShowMetroDlg(Me.FindResource("Remind").ToString, Me.FindResource("WinMain_PleaseRestart").ToString, Me.FindResource("OK").ToString, Nothing)

    End Sub

    ''' <summary>
    ''' Applies power to the screens selected on PageMain, then removes the selection rectangle;
    ''' errors are ignored, as in the two handlers below.
    ''' </summary>
    Private Sub menuSelectPanelPowerOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuSelectPanelPowerOn.Click
        Try
            If TypeOf (mMainFrame.Content) Is PageMain Then
                Dim aPage As PageMain = CType(Me.mMainFrame.Content, PageMain)
                aPage.SelectScreenPower(True)
                aPage.CloseSelectRect()

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub menuSelectPanelPowerOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles menuSelectPanelPowerOff.Click
        Try
            If TypeOf (mMainFrame.Content) Is PageMain Then
                Dim aPage As PageMain = CType(Me.mMainFrame.Content, PageMain)
                aPage.SelectScreenPower(False)
                aPage.CloseSelectRect()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub RemoveSelect_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RemoveSelect.Click
        Try
            If TypeOf (mMainFrame.Content) Is PageMain Then
                Dim aPage As PageMain = CType(Me.mMainFrame.Content, PageMain)
                aPage.CloseSelectRect()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The four test handlers call SetSplitMode with 1, 4, 9 and 16 as the second argument;
    ''' curDecoder is set only when Loaded found IPC, and any exception, a missing decoder included,
    ''' is shown in a message box.
    ''' </summary>
    Private Sub test1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            curDecoder.SetSplitMode(0, 1, 0)
        Catch ex As Exception
            MsgBox(ex.Message + ex.StackTrace)
        End Try
    End Sub

    Private Sub test2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            curDecoder.SetSplitMode(0, 4, 0)
        Catch ex As Exception
            MsgBox(ex.Message + ex.StackTrace)

        End Try
    End Sub

    Private Sub test3_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            curDecoder.SetSplitMode(0, 9, 0)
        Catch ex As Exception
            MsgBox(ex.Message + ex.StackTrace)
        End Try
    End Sub

    Private Sub test4_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            curDecoder.SetSplitMode(0, 16, 0)
        Catch ex As Exception
            MsgBox(ex.Message + ex.StackTrace)
        End Try

    End Sub
End Class
