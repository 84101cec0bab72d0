Imports System.IO
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Threading
Imports System.Windows
Imports System.Windows.Forms
Imports DevComponents.WPF.Metro
Imports DevComponents.WPF.Controls
Imports System.Net
Imports DevComponents.WPF.Editors
Imports System.Net.NetworkInformation
Imports Microsoft.Win32
Imports System.ComponentModel
''' <summary>
''' Holds the application's shared global state and runs the server side of a small binary TCP/UDP
''' protocol for remote clients. Device and model objects live in module fields, such as the
''' external controller, panel groups, windows, scenes, decoders and capture. WithEvents handlers
''' turn their events into list-box log lines and connection labels on the UI thread. Incoming
''' client packets reach mClassTCPMessage_ReceivedCms, which splits and checks them and then
''' dispatches on byte 6, either to routines that parse a request and apply it or to builders that
''' answer from current state. Every reply and notification is assembled in the one shared
''' SendTCPData buffer, and UI updates go through mPageMain's dispatcher with the affected ID in its
''' ClientTag. Global settings are kept by ConfigureGlobal in the current user's registry, and the
''' LED scene is a binary-serialized file.
''' </summary>
Module ModuleGL
    Public DoubleSource As Integer = -1
    ''' <summary>
    ''' Coarse category of an input, chosen by GetInputType from the range that the input point's
    ''' port type falls in.
    ''' </summary>
    Public Enum InputType
        Input_HardWareNoFeedBack = 0
        Input_HardWareFeedBack = 1
        Input_IP = 2
        Input_IPCamera = 3
        Input_Unknown = 4
    End Enum
    Public Enum WindowOperation
        enumCreate = 0
        enumMove = 1
        enumClose = 2
        enumCloseAll = 3
    End Enum
    ''' <summary>
    ''' Root object of the LED scene file. WriteLedScene serializes ClassLED of this type,
    ''' ReadLedScene replaces ClassLED with the deserialized copy, and LedSceneBinder admits only
    ''' this class, its nested classes and a few LedProperty collections.
    ''' </summary>
    <Serializable()> _
    Public Class LedContent
        ''' <summary>
        ''' One text entry of the LED scene: its content, font settings, two colours and the integer
        ''' timing, spacing, alignment and panel values kept with it.
        ''' </summary>
        <Serializable()> _
        Public Class LedProperty
            <Serializable()> _
            Public Class LedColor
                Public A As Byte
                Public B As Byte
                Public G As Byte
                Public R As Byte
            End Class
            Public FontContent As String
            Public FontFamily As String
            Public FontSize As Double
            Public FontBold As Boolean
            Public FontItalic As Boolean
            Public FontColor As New LedColor
            Public FontBackColor As New LedColor
            Public FontTime As Integer
            Public FontSpaceCount As Integer
            Public FontHorAliment As Integer
            Public FontPanelIndex As Integer
        End Class
        ''' <summary>
        ''' Ordered entries of the scene. After a successful read it is whatever collection the file
        ''' held, and the binder admits only LedProperty collections.
        ''' </summary>
        Public ContentList As New System.Collections.ObjectModel.Collection(Of LedProperty)
    End Class
    ''' <summary>
    ''' Small serializable settings holder. LanguageChiness defaults to True and is read across the
    ''' module to choose between Chinese and English labels in dialogs and connection names.
    ''' </summary>
    <Serializable()> _
    Public Class ServerOrNot
        Public asServer As Boolean
        Public LanguageChiness As Boolean = True
        Public cdSignalWidth As Double = 223
    End Class
    ''' <summary>
    ''' Binder set on the formatter in ReadLedScene. It resolves each type name in the stream and
    ''' throws for anything other than the LED scene types, so a file holding other types fails to
    ''' load as a whole.
    ''' </summary>
    Private Class LedSceneBinder
        Inherits System.Runtime.Serialization.SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Type.GetType yields Nothing for a name it cannot resolve, and Nothing matches none
            ' of the allowed types, so that case also ends in the SerializationException below.
            Dim foundType As Type = Type.GetType(typeName & ", " & assemblyName)
            If foundType Is GetType(LedContent) OrElse foundType Is GetType(LedContent.LedProperty) OrElse _
               foundType Is GetType(LedContent.LedProperty.LedColor) OrElse _
               foundType Is GetType(System.Collections.ObjectModel.Collection(Of LedContent.LedProperty)) OrElse _
               foundType Is GetType(List(Of LedContent.LedProperty)) OrElse _
               foundType Is GetType(LedContent.LedProperty()) Then
                Return foundType
            End If
            ' ReadLedScene catches this exception, so a rejected file leaves ClassLED unchanged
            ' rather than stopping the caller.
            Throw New System.Runtime.Serialization.SerializationException("Unexpected type in LED file.")
        End Function
    End Class
    ''' <summary>
    ''' Current LED scene. ReadLedScene replaces it only on a successful deserialize, and
    ''' WriteLedScene writes it back out.
    ''' </summary>
    Public ClassLED As New LedContent
    Public classServer As New ServerOrNot
    ''' <summary>
    ''' Relative file names, resolved against the process's current directory when opened.
    ''' </summary>
    Public AsServerFile As String = "AsServer.ini"
    Public LEDFile As String = "LED.ini"
    Public WITH_SERVER As Boolean = False
    Public curMatrixs As New RalnebexMatrix.Matrixs
    Public curMatrixIndex As Integer = -1
    Public curMatrixInputIndex As Integer = -1
    Public mMainWin As MainWindow
    Public _mutex As New Mutex
    Public RecycleList As New System.Collections.ObjectModel.ObservableCollection(Of ReycleItem)

    Public Sub WriteLog(ByVal str As String)
    End Sub
    ''' <summary>
    ''' Loads ClassLED from LEDFile through the restricted binder. Any open or deserialize failure
    ''' closes the stream and returns quietly with ClassLED as it was. If the file does not exist,
    ''' an empty one is created instead and nothing is loaded.
    ''' </summary>
    Public Sub ReadLedScene()

        If (File.Exists(LEDFile)) Then
            Dim myStream As FileStream
            Dim binaryFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            binaryFormatter.Binder = New LedSceneBinder
            Try
                myStream = New FileStream(LEDFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                ' Deserialize returns Object, which is assigned straight to ClassLED, so the
                ' stream's root object must be a LedContent for the assignment to succeed.
                ClassLED = binaryFormatter.Deserialize(myStream)
                myStream.Close()
            Catch ex As Exception
                If myStream IsNot Nothing Then myStream.Close()
                Return
            End Try
        Else
            ' No file yet: an empty file is created and closed at once. ClassLED keeps its
            ' in-memory value, which starts as a new, empty LedContent.
            Dim myStream As FileStream
            Try
                myStream = New FileStream(LEDFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                myStream.Close()
            Catch ex As Exception
                If myStream IsNot Nothing Then myStream.Close()
                Return
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes ClassLED to LEDFile with the binary formatter. Open or serialize errors are swallowed
    ''' after closing the stream, so callers receive no signal of failure.
    ''' </summary>
    Public Sub WriteLedScene()
        Dim binaryFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim myStream As FileStream
        Try
            myStream = New FileStream(LEDFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            binaryFormatter.Serialize(myStream, ClassLED)
            myStream.Close()
        Catch ex As Exception
            If myStream IsNot Nothing Then myStream.Close()
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Parses a 14-character address string of three groups of four hex digits, separated by single
    ''' characters, into six bytes. Mid is 1-based, so the pairs are read at positions 1, 3, 6, 8,
    ''' 11 and 13. For example, "001A.2B3C.4D5E" gives 00, 1A, 2B, 3C, 4D, 5E. The caller's array
    ''' needs at least six elements, and a non-hex pair makes CByte throw.
    ''' </summary>
    Public Sub MACToBytes(ByVal StrMAC As String, ByRef BytesToSend() As Byte)
        Dim TempString As String
        ' Prefixing "&H" lets CByte parse the two characters as a hexadecimal literal.
        TempString = "&H" & Mid(StrMAC, 1, 2)
        BytesToSend(0) = CByte(TempString)
        TempString = "&H" & Mid(StrMAC, 3, 2)
        BytesToSend(1) = CByte(TempString)
        TempString = "&H" & Mid(StrMAC, 6, 2)
        BytesToSend(2) = CByte(TempString)
        TempString = "&H" & Mid(StrMAC, 8, 2)
        BytesToSend(3) = CByte(TempString)
        TempString = "&H" & Mid(StrMAC, 11, 2)
        BytesToSend(4) = CByte(TempString)
        TempString = "&H" & Mid(StrMAC, 13, 2)
        BytesToSend(5) = CByte(TempString)
    End Sub
    ''' <summary>
    ''' Sends the capture object's set-feedback-MAC command with the first six bytes set to
    ''' &amp;HFF. It does nothing while CurWinpCAP has not been created.
    ''' </summary>
    Private Sub SetFeedPCMAC()
        If CurWinpCAP IsNot Nothing Then
            Dim TempBufffer(6) As Byte
            TempBufffer(0) = &HFF
            TempBufffer(1) = &HFF
            TempBufffer(2) = &HFF
            TempBufffer(3) = &HFF
            TempBufffer(4) = &HFF
            TempBufffer(5) = &HFF
            CurWinpCAP.WinpCapSendCmds(ClassWinpCAP.WinpCAPCmds.Cmd_SetFeedBackMAC, TempBufffer)
        End If
    End Sub
    ''' <summary>
    ''' Finds the Ethernet or Wi-Fi adapter whose last unicast address equals the controller's
    ''' LocalIpAddr and stores that adapter's name in CurGlobalConfigure.ConnectName, which raises
    ''' PropertyChanged if the name changed. With OnlyName set, the first match ends the search.
    ''' Otherwise the scan goes on, so a later matching adapter overwrites the name.
    ''' </summary>
    Public Sub FindNICName(Optional ByVal OnlyName As Boolean = False)
        Dim itemNet As Integer
        Dim i As Integer
        Dim uipa As UnicastIPAddressInformationCollection
        Dim interfaceProperties As IPInterfaceProperties
        Dim strIP As String
        Dim strName As String
        Dim mfaces() As NetworkInterface
        strIP = ""
        strName = ""
        mfaces = NetworkInterface.GetAllNetworkInterfaces()
        ' No interfaces at all: ConnectName is left untouched.
        If mfaces Is Nothing Or mfaces.Length < 1 Then
            Return
        End If
        For itemNet = 0 To mfaces.Count - 1
            interfaceProperties = mfaces(itemNet).GetIPProperties
            If (mfaces(itemNet).NetworkInterfaceType = NetworkInterfaceType.Ethernet) Or (mfaces(itemNet).NetworkInterfaceType = NetworkInterfaceType.Wireless80211) Then
                uipa = interfaceProperties.UnicastAddresses
                i = uipa.Count()

                If i > 0 Then
                    ' Only the last entry of the unicast list is compared. An adapter whose
                    ' matching address is not listed last is not found.
                    strIP = uipa(i - 1).Address.ToString
                    If strIP = curExternal.LocalIpAddr Then
                        CurGlobalConfigure.ConnectName = mfaces(itemNet).Name
                        If OnlyName = True Then
                            Return
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Hand-off slot for AddListMessage. A writer stores the text here and then invokes
    ''' AddListMessage on the list box's dispatcher.
    ''' </summary>
    Public strMg As String
    ''' <summary>
    ''' Appends strMg to the message list and scrolls it into view. It must run on the list box's UI
    ''' thread, and any exception, for example a list box that is not yet set, is swallowed.
    ''' </summary>
    Public Sub AddListMessage()
        Try
            mListMessage.Items.Add(strMg)
            mListMessage.ScrollIntoView(mListMessage.Items(mListMessage.Items.Count - 1))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Log line from the external controller. Dispatcher.Invoke is synchronous, so strMg is read by
    ''' AddListMessage before this handler returns.
    ''' </summary>
    Private Sub curExternal_DataSended(ByVal strMessage As String) Handles curExternal.DataSended
        If mListMessage IsNot Nothing Then
            strMg = strMessage
            mListMessage.Dispatcher.Invoke(New Action(AddressOf AddListMessage))
        End If
    End Sub
    ''' <summary>
    ''' Refreshes the connection label when the controller's Connected property changes. On an
    ''' intranet link it looks up the adapter name, and when feedback images exist it also switches
    ''' input-card images back on if BackImgOn is set. A serial link gets a fixed label, and a lost
    ''' connection gets the language-dependent offline text.
    ''' </summary>
    Private Sub curExternal_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles curExternal.PropertyChanged
        Try
            If e.PropertyName = "Connected" Then
                If curExternal.ExternalConnected = True Then
                    If curExternal.Select_Port = ClassExternal.enumClassPortType.PORT_Intranet Then
                        If curExternal.FeedbackImageExist = True Then
                            Dim TempBuffer(6) As Byte
                            ' Full scan without OnlyName, so the name comes from the last matching
                            ' adapter.
                            FindNICName()
                            ' ExternalBusy is held for the 200 ms pause and the image switch-on,
                            ' and is cleared afterwards on this path. An exception in between
                            ' skips the reset.
                            curExternal.ExternalBusy = True
                            Thread.Sleep(200)
                            If curExternal.BackImgOn = True Then
                                curExternal.SetInputCardImageOnOff(&HFFFF, True)
                            End If
                            curExternal.ExternalBusy = False
                        Else
                            FindNICName(True)
                        End If

                    Else
                        ' Serial connection: a fixed Chinese label is shown whatever the language
                        ' setting.
                        CurGlobalConfigure.ConnectName = "RS232以连接"
                    End If
                Else
                    ' Disconnected: the Chinese or English offline text is chosen from
                    ' classServer.LanguageChiness.
                    If classServer.LanguageChiness = True Then
                        CurGlobalConfigure.ConnectName = "无连接"
                    Else
                        CurGlobalConfigure.ConnectName = "Device offline"
                    End If

                End If
            ElseIf e.PropertyName = "IntranetInputIndex" Then

            End If
        Catch ex As Exception
            ' Any failure in the handler is shown in a dialog with its stack trace rather than
            ' passed back to the raiser.
            ModuleGL.ShowMetroDlg("Warnning", ex.StackTrace & ex.Message & "        property", "OK")
        End Try
    End Sub
    Private Sub CurSwitcher_DataSended(ByVal StrMessage As String) Handles CurSwitcher.DataSended
        If mListMessage IsNot Nothing Then
            mListMessage.Items.Add(StrMessage)
        End If
    End Sub
    ''' <summary>
    ''' On the switcher's Connected change the adapter name is looked up again with a full scan.
    ''' </summary>
    Private Sub CurSwitcher_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles CurSwitcher.PropertyChanged
        If e.PropertyName = "Connected" Then
            FindNICName()
        End If
    End Sub

    ''' <summary>
    ''' Maps the input point at Index to an InputType by checking which range of
    ''' ClassInputPoint.InputPortType its Type lies in: HD_HDMI..HD_SDI, VGA..DVI,
    ''' IP_RGB2..IP_Video, or IP_CAMERA1. An Index at or past the input count, or a type outside all
    ''' four ranges, yields Input_Unknown. The ranges rely on the declared order of InputPortType
    ''' values.
    ''' </summary>
    Public Function GetInputType(ByVal Index As Integer) As InputType
        If Index < curExternal.InputPoints.Count Then
            If curExternal.InputPoints(Index).Type >= ClassInputPoint.InputPortType.HD_HDMI And curExternal.InputPoints(Index).Type <= ClassInputPoint.InputPortType.HD_SDI Then
                Return InputType.Input_HardWareNoFeedBack
            ElseIf curExternal.InputPoints(Index).Type >= ClassInputPoint.InputPortType.VGA And curExternal.InputPoints(Index).Type <= ClassInputPoint.InputPortType.DVI Then
                Return InputType.Input_HardWareFeedBack
            ElseIf curExternal.InputPoints(Index).Type >= ClassInputPoint.InputPortType.IP_RGB2 And curExternal.InputPoints(Index).Type <= ClassInputPoint.InputPortType.IP_Video Then
                Return InputType.Input_IP
            ElseIf curExternal.InputPoints(Index).Type >= ClassInputPoint.InputPortType.IP_CAMERA1 And curExternal.InputPoints(Index).Type <= ClassInputPoint.InputPortType.IP_CAMERA1 Then
                Return InputType.Input_IPCamera

            End If
        End If
        Return ModuleGL.InputType.Input_Unknown
    End Function

    ''' <summary>
    ''' UI-thread helpers that append the text held in mTempTxtMsg or mTempListMsg, which their
    ''' event handlers set just before invoking them.
    ''' </summary>
    Private Sub AddText()
        mTxtMessage.AppendText(mTempTxtMsg)
    End Sub
    Private Sub AddListText()
        mListMessage.Items.Add(mTempListMsg)
    End Sub
    Private mTempTxtMsg As String
    Private mTempListMsg As String
    ''' <summary>
    ''' Received switcher text is appended to the text box only while mShowMessage is on and the box
    ''' exists. The synchronous Invoke means mTempTxtMsg is consumed before this returns.
    ''' </summary>
    Private Sub CurSwitcher_SwitchReceiveMsg(ByVal strMsg As String) Handles CurSwitcher.SwitchReceiveMsg
        If mShowMessage = True And mTxtMessage IsNot Nothing Then
            mTempTxtMsg = strMsg
            mTxtMessage.Dispatcher.Invoke(New Action(AddressOf AddText))
        End If
    End Sub
    ''' <summary>
    ''' Capture log lines go to the list only while mShowMessage is on. mListMessage must be set by
    ''' then, because it is used without a null check here.
    ''' </summary>
    Private Sub CurWinpCAP_DataSended(ByVal strMessage As String) Handles CurWinpCAP.DataSended
        If mShowMessage = True Then
            mTempListMsg = strMessage
            mListMessage.Dispatcher.Invoke(New Action(AddressOf AddListText))
        End If
    End Sub
    ''' <summary>
    ''' Tests whether an output panel lies inside a window's panel rectangle. Each packed value
    ''' holds a column in its low four bits and a row in the bits above. Example: LeftTop &amp;H12
    ''' gives left 2 and top 1, RightBottom &amp;H35 gives right 5 and bottom 3, and output &amp;H24
    ''' has column 4 and row 2, so it is inside. Both bounds are inclusive.
    ''' </summary>
    Public Function IsOutputInside(ByVal OutputPanelID As Integer, ByVal LeftTop As Integer, ByVal RightBottom As Integer) As Boolean
        Dim OutputCol, OutputRow As Integer
        Dim WinLeft, WinTop, WinRight, WinBottom As Integer
        WinLeft = LeftTop And &HF
        WinTop = LeftTop >> 4
        WinRight = RightBottom And &HF
        WinBottom = RightBottom >> 4
        OutputCol = OutputPanelID And &HF
        OutputRow = OutputPanelID >> 4
        If OutputCol >= WinLeft And OutputCol <= WinRight Then
            If OutputRow >= WinTop And OutputRow <= WinBottom Then
                Return True
            End If
        End If
        Return False
    End Function
    Public Function IsWinInsideScene(ByVal mCurWin As ClassWindows.Window) As Boolean
        For itemOutput = 0 To curExternal.OutputPoints.Count - 1
            IsOutputInside(curExternal.OutputPoints(itemOutput).PanelID, mCurWin.LeftTop, mCurWin.RightBottom)
        Next
        Return True
    End Function
    ''' <summary>
    ''' Builds the global device model at startup. When LoadGlobal reports saved settings, each part
    ''' loads its stored state: the controller also checks the network and reads its net ports, then
    ''' panels, windows (with no argument), scenes and users load in that order. Otherwise every
    ''' part is initialised with defaults.
    ''' </summary>
    Public Sub InitGlobalClass()
        Dim TempBuffer(5) As Byte
        ' LoadGlobal returns False only when a registry key is missing, for example on first run,
        ' when it has just created the keys and written defaults.
        If CurGlobalConfigure.LoadGlobal Then
            curExternal.LoadExternal()
            curExternal.CheckIntenet()
            curExternal.GetNetPorts()
            CurPanelGroup.LoadPanels()
            CurWindows.LoadWindows(Nothing)
            CurScenes.LoadScenes()
            CurUsers.LoadUser()

        Else
            curExternal.InitExternal()
            CurPanelGroup.InitPanels()
            CurWindows.InitWindows()
            CurScenes.InitScenes()
            CurUsers.InitUsers()
        End If
    End Sub
    ''' <summary>
    ''' Shows a modal Metro dialog at screen position 200,200 and returns its ShowDialog result
    ''' converted to Boolean. Passing no strCancel hides the cancel button. Any exception, including
    ''' one from that conversion, yields False.
    ''' </summary>
    Public Function ShowMetroDlg(ByVal strTile As String, ByVal strContent As String, ByVal strOK As String, Optional ByVal strCancel As String = Nothing) As Boolean
        Try
            Dim mShowDlg As New DevComponents.WPF.Metro.MetroDialogWindow
            mShowDlg.Title = strTile
            mShowDlg.Content = strContent
            mShowDlg.OkButtonContent = strOK
            If strCancel Is Nothing Then
                mShowDlg.HasCancelButton = False
            Else
                mShowDlg.CancelButtonContent = strCancel
            End If
            mShowDlg.Left = 200
            mShowDlg.Top = 200
            Return mShowDlg.ShowDialog
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Pushes the full configuration to a connected controller: save, panel addressing,
    ''' configuration download, then for feedback-capable inputs the image off, self-MAC and
    ''' feedback-MAC steps, and finally images back on if BackImgOn. When offline it shows a
    ''' language-dependent dialog and returns False. After an exception it shows the stack trace and
    ''' still returns True.
    ''' </summary>
    Public Function DownConfigureAll() As Boolean
        Try
            Dim TempBuffer(6) As Byte

            If curExternal.ExternalConnected Then
                curExternal.SaveExternal()
                ' The addressing mode passed to the controller comes only from the first panel
                ' group's HorAddress4 flag.
                If CurPanelGroup.PanelGroup(0).HorAddress4 Then
                    curExternal.PanelAddress(True)
                Else
                    curExternal.PanelAddress(False)
                End If
                curExternal.DownLoadConfigure(CurPanelGroup.PanelCount)
                ' The fixed pauses separate the image-off, MAC and capture steps, and their order
                ' is kept as written.
                If curExternal.FeedbackImageExist Then
                    curExternal.SetInputCardImageOnOff(&HFFFF, False)
                    Thread.Sleep(100)
                    ' InputBaseMACAddr must be in the grouped 14-character hex form MACToBytes
                    ' expects, or CByte throws and the remaining steps are skipped.
                    MACToBytes(curExternal.InputBaseMACAddr, TempBuffer)
                    curExternal.SetInputCardImageSelfMAC(&HFFFF, TempBuffer)
                    ' The capture object is created and initialised the first time a feedback
                    ' download needs it, and is then reused.
                    If CurWinpCAP Is Nothing Then
                        CurWinpCAP = New ClassWinpCAP
                        CurWinpCAP.InitWinpCap(False)
                    End If
                    Thread.Sleep(100)
                    If curExternal.BackImgOn = True Then
                        curExternal.SetInputCardImageFeedBackMAC(&HFFFF)
                    End If

                End If
                ' This runs whether or not feedback images exist, so images are switched on
                ' whenever BackImgOn is set.
                If curExternal.BackImgOn = True Then
                    curExternal.SetInputCardImageOnOff(&HFFFF, True)
                End If
            Else
                If classServer.LanguageChiness = True Then
                    ShowMetroDlg("信息", "无法下载，没有连接设备,请检测设备连接", "确定")
                Else
                    ShowMetroDlg("Warnning", "Device offline", "OK")
                End If
                Return False
            End If
        Catch ex As Exception
            ModuleGL.ShowMetroDlg("Warnning", ex.StackTrace & ex.Message, "OK")
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Powers the display panels on or off over the controller's serial pass-through, using the
    ''' protocol of the brand set on the first panel group. Each branch runs only when
    ''' SetRS232OutputOnOff(True) succeeds, and it turns the serial output off again afterwards. A
    ''' brand matching none of the three branches sends nothing.
    ''' </summary>
    Public Sub PowerOnOffPanels(ByVal PowerOn As Boolean)
        Dim CheckSum As Integer
        Dim itemByte As Integer
        Dim PowerBuffer(6) As Byte
        If CurPanelGroup.PanelGroup(0).PanelBrand = classPanelGroup.enumPanelID.Ralnebex Then
            If curExternal.SetRS232OutputOnOff(True) Then
                PowerBuffer(0) = &HD5
                PowerBuffer(1) = &H10
                PowerBuffer(2) = &H11
                PowerBuffer(3) = &HFF
                If PowerOn Then
                    PowerBuffer(4) = 1
                Else
                    PowerBuffer(4) = 0
                End If
                ' Checksum over bytes 0 to 4: sum, keep the low byte, then take 255 minus it
                ' unless it is zero. For power on, D5+10+11+FF+01 = 502, 502 And FF = 246, and
                ' 255-246 = 9. For power off the sum is 501, giving 245 and 10.
                CheckSum = 0
                For itemByte = 0 To 4
                    CheckSum += PowerBuffer(itemByte)
                Next
                CheckSum = CheckSum And &HFF
                If CheckSum <> 0 Then
                    CheckSum = 255 - CheckSum
                End If
                PowerBuffer(5) = CByte(CheckSum)
                curExternal.SendBytesByPass(PowerBuffer, 6)
                curExternal.SetRS232OutputOnOff(False)
            End If
        ElseIf CurPanelGroup.PanelGroup(0).PanelBrand = classPanelGroup.enumPanelID.GuangFengDLP Then
            If curExternal.SetRS232OutputOnOff(True) Then
                Thread.Sleep(100)
                If PowerOn Then
                    Thread.Sleep(200)
                Else
                    Thread.Sleep(200)
                End If
                Try
                    ' Only byte 6 (0 or 1) and byte 14 (&H10 or &H11) depend on PowerOn. The other
                    ' bytes are fixed.
                    Dim PowerCmd() As Byte = {&H5A, &HFF, &HFF, &H0, &H10, &H0, CByte(&H0 + If(PowerOn, 1, 0)), &H0, &H0, &H0, &H0, &H0, &H0, &H0, CByte(&H10 + If(PowerOn, 1, 0)), &H5A}
                    curExternal.SendBytesByPass(PowerCmd, 16)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                If PowerOn Then
                    Thread.Sleep(200)
                Else
                    Thread.Sleep(200)
                End If
                Try
                    ' The identical frame is sent a second time after another pause.
                    Dim PowerCmdAgain() As Byte = {&H5A, &HFF, &HFF, &H0, &H10, &H0, CByte(&H0 + If(PowerOn, 1, 0)), &H0, &H0, &H0, &H0, &H0, &H0, &H0, CByte(&H10 + If(PowerOn, 1, 0)), &H5A}
                    curExternal.SendBytesByPass(PowerCmdAgain, 16)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                Thread.Sleep(100)
                curExternal.SetRS232OutputOnOff(False)
            End If
        ElseIf CurPanelGroup.PanelGroup(0).PanelBrand = classPanelGroup.enumPanelID.YangMingDLP Then
            If curExternal.SetRS232OutputOnOff(True) Then
                Thread.Sleep(100)
                If PowerOn Then
                    Thread.Sleep(200)
                Else
                    Thread.Sleep(200)
                End If
                Dim PowerValue As Integer = 0
                If PowerOn Then
                    PowerValue = 1
                End If
                Try
                    Dim PowerCmd() As Byte = {&H2, &H4, &HFF, &HFF, &H50, &H57, &H52, &H57, &H30, CByte(&H30 + PowerValue), &H0, &H0, &H0, &H0, &H3}
                    curExternal.SendBytesByPass(PowerCmd, 15)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                If PowerOn Then
                    Thread.Sleep(200)
                Else
                    Thread.Sleep(200)
                End If
                Thread.Sleep(100)
                curExternal.SetRS232OutputOnOff(False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Ranged overload for the first brand only: the same 6-byte frame and checksum as above, with
    ''' StartIndex and EndIndex in bytes 2 and 3 in place of the fixed values. For any other brand
    ''' it sends nothing.
    ''' </summary>
    Public Sub PowerOnOffPanels(ByVal PowerOn As Boolean, ByVal StartIndex As Byte, ByVal EndIndex As Byte)
        Dim CheckSum As Integer
        Dim itemByte As Integer
        Dim PowerBuffer(6) As Byte
        ' AndAlso means the serial output is switched on only after the brand check passes, so
        ' other brands leave it untouched.
        If CurPanelGroup.PanelGroup(0).PanelBrand = classPanelGroup.enumPanelID.Ralnebex AndAlso curExternal.SetRS232OutputOnOff(True) Then
            PowerBuffer(0) = &HD5
            PowerBuffer(1) = &H10
            PowerBuffer(2) = StartIndex
            PowerBuffer(3) = EndIndex
            If PowerOn Then
                PowerBuffer(4) = 1
            Else
                PowerBuffer(4) = 0
            End If
            CheckSum = 0
            For itemByte = 0 To 4
                CheckSum += PowerBuffer(itemByte)
            Next
            CheckSum = CheckSum And &HFF
            If CheckSum <> 0 Then
                CheckSum = 255 - CheckSum
            End If
            PowerBuffer(5) = CByte(CheckSum)
            curExternal.SendBytesByPass(PowerBuffer, 6)
            curExternal.SetRS232OutputOnOff(False)
        End If
    End Sub
    ''' <summary>
    ''' Handles a client power request. Bit value 2 of PowerOnOffObject powers the panels and bit
    ''' value 1 powers the system through the controller, so 3 does both with panels first. It
    ''' returns False only when the controller's system power call fails, and the panel step reports
    ''' no result.
    ''' </summary>
    Private Function RemotePowerOnOff(ByVal PowerOn As Integer, ByVal PowerOnOffObject As Integer) As Boolean
        If (PowerOnOffObject And 2) <> 0 Then
            PowerOnOffPanels(PowerOn <> 0)
        End If
        If (PowerOnOffObject And 1) <> 0 Then
            If PowerOn <> 0 Then
                If curExternal.PowerOnOff(True) Then
                    ' SystemPowerTick is loaded with SYSTEM_POWER_ONTIME (20) on power-on and
                    ' SYSTEM_POWER_OFFTIME (5) on power-off. Nothing changes when the controller
                    ' call fails.
                    SystemPowerTick = SYSTEM_POWER_ONTIME
                Else
                    Return False
                End If
            Else
                If curExternal.PowerOnOff(False) Then
                    SystemPowerTick = SYSTEM_POWER_OFFTIME
                Else
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    Public Enum ClientType
        enumPAD = 1
        enumPC = 2
    End Enum
    ''' <summary>
    ''' Command codes carried in byte 6 of each packet. Members without a value continue from the
    ''' one before: GET_INPUT is &amp;H11, GET_IPCLIST &amp;H12, GET_OUTPUT &amp;H13,
    ''' GET_PANELSTRUCUTRE &amp;H18, the INFO members &amp;H20 to &amp;H22, the window members
    ''' &amp;H40 to &amp;H43 and the scene members &amp;H50 to &amp;H53. The scene list, window and
    ''' image codes are set explicitly to &amp;H14, &amp;H15 and &amp;H16.
    ''' </summary>
    Public Enum ENUM_RALNEBEX_CS_CMDS
        RALNEBEX_CS_DIRECT_CMD = &H10
        RALNEBEX_CS_GET_INPUT

        RALNEBEX_CS_GET_IPCLIST
        RALNEBEX_CS_GET_OUTPUT
        RALNEBEX_CS_GET_WINLIST = &H17
        RALNEBEX_CS_GET_PANELSTRUCUTRE
        RALNEBEX_CS_INFO_PANELCHANGED = &H20
        RALNEBEX_CS_INFO_INPUTCHANGED
        RALNEBEX_CS_INFO_OUTPUTCHANGED
        RALNEBEX_CS_POWER = &H30
        RALNEBEX_CS_WINDOW_ADD = &H40
        RALNEBEX_CS_WINDOW_MOVE
        RALNEBEX_CS_WINDOW_DEL
        RALNEBEX_CS_WINDOW_ACTIVE
        RALNEBEX_CS_GET_SCENELIST = &H14
        RALNEBEX_CS_GET_SCENEIMAGE = &H16
        RALNEBEX_CS_GET_SCENEWIN = &H15
        RALNEBEX_CS_SCENE_ADD = &H50
        RALNEBEX_CS_SCENE_DEL
        RALNEBEX_CS_SCENE_RENAME
        RALNEBEX_CS_SCENE_RUN
        RALNEBEX_CS_JPEG_ONOFF = &H60
        RALNEBEX_CS_YUNTAI = &H70
        RALNEBEX_CS_ACTION = &H80

    End Enum
    ''' <summary>
    ''' When a client registers, JPEG sending is turned off for every capture input and the UDP
    ''' sender is pointed at the registering endpoint from the TCP layer's local address. Nothing
    ''' happens while no capture object exists.
    ''' </summary>
    Private Sub mClassTCPMessage_DeviceRegistered(ByVal TCPIndex As Integer, ByVal SendRemote As System.Net.EndPoint) Handles mClassTCPMessage.DeviceRegistered
        If CurWinpCAP IsNot Nothing Then
            For item = 0 To CurWinpCAP.InputPointCount - 1
                CurWinpCAP.InputPoints(item).mSendJpegImage = False
            Next
            CurWinpCAP.InitUDPSender(mClassTCPMessage.LocalIPAddr, SendRemote)
        End If
    End Sub
    ''' <summary>
    ''' Single 2049-byte buffer shared by every reply and notification builder below. Builds must
    ''' not overlap, and each packet plus its trailing zero has to fit within it.
    ''' </summary>
    Private SendTCPData(2048) As Byte
    ''' <summary>
    ''' Maximum number of window records per packet in the window-list replies.
    ''' </summary>
    Private Const MAX_WIN_PER_PACKAGE As Integer = 5
    ''' <summary>
    ''' Replies with the input list in packets of ten records. Header: 0-3 marker, 4-5 little-endian
    ''' packet length, 6 command, 7 = 1, 8 packet count, 9 packet index, 10 total inputs. Each
    ''' record holds the list position, a 4-byte little-endian frequency, Index-1, Type, then
    ''' length-prefixed UTF-8 name and overlap text. Every packet ends with a zero byte counted in
    ''' its length.
    ''' </summary>
    Private Function SendExternalInputPoints(ByVal TCPIndex As Integer) As Boolean
        Dim TotalPicks As Integer
        Dim itemToSend As Integer
        Dim itemname As Integer
        Dim itemOverlap As Integer
        Dim lengthToSend As Integer
        Dim itemPick As Integer
        Dim bytesName() As Byte
        ' Ceiling of count/10. For example, 23 inputs give 2+1 = 3 packets of 10, 10 and 3
        ' records, and 20 inputs give exactly 2.
        If curExternal.InputPoints.Count Mod 10 = 0 Then
            TotalPicks = curExternal.InputPoints.Count \ 10
        Else
            TotalPicks = curExternal.InputPoints.Count \ 10 + 1
        End If
        ' Every packet starts with the four ASCII bytes O, d, i, n, which ReceivedCms also checks
        ' on incoming packets.
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_INPUT
        SendTCPData(7) = 1
        SendTCPData(8) = TotalPicks
        SendTCPData(10) = curExternal.InputPoints.Count
        itemPick = 0    'Only 10 Input records every time
        lengthToSend = 11
        For itemToSend = 0 To curExternal.InputPoints.Count - 1
            SendTCPData(lengthToSend) = itemToSend
            lengthToSend += 1
            ' Frequency is split low byte first into four bytes by masking and shifting.
            SendTCPData(lengthToSend) = curExternal.InputPoints(itemToSend).Frequency And &HFF
            lengthToSend += 1
            SendTCPData(lengthToSend) = (curExternal.InputPoints(itemToSend).Frequency And &HFF00) >> 8
            lengthToSend += 1
            SendTCPData(lengthToSend) = (curExternal.InputPoints(itemToSend).Frequency And &HFF0000) >> 16
            lengthToSend += 1
            SendTCPData(lengthToSend) = (curExternal.InputPoints(itemToSend).Frequency And &HFF000000) >> 24
            lengthToSend += 1
            SendTCPData(lengthToSend) = curExternal.InputPoints(itemToSend).Index - 1   'For Client Index begin form 0
            lengthToSend += 1
            SendTCPData(lengthToSend) = curExternal.InputPoints(itemToSend).Type
            lengthToSend += 1
            ' Name and overlap text are sent as a one-byte length followed by the UTF-8 bytes, so
            ' each is read back by its length and not by a terminator.
            bytesName = System.Text.Encoding.UTF8.GetBytes(curExternal.InputPoints(itemToSend).Name)
            SendTCPData(lengthToSend) = bytesName.Length
            lengthToSend += 1
            For itemname = 0 To bytesName.Length - 1
                SendTCPData(lengthToSend) = bytesName(itemname)
                lengthToSend += 1
            Next
            bytesName = System.Text.Encoding.UTF8.GetBytes(curExternal.InputPoints(itemToSend).OverLapText)
            SendTCPData(lengthToSend) = bytesName.Length
            lengthToSend += 1
            For itemOverlap = 0 To bytesName.Length - 1
                SendTCPData(lengthToSend) = bytesName(itemOverlap)
                lengthToSend += 1
            Next
            ' After every tenth record the packet is closed and sent: index in byte 9, trailing
            ' zero, length in bytes 4-5. Writing then restarts at offset 11 for the next packet.
            ' The result of these intermediate sends is not checked.
            If (itemToSend + 1) Mod 10 = 0 Then
                SendTCPData(9) = itemPick
                SendTCPData(lengthToSend) = 0
                lengthToSend += 1
                SendTCPData(4) = lengthToSend And &HFF
                SendTCPData(5) = lengthToSend >> 8
                mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, lengthToSend)
                itemPick += 1
                lengthToSend = 11
            End If
        Next
        ' Records left over after the last full group of ten go out in a final packet whose send
        ' result is returned. When the count is a multiple of ten, or zero, nothing more is sent
        ' and True is returned.
        If lengthToSend > 11 Then
            SendTCPData(9) = itemPick
            SendTCPData(lengthToSend) = 0
            lengthToSend += 1
            SendTCPData(4) = lengthToSend And &HFF
            SendTCPData(5) = lengthToSend >> 8
            Return mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, lengthToSend)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Streams IPCList.xml from the current directory in 1024-byte blocks. Header bytes 7-8 hold
    ''' the little-endian block count and bytes 9-10 the block index, with the data from offset 11
    ''' and a trailing zero. It returns False on the first failed send and True when the file is
    ''' missing or fully sent.
    ''' </summary>
    Private Function SendIPCLists(ByVal TCPIndex As Integer) As Boolean
        Dim strFileNmae As String
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_IPCLIST
        strFileNmae = System.Environment.CurrentDirectory & "\IPCList.xml"
        If IO.File.Exists(strFileNmae) Then
            Dim binReader As BinaryReader
            Dim lenthRead As Integer
            Dim lengthFile As UInteger
            Dim blocks As Integer
            Dim itemBlock As Integer
            lengthFile = FileLen(strFileNmae)
            binReader = New BinaryReader(IO.File.Open(strFileNmae, FileMode.Open))
            ' Block count is the ceiling of the file length over 1024. For example, 2500 bytes
            ' give 2+1 = 3 blocks carrying 1024, 1024 and 452 bytes.
            blocks = lengthFile \ 1024
            If lengthFile Mod 1024 > 0 Then
                blocks += 1
            End If
            itemBlock = 0
            lenthRead = 1
            SendTCPData(7) = blocks And &HFF
            SendTCPData(8) = blocks >> 8
            ' lenthRead starts at 1 only to enter the loop. The loop ends when Read returns 0 at
            ' end of file, after which no packet is sent.
            While lenthRead > 0
                SendTCPData(9) = itemBlock And &HFF
                SendTCPData(10) = itemBlock >> 8
                itemBlock += 1
                lenthRead = binReader.Read(SendTCPData, 11, 1024)
                If lenthRead > 0 Then
                    ' Packet length is the data bytes plus 11 header bytes and one trailing zero.
                    ' A 452-byte block gives 464, and that zero goes at offset 463.
                    lenthRead += 12
                    SendTCPData(4) = lenthRead And &HFF
                    SendTCPData(5) = lenthRead >> 8
                    SendTCPData(lenthRead - 1) = 0
                    ' A failed send closes the reader before returning, so the file is not left
                    ' open.
                    If mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, lenthRead) = False Then
                        binReader.Close()
                        Return False
                    End If
                End If
            End While
            binReader.Close()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Replies with every output in one packet: a 10-byte header with the count in byte 9, then a
    ''' 5-byte record per output, then a trailing zero. For example, 8 outputs give 10 + 40 + 1 = 51
    ''' bytes.
    ''' </summary>
    Private Function SendExternalOutputPoints(ByVal TCPIndex As Integer) As Boolean
        Dim TotalPicks As Integer
        Dim itemToSend As Integer
        Dim lengthToSend As Integer
        Dim itemPick As Integer
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_OUTPUT
        SendTCPData(7) = 1
        SendTCPData(8) = 0
        SendTCPData(9) = curExternal.OutputPoints.Count
        itemPick = 0
        lengthToSend = 10
        For itemToSend = 0 To curExternal.OutputPoints.Count - 1
            SendTCPData(lengthToSend) = itemToSend
            lengthToSend += 1
            SendTCPData(lengthToSend) = curExternal.OutputPoints(itemToSend).Index
            lengthToSend += 1
            ' Resolution is sent as a flag, 1 for 1920x1080 and 0 for any other resolution.
            If curExternal.OutputPoints(itemToSend).Resolution = ClassOutputPoint.OutputResolutionType.Resolution_1920_1080 Then
                SendTCPData(lengthToSend) = 1
            Else
                SendTCPData(lengthToSend) = 0
            End If
            lengthToSend += 1
            ' PanelID goes into a single byte, in the packed column-and-row form that
            ' IsOutputInside reads.
            SendTCPData(lengthToSend) = curExternal.OutputPoints(itemToSend).PanelID
            lengthToSend += 1
            SendTCPData(lengthToSend) = 1
            lengthToSend += 1

        Next
        SendTCPData(lengthToSend) = 0
        lengthToSend += 1
        SendTCPData(4) = lengthToSend And &HFF
        SendTCPData(5) = lengthToSend >> 8
        Return mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, lengthToSend)
    End Function
    ''' <summary>
    ''' Replies with the panel-group layout in one packet: byte 7 is the group count, then per group
    ''' its column, row and start code bytes followed by the UTF-8 description ended by a zero, and
    ''' one final zero after the last group.
    ''' </summary>
    Private Function SendExternalPanelStructure(ByVal TCPIndex As Integer) As Boolean
        Dim itemPanel As Integer
        Dim itemChar As Integer
        Dim lengthToSend As Integer
        Dim mFaceName() As Byte
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_PANELSTRUCUTRE
        SendTCPData(7) = CurPanelGroup.PanelGroup.Count
        lengthToSend = 8
        For itemPanel = 0 To CurPanelGroup.PanelGroup.Count - 1
            SendTCPData(lengthToSend) = CurPanelGroup.PanelGroup(itemPanel).Col
            lengthToSend += 1
            SendTCPData(lengthToSend) = CurPanelGroup.PanelGroup(itemPanel).Row
            lengthToSend += 1
            SendTCPData(lengthToSend) = CurPanelGroup.PanelGroup(itemPanel).StartCode
            lengthToSend += 1
            mFaceName = System.Text.Encoding.UTF8.GetBytes(CurPanelGroup.PanelGroup(itemPanel).Description)
            For itemChar = 0 To mFaceName.Length - 1
                SendTCPData(lengthToSend) = mFaceName(itemChar)
                lengthToSend += 1
            Next
            SendTCPData(lengthToSend) = 0
            lengthToSend += 1
        Next
        SendTCPData(lengthToSend) = 0
        lengthToSend += 1
        SendTCPData(4) = lengthToSend And &HFF
        SendTCPData(5) = lengthToSend >> 8
        Return mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, lengthToSend)
    End Function
    ''' <summary>
    ''' Writes one window record at Offset and returns its length. Layout: WinID, Index and
    ''' UserZIndex as 16-bit little-endian, one Input byte, a source block, one zero byte, then
    ''' PanelGroupID, Left, Top, Width, Height, LeftTop and RightBottom as 16-bit little-endian. The
    ''' source block is a count followed by that many zero-terminated UTF-8 camera sources. For a
    ''' non-camera window it is count 1 and an empty string, so the record is 9 + 15 = 24 bytes.
    ''' </summary>
    Private Function FillWindowBuffer(ByRef Buff() As Byte, ByVal Offset As Integer, ByVal CurWin As ClassWindows.Window) As Integer
        Dim itemCamera, itemDecoder, itemSplit, itemSource, itemInput As Integer
        Dim bFound As Boolean
        Dim mSplitMode As Integer = 1
        Buff(Offset) = CurWin.WinID And &HFF
        Buff(Offset + 1) = CurWin.WinID >> 8
        Buff(Offset + 2) = CurWin.Index And &HFF
        Buff(Offset + 3) = CurWin.Index >> 8
        Buff(Offset + 4) = CurWin.UserZIndex And &HFF
        Buff(Offset + 5) = CurWin.UserZIndex >> 8
        Buff(Offset + 6) = CurWin.Input
        itemInput = Offset + 7

        ' The source block and geometry are written only when Index names an existing input point.
        If CurWin.Index < curExternal.InputPoints.Count Then
            If curExternal.InputPoints(CurWin.Index).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                ' For a four-way camera input, the decoder Position is Input\4+1 and the split
                ' slot is Index Mod 4. For example, Input 5 looks up the decoder at Position 2,
                ' and Index 6 uses slot 2, that is Port3CameraSource.
                itemCamera = CurWin.Input \ 4 + 1
                itemSplit = CurWin.Index Mod 4
                bFound = False
                For itemDecoder = 0 To curDecoder.WSQDecoders.Count - 1
                    If curDecoder.WSQDecoders(itemDecoder).Position = itemCamera Then
                        ' The decoder's split mode for that slot becomes the source count, and
                        ' that many strings follow.
                        mSplitMode = curDecoder.WSQDecoders(itemDecoder).SplitMode(itemSplit)
                        Buff(itemInput) = mSplitMode
                        itemInput += 1
                        For itemSource = 0 To mSplitMode - 1
                            Dim BytesSend As Byte()
                            Dim itemByte As Integer
                            Select Case itemSplit
                                Case 0
                                    If curDecoder.WSQDecoders(itemDecoder).Port1CameraSource(itemSource) <> "" Then
                                        BytesSend = System.Text.Encoding.UTF8.GetBytes(curDecoder.WSQDecoders(itemDecoder).Port1CameraSource(itemSource))
                                        For itemByte = 0 To BytesSend.Length - 1
                                            ' Zero bytes are dropped from each source string,
                                            ' because AddWindow ends each string at the first zero
                                            ' when it parses the record.
                                            If BytesSend(itemByte) > 0 Then
                                                SendTCPData(itemInput) = BytesSend(itemByte)
                                                itemInput += 1
                                            End If
                                        Next
                                    End If
                                    SendTCPData(itemInput) = 0
                                    itemInput += 1
                                Case 1
                                    If curDecoder.WSQDecoders(itemDecoder).Port2CameraSource(itemSource) <> "" Then
                                        BytesSend = System.Text.Encoding.UTF8.GetBytes(curDecoder.WSQDecoders(itemDecoder).Port2CameraSource(itemSource))
                                        For itemByte = 0 To BytesSend.Length - 1
                                            If BytesSend(itemByte) > 0 Then
                                                SendTCPData(itemInput) = BytesSend(itemByte)
                                                itemInput += 1
                                            End If
                                        Next
                                    End If
                                    SendTCPData(itemInput) = 0
                                    itemInput += 1
                                Case 2
                                    If curDecoder.WSQDecoders(itemDecoder).Port3CameraSource(itemSource) <> "" Then
                                        BytesSend = System.Text.Encoding.UTF8.GetBytes(curDecoder.WSQDecoders(itemDecoder).Port3CameraSource(itemSource))
                                        For itemByte = 0 To BytesSend.Length - 1
                                            If BytesSend(itemByte) > 0 Then
                                                SendTCPData(itemInput) = BytesSend(itemByte)
                                                itemInput += 1
                                            End If
                                        Next
                                    End If
                                    SendTCPData(itemInput) = 0
                                    itemInput += 1
                                Case 3
                                    If curDecoder.WSQDecoders(itemDecoder).Port4CameraSource(itemSource) <> "" Then
                                        BytesSend = System.Text.Encoding.UTF8.GetBytes(curDecoder.WSQDecoders(itemDecoder).Port4CameraSource(itemSource))
                                        For itemByte = 0 To BytesSend.Length - 1
                                            If BytesSend(itemByte) > 0 Then
                                                SendTCPData(itemInput) = BytesSend(itemByte)
                                                itemInput += 1
                                            End If
                                        Next
                                    End If
                                    SendTCPData(itemInput) = 0
                                    itemInput += 1
                            End Select
                        Next
                        bFound = True
                        Exit For
                    End If
                Next
                ' If no decoder has the computed Position, the default block (count 1, empty
                ' string) is written so the record keeps the same shape.
                If bFound = False Then

                    Buff(itemInput) = 1
                    itemInput += 1
                    Buff(itemInput) = 0
                    itemInput += 1
                End If
            Else
                Buff(itemInput) = 1
                itemInput += 1
                Buff(itemInput) = 0
                itemInput += 1
            End If
            Buff(itemInput) = 0
            Buff(itemInput + 1) = CurWin.PanelGroupID And &HFF
            Buff(itemInput + 2) = CurWin.PanelGroupID >> 8
            Buff(itemInput + 3) = CurWin.Left And &HFF
            Buff(itemInput + 4) = CurWin.Left >> 8
            Buff(itemInput + 5) = CurWin.Top And &HFF
            Buff(itemInput + 6) = CurWin.Top >> 8
            Buff(itemInput + 7) = CurWin.Width And &HFF
            Buff(itemInput + 8) = CurWin.Width >> 8
            Buff(itemInput + 9) = CurWin.Height And &HFF
            Buff(itemInput + 10) = CurWin.Height >> 8
            Buff(itemInput + 11) = CurWin.LeftTop And &HFF
            Buff(itemInput + 12) = CurWin.LeftTop >> 8
            Buff(itemInput + 13) = CurWin.RightBottom And &HFF
            Buff(itemInput + 14) = CurWin.RightBottom >> 8
        End If
        ' Length is the source-block end minus Offset plus the 15 bytes of the zero separator and
        ' geometry. Callers add it to their running offset.
        Return itemInput - Offset + 15
    End Function
    ''' <summary>
    ''' Replies with the live window list in packets of up to MAX_WIN_PER_PACKAGE records. Bytes 7,
    ''' 8 and 9 hold the packet count, packet index and total windows, records start at offset 10,
    ''' and each packet ends with a zero. Only the final send's result is returned, and True when
    ''' the last packet was already sent inside the loop.
    ''' </summary>
    Private Function SendCurrentWindowList(ByVal TCPIndex As Integer) As Boolean
        Dim itemWin As Integer
        Dim FillNum As Integer
        Dim itemSend As Integer
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_WINLIST
        SendTCPData(8) = 0
        SendTCPData(9) = CurWindows.WindowList.Count
        ' Packet count is the ceiling of count/5. For example, 12 windows give 3 packets of 5, 5
        ' and 2, and 10 windows give 2.
        If SendTCPData(9) Mod MAX_WIN_PER_PACKAGE = 0 Then
            SendTCPData(7) = SendTCPData(9) \ MAX_WIN_PER_PACKAGE
        Else
            SendTCPData(7) = SendTCPData(9) \ MAX_WIN_PER_PACKAGE + 1
        End If
        itemSend = 10
        For itemWin = 0 To CurWindows.WindowList.Count - 1
            FillNum = FillWindowBuffer(SendTCPData, itemSend, CurWindows.WindowList.Item(itemWin))
            itemSend += FillNum
            ' Every fifth window closes the current packet. The index in byte 8 is then
            ' incremented and writing restarts at offset 10.
            If (itemWin + 1) Mod MAX_WIN_PER_PACKAGE = 0 Then
                FillNum = itemSend + 1                  'Decoder Feedback Number,0

                SendTCPData(itemSend) = 0
                SendTCPData(4) = FillNum And &HFF
                SendTCPData(5) = FillNum >> 8
                mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, FillNum)
                SendTCPData(8) += 1
                itemSend = 10
            End If
        Next
        If itemSend > 10 Or CurWindows.WindowList.Count = 0 Then                   'In Case No Window In the Scene
            FillNum = itemSend + 1                  'Decoder Feedback Number,0
            SendTCPData(itemSend) = 0
            SendTCPData(4) = FillNum And &HFF
            SendTCPData(5) = FillNum >> 8

            Return mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, FillNum)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Replies with all scenes in a single packet: bytes 7 and 8 are 1, byte 9 is 0 and byte 10 is
    ''' the scene count. Each scene adds its number byte, a 4-byte little-endian frequency and a
    ''' length-prefixed UTF-8 name, and the packet ends with a zero.
    ''' </summary>
    Private Function SendSceneList(ByVal TCPIndex As Integer) As Boolean
        Dim itemScene As Integer
        Dim itemName As Integer
        Dim bytesName() As Byte

        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_SCENELIST
        SendTCPData(7) = 1
        SendTCPData(8) = 1
        SendTCPData(9) = 0
        SendTCPData(10) = CurScenes.SceneList.Count
        Dim itemToSend As Integer = 11
        For itemScene = 0 To CurScenes.SceneList.Count - 1
            SendTCPData(itemToSend) = CurScenes.SceneList(itemScene).SceneNo
            itemToSend += 1
            SendTCPData(itemToSend) = CurScenes.SceneList(itemScene).Frequency And &HFF
            itemToSend += 1
            SendTCPData(itemToSend) = (CurScenes.SceneList(itemScene).Frequency And &HFF00) >> 8
            itemToSend += 1
            SendTCPData(itemToSend) = (CurScenes.SceneList(itemScene).Frequency And &HFF0000) >> 16
            itemToSend += 1
            SendTCPData(itemToSend) = (CurScenes.SceneList(itemScene).Frequency And &HFF000000) >> 24
            itemToSend += 1
            ' A scene without a name is given a language-dependent placeholder in the scene list
            ' itself, so the change remains after the reply.
            If CurScenes.SceneList(itemScene).Name Is Nothing Then
                If classServer.LanguageChiness = True Then
                    CurScenes.SceneList(itemScene).Name = "没有设定"
                Else
                    CurScenes.SceneList(itemScene).Name = "Not Set"
                End If
            End If
            bytesName = System.Text.Encoding.UTF8.GetBytes(CurScenes.SceneList(itemScene).Name)
            SendTCPData(itemToSend) = bytesName.Length
            itemToSend += 1
            For itemName = 0 To bytesName.Length - 1
                SendTCPData(itemToSend) = bytesName(itemName)
                itemToSend += 1
            Next
        Next
        ' Length counts the trailing zero. Two scenes named "A" and "BC" give 11 + 7 + 8 + 1 = 27
        ' bytes.
        Dim TotalLength = itemToSend + 1
        SendTCPData(itemToSend) = 0
        SendTCPData(4) = TotalLength And &HFF
        SendTCPData(5) = TotalLength >> 8
        Return mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, TotalLength)
    End Function
    ''' <summary>
    ''' Replies with the windows saved for one scene, read from the Scene folder under the current
    ''' directory. The packets match the live window list except that records start at offset 12,
    ''' with byte 10 holding the scene number and byte 11 set to 1. A missing file or any read or
    ''' send exception returns True with nothing more sent.
    ''' </summary>
    Private Function SendSceneWinList(ByVal TCPIndex As Integer, ByVal ScenoNo As Integer) As Boolean
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_SCENEWIN
        Dim strAppPath As String = System.Environment.CurrentDirectory
        Dim SceneFilePath As String = "\Scene\"
        ' File name is the scene number plus 10000. For example, scene 3 reads Scene\10003.bin.
        Dim strFileName As String = strAppPath & SceneFilePath & (ScenoNo + 10000).ToString & ".bin"
        Try
            If IO.File.Exists(strFileName) Then
                Dim itemData As Integer
                Dim itemWin As Integer
                Dim numDecodFeedBack As Integer
                Dim FillNum As Integer
                Dim itemSend As Integer
                Dim mWin As ClassWindows.Window
                Dim binReader As BinaryReader
                Dim lenthRead As Integer
                Dim lenthFile As UInteger
                binReader = New BinaryReader(File.Open(strFileName, FileMode.Open))
                ' The file opens with an Int32 window count, and each window follows as the field
                ' sequence read below. That order must match how the scene files are written.
                lenthFile = binReader.ReadInt32
                SendTCPData(8) = 0
                SendTCPData(9) = lenthFile
                If SendTCPData(9) Mod MAX_WIN_PER_PACKAGE = 0 Then
                    SendTCPData(7) = SendTCPData(9) \ MAX_WIN_PER_PACKAGE
                Else
                    SendTCPData(7) = SendTCPData(9) \ MAX_WIN_PER_PACKAGE + 1
                End If
                SendTCPData(10) = ScenoNo
                SendTCPData(11) = 1
                itemSend = 12
                If lenthFile > 0 Then
                    For itemData = 0 To lenthFile - 1
                        Dim mScene As New ClassWindows.Window
                        mScene.WinID = binReader.ReadInt32
                        mScene.Index = binReader.ReadInt32
                        mScene.UserZIndex = binReader.ReadInt32
                        mScene.Input = binReader.ReadInt32
                        mScene.SubInput = binReader.ReadInt32
                        mScene.PanelGroupID = binReader.ReadInt32
                        mScene.Left = binReader.ReadInt32
                        mScene.Top = binReader.ReadInt32
                        mScene.Width = binReader.ReadInt32
                        mScene.Height = binReader.ReadInt32
                        mScene.LeftTop = binReader.ReadInt32
                        mScene.RightBottom = binReader.ReadInt32
                        mScene.WinFixed = binReader.ReadBoolean
                        ' The recycle state is not stored in the file. It is always reset, and the
                        ' recycle list starts empty.
                        mScene.RecycleSarted = False
                        mScene.HasPartWindow = binReader.ReadBoolean
                        mScene.PartWindowLeft = binReader.ReadDouble
                        mScene.PartWindowTop = binReader.ReadDouble
                        mScene.PartWindowSizeX = binReader.ReadDouble
                        mScene.PartWindowSizeY = binReader.ReadDouble
                        mScene.PartWindowLeftData = binReader.ReadDouble
                        mScene.PartWindowTopData = binReader.ReadDouble
                        mScene.PartWindowSizeXData = binReader.ReadDouble
                        mScene.PartWindowSizeYData = binReader.ReadDouble
                        mScene.RecycleInternal = binReader.ReadInt32
                        mScene.URL = binReader.ReadString
                        mScene.RecycleLists = New List(Of Integer)
                        mWin = mScene
                        ' Each window record in the file ends with an Int32 count of decoder
                        ' feedback values. The values are read only to skip them, since the reply
                        ' carries no feedback data.
                        numDecodFeedBack = binReader.ReadInt32
                        For itemWin = 0 To numDecodFeedBack - 1
                            binReader.ReadInt32()
                        Next
                        FillNum = FillWindowBuffer(SendTCPData, itemSend, mWin)
                        itemSend += FillNum
                        ' Same five-per-packet flush as the live list, restarting at offset 12.
                        If (itemData + 1) Mod MAX_WIN_PER_PACKAGE = 0 Then
                            FillNum = itemSend + 1                  'Decoder Feedback Number,0
                            SendTCPData(itemSend) = 0
                            SendTCPData(4) = FillNum And &HFF
                            SendTCPData(5) = FillNum >> 8
                            mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, FillNum)
                            SendTCPData(8) += 1
                            itemSend = 12
                        End If
                    Next
                    ' A remainder packet is sent and its result returned. When the count is a
                    ' multiple of five, or the file lists no windows, the reader is closed below
                    ' and True is returned.
                    If itemSend > 12 Then
                        FillNum = itemSend + 1                  'Decoder Feedback Number,0
                        SendTCPData(itemSend) = 0
                        SendTCPData(4) = FillNum And &HFF
                        SendTCPData(5) = FillNum >> 8
                        binReader.Close()
                        Return mClassTCPMessage.SendTCPData(TCPIndex, SendTCPData, 0, FillNum)
                    End If
                End If
                binReader.Close()
            End If

        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Applies a client's add-scene request. Byte 7 is the scene number and the zero-terminated
    ''' UTF-8 name starts at byte 8. An existing scene with that number is only renamed. Otherwise a
    ''' new scene is added with its picture path. Either way, the page is told through ClientTag and
    ''' Client_AddScene.
    ''' </summary>
    Private Function AddScene(ByVal TCPIndex As Integer, ByVal mParas() As Byte) As Boolean
        Dim itemScene As Integer
        Dim mScene As New ClassScenes.Scene
        Dim strName As String = ""
        mScene.SceneNo = mParas(7)
        ' The name scan stops at a zero or at the end of the array, so a name without a terminator
        ' is still bounded.
        Do While 8 + itemScene < mParas.Length AndAlso mParas(8 + itemScene) <> 0
            itemScene += 1
        Loop
        strName = System.Text.Encoding.UTF8.GetString(mParas, 8, itemScene)
        ' itemScene is reused as the list index. Exit For leaves it below Count on a match, while
        ' finishing the loop leaves it equal to Count, which the next test uses to mean not found.
        For itemScene = 0 To CurScenes.SceneList.Count - 1
            If mScene.SceneNo = CurScenes.SceneList(itemScene).SceneNo Then
                CurScenes.SceneList(itemScene).Name = strName
                Exit For
            End If
        Next
        If itemScene = CurScenes.SceneList.Count Then
            mScene.Name = strName
            ' Picture path follows the scene-file numbering. For example, scene 5 uses
            ' \Scene\10005.png under the current directory.
            mScene.Picture = "\Scene\" & (10000 + mScene.SceneNo).ToString & ".png"
            CurScenes.SceneList.Add(mScene)
        End If
        ' The page is updated on its own thread, with the scene number passed through ClientTag
        ' for Client_AddScene to read.
        If mPageMain IsNot Nothing Then
            mPageMain.ClientTag = mScene.SceneNo
            mPageMain.Dispatcher.Invoke(New Action(AddressOf mPageMain.Client_AddScene))
        End If
        Return True
    End Function
    ''' <summary>
    ''' Notifies clients that a scene was added. Only the low byte of the scene number is sent,
    ''' followed by the UTF-8 name and two zero bytes. It goes to TCP index 65535.
    ''' </summary>
    Public Function Service_AddScene(ByVal mCurScene As ClassScenes.Scene) As Boolean
        Dim itemSend As Integer = 8
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_SCENE_ADD
        SendTCPData(7) = mCurScene.SceneNo And &HFF
        Dim mByte() As Byte = System.Text.Encoding.UTF8.GetBytes(mCurScene.Name)
        Dim itemData As Integer
        For itemData = 0 To mByte.Length - 1
            SendTCPData(itemSend) = mByte(itemData)
            itemSend += 1
        Next
        SendTCPData(itemSend) = 0
        itemSend += 1
        SendTCPData(itemSend) = 0
        itemSend += 1
        ' Length is 8 plus the name bytes plus the two zeros. For example, a 4-byte name gives 14.
        SendTCPData(4) = itemSend And &HFF
        SendTCPData(5) = itemSend >> 8
        Return mClassTCPMessage.SendTCPData(65535, SendTCPData, 0, itemSend)
    End Function
    ''' <summary>
    ''' Fixed 9-byte notice: header, scene number low byte in byte 7, and a zero in byte 8.
    ''' </summary>
    Public Function Service_DelScene(ByVal mSceneNo As Integer) As Boolean
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_SCENE_DEL
        SendTCPData(7) = mSceneNo And &HFF
        SendTCPData(4) = 9
        SendTCPData(5) = 0
        SendTCPData(8) = 0
        Return mClassTCPMessage.SendTCPData(65535, SendTCPData, 0, 9)
    End Function

    ''' <summary>
    ''' Fixed 9-byte run-scene notice with the same layout as the delete notice.
    ''' </summary>
    Public Function Service_CallScene(ByVal mSceneNo As Integer) As Boolean
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_SCENE_RUN
        SendTCPData(7) = mSceneNo And &HFF
        SendTCPData(4) = 9
        SendTCPData(5) = 0
        SendTCPData(8) = 0
        Return mClassTCPMessage.SendTCPData(65535, SendTCPData, 0, 9)
    End Function
    ''' <summary>
    ''' Notifies clients of a new scene name. The UTF-8 name starts at byte 8, followed by two
    ''' zeros, and the length is 10 plus the name bytes. For example, a 5-byte name gives 15, with
    ''' the zeros at 13 and 14.
    ''' </summary>
    Public Function Service_ReNameScene(ByVal mSceneNo As Integer, ByVal name As String) As Boolean
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_SCENE_RENAME
        SendTCPData(7) = mSceneNo And &HFF
        SendTCPData(8) = 0

        Dim mbytes() As Byte = System.Text.Encoding.UTF8.GetBytes(name)
        For itembyte As Integer = 0 To mbytes.Length - 1
            SendTCPData(8 + itembyte) = mbytes(itembyte)
        Next
        SendTCPData(4) = Byte.Parse(((10 + mbytes.Length) Mod 256))
        SendTCPData(5) = Byte.Parse(((10 + mbytes.Length) \ 256))

        SendTCPData(mbytes.Length + 8) = 0
        SendTCPData(mbytes.Length + 9) = 0
        Return mClassTCPMessage.SendTCPData(65535, SendTCPData, 0, 10 + mbytes.Length)
    End Function
    ''' <summary>
    ''' Removes the first scene whose number equals byte 7 and tells the page through
    ''' Client_DelScene. It returns False when no scene has that number.
    ''' </summary>
    Private Function DelScene(ByVal TCPIndex As Integer, ByVal mParas() As Byte) As Boolean
        Dim itemScene As Integer
        Dim strName As String = ""
        Dim strValue As String
        Dim mSceneNo As Integer
        mSceneNo = mParas(7)
        For itemScene = 0 To CurScenes.SceneList.Count - 1
            If mSceneNo = CurScenes.SceneList(itemScene).SceneNo Then
                CurScenes.SceneList.RemoveAt(itemScene)
                If mPageMain IsNot Nothing Then
                    mPageMain.ClientTag = mSceneNo
                    mPageMain.Dispatcher.Invoke(New Action(AddressOf mPageMain.Client_DelScene))
                End If
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Forwards a run-scene request to the page with the scene number in ClientTag. It returns
    ''' False when no page is set, and nothing else checks whether the scene exists.
    ''' </summary>
    Private Function CallScene(ByVal TCPIndex As Integer, ByVal mParas() As Byte) As Boolean
        Dim itemScene As Integer
        Dim strName As String = ""
        Dim strValue As String
        Dim mSceneNo As Integer
        mSceneNo = mParas(7)
        If mPageMain IsNot Nothing Then
            mPageMain.ClientTag = mSceneNo
            mPageMain.Dispatcher.Invoke(New Action(AddressOf mPageMain.Client_CallScene))
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Linear search of the IPC list by Key. It returns the position of the first match, or -1 when
    ''' none matches.
    ''' </summary>
    Private Function GetIPCIndexByName(ByVal mIPCName As String) As Integer
        For itemIPC = 0 To CurIPCLists.IPCLists.Count - 1
            If mIPCName = CurIPCLists.IPCLists(itemIPC).Key Then
                Return itemIPC
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Applies a client's add-window record in the layout FillWindowBuffer writes, starting at byte
    ''' 7. An unknown WinID is added to CurWindows and shown on the page. For a four-way camera
    ''' input, the decoder split mode and sources are then applied even when the WinID already
    ''' existed. An Index at or past the input count, or an out-of-range source count, adds nothing.
    ''' </summary>
    Private Function AddWindow(ByVal TCPIndex As Integer, ByVal mParas() As Byte) As Boolean
        Dim itemPara As Integer
        Dim mwin As New ClassWindows.Window
        Dim itemSource As Integer
        Dim DocLen As Integer
        Dim CamrierPos As New Integer
        Dim CamrierSource(16) As String
        Dim mImageWin As ImageWin
        Dim itemWin As Integer
        Dim mDynamic As ClassIPCNode
        Dim mDecoder, mCameraSourceLength As Integer
        Dim bInputFound As Boolean
        Dim GrantReturned As Boolean
        Dim DecoderOffSet As Integer
        Dim DecoderIndex As Integer
        itemPara = 7
        ' Two-byte fields are little-endian: the high byte is loaded first and shifted left by 8,
        ' then the low byte is added. Bytes 34 12 give &H1234.
        mwin.WinID = mParas(itemPara + 1)
        mwin.WinID = (mwin.WinID << 8) + mParas(itemPara)
        itemPara += 2
        mwin.Index = mParas(itemPara + 1)
        mwin.Index = (mwin.Index << 8) + mParas(itemPara)
        If mwin.Index < curExternal.InputPoints.Count Then
            itemPara += 2
            mwin.UserZIndex = mParas(itemPara + 1)
            mwin.UserZIndex = (mwin.UserZIndex << 8) + mParas(itemPara)
            itemPara += 2
            ' The Input byte in the packet is skipped. Input is derived from the input point's
            ' 1-based Index minus one.
            mwin.Input = curExternal.InputPoints(mwin.Index).Index - 1
            itemPara += 1
            mCameraSourceLength = CType(mParas(itemPara), Integer)
            ' CamrierSource holds 17 entries, so a count above 17 rejects the request and returns
            ' False.
            If mCameraSourceLength > CamrierSource.Length Then
                Return False
            End If
            itemPara += 1
            For itemSource = 0 To mCameraSourceLength - 1
                If itemPara >= mParas.Length Then
                    Return False
                End If
                DocLen = 0
                ' Each source ends at the next zero or at the array end, and the index then steps
                ' past the terminator.
                Do While itemPara + DocLen < mParas.Length AndAlso mParas(itemPara + DocLen) <> 0
                    DocLen += 1
                Loop
                CamrierSource(itemSource) = System.Text.Encoding.UTF8.GetString(mParas, itemPara, DocLen)
                itemPara += (DocLen + 1)
            Next
            ' After the sources, the single zero separator that FillWindowBuffer writes is
            ' skipped, along with anything else up to the next zero.
            Do While itemPara < mParas.Length AndAlso mParas(itemPara) <> 0
                itemPara += 1
            Loop
            itemPara += 1
            ' The geometry needs 14 more bytes, from itemPara to itemPara+13. A shorter packet
            ' returns False before anything is added.
            If itemPara + 13 >= mParas.Length Then
                Return False
            End If
            ' Only the low byte of PanelGroupID is read, and its high byte is stepped over.
            mwin.PanelGroupID = mParas(itemPara)
            itemPara += 2
            mwin.Left = mParas(itemPara + 1)
            mwin.Left = (mwin.Left << 8) + mParas(itemPara)
            itemPara += 2
            mwin.Top = mParas(itemPara + 1)
            mwin.Top = (mwin.Top << 8) + mParas(itemPara)
            itemPara += 2
            mwin.Width = mParas(itemPara + 1)
            mwin.Width = (mwin.Width << 8) + mParas(itemPara)
            itemPara += 2
            mwin.Height = mParas(itemPara + 1)
            mwin.Height = (mwin.Height << 8) + mParas(itemPara)
            itemPara += 2
            mwin.LeftTop = mParas(itemPara + 1)
            mwin.LeftTop = (mwin.LeftTop << 8) + mParas(itemPara)
            itemPara += 2
            mwin.RightBottom = mParas(itemPara + 1)
            mwin.RightBottom = (mwin.RightBottom << 8) + mParas(itemPara)
            itemPara += 2
            mwin.SubInput = 1
            mwin.WinFixed = False
            mwin.RecycleSarted = False
            mwin.URL = ""
            mwin.InsideScene = IsWinInsideScene(mwin)
            mwin.RecycleLists = New List(Of Integer)
            ' A WinID already in the list is not added again. The loop leaves itemWin equal to
            ' Count only when no window matched.
            For itemWin = 0 To CurWindows.WindowList.Count - 1
                If mwin.WinID = CurWindows.WindowList(itemWin).WinID Then
                    Exit For
                End If
            Next
            If itemWin = CurWindows.WindowList.Count Then
                CurWindows.AddWindow(mwin)
                If mPageMain IsNot Nothing Then
                    mImageWin = mPageMain.Dispatcher.Invoke(New Action(AddressOf mPageMain.Client_AddWindow))
                End If
            End If
            ' Decoder Position is Index\4+1 and the slot is Index Mod 4. For example, Index 6
            ' targets the decoder at Position 2, slot 2. When no decoder has that Position,
            ' nothing is configured.
            If curExternal.InputPoints(mwin.Index).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                DecoderIndex = mwin.Index \ 4 + 1
                DecoderOffSet = mwin.Index Mod 4
                If curDecoder IsNot Nothing Then
                    mDecoder = curDecoder.WSQDecoders.Count
                    For itemDecoder = 0 To curDecoder.WSQDecoders.Count - 1
                        If curDecoder.WSQDecoders(itemDecoder).Position = DecoderIndex Then
                            mDecoder = itemDecoder
                            Exit For
                        End If
                    Next
                    If mDecoder < curDecoder.WSQDecoders.Count Then
                        ' The split mode is recorded, and the sources assigned, only when
                        ' SetSplitMode returns a value below 3000.
                        If curDecoder.SetSplitMode(mDecoder, mCameraSourceLength, DecoderOffSet) < 3000 Then
                            Dim mIPCNode As ClassIPCNode
                            curDecoder.WSQDecoders(mDecoder).SplitMode(DecoderOffSet) = mCameraSourceLength
                            For itemSource = 0 To mCameraSourceLength - 1
                                bInputFound = True
                                If bInputFound Then
                                    ' Each source name is looked up as an IPC node key. Names with
                                    ' no node are skipped, and the result of setting the input is
                                    ' not checked.
                                    mIPCNode = CurIPCLists.GetIPCNodeByKey(CamrierSource(itemSource))
                                    If mIPCNode IsNot Nothing Then
                                        If curDecoder.SetDecoderInputByIPCNode(mDecoder, DecoderOffSet, itemSource, mIPCNode, CamrierSource(itemSource)) < 3000 Then
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Notifies clients of a new window: the FillWindowBuffer record at offset 7, then a closing
    ''' zero. The result of the send to TCP index 65535 is returned.
    ''' </summary>
    Public Function Service_AddWindow(ByVal CurWin As ClassWindows.Window) As Boolean
        Dim itempara As Integer
        Dim FillNum As Integer
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_WINDOW_ADD
        itempara = 7
        FillNum = FillWindowBuffer(SendTCPData, itempara, CurWin)
        itempara += FillNum
        ' One byte after the record is stepped over before the closing zero, so the length is the
        ' record end plus two.
        itempara += 1
        FillNum = itempara + 1
        SendTCPData(itempara) = 0
        SendTCPData(4) = FillNum And &HFF
        SendTCPData(5) = FillNum >> 8
        Return mClassTCPMessage.SendTCPData(65535, SendTCPData, 0, FillNum)
    End Function
    ''' <summary>
    ''' Applies a move request for an existing window. Byte 7-8 is the WinID, followed by
    ''' UserZIndex, Left, Top, Width, Height, LeftTop and RightBottom as 16-bit little-endian, the
    ''' layout Service_MoveWindow writes. It returns False when the WinID is unknown. Otherwise it
    ''' updates the window and tells the page through Client_ModifyWindow.
    ''' </summary>
    Private Function ModifyWindow(ByVal TCPIndex As Integer, ByVal mParas() As Byte) As Boolean
        Dim mWinID, OldWinID As Integer
        Dim mwin As ClassWindows.Window = Nothing
        Dim itemPara As Integer
        Dim itemWin As ClassWindows.Window
        Dim itemZorder As ClassWindows.Window
        Dim itemModify As ClassWindows.Window
        itemPara = 7
        mWinID = mParas(itemPara + 1)
        mWinID = (mWinID << 8) + mParas(itemPara)

        For Each itemWin In CurWindows.WindowList
            If itemWin.WinID = mWinID Then
                mwin = itemWin
                Exit For
            End If
        Next
        If mwin Is Nothing Then
            Return False
        End If
        ' Windows stacked above the moved one drop by one to close its old slot. For example, Z
        ' values 1, 2, 3 with the window at 1 become 1 and 2 for the others, before the moved
        ' window takes its new Z from the packet.
        For Each itemZorder In CurWindows.WindowList
            If itemZorder Is mwin Then
                Continue For
            End If
            If itemZorder.UserZIndex > mwin.UserZIndex Then
                itemZorder.UserZIndex -= 1
            End If
        Next

        If mwin IsNot Nothing Then
            itemPara += 2
            mwin.UserZIndex = mParas(itemPara + 1)
            mwin.UserZIndex = (mwin.UserZIndex << 8) + mParas(itemPara)
            itemPara += 2
            mwin.Left = mParas(itemPara + 1)
            mwin.Left = (mwin.Left << 8) + mParas(itemPara)
            itemPara += 2
            mwin.Top = mParas(itemPara + 1)
            mwin.Top = (mwin.Top << 8) + mParas(itemPara)
            itemPara += 2
            mwin.Width = mParas(itemPara + 1)
            mwin.Width = (mwin.Width << 8) + mParas(itemPara)
            itemPara += 2
            mwin.Height = mParas(itemPara + 1)
            mwin.Height = (mwin.Height << 8) + mParas(itemPara)
            itemPara += 2
            mwin.LeftTop = mParas(itemPara + 1)
            mwin.LeftTop = (mwin.LeftTop << 8) + mParas(itemPara)
            itemPara += 2
            mwin.RightBottom = mParas(itemPara + 1)
            mwin.RightBottom = (mwin.RightBottom << 8) + mParas(itemPara)
            If mPageMain IsNot Nothing Then
                mPageMain.ClientTag = mwin.WinID
                mPageMain.Dispatcher.Invoke(New Action(AddressOf mPageMain.Client_ModifyWindow))
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Notifies clients of a moved window in a fixed 24-byte packet: the WinID, UserZIndex and six
    ''' geometry fields as 16-bit little-endian from byte 7, and a zero at byte 23.
    ''' </summary>
    Public Function Service_MoveWindow(ByVal CurWin As ClassWindows.Window) As Boolean

        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_WINDOW_MOVE
        SendTCPData(7) = CurWin.WinID And &HFF
        SendTCPData(8) = CurWin.WinID >> 8
        SendTCPData(9) = CurWin.UserZIndex And &HFF
        SendTCPData(10) = CurWin.UserZIndex >> 8
        SendTCPData(11) = CurWin.Left And &HFF
        SendTCPData(12) = CurWin.Left >> 8
        SendTCPData(13) = CurWin.Top And &HFF
        SendTCPData(14) = CurWin.Top >> 8
        SendTCPData(15) = CurWin.Width And &HFF
        SendTCPData(16) = CurWin.Width >> 8
        SendTCPData(17) = CurWin.Height And &HFF
        SendTCPData(18) = CurWin.Height >> 8
        SendTCPData(19) = CurWin.LeftTop And &HFF
        SendTCPData(20) = CurWin.LeftTop >> 8
        SendTCPData(21) = CurWin.RightBottom And &HFF
        SendTCPData(22) = CurWin.RightBottom >> 8
        SendTCPData(23) = 0
        SendTCPData(4) = 24
        SendTCPData(5) = 0
        Return mClassTCPMessage.SendTCPData(65535, SendTCPData, 0, 24)
    End Function
    ''' <summary>
    ''' Closes one window, or every window that is not fixed when the WinID is 65535 or above. For a
    ''' single window, the Z order above it is compacted and the page is told before the window
    ''' leaves the list. It returns False when a single WinID is not found.
    ''' </summary>
    Private Function CloseWindow(ByVal TCPIndex As Integer, ByVal mParas() As Byte) As Boolean
        Dim mWinID As Integer
        Dim mwin As ClassWindows.Window = Nothing
        Dim itemPara As Integer
        Dim RecycleWin As Integer
        Dim itemWin As ClassWindows.Window
        Dim itemModify As ClassWindows.Window
        Dim itemZorder As Integer
        itemPara = 7
        mWinID = mParas(itemPara + 1)
        mWinID = (mWinID << 8) + mParas(itemPara)

        If mWinID < 65535 Then         'Close only one window
            For Each itemWin In CurWindows.WindowList
                If itemWin.WinID = mWinID Then
                    mwin = itemWin
                    Exit For
                End If
            Next
            If mwin IsNot Nothing Then
                For Each itemModify In CurWindows.WindowList
                    If itemModify Is mwin Then
                        Continue For
                    End If
                    If itemModify.UserZIndex > mwin.UserZIndex Then
                        itemModify.UserZIndex -= 1
                    End If
                Next
                ' The page is notified while the window is still in WindowList, and it is removed
                ' afterwards.
                If mPageMain IsNot Nothing Then
                    mPageMain.ClientTag = mwin.WinID
                    mPageMain.Dispatcher.Invoke(New Action(AddressOf mPageMain.Client_CloseWindow))
                End If
                CurWindows.WindowList.Remove(mwin)
                Return True
            End If
        Else                                                    'Close ALL Window
            If mPageMain IsNot Nothing Then
                mPageMain.ClientTag = mWinID
                mPageMain.Dispatcher.Invoke(New Action(AddressOf mPageMain.Client_CloseWindow))
            End If
            ' The index advances only past fixed windows, because RemoveAt shifts the next window
            ' into the current slot. For example, fixed, loose, loose, fixed ends as the two fixed
            ' windows.
            itemZorder = 0
            Do While itemZorder < CurWindows.WindowList.Count
                If CurWindows.WindowList(itemZorder).WinFixed = True Then
                    itemZorder += 1
                Else
                    CurWindows.WindowList.RemoveAt(itemZorder)
                End If
            Loop
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Notifies clients that a window closed in a fixed 10-byte packet with the WinID in bytes 7-8.
    ''' </summary>
    Public Function Service_CloseWindow(ByVal WinID As Integer) As Boolean
        SendTCPData(0) = Asc("O")
        SendTCPData(1) = Asc("d")
        SendTCPData(2) = Asc("i")
        SendTCPData(3) = Asc("n")
        SendTCPData(6) = ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_WINDOW_DEL
        SendTCPData(7) = WinID And &HFF
        SendTCPData(8) = WinID >> 8
        SendTCPData(9) = 0
        SendTCPData(4) = 10
        SendTCPData(5) = 0
        Return mClassTCPMessage.SendTCPData(65535, SendTCPData, 0, 10)
    End Function

    ''' <summary>
    ''' Hand-off values that SetFeedJPEGOnOff sets just before invoking SetFeedJPEGSize on the
    ''' input's dispatcher.
    ''' </summary>
    Private mCurJpegInput As Integer
    Private mJPegSizeX As Integer
    Private mJPegSizeY As Integer
    ''' <summary>
    ''' Rebuilds one capture input's scaled JPEG source: sets the transform's scale to the requested
    ''' size over the feedback size, wraps the writeable bitmap in a new TransformedBitmap and gives
    ''' it a fresh MemoryStream. It must run on the thread that owns the transform.
    ''' </summary>
    Private Sub SetFeedJPEGSize()
        ' For example, a requested width of 320 over a feedback width of 1280 gives ScaleX 0.25.
        CurWinpCAP.InputPoints(mCurJpegInput).mTransForm.ScaleX = mJPegSizeX / CurWinpCAP.InputPoints(mCurJpegInput).FeedBackSizeX
        CurWinpCAP.InputPoints(mCurJpegInput).mTransForm.ScaleY = mJPegSizeY / CurWinpCAP.InputPoints(mCurJpegInput).FeedBackSizeY
        If CurWinpCAP.InputPoints(mCurJpegInput).mJpegBitmap Is Nothing Then

        Else
            CurWinpCAP.InputPoints(mCurJpegInput).mJpegBitmap = Nothing
        End If
        CurWinpCAP.InputPoints(mCurJpegInput).mJpegBitmap = New TransformedBitmap(CurWinpCAP.InputPoints(mCurJpegInput).mWriteableBitmaps, CurWinpCAP.InputPoints(mCurJpegInput).mTransForm)
        If CurWinpCAP.InputPoints(mCurJpegInput).mJpegBuffer Is Nothing Then

        Else
            CurWinpCAP.InputPoints(mCurJpegInput).mJpegBuffer = Nothing
        End If
        CurWinpCAP.InputPoints(mCurJpegInput).mJpegBuffer = New MemoryStream
    End Sub
    ''' <summary>
    ''' Byte 7 picks the mode. Mode 0 turns JPEG feedback on or off (byte 8) for a list of capture
    ''' inputs at the size in bytes 9-12. Mode 1 sends every scene's picture as JPEG over UDP at
    ''' that size. It returns False only when mode 0 names an input the capture object does not
    ''' have, after applying any earlier entries.
    ''' </summary>
    Private Function SetFeedJPEGOnOff(ByVal TCPIndex As Integer, ByVal mParas() As Byte) As Boolean
        Dim itemJpeg As Integer
        Dim FeedIndex As Integer
        Dim mSetup As New Action(AddressOf SetFeedJPEGSize)
        Dim itemPara As Integer
        Dim ParaLen As Integer
        Dim mJpegImageSizeX As Integer
        Dim mJpegImageSizeY As Integer
        ' Packet length from bytes 4-5. The input list runs from byte 13 to the byte before the
        ' trailing zero.
        ParaLen = mParas(5)
        ParaLen = (ParaLen << 8) + mParas(4)
        Dim mSendJPEG As Boolean
        If mParas(7) = 0 Then
            If mParas(8) = 0 Then
                mSendJPEG = False
            Else
                mSendJPEG = True
            End If
            mJpegImageSizeX = mParas(10)                            'Qvga:320x240,VGA:640:480
            mJpegImageSizeX = (mJpegImageSizeX << 8) + mParas(9)
            mJpegImageSizeY = mParas(12)
            mJpegImageSizeY = (mJpegImageSizeY << 8) + mParas(11)
            itemJpeg = 13
            Do While itemJpeg < ParaLen - 1
                FeedIndex = mParas(itemJpeg)
                ' With no capture object the input bytes are only stepped through, and True is
                ' returned.
                If CurWinpCAP IsNot Nothing Then
                    If CurWinpCAP.InputPointCount > FeedIndex Then
                        CurWinpCAP.InputPoints(FeedIndex).mSendJpegImage = mSendJPEG
                        CurWinpCAP.InputPoints(FeedIndex).mJpegImageSizeX = mJpegImageSizeX
                        CurWinpCAP.InputPoints(FeedIndex).mJpegImageSizeY = mJpegImageSizeY
                        mJPegSizeX = mJpegImageSizeX
                        mJPegSizeY = mJpegImageSizeY
                        mCurJpegInput = FeedIndex
                        ' Invoke is synchronous, so the hand-off fields are read before the next
                        ' input overwrites them.
                        CurWinpCAP.InputPoints(FeedIndex).mTransForm.Dispatcher.Invoke(mSetup)
                    Else
                        Return False
                    End If
                End If
                itemJpeg += 1
            Loop
        ElseIf mParas(7) = 1 Then               'Get one filenamimage from local 

            SendTCPData(0) = Asc("O")
            SendTCPData(1) = Asc("d")
            SendTCPData(2) = Asc("i")
            SendTCPData(3) = Asc("n")
            ' Reply code &H61, one above the on/off command, with byte 7 set to 1.
            SendTCPData(6) = &H61
            SendTCPData(7) = 1
            mJpegImageSizeX = mParas(10)                            'Qvga:320x240,VGA:640:480
            mJpegImageSizeX = mJpegImageSizeX << 8
            mJpegImageSizeX = mJpegImageSizeX + mParas(9)
            mJpegImageSizeY = mParas(12)
            mJpegImageSizeY = mJpegImageSizeY << 8
            mJpegImageSizeY = mJpegImageSizeY + mParas(11)
            Dim itemScene As Integer
            Dim lenData As Integer
            Dim PackIndex As Integer
            Dim lenPayLoad As Integer
            Dim pack As Integer
            Dim mScaleTransform As ScaleTransform
            Dim itemSceneNo As Integer
            Dim strFilename As String
            Dim imageSource As New BitmapImage
            Dim lenJpegData As Integer
            Dim encoder As New JpegBitmapEncoder
            Dim mStream As MemoryStream
            ' Scenes whose picture file is missing are skipped. Each remaining picture is loaded,
            ' scaled to the requested size, encoded as a JPEG at quality 50 and sent in chunks.
            For itemScene = 0 To CurScenes.SceneList.Count() - 1
                itemSceneNo = CurScenes.SceneList.Item(itemScene).SceneNo
                strFilename = System.Environment.CurrentDirectory & CurScenes.SceneList.Item(itemScene).Picture
                If Not IO.File.Exists(strFilename) Then
                    Continue For
                End If
                imageSource = New BitmapImage
                mScaleTransform = New ScaleTransform
                mStream = New MemoryStream
                encoder = New JpegBitmapEncoder
                imageSource.BeginInit()
                imageSource.UriSource = New Uri(strFilename, UriKind.Absolute)
                imageSource.EndInit()
                ' For example, a 1920-pixel-wide picture requested at 320 is scaled by 1/6.
                mScaleTransform.ScaleX = mJpegImageSizeX / imageSource.PixelWidth
                mScaleTransform.ScaleY = mJpegImageSizeY / imageSource.PixelHeight
                Dim curTransBitmap As New TransformedBitmap(imageSource, mScaleTransform)
                encoder.QualityLevel = 50
                encoder.Frames.Add(BitmapFrame.Create(curTransBitmap))
                mStream.Position = 0
                encoder.Save(mStream)
                lenJpegData = mStream.Length
                ' Chunk count is the ceiling of the JPEG length over 1400. For example, 3000 bytes
                ' give 3 chunks of 1400, 1400 and 200.
                If lenJpegData Mod 1400 <> 0 Then
                    pack = lenJpegData \ 1400 + 1
                Else
                    pack = lenJpegData \ 1400
                End If
                ' Byte 8 is the scene number, byte 9 the chunk count and byte 10 the chunk index,
                ' with the data from offset 11.
                SendTCPData(8) = itemSceneNo
                SendTCPData(9) = pack
                PackIndex = 0
                mStream.Position = 0
                lenData = 1
                Do While lenData <> 0
                    lenData = mStream.Read(SendTCPData, 11, 1400)
                    If lenData <> 0 Then
                        ' Each chunk packet is its data plus 12 bytes. The 200-byte chunk gives
                        ' 212, with its trailing zero at offset 211.
                        lenPayLoad = lenData + 12
                        SendTCPData(4) = (lenPayLoad) And &HFF
                        SendTCPData(5) = (lenPayLoad) >> 8

                        SendTCPData(lenPayLoad - 1) = 0
                        SendTCPData(10) = PackIndex
                        PackIndex += 1
                        ' Chunks go over UDP to the client at TCPIndex, and the send results are
                        ' not checked.
                        mClassTCPMessage.SendUDPData(TCPIndex, SendTCPData, 0, lenPayLoad)
                    End If
                Loop
            Next
        End If
        Return True
    End Function
    Private Function SetYunTai(ByVal TCPIndex As Integer, ByVal mParas() As Byte) As Boolean
        Return True
    End Function
    Private Function SetAction(ByVal TCPIndex As Integer, ByVal mParas() As Byte) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Splits the received bytes into packets by the little-endian length in bytes 4-5 of each.
    ''' Each packet is logged as hex and, if it starts with the marker, dispatched on byte 6. Any
    ''' length that is zero, above 256, above Length or past the array end stops processing of the
    ''' rest. Nothing is done while curExternal is Nothing.
    ''' </summary>
    Private Sub mClassTCPMessage_ReceivedCms(ByVal TCPIndex As Integer, ByVal Length As Integer, ByVal mParas() As Byte) Handles mClassTCPMessage.ReceivedCms
        If curExternal IsNot Nothing Then
            Dim ReceiveBuf(255) As Byte
            Dim itemBuf As Integer
            Dim SendArray(1024) As Byte
            Dim itemSend As Integer
            Dim PackLength As Integer
            Dim itemPack As Integer
            Dim strLog As String
            Dim itemData As Integer
            strLog = "Client:"
            itemPack = 0

            Do While itemPack < Length
                ' A packet needs at least its first six bytes for the length to be read.
                If itemPack + 5 >= mParas.Length Then
                    Return
                End If
                PackLength = mParas(itemPack + 5)
                PackLength = PackLength << 8
                PackLength = PackLength + mParas(itemPack + 4)
                If PackLength > Length Then
                    Return
                End If
                If PackLength > ReceiveBuf.Length OrElse itemPack + PackLength > mParas.Length Then
                    Return
                End If
                If (PackLength = 0) Then
                    Return
                End If
                ' The packet is copied into the 256-byte ReceiveBuf, and handlers receive that
                ' copy, not mParas. A log line of two-digit hex values is built alongside.
                For itemBuf = 0 To PackLength - 1
                    ReceiveBuf(itemBuf) = mParas(itemPack + itemBuf)
                    If ReceiveBuf(itemBuf) < &H10 Then
                        strLog &= "0" & Hex(ReceiveBuf(itemBuf)) & " "
                    Else
                        strLog &= Hex(ReceiveBuf(itemBuf)) & " "
                    End If
                Next
                strMg = strLog
                mListMessage.Dispatcher.Invoke(New Action(AddressOf AddListMessage))
                ' The read position moves past the packet before dispatch, so Continue Do goes
                ' straight to the next packet.
                itemPack += PackLength
                If ReceiveBuf(0) = Asc("O") And ReceiveBuf(1) = Asc("d") And ReceiveBuf(2) = Asc("i") And ReceiveBuf(3) = Asc("n") Then
                    PackLength = ReceiveBuf(5)
                    PackLength = PackLength << 8
                    PackLength = PackLength + ReceiveBuf(4)
                    If PackLength <> itemBuf Then
                        Continue Do
                    End If
                    Select Case CType(ReceiveBuf(6), ENUM_RALNEBEX_CS_CMDS)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_DIRECT_CMD
                            ' Direct command: bytes 7 to PackLength-2 are passed to the
                            ' controller, leaving out the header and trailing byte. For example, a
                            ' 12-byte packet forwards bytes 7 to 10, which is 12-8 = 4 bytes.
                            For itemData = 0 To PackLength - 9
                                SendArray(itemData) = ReceiveBuf((7 + itemData))
                            Next
                            If curExternal.SendBytesByPass(SendArray, PackLength - 8) Then
                            Else
                            End If
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_INPUT
                            SendExternalInputPoints(TCPIndex)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_IPCLIST
                            SendIPCLists(TCPIndex)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_OUTPUT
                            SendExternalOutputPoints(TCPIndex)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_SCENELIST
                            SendSceneList(TCPIndex)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_WINLIST
                            SendCurrentWindowList(TCPIndex)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_PANELSTRUCUTRE
                            SendExternalPanelStructure(TCPIndex)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_POWER
                            RemotePowerOnOff(ReceiveBuf(7), ReceiveBuf(8))  '7 PowerOn/OFF 8 POWERAPPILCATIONOBJECT
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_WINDOW_ADD
                            AddWindow(TCPIndex, ReceiveBuf)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_WINDOW_MOVE
                            ModifyWindow(TCPIndex, ReceiveBuf)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_WINDOW_DEL
                            CloseWindow(TCPIndex, ReceiveBuf)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_JPEG_ONOFF
                            SetFeedJPEGOnOff(TCPIndex, ReceiveBuf)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_SCENE_ADD
                            AddScene(TCPIndex, ReceiveBuf)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_SCENE_DEL
                            DelScene(TCPIndex, ReceiveBuf)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_SCENE_RUN
                            CallScene(TCPIndex, ReceiveBuf)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_GET_SCENEWIN
                            SendSceneWinList(TCPIndex, ReceiveBuf(7))
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_YUNTAI
                            SetYunTai(TCPIndex, ReceiveBuf)
                        Case ENUM_RALNEBEX_CS_CMDS.RALNEBEX_CS_ACTION
                            SetAction(TCPIndex, ReceiveBuf)
                    End Select
                End If
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Entry of RecycleList, pairing a type string with a scene number.
    ''' </summary>
    Public Class ReycleItem
        Public type As String
        Public SceneNo As Integer
    End Class
    ''' <summary>
    ''' Application settings with change notification. ConnectName and EnlargeTimes raise
    ''' PropertyChanged when their value changes, and the other properties only store. SaveGlobal
    ''' and LoadGlobal keep the System and LED values in two registry keys under the current user's
    ''' Software key.
    ''' </summary>
    Public Class ConfigureGlobal
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Dim mConnectNIXName As String
        Dim mFileName As String
        Private _MainWinLoaded As Boolean

        Dim _bLocked As Boolean
        Public Property MainWinLoaded As Boolean
            Get
                Return _MainWinLoaded
            End Get
            Set(ByVal value As Boolean)
                _MainWinLoaded = value
            End Set
        End Property
        ''' <summary>
        ''' Only a real change raises PropertyChanged("ConnectName"), so setting the same label
        ''' again notifies no one.
        ''' </summary>
        Public Property ConnectName As String
            Get
                Return mConnectNIXName
            End Get
            Set(ByVal value As String)
                If mConnectNIXName <> value Then
                    mConnectNIXName = value
                    NotifyPropertyChanged("ConnectName")
                End If
            End Set
        End Property
        Private _NIXName As String
        Public Property NIXName As String
            Get
                Return _NIXName
            End Get
            Set(ByVal value As String)
                _NIXName = value
            End Set
        End Property
        Private _EnlargeTime As Integer
        ''' <summary>
        ''' Raises PropertyChanged("EnlargeTimes") only when the value changes.
        ''' </summary>
        Public Property EnlargeTimes As Integer
            Get
                Return _EnlargeTime
            End Get
            Set(ByVal value As Integer)
                If _EnlargeTime <> value Then
                    _EnlargeTime = value
                    NotifyPropertyChanged("EnlargeTimes")
                End If

            End Set
        End Property
        Private _SnopToGrid As Boolean
        Public Property SnopToGrid As Boolean
            Get
                Return _SnopToGrid
            End Get
            Set(ByVal value As Boolean)
                _SnopToGrid = value
            End Set
        End Property
        Private _WinOpacity As Integer
        Public Property WinOpacity As Integer
            Get
                Return _WinOpacity
            End Get
            Set(ByVal value As Integer)
                _WinOpacity = value
            End Set
        End Property
        Private _WorkMode As Integer
        Public Property WorkMode As Integer
            Get
                Return _WorkMode
            End Get
            Set(ByVal value As Integer)
                _WorkMode = value
            End Set
        End Property
        ''' <summary>
        ''' Raises PropertyChanged for the given name, and Nothing is passed through as the name
        ''' when none is given.
        ''' </summary>
        Private Sub NotifyPropertyChanged(Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _LEDPanelGroup As Integer
        Public Property LEDPanelGroup As Integer
            Get
                Return _LEDPanelGroup
            End Get
            Set(ByVal value As Integer)
                _LEDPanelGroup = value
            End Set
        End Property
        Private _LEDFontSize As Integer
        Public Property LEDFontSize As Integer
            Get
                Return _LEDFontSize
            End Get
            Set(ByVal value As Integer)
                _LEDFontSize = value
            End Set
        End Property
        Private _LEDFontBold As Boolean
        Public Property LEDFontBold As Boolean
            Get
                Return _LEDFontBold
            End Get
            Set(ByVal value As Boolean)
                _LEDFontBold = value
            End Set
        End Property
        Private _LEDFontItalia As Boolean
        Public Property LEDFontItalia As Boolean
            Get
                Return _LEDFontItalia
            End Get
            Set(ByVal value As Boolean)
                _LEDFontItalia = value
            End Set
        End Property
        Private _LEDContent As String
        Public Property LEDContent As String
            Get
                Return _LEDContent
            End Get
            Set(ByVal value As String)
                _LEDContent = value
            End Set
        End Property
        Private _LEDSizeX As Integer
        Public Property LEDSizeX As Integer
            Get
                Return _LEDSizeX
            End Get
            Set(ByVal value As Integer)
                _LEDSizeX = value
            End Set
        End Property
        Private _LEDSizeY As Integer
        Public Property LEDSizeY As Integer
            Get
                Return _LEDSizeY
            End Get
            Set(ByVal value As Integer)
                _LEDSizeY = value
            End Set
        End Property
        Private _LEDOnOff As Boolean
        Public Property LEDOnOff As Boolean
            Get
                Return _LEDOnOff
            End Get
            Set(ByVal value As Boolean)
                _LEDOnOff = value
            End Set
        End Property
        ''' <summary>
        ''' Sets defaults: the offline label in the current language, LED text at size 72 on a
        ''' 1920x1080 area, LED off, snap to grid on, wizard shown and EnlargeTime -1. The settings
        ''' file path is Global.bin in the current directory.
        ''' </summary>
        Public Sub New()
            mConnectNIXName = "无连接"
            ' If reading the language setting throws, the Chinese offline label set just above
            ' stays.
            Try
                If classServer.LanguageChiness = True Then
                    mConnectNIXName = "无连接"
                Else
                    mConnectNIXName = "Device offline"
                End If
            Catch e1 As Exception

            End Try
            _LEDPanelGroup = 0
            _LEDFontSize = 72
            _LEDFontBold = False
            _LEDFontItalia = False
            _LEDContent = "热烈欢迎各位领导参观指导!"
            _LEDSizeX = 1920
            _LEDSizeY = 1080
            _LEDOnOff = False


            _NIXName = ""
            _EnlargeTime = -1
            _SnopToGrid = True
            _WinOpacity = 0
            _ShowWizard = True

            _MainWinLoaded = False
            bLocked = False
            bLoginSuccess = False
            mFileName = System.Environment.CurrentDirectory + "\Global.bin"
        End Sub

        ''' <summary>
        ''' Writes the System and LED values to their registry keys, opened for writing, with
        ''' Booleans stored as DWORD. It returns False if either key is missing. When the LED key is
        ''' missing, the System values have already been written.
        ''' </summary>
        Public Function SaveGlobal() As Boolean
            Dim mySubKey As Microsoft.Win32.RegistryKey = _
          Registry.CurrentUser.OpenSubKey( _
          "Software\Ralnebex Technology\NorreRen\System", True)
            If mySubKey Is Nothing Then
                Return False
            End If

            With mySubKey
                .SetValue("EnlargeTime", _EnlargeTime, RegistryValueKind.DWord)
                .SetValue("SnopToGrid", _SnopToGrid, RegistryValueKind.DWord)
                .SetValue("WinOpacity", _WinOpacity, RegistryValueKind.DWord)
                .SetValue("ShowWizard", _ShowWizard, RegistryValueKind.DWord)
                .SetValue("WorkMode", _WorkMode, RegistryValueKind.DWord)
            End With
            mySubKey.Close()
            mySubKey = Registry.CurrentUser.OpenSubKey( _
           "Software\Ralnebex Technology\NorreRen\LED", True)
            If mySubKey Is Nothing Then
                Return False
            End If
            With mySubKey
                .SetValue("LEDPanelGroup", _LEDPanelGroup, RegistryValueKind.DWord)
                .SetValue("LEDFontSize", _LEDFontSize, RegistryValueKind.DWord)
                .SetValue("LEDFontBold", _LEDFontBold, RegistryValueKind.DWord)
                .SetValue("LEDFontItalia", _LEDFontItalia, RegistryValueKind.DWord)
                .SetValue("LEDSizeX", _LEDSizeX, RegistryValueKind.DWord)
                .SetValue("LEDSizeY", _LEDSizeY, RegistryValueKind.DWord)
                .SetValue("LEDContent", _LEDContent, RegistryValueKind.String)
                .SetValue("LEDOnOff", _LEDOnOff, RegistryValueKind.DWord)
            End With
            mySubKey.Close()

            Return True
        End Function

        ''' <summary>
        ''' Reads the System and LED values back from the registry. If the System key is missing,
        ''' both keys are created, defaults are saved and False is returned, so InitGlobalClass
        ''' initialises defaults. A missing LED key returns False after the System values are
        ''' loaded. Any exception is shown in a message box and True is returned.
        ''' </summary>
        Public Function LoadGlobal() As Boolean
            Try
                Dim mySubKey As Microsoft.Win32.RegistryKey = _
            Registry.CurrentUser.OpenSubKey( _
            "Software\Ralnebex Technology\NorreRen\System", False)
                If mySubKey Is Nothing Then
                    Registry.CurrentUser.CreateSubKey("Software\Ralnebex Technology\NorreRen\System")
                    Registry.CurrentUser.CreateSubKey("Software\Ralnebex Technology\NorreRen\LED")
                    SaveGlobal()
                    Return False
                End If
                With mySubKey
                    ' GetValue returns Object and is converted implicitly. The DWORDs written by
                    ' SaveGlobal come back as integers, which convert to Integer and Boolean
                    ' fields.
                    _EnlargeTime = .GetValue("EnlargeTime")
                    _SnopToGrid = .GetValue("SnopToGrid")
                    _WinOpacity = .GetValue("WinOpacity")
                    _ShowWizard = .GetValue("ShowWizard")
                    _WorkMode = .GetValue("WorkMode")
                End With
                mySubKey.Close()
                mySubKey = Registry.CurrentUser.OpenSubKey( _
            "Software\Ralnebex Technology\NorreRen\LED", False)
                If mySubKey Is Nothing Then
                    Return False
                End If
                With mySubKey
                    _LEDPanelGroup = .GetValue("LEDPanelGroup")
                    _LEDFontSize = .GetValue("LEDFontSize")
                    _LEDFontBold = .GetValue("LEDFontBold")
                    _LEDFontItalia = .GetValue("LEDFontItalia")
                    _LEDSizeX = .GetValue("LEDSizeX")
                    ' LEDSizeY is set through its property, whose setter only stores the value, so
                    ' the effect is the same as assigning the field.
                    LEDSizeY = .GetValue("LEDSizeY")
                    _LEDContent = .GetValue("LEDContent")
                    _LEDOnOff = .GetValue("LEDOnOff")
                End With
                mySubKey.Close()
            Catch ex As Exception
                MsgBox(ex.Message & ex.StackTrace)
            End Try

            Return True
        End Function
        Private _ShowWizard As Boolean
        Public Property ShowWizard As Boolean
            Get
                Return _ShowWizard
            End Get
            Set(ByVal value As Boolean)
                _ShowWizard = value
            End Set
        End Property
        Dim _bLoginSuccess As Boolean
        Public Property bLoginSuccess As Boolean
            Get
                Return _bLoginSuccess
            End Get
            Set(ByVal value As Boolean)
                _bLoginSuccess = value
            End Set
        End Property
        Public Property bLocked As Boolean
            Get
                Return _bLocked
            End Get
            Set(ByVal value As Boolean)
                _bLocked = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Shared model and device objects used throughout the module. The WithEvents fields connect
    ''' the handlers above, so replacing one of these objects moves its handlers to the new
    ''' instance.
    ''' </summary>
    Public CurPanelGroup As New classPanelGroups
    Public WithEvents curExternal As ClassExternal = New ClassExternal
    Public CurWindows As New ClassWindows
    Public CurScenes As New ClassScenes
    Public CurUsers As New ClassUsers
    ''' <summary>
    ''' These start as Nothing and are assigned outside this module. The handlers here check
    ''' CurWinpCAP and curDecoder before using them.
    ''' </summary>
    Public CurIPCLists As ClassIPCLists
    Public curDecoder As ClassDecoder
    Public WithEvents CurSwitcher As SwitcherH3C
    Public WithEvents CurWinpCAP As ClassWinpCAP
    Public CurGlobalConfigure As New ConfigureGlobal
    ''' <summary>
    ''' Gates the switcher and capture log handlers. While False, their messages are not shown.
    ''' </summary>
    Public mShowMessage As Boolean = False
    Public WithEvents mClassTCPMessage As New ClassTCPUDPMessage
    Public SystemPowerOn As Boolean = True
    ''' <summary>
    ''' Set by RemotePowerOnOff to SYSTEM_POWER_ONTIME after a successful power-on and to
    ''' SYSTEM_POWER_OFFTIME after a successful power-off.
    ''' </summary>
    Public SystemPowerTick As Integer
    Public Const SYSTEM_POWER_ONTIME As Integer = 20
    Public Const SYSTEM_POWER_OFFTIME As Integer = 5
    Public SystemBeatCount As Integer = 10
    ''' <summary>
    ''' Page that receives client-driven scene and window changes. Each handler puts the affected ID
    ''' in ClientTag and invokes the matching Client_ method on its dispatcher.
    ''' </summary>
    Public mPageMain As PageMain
    ''' <summary>
    ''' Targets for log output. They are reached only through their dispatchers from the event
    ''' handlers, except the switcher data handler, which adds to the list directly.
    ''' </summary>
    Public mListMessage As System.Windows.Controls.ListBox
    Public mTxtMessage As System.Windows.Controls.TextBox
    Public mRenderBitmap As System.Windows.Media.Imaging.RenderTargetBitmap
    Public Const MAX_INPUT_NETPORT = 6
    Public mVersionWin As WinVersion
    Public mTrialTime As WinTrialTime
    ''' <summary>
    ''' Declares the ANSI SendMessage entry point of user32.dll, with an integer window handle and
    ''' an IntPtr lParam.
    ''' </summary>
    Public Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, _
    ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
End Module
