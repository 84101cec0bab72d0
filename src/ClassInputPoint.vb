''' <summary>
''' Holds the settings of one video input port as plain get/set properties, several of them tagged
''' with a display name and numeric-editor settings for a property grid. The constructor is the only
''' logic. When ModuleGL.curExternal is set, it numbers the new port one past
''' curExternal.InputPortCount. It then fills in the name, overlay text, type, feedback size,
''' decoder connection defaults and a MAC address built from curExternal.InputBaseMACAddr. Otherwise
''' every property keeps its .NET default. Nothing here changes InputPortCount, so two points built
''' before it changes get the same Index and MAC address.
''' </summary>
Public Class ClassInputPoint

    Private _Index As Integer
    ''' <summary>
    ''' MinValue and MaxValue of 1 to 255 apply only inside the DevComponents numeric editor; the
    ''' setter accepts any Integer, and the constructor can assign a value above 255.
    ''' </summary>
    <System.ComponentModel.DisplayName("输入编号")>
    <DevComponents.WPF.Controls.NumericEditorSettings(MinValue:=1, MaxValue:=255, EnforceMinMax:=True, Precision:=1, IsButtonHighlightedOnMouseOver:=True, Increment:=1, IsInCellEditingEnabled:=True, StringFormat:="N0")>
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property

    Private _SubIndex As Integer
    Public Property SubIndex() As Integer
        Get
            Return _SubIndex
        End Get
        Set(ByVal value As Integer)
            _SubIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0, which matches no InputPortType member, so a point built without curExternal
    ''' reports a type that none of the listed groups contains.
    ''' </summary>
    Private _Type As InputPortType

    ''' <summary>
    ''' Members take the implicit values 0 to 10 in declaration order, so they never equal the
    ''' InputPortType codes and cannot be cast to them directly.
    ''' </summary>
    Public Enum InputPortTypeNames
        AV纯硬件4输入
        VGA纯硬件4输入
        HDMI纯硬件4输入
        DP2路纯硬件4K输入
        IP解码输入
        带视频回传4路AV输入
        带视频回传4路VGA输入
        带视频回传4路HDMI输入
        分布式AV输入
        分布式VGA输入
        分布式HDMI输入

    End Enum

    ''' <summary>
    ''' The codes are not contiguous, and values between the listed groups are not members.
    ''' The bounds that the range tests name stand on the bounds of their groups: HD_HDMI..HD_SDI
    ''' without feedback, VGA..DVI with feedback, IP_RGB2..IP_Video distributed, IP_CAMERA1 cameras.
    ''' Feedback images come from IP_NEWMOINITOR up to FunctionLCK; zone inputs lie above the cameras.
    ''' </summary>
    Public Enum InputPortType
        H_AV4 = &H1
        ''' <summary>
        ''' Each alias such as HD_HDMI shares its value with the member above it, so a stored Type
        ''' cannot record which of the two names was chosen.
        ''' </summary>
        HD_HDMI = H_AV4
        H_VGA4 = &H2
        H_HDMI4 = &H3
        H_DP2 = &H4
        HD_SDI = H_DP2
        IP_NEWMOINITOR = &H8
        IP_CAMERA4 = &H10
        IP_CAMERA1 = IP_CAMERA4
        HI_AV4 = &H20
        VGA = HI_AV4
        HI_VGA4 = &H21
        HI_HDMI4 = &H22
        DVI = HI_HDMI4
        IP_AV = &H40
        IP_RGB2 = IP_AV
        IP_VGA = &H41
        IP_HDMI = &H42
        IP_Video = IP_HDMI
        IP_NICCON_ZONEA = &H50
        IP_NICCON_ZONEC = &H52
        FunctionLCK = &H60
        MI_MAX = &H7F
    End Enum
    <System.ComponentModel.DisplayName("输入类型")>
    Public Property Type() As InputPortType
        Get
            Return _Type
        End Get
        Set(ByVal value As InputPortType)
            _Type = value
        End Set
    End Property
    Private _MACAddr As String
    <System.ComponentModel.DisplayName("MAC地址")>
    Public Property MACAddr() As String
        Get
            Return _MACAddr
        End Get
        Set(ByVal value As String)
            _MACAddr = value
        End Set
    End Property
    Private _SubMACAddr As String
    Public Property SubMACAddr() As String
        Get
            Return _SubMACAddr
        End Get
        Set(ByVal value As String)
            _SubMACAddr = value
        End Set
    End Property
    Private _OverLapText As String
    <System.ComponentModel.DisplayName("叠加文字")>
    Public Property OverLapText() As String
        Get
            Return _OverLapText
        End Get
        Set(ByVal value As String)
            _OverLapText = value
        End Set
    End Property
    Private _Name As String
    <System.ComponentModel.DisplayName("描述")>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Enum InputFeedBackSizeType
        Resolution_240_135 = 0 '回显分辨率240*135
        Resolution_480x270 = 1 '回显分辨率480*270
        Resolution_640x360 = 2 '回显分辨率640*360
        Resolution_1920x1080 = 3 '回显分辨率1920*1080
    End Enum

    ''' <summary>
    ''' Defaults to Resolution_240_135 (value 0) unless the constructor runs its curExternal branch,
    ''' which chooses 480x270.
    ''' </summary>
    Private _FeedBackSize As InputFeedBackSizeType
    <System.ComponentModel.DisplayName("回显大小")>
    Public Property FeedBackSize() As InputFeedBackSizeType
        Get
            Return _FeedBackSize
        End Get
        Set(ByVal value As InputFeedBackSizeType)
            _FeedBackSize = value
        End Set
    End Property

    Private _PortConnected As Boolean
    <System.ComponentModel.DisplayName("端口连接")>
    Public Property PortConnected() As Boolean
        Get
            Return _PortConnected
        End Get
        Set(ByVal value As Boolean)
            _PortConnected = value
        End Set
    End Property

    Private _DecoderIPAddr As String
    Public Property DecoderIPPort() As Integer
        Get
            Return _DecoderIPPort
        End Get
        Set(ByVal value As Integer)
            _DecoderIPPort = value
        End Set
    End Property

    Private _DecoderIPPort As Integer
    Public Property DecoderUserName() As String
        Get
            Return _DecoderUserName
        End Get
        Set(ByVal value As String)
            _DecoderUserName = value
        End Set
    End Property

    Private _DecoderUserName As String

    Private _DecoderPassword As String
    Public Property DecoderPassword() As String
        Get
            Return _DecoderPassword
        End Get
        Set(ByVal value As String)
            _DecoderPassword = value
        End Set
    End Property
    Private _DecoderID As Integer
    Public Property DecoderID() As Integer
        Get
            Return _DecoderID
        End Get
        Set(ByVal value As Integer)
            _DecoderID = value
        End Set
    End Property
    Private _Frequency As Integer = 0
    Public Property Frequency() As Integer
        Get
            Return _Frequency
        End Get
        Set(ByVal value As Integer)
            _Frequency = value
        End Set
    End Property
    <System.ComponentModel.DisplayName("IP地址")>
    Public Property DecoderIPAddr() As String
        Get
            Return _DecoderIPAddr
        End Get

        Set(ByVal value As String)
            _DecoderIPAddr = value
        End Set
    End Property
    Public Sub New()
        ' Without a current external device, none of these defaults are applied and every string
        ' property stays Nothing.
        If ModuleGL.curExternal IsNot Nothing Then
            Dim lIndex As Integer
            ' The index is 1-based: with 5 inputs already counted, the new port gets 6 and the
            ' name Input6.
            lIndex = ModuleGL.curExternal.InputPortCount + 1
            FeedBackSize = InputFeedBackSizeType.Resolution_480x270
            Type = InputPortType.HI_HDMI4
            Name = "Input" & lIndex.ToString
            ' The overlay text starts as a copy of the name; later edits to Name do not update it.
            OverLapText = Name
            Dim strTemp As String
            Dim strTemp1 As String
            strTemp = Left(ModuleGL.curExternal.InputBaseMACAddr, 12)

            ' Two prefixes of different lengths are kept so that the hex suffix chosen below can
            ' be one or two digits without changing the address length.
            strTemp1 = Left(ModuleGL.curExternal.InputBaseMACAddr, 13)

            ' With InputPortCount = 5, lIndex is 6 and 5 \ 4 gives 1, so the MAC is the first 13
            ' base characters plus "1". From lIndex 65 on, the quotient is at least 16 and Hex
            ' gives two digits, so only 12 base characters are kept and the total length stays the
            ' same while the quotient is below 256. Every four consecutive inputs share one MAC
            ' suffix.
            If lIndex > 64 Then
                MACAddr = strTemp & Hex(ModuleGL.curExternal.InputPortCount \ 4)
            Else
                MACAddr = strTemp1 & Hex(ModuleGL.curExternal.InputPortCount \ 4)
            End If

            ' The sub-address starts equal to the main address; the two are stored separately and
            ' can diverge afterwards.
            SubMACAddr = MACAddr
            _DecoderIPAddr = "192.168.1.110"
            _DecoderIPPort = 6000
            _DecoderUserName = "admin"
            _DecoderPassword = "12345"
            Index = lIndex
            _PortConnected = True


        End If
    End Sub
End Class
