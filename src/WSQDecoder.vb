' Declares bindings to functions exported by WSQNetDecoder.dll, the structures those functions
' exchange, and a WSQDecoder class that wraps the calls for managed callers. Most wrapper methods
' pass their arguments straight through. Three do real work: WSQGetCamera asks the library for a
' camera list, polls until a count is ready, and rebuilds each address from per-character
' integers; WSQGetConfig turns the fixed byte buffers of a ChannelConfig into strings;
' WSQSetNetPara packs dotted-quad strings into integers before forwarding. The native side keeps
' state between calls, since WSQ_GetCameraCount and WSQ_GetCamera read results that
' WSQ_SetToGetCamera prepares.
Imports System.Runtime.InteropServices
Public Module ModuleWSQDecoder

    ''' <summary>
    ''' Sequential layout keeps the two strings and the error code in their declared order when the
    ''' structure is marshalled.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure UserNote
        Public name As String
        Public password As String
        Public err As Int32
    End Structure

    ''' <summary>
    ''' These numeric values are compared directly against IPCConfig.protocol as the native side
    ''' reports it. The numbering has gaps (1, 13–16 and 28–31 are absent), so keep each existing
    ''' number as it is. WSQGetConfig tests only RTSP and the value 2.
    ''' </summary>
    Enum IPC_Type
        Onvif = 0
        HuangHe = 2
        RuiShi = 3
        Basler = 4
        RTSP = 5
        RTSP_TuRuiWng = 6
        RTSP_SAMSUNG = 7
        XinHaiYi = 8
        HIKVISION = 9
        DAHUA = 10
        AIPSTAR = 11
        HIK_TRAFIC = 12
        TIANGONG_RS = 17
        RTSP_DHL = 18
        PROT_ARECONT = 19
        PROT_ARECONT_Other = 20
        PROT_OEM_RS = 21
        VSK_TS_PROTO = 22
        PROT_NEEDTEK = 23
        PROT_XILIAN = 24
        PROT_TIANSHITONG = 25
        PROT_SHENTONG = 26
        PROT_HIXIN = 27
        MS_STREAM = 32
        CLT_STREAM = 33
        GB28181_STREAM = 34
    End Enum

    ''' <summary>
    ''' Mirrors a native record in which every text field is an inline buffer of fixed size (16,
    ''' 120, 120, 16 and 16 bytes), marshalled as single bytes. WSQGetConfig reads each buffer up to
    ''' its first zero byte. media_size is used as a length for media_addrs, and addrs_size only as
    ''' a flag that device_addrs holds data.
    ''' </summary>
    Structure IPCConfig
        Dim protocol As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=System.Runtime.InteropServices.UnmanagedType.I1)>
        Dim ip() As SByte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=120, ArraySubType:=UnmanagedType.I1)>
        Dim device_addrs() As SByte
        Dim addrs_size As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=120, ArraySubType:=UnmanagedType.I1)>
        Dim media_addrs() As SByte
        Dim media_size As Int32
        Dim port As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=UnmanagedType.I1)>
        Dim user() As SByte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=UnmanagedType.I1)>
        Dim psw() As SByte
    End Structure

    ''' <summary>
    ''' Holds 16 IPCConfig records inline. WSQGetConfig walks all 16 of them whatever SourceCount
    ''' says, so the SizeConst here and the 16-entry loop there must change together.
    ''' </summary>
    Structure ChannelConfig
        Dim SplitMode As Int32
        Dim SourceCount As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=UnmanagedType.Struct)>
        Dim ipcList() As IPCConfig
    End Structure

    ''' <summary>
    ''' Managed, string-based form of one IPCConfig entry built by WSQGetConfig. For RTSP entries,
    ''' media_addr may hold the media address and the device address joined by a comma, and
    ''' media_size is then the length of that whole string.
    ''' </summary>
    Structure DecoderIPCConfig
        Dim protocol As Int32
        Dim ip As String
        Dim media_addr As String
        Dim media_size As Int32
        Dim port As Int32
    End Structure

    ''' <summary>
    ''' WSQGetConfig always allocates ipcList with 16 entries, one for each native slot. Unfilled
    ''' slots keep their default values.
    ''' </summary>
    Structure DecoderChannelConfig
        Dim SplitMode As Int32
        Dim SourceCount As Int32
        Dim ipcList() As DecoderIPCConfig
    End Structure

    Structure WSQCamera
        Dim ip As String
        Dim port As Int32
    End Structure

    ''' <summary>
    ''' Native result in which the camera address arrives as one Int32 character code per field, IP1
    ''' through IP16, followed by the port. WSQGetCamera always takes the first seven codes and
    ''' treats the first code of zero or less from IP8 onward as the end of the text.
    ''' </summary>
    Structure WSQ_Camera1
        Dim IP1 As Int32
        Dim IP2 As Int32
        Dim IP3 As Int32
        Dim IP4 As Int32
        Dim IP5 As Int32
        Dim IP6 As Int32
        Dim IP7 As Int32
        Dim IP8 As Int32
        Dim IP9 As Int32
        Dim IP10 As Int32
        Dim IP11 As Int32
        Dim IP12 As Int32
        Dim IP13 As Int32
        Dim IP14 As Int32
        Dim IP15 As Int32
        Dim IP16 As Int32
        Dim Port As Int32
    End Structure


    ''' <summary>
    ''' The constructor uses ReDim with upper bounds, so New(255, 255) yields 256-element arrays,
    ''' which matches the SizeConst of 256 on both fields.
    ''' </summary>
    Structure DecoderMessage
        Dim CameraCount As Integer
        Dim Split As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256, ArraySubType:=System.Runtime.InteropServices.UnmanagedType.I1)>
        Dim IP() As SByte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256, ArraySubType:=System.Runtime.InteropServices.UnmanagedType.U4)>
        Dim Port() As Integer
        Public Sub New(ByVal a As Integer, ByVal b As Integer)
            ReDim IP(a)
            ReDim Port(b)
        End Sub
    End Structure


    ''' <summary>
    ''' No CallingConvention is given here, so the platform default applies, while every other
    ''' import in this module states Cdecl.
    ''' </summary>
    <DllImport("WSQNetDecoder.dll")> _
    Public Function WSQ_Init() As Integer
    End Function


    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_SetToGetDecoder() As Integer
    End Function

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_GetDecoderCount() As Integer
    End Function

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_GetCameraCount() As Integer
    End Function

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_Login(ByVal ip As String, ByVal port As Integer, ByVal name As String, ByVal password As String) As Integer
    End Function

    ''' <summary>
    ''' Starts the native camera query for a session. WSQGetCamera treats a negative
    ''' WSQ_GetCameraCount afterwards as a sign that the results are not ready yet.
    ''' </summary>
    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_SetToGetCamera(ByVal id As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns the whole WSQ_Camera1 record by value. index runs from 0 to the count reported by
    ''' WSQ_GetCameraCount minus one.
    ''' </summary>
    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_GetCamera(ByVal index As Integer) As WSQ_Camera1
    End Function

    ''' <summary>
    ''' ipc is passed ByRef, so the native function fills the caller's ChannelConfig, and the
    ''' marshaller allocates its inline arrays. outindex crosses as a single byte.
    ''' </summary>
    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_GetConfig(ByVal m_dwLogin As Int32, ByVal outindex As Byte, ByRef ipc As ChannelConfig) As Integer
    End Function

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_SetSplitMode(ByVal m_dwLogin As Integer, ByVal SplitMode As Integer, ByVal outindex As Integer) As Integer
    End Function

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_SetDecInput(ByVal m_dwLogin As Integer, ByVal chanindex As Integer, ByVal user As String, ByVal password As String, _
                                    ByVal ip As String, ByVal address As String, ByVal address2 As String, ByVal MSPort As Integer, ByVal lenth As Integer, ByVal lenth2 As Integer, ByVal mode As Integer, ByVal ITCType As Integer, ByVal port As Integer, ByVal SubWinInput As Integer) As Integer
    End Function

    ''' <summary>
    ''' Unlike WSQ_GetConfig, this one takes the ChannelConfig ByVal, so the library gets a copy of
    ''' the caller's structure and nothing is written back.
    ''' </summary>
    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_CallScene(ByVal m_dwLogin As Integer, ByVal OutIndex As Integer, ByVal ipclist As ChannelConfig) As Integer
    End Function

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_CloseDecInput(ByVal m_dwLogin As Integer, ByVal chanindex As Integer, ByVal subWinInput As Integer) As Integer
    End Function

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_CloseAllDecInput(ByVal m_dwLogin As Integer, ByVal chanindex As Integer) As Integer
    End Function


    ''' <summary>
    ''' Takes the session as UInt64 and returns Boolean. WSQLogout widens its Integer argument to
    ''' fit.
    ''' </summary>
    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_Logout(ByVal userid As UInt64) As Boolean
    End Function

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Sub WSQ_Clean()
    End Sub

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_GetNetPara(ByVal userid As UInt64) As Integer
    End Function

    ''' <summary>
    ''' ip, mask, gate and dns are the packed integers that WSQSetNetPara builds from dotted-quad
    ''' text.
    ''' </summary>
    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_SetNetPara(ByVal userid As Integer, ByVal ip As Integer, ByVal mask As Integer, _
                                   ByVal gate As Integer, ByVal port As Integer, ByVal dns As Integer) As Integer
    End Function

    <DllImport("WSQNetDecoder.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function WSQ_GetDecoderMessage() As DecoderMessage
    End Function

    ''' <summary>
    ''' Holds no fields. Each instance only forwards to the module-level imports, so several
    ''' instances share the same native library state.
    ''' </summary>
    Public Class WSQDecoder

        ''' <summary>
        ''' The constructor sizes IP to a + 1 elements and Port to b + 1 elements. err follows the
        ''' two arrays in the declared layout.
        ''' </summary>
        Structure Decoder_Message
            Dim CameraCount As Integer
            Dim Split As Integer
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256, ArraySubType:=System.Runtime.InteropServices.UnmanagedType.U4)>
            Dim IP() As SByte
            Dim Port() As Integer
            Dim err As Integer
            Public Sub New(ByVal a As Integer, ByVal b As Integer)
                ReDim IP(a)
                ReDim Port(b)
            End Sub
        End Structure


        Public Function WSQInit() As Integer
            Return WSQ_Init()
        End Function

        Public Function WSQLogin(ByVal ip As String, ByVal port As Integer, ByVal name As String, ByVal password As String) As Integer
            Return WSQ_Login(ip, port, name, password)
        End Function

        ''' <summary>
        ''' Returns one WSQCamera per camera the library reports for the session. It blocks the
        ''' calling thread while it polls.
        ''' </summary>
        Public Function WSQGetCamera(ByVal UserID As Integer) As WSQCamera()
            Dim CameraCount As Integer
            Dim CameraIP As String
            ' Starts the native query. The count read below depends on this call coming first.
            WSQ_SetToGetCamera(UserID)
            Dim i As Integer = 0
            ' Polls once per second and gives up after ten tries, about ten seconds in all,
            ' whether or not the count has become non-negative.
            Do While WSQ_GetCameraCount() < 0
                Threading.Thread.Sleep(1000)
                i += 1
                If i >= 10 Then
                    Exit Do
                End If
            Loop
            ' The count is read again after the wait. With a count of 0, the declaration below
            ' gives an empty array (upper bound −1) and the loop does not run.
            CameraCount = WSQ_GetCameraCount()
            Dim tmp(CameraCount - 1) As WSQCamera
            Dim tmp1 As WSQ_Camera1
            Dim j As Integer
            For j = 0 To CameraCount - 1
                tmp1 = WSQ_GetCamera(j)
                CameraIP = Chr(tmp1.IP1) & Chr(tmp1.IP2) & Chr(tmp1.IP3) & Chr(tmp1.IP4) & Chr(tmp1.IP5) & Chr(tmp1.IP6) & Chr(tmp1.IP7)
                If tmp1.IP8 > 0 Then
                    CameraIP = CameraIP & Chr(tmp1.IP8)
                Else
                    tmp(j).ip = CameraIP
                    tmp(j).port = tmp1.Port
                    Continue For
                End If
                If tmp1.IP9 > 0 Then
                    CameraIP = CameraIP & Chr(tmp1.IP9)
                Else
                    tmp(j).ip = CameraIP
                    tmp(j).port = tmp1.Port
                    Continue For
                End If
                If tmp1.IP10 > 0 Then
                    CameraIP = CameraIP & Chr(tmp1.IP10)
                Else
                    tmp(j).ip = CameraIP
                    tmp(j).port = tmp1.Port
                    Continue For
                End If
                If tmp1.IP11 > 0 Then
                    CameraIP = CameraIP & Chr(tmp1.IP11)
                Else
                    tmp(j).ip = CameraIP
                    tmp(j).port = tmp1.Port
                    Continue For
                End If
                If tmp1.IP12 > 0 Then
                    CameraIP = CameraIP & Chr(tmp1.IP12)
                Else
                    tmp(j).ip = CameraIP
                    tmp(j).port = tmp1.Port
                    Continue For
                End If
                If tmp1.IP13 > 0 Then
                    CameraIP = CameraIP & Chr(tmp1.IP13)
                Else
                    tmp(j).ip = CameraIP
                    tmp(j).port = tmp1.Port
                    Continue For
                End If
                If tmp1.IP14 > 0 Then
                    CameraIP = CameraIP & Chr(tmp1.IP14)
                Else
                    tmp(j).ip = CameraIP
                    tmp(j).port = tmp1.Port
                    Continue For
                End If
                If tmp1.IP15 > 0 Then
                    CameraIP = CameraIP & Chr(tmp1.IP15)
                Else
                    tmp(j).ip = CameraIP
                    tmp(j).port = tmp1.Port
                    Continue For
                End If
                If tmp1.IP16 > 0 Then
                    CameraIP = CameraIP & Chr(tmp1.IP16)
                Else
                    tmp(j).ip = CameraIP
                    tmp(j).port = tmp1.Port
                    Continue For
                End If
                ' Reached only when all sixteen codes are positive, giving a 16-character address.
                tmp(j).ip = CameraIP
                tmp(j).port = tmp1.Port
            Next j
            Return tmp
        End Function

        ''' <summary>
        ''' Reads the channel layout for output OutIndex and converts each of the 16 native slots to
        ''' strings. Slots with protocol 2 are left at their defaults.
        ''' </summary>
        Public Function WSQGetConfig(ByVal Userid As Int32, ByVal OutIndex As Byte) As DecoderChannelConfig
            Dim config As New ChannelConfig
            config = New ChannelConfig
            Dim decoderconfig As New DecoderChannelConfig
            decoderconfig = New DecoderChannelConfig
            ' The native call fills config in place. Its integer result is not read here.
            WSQ_GetConfig(Userid, OutIndex, config)
            ' The upper bound is 15, which gives 16 entries to match the native array.
            ReDim decoderconfig.ipcList(16 - 1)
            decoderconfig.SplitMode = config.SplitMode
            decoderconfig.SourceCount = config.SourceCount
            Dim i As Int32
            For i = 0 To 15
                If (config.ipcList(i).protocol <> IPC_Type.HuangHe) Then
                    ' RTSP entries are converted only when media_size is positive. Otherwise the
                    ' entry keeps its default values, so its protocol reads 0, the same as Onvif.
                    If (config.ipcList(i).protocol = IPC_Type.RTSP) Then
                        If (config.ipcList(i).media_size > 0) Then
                            Dim bytemedia_addr(119) As Byte
                            Dim b As Integer
                            ' Each SByte goes through CInt and its decimal text into Byte.Parse. A
                            ' negative value, meaning a byte above 127, makes Byte.Parse throw an
                            ' OverflowException, so only 7-bit ASCII text converts. Copying stops
                            ' at the first zero byte, and the rest of the array stays zero.
                            For b = 0 To 119
                                bytemedia_addr(b) = Byte.Parse(CInt(config.ipcList(i).media_addrs(b)))
                                If (bytemedia_addr(b) = 0) Then
                                    Exit For
                                End If
                            Next b
                            ' Decodes exactly media_size bytes from the start, not up to the
                            ' terminator. With media_size 10 and six text bytes, the string holds
                            ' four trailing NUL characters, and Len below counts them. A
                            ' media_size above 120 throws.
                            decoderconfig.ipcList(i).media_addr = System.Text.Encoding.ASCII.GetString(bytemedia_addr, 0, config.ipcList(i).media_size)
                            decoderconfig.ipcList(i).media_size = Len(decoderconfig.ipcList(i).media_addr)
                            If (config.ipcList(i).addrs_size > 0) Then
                                Dim lenth As Integer
                                Dim bytefa(119) As Byte
                                lenth = 0
                                Dim c As Integer
                                ' lenth counts the bytes before the first zero. For "abc" followed
                                ' by zero it ends at 3. If no zero appears in all 120 bytes, it
                                ' ends at 120.
                                For c = 0 To 119
                                    bytefa(c) = Byte.Parse(CInt(config.ipcList(i).device_addrs(c)))
                                    lenth = lenth + 1
                                    If (bytefa(c) = 0) Then
                                        lenth = lenth - 1
                                        Exit For
                                    End If
                                Next c
                                ' The device address is appended after a comma, so media_addr
                                ' becomes "media,device", and media_size is recomputed from the
                                ' combined string.
                                decoderconfig.ipcList(i).media_addr = decoderconfig.ipcList(i).media_addr & "," & System.Text.Encoding.ASCII.GetString(bytefa, 0, lenth)
                                decoderconfig.ipcList(i).media_size = Len(decoderconfig.ipcList(i).media_addr)
                            End If
                            decoderconfig.ipcList(i).protocol = IPC_Type.RTSP
                        End If
                    Else
                        ' Handles every protocol other than RTSP and 2. It reads the 16-byte ip
                        ' buffer up to the first zero, the same way device_addrs is read above.
                        Dim len As Integer
                        Dim byteip(15) As Byte
                        len = 0
                        Dim getip As Integer
                        For getip = 0 To 15
                            byteip(getip) = Byte.Parse(CInt(config.ipcList(i).ip(getip)))
                            len = len + 1
                            If (byteip(getip) = 0) Then
                                len = len - 1
                                Exit For
                            End If
                        Next getip

                        decoderconfig.ipcList(i).ip = System.Text.Encoding.ASCII.GetString(byteip, 0, len)
                        ' Every entry reaching this branch is reported as Onvif with its port
                        ' copied, so the native protocol number is not kept.
                        decoderconfig.ipcList(i).protocol = IPC_Type.Onvif
                        decoderconfig.ipcList(i).port = config.ipcList(i).port
                    End If
                End If
            Next i

            Return decoderconfig
        End Function

        Public Function WSQSetSplitMode(ByVal UserID As Integer, ByVal SplitMode As Integer, ByVal OutIndex As Integer) As Integer
            Return WSQ_SetSplitMode(UserID, SplitMode, OutIndex)
        End Function


        Public Function WSQSetDecInput(ByVal UserID As Integer, ByVal ChanIndex As Integer, _
        ByVal CameraUserName As String, ByVal CameraPassWord As String, ByVal CameraIp As String, ByVal CameraAddress As String, ByVal CameraAddress2 As String, ByVal MSPort As Integer, ByVal AddressLenth As Integer, ByVal AddressLenth2 As Integer, ByVal StreamMode As Integer, ByVal IPCType As Integer, _
        ByVal CameraPort As Integer, ByVal SubWinInput As Integer) As Integer
            ' Arguments go out in the same order as the import declares them. CharSet.Ansi
            ' marshals the strings as ANSI text.
            Return WSQ_SetDecInput(UserID, ChanIndex, CameraUserName, CameraPassWord, CameraIp, CameraAddress, CameraAddress2, MSPort, AddressLenth, AddressLenth2, StreamMode, IPCType, CameraPort, SubWinInput)
        End Function

        Public Function WSQCallScene(ByVal m_dwLogin As Integer, ByVal OutIndex As Integer, ByVal ipclist As ChannelConfig) As Integer
            Return WSQ_CallScene(m_dwLogin, OutIndex, ipclist)
        End Function

        Public Function WSQCloseDecInput(ByVal UserID As Integer, ByVal ChanIndex As Integer, ByVal SubWinIndex As Integer) As Integer
            Return WSQ_CloseDecInput(UserID, ChanIndex, SubWinIndex)
        End Function

        Public Function WSQCloseAllDecInput(ByVal UserID As Integer, ByVal ChanIndex As Integer) As Integer
            Return WSQ_CloseAllDecInput(UserID, ChanIndex)
        End Function

        ''' <summary>
        ''' The Boolean result is converted to Integer, so True comes back as −1 and False as 0.
        ''' </summary>
        Public Function WSQLogout(ByVal UserID As Integer) As Integer
            Return WSQ_Logout(UserID)
        End Function

        Public Sub WSQClean()
            WSQ_Clean()
        End Sub

        Public Function WSQGetNetPara(ByVal UserID As Integer) As Integer
            Return WSQ_GetNetPara(UserID)
        End Function

        Public Function WSQSetNetPara(ByVal UserID As Integer, ByVal ip As String, ByVal mask As String, ByVal gate As String, ByVal port As Integer, ByVal dns As String) As Integer
            Dim ip1, mask1, gate1, dns1 As Integer
            ' An empty ip is sent as 0.
            If ip = "" Then
                ip1 = 0
            Else
                Dim temp1() As String = ip.Split(".")
                ' Exactly four dot-separated parts are required, and each must parse as 0–255. Any
                ' other shape or value throws an Exception with the message "IP Address Invalid",
                ' the same message used for the mask, gateway and DNS fields.
                If UBound(temp1) = 3 Then
                    Dim a1, a2, a3, a4 As Byte
                    Try
                        a1 = Byte.Parse(temp1(0))
                        a2 = Byte.Parse(temp1(1))
                        a3 = Byte.Parse(temp1(2))
                        a4 = Byte.Parse(temp1(3))
                        ip1 = (CInt(a4) << 24) Or (CInt(a3) << 16) Or (CInt(a2) << 8) Or a1
                    Catch ex As Exception
                        Throw New Exception("IP Address Invalid")
                    End Try
                Else
                    Throw New Exception("IP Address Invalid")
                End If
            End If
            ' The mask follows the same rules as ip: empty gives 0, and a malformed value throws
            ' "IP Address Invalid".
            If mask = "" Then
                mask1 = 0
            Else
                Dim temp1() As String = mask.Split(".")
                If UBound(temp1) = 3 Then
                    Dim a1, a2, a3, a4 As Byte
                    Try
                        a1 = Byte.Parse(temp1(0))
                        a2 = Byte.Parse(temp1(1))
                        a3 = Byte.Parse(temp1(2))
                        a4 = Byte.Parse(temp1(3))
                        mask1 = (CInt(a4) << 24) Or (CInt(a3) << 16) Or (CInt(a2) << 8) Or a1
                    Catch ex As Exception
                        Throw New Exception("IP Address Invalid")
                    End Try
                Else
                    Throw New Exception("IP Address Invalid")
                End If
            End If
            ' The gateway follows the same rules as ip: empty gives 0, and a malformed value
            ' throws "IP Address Invalid".
            If gate = "" Then
                gate1 = 0
            Else
                Dim temp1() As String = gate.Split(".")
                If UBound(temp1) = 3 Then
                    Dim a1, a2, a3, a4 As Byte
                    Try
                        a1 = Byte.Parse(temp1(0))
                        a2 = Byte.Parse(temp1(1))
                        a3 = Byte.Parse(temp1(2))
                        a4 = Byte.Parse(temp1(3))
                        gate1 = (CInt(a4) << 24) Or (CInt(a3) << 16) Or (CInt(a2) << 8) Or a1
                    Catch ex As Exception
                        Throw New Exception("IP Address Invalid")
                    End Try
                Else
                    Throw New Exception("IP Address Invalid")
                End If
            End If
            ' For an empty dns, dns1 keeps the 0 it received when it was declared.
            If dns = "" Then
                dns = ""
            Else
                Dim temp1() As String = dns.Split(".")
                If UBound(temp1) = 3 Then
                    Dim a1, a2, a3, a4 As Byte
                    Try
                        a1 = Byte.Parse(temp1(0))
                        a2 = Byte.Parse(temp1(1))
                        a3 = Byte.Parse(temp1(2))
                        a4 = Byte.Parse(temp1(3))
                        dns1 = (CInt(a4) << 24) Or (CInt(a3) << 16) Or (CInt(a2) << 8) Or a1
                    Catch ex As Exception
                        Throw New Exception("IP Address Invalid")
                    End Try
                Else
                    Throw New Exception("IP Address Invalid")
                End If
            End If
            Dim port1 As UInt16
            port1 = port
            ' The four packed values are passed in the order ip, mask, gate, port, dns, and the
            ' integer port parameter is passed as given.
            Return WSQ_SetNetPara(UserID, ip1, mask1, gate1, port, dns1)
        End Function
    End Class
End Module
