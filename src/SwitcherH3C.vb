Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.ComponentModel

''' <summary>
''' The network switch of a distributed installation, driven through its command line over TCP
''' (Telnet). Each IP input has a main and a sub stream, each sent to its own multicast MAC; a
''' window adds the switch interfaces of the output cards under it to that stream's multicast
''' entry, so the stream reaches them. Settings are kept in Switch.bin in the current directory.
''' </summary>
Public Class SwitcherH3C
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>Raised on the caller's thread with each command line sent.</summary>
    Public Event DataSended(ByVal strMessage As String)
    ''' <summary>Raised on the receiving thread with the text the switch sends back.</summary>
    Public Event SwitchReceiveMsg(ByVal strMsg As String)

    Private mSwitchFile As String = Environment.CurrentDirectory & "\Switch.bin"
    Private mClient As TcpClient
    Private mStream As NetworkStream
    Private mInputs As New List(Of Integer)

    Public Property IPAddr As String = ""
    Public Property Port As Integer = 23
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property Vlan As Integer = 1
    ''' <summary>Output Index n goes to interface InterfaceName &amp; (n + PortOffset).</summary>
    Public Property InterfaceName As String = "GigabitEthernet1/0/"
    Public Property PortOffset As Integer = 0

    Public ReadOnly Property Version() As String
        Get
            Return "V1.0"
        End Get
    End Property

    Private mConnected As Boolean
    Public ReadOnly Property Connected As Boolean
        Get
            Return mConnected
        End Get
    End Property
    Private Sub SetConnected(ByVal value As Boolean)
        If mConnected <> value Then
            mConnected = value
            NotifyPropertyChanged("Connected")
        End If
    End Sub
    Private Sub NotifyPropertyChanged(Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Loads the saved settings; without a file (or with another version) the defaults stay.
    ''' </summary>
    Public Sub New()
        LoadSwitch()
    End Sub

    Public Function LoadSwitch() As Boolean
        If File.Exists(mSwitchFile) Then
            Dim br As New BinaryReader(File.Open(mSwitchFile, FileMode.Open))
            Try
                If br.ReadString() = Version Then
                    IPAddr = br.ReadString()
                    Port = br.ReadInt32()
                    UserName = br.ReadString()
                    Password = br.ReadString()
                    Vlan = br.ReadInt32()
                    InterfaceName = br.ReadString()
                    PortOffset = br.ReadInt32()
                    Return True
                End If
            Finally
                br.Close()
            End Try
        End If
        Return False
    End Function

    Public Function SaveSwitch() As Boolean
        Dim bw As New BinaryWriter(File.Open(mSwitchFile, FileMode.Create))
        bw.Write(Version)
        bw.Write(IPAddr)
        bw.Write(Port)
        bw.Write(UserName)
        bw.Write(Password)
        bw.Write(Vlan)
        bw.Write(InterfaceName)
        bw.Write(PortOffset)
        bw.Close()
        Return True
    End Function

    ''' <summary>
    ''' Connects to IPAddr:Port, logs in with UserName and Password and enters system-view.
    ''' Connected becomes True only after the switch shows its prompt; a second login prompt
    ''' means the login was refused.
    ''' </summary>
    Public Function Connect() As Boolean
        Disconnect()
        Dim aClient As New TcpClient
        Try
            Dim aResult As IAsyncResult = aClient.BeginConnect(IPAddr, Port, Nothing, Nothing)
            If Not aResult.AsyncWaitHandle.WaitOne(3000) Then
                aClient.Close()
                Return False
            End If
            aClient.EndConnect(aResult)
            Dim aStream As NetworkStream = aClient.GetStream()
            aStream.ReadTimeout = 5000
            Dim aText As String = ""
            Dim UserSent, PassSent As Boolean
            Do
                aText &= ReadText(aStream)
                Dim aLast As String = aText.TrimEnd().ToLower()
                If aLast.EndsWith("username:") Or aLast.EndsWith("login:") Then
                    If UserSent Then Exit Do
                    WriteText(aStream, UserName & vbCrLf)
                    UserSent = True
                    aText = ""
                ElseIf aLast.EndsWith("password:") Then
                    If PassSent Then Exit Do
                    WriteText(aStream, Password & vbCrLf)
                    PassSent = True
                    aText = ""
                ElseIf aLast.EndsWith(">") Then
                    mClient = aClient
                    mStream = aStream
                    Dim aThread As New Thread(AddressOf ReceiveThread)
                    aThread.IsBackground = True
                    aThread.Start(aClient)
                    SetConnected(True)
                    SendSockedData("system-view", True)
                    Return True
                End If
            Loop
        Catch ex As Exception
        End Try
        aClient.Close()
        Return False
    End Function

    Public Sub Disconnect()
        If mClient IsNot Nothing Then
            mClient.Close()
            mClient = Nothing
            mStream = Nothing
        End If
        SetConnected(False)
    End Sub

    Private Sub ReceiveThread(ByVal aClient As Object)
        Try
            Dim aStream As NetworkStream = CType(aClient, TcpClient).GetStream()
            aStream.ReadTimeout = Timeout.Infinite
            Do
                Dim aText As String = ReadText(aStream)
                If aText <> "" Then RaiseEvent SwitchReceiveMsg(aText)
            Loop
        Catch ex As Exception
        End Try
        ' Only the connection still in use is marked closed, not one replaced by a new Connect.
        If mClient Is aClient Then
            mClient = Nothing
            mStream = Nothing
            SetConnected(False)
        End If
    End Sub

    ''' <summary>
    ''' Reads what has arrived (waiting for at least one byte) and answers the Telnet option
    ''' requests in it with a refusal; throws when the switch has closed the connection.
    ''' </summary>
    Private Function ReadText(ByVal aStream As NetworkStream) As String
        Dim aBuffer(4095) As Byte
        Dim aCount As Integer = aStream.Read(aBuffer, 0, aBuffer.Length)
        If aCount = 0 Then Throw New IOException("Switch closed the connection.")
        Dim aText As New System.Text.StringBuilder
        Dim i As Integer = 0
        Do While i < aCount
            If aBuffer(i) = 255 And i + 1 < aCount Then
                Dim aCmd As Byte = aBuffer(i + 1)
                If aCmd >= 251 And aCmd <= 254 And i + 2 < aCount Then
                    ' DO is answered WONT and WILL is answered DONT: no option is used.
                    If aCmd = 253 Then aStream.Write(New Byte() {255, 252, aBuffer(i + 2)}, 0, 3)
                    If aCmd = 251 Then aStream.Write(New Byte() {255, 254, aBuffer(i + 2)}, 0, 3)
                    i += 3
                ElseIf aCmd = 250 Then
                    Do While i < aCount AndAlso Not (aBuffer(i) = 255 And i + 1 < aCount AndAlso aBuffer(i + 1) = 240)
                        i += 1
                    Loop
                    i += 2
                ElseIf aCmd = 255 Then
                    aText.Append(ChrW(255))
                    i += 2
                Else
                    i += 2
                End If
            Else
                aText.Append(ChrW(aBuffer(i)))
                i += 1
            End If
        Loop
        Return aText.ToString
    End Function

    Private Sub WriteText(ByVal aStream As NetworkStream, ByVal strText As String)
        Dim aBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(strText)
        aStream.Write(aBytes, 0, aBytes.Length)
    End Sub

    ''' <summary>
    ''' Sends one command line (with CR LF when AddNewLine); False while not connected.
    ''' </summary>
    Public Function SendSockedData(ByVal strCmd As String, ByVal AddNewLine As Boolean) As Boolean
        Dim aStream As NetworkStream = mStream
        If aStream Is Nothing Then Return False
        Try
            WriteText(aStream, If(AddNewLine, strCmd & vbCrLf, strCmd))
        Catch ex As Exception
            Return False
        End Try
        RaiseEvent DataSended(strCmd)
        Return True
    End Function

    ''' <summary>
    ''' Registers an IP input by its 1-based number (Index); close-all clears its two streams.
    ''' </summary>
    Public Function AddInputPort(ByVal Index As Integer, ByVal SubIndex As Integer, ByVal MACAddr As String, ByVal SubMACAddr As String) As Boolean
        If Not mInputs.Contains(Index) Then mInputs.Add(Index)
        Return True
    End Function

    ''' <summary>
    ''' The multicast MAC of stream SubStream (0 main, 1 sub) of input number InputNo, in the
    ''' xxxx-xxxx-xxxx form: 0100-5f7f-xxxx with xxxx = InputNo * 2 + SubStream. H3C switches refuse
    ''' static multicast entries in 0100-5exx-xxxx and 3333-xxxx-xxxx.
    ''' </summary>
    Private Function MultiCastMACAddr(ByVal InputNo As Integer, ByVal SubStream As Integer) As String
        Return "0100-5f7f-" & (InputNo * 2 + SubStream).ToString("x4")
    End Function

    ''' <summary>
    ''' InputIndex is the 0-based InputPoints position; the input's number is InputIndex + 1, the
    ''' number ProcessWindow receives in Paras(0).
    ''' </summary>
    Public Function GetInputMultiCastMainMACAddr(ByVal InputIndex As Integer) As String
        Return MultiCastMACAddr(InputIndex + 1, 0)
    End Function

    Public Function GetInputMultiCastSubMACAddr(ByVal InputIndex As Integer) As String
        Return MultiCastMACAddr(InputIndex + 1, 1)
    End Function

    ''' <summary>
    ''' Paras: (0) the 1-based input number, (1) 0 main or 1 sub stream, (2) the used length with
    ''' the three header slots, (3..) the output Index of each output card under the window.
    ''' Create adds each output's interface to the stream's multicast entry, close removes it,
    ''' close all removes the entries of every registered input.
    ''' </summary>
    Public Function ProcessWindow(ByVal mAction As ClassExternal.WindowOperation, ByVal Paras() As Integer) As Boolean
        Dim aResult As Boolean = True
        If mAction = ClassExternal.WindowOperation.enumCreate Or mAction = ClassExternal.WindowOperation.enumClose Then
            Dim aMAC As String = MultiCastMACAddr(Paras(0), Paras(1))
            Dim aUndo As String = If(mAction = ClassExternal.WindowOperation.enumClose, "undo ", "")
            For i As Integer = 3 To Paras(2) - 1
                aResult = SendSockedData(aUndo & "mac-address multicast " & aMAC & " interface " & InterfaceName & (Paras(i) + PortOffset).ToString & " vlan " & Vlan.ToString, True) And aResult
            Next
        ElseIf mAction = ClassExternal.WindowOperation.enumCloseAll Then
            For Each aInput As Integer In mInputs
                For aSub As Integer = 0 To 1
                    aResult = SendSockedData("undo mac-address multicast " & MultiCastMACAddr(aInput, aSub) & " vlan " & Vlan.ToString, True) And aResult
                Next
            Next
        Else
            Return False
        End If
        Return aResult
    End Function
End Class
