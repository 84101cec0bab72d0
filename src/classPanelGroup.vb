''' <summary>
''' Describes one rectangular group of display panels: its Row by Col size, the address code of its
''' top-left panel, whether panel addresses keep the column in 4 or 5 low bits, and the brand and
''' resolution of its panels. PanelCount and the default indexer compute from the current field
''' values, so changing Row, Col, StartCode or HorAddress4 takes effect in them at once.
''' ClassOutputPoint and classPanelGroups both read these same properties.
''' </summary>
Public Class classPanelGroup

    Private _Row As Integer
    Public Property [Row]() As Integer
        Get
            Return _Row
        End Get
        Set(ByVal value As Integer)
            _Row = value
        End Set
    End Property
    Private _Col As Integer
    Public Property [Col]() As Integer
        Get
            Return _Col
        End Get
        Set(ByVal value As Integer)
            _Col = value
        End Set
    End Property
    Private _StartCode As Integer
    Public Property StartCode() As Integer
        Get
            Return _StartCode
        End Get
        Set(ByVal value As Integer)
            _StartCode = value
        End Set
    End Property
    Private _SingleImage As Boolean
    Public Property SingleImage() As Boolean
        Get
            Return _SingleImage
        End Get
        Set(ByVal value As Boolean)
            _SingleImage = value
        End Set
    End Property
    ''' <summary>
    ''' True by default, both here and in the constructor, so new groups use 4-bit column addresses.
    ''' </summary>
    Private _HorAddress4 As Boolean = True
    Public Property HorAddress4() As Boolean
        Get
            Return _HorAddress4
        End Get
        Set(ByVal value As Boolean)
            _HorAddress4 = value
        End Set
    End Property
    Private _PanelBrand As enumPanelID

    Public Enum enumPanelID
        Odin
        ''' <summary>
        ''' Ralnebex is an alias of Odin with the same value, so a saved brand cannot tell the two
        ''' apart.
        ''' </summary>
        Ralnebex = Odin
        Foxconn
        GuangFengDLP
        YangMingDLP
    End Enum

    Public Property PanelBrand() As enumPanelID
        Get
            Return _PanelBrand
        End Get
        Set(ByVal value As enumPanelID)
            _PanelBrand = value
        End Set
    End Property
    Private _panelResolution As ClassOutputPoint.OutputResolutionType
    Public Property panelResolution() As ClassOutputPoint.OutputResolutionType
        Get
            Return _panelResolution
        End Get
        Set(ByVal value As ClassOutputPoint.OutputResolutionType)
            _panelResolution = value
        End Set
    End Property

    Public ReadOnly Property PanelCount() As Integer
        Get
            ' Computed each time from Row and Col rather than stored, so it is 0 whenever either
            ' one is 0.
            Return Row * Col
        End Get
    End Property


    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set

    End Property

    ''' <summary>
    ''' Takes a zero-based panel position in row-major order and returns that panel's packed
    ''' address. Index 4 of the default 3x3 group gives column 1 and row 1, shifted to 16, so 17 +
    ''' 16 + 1 = 34.
    ''' </summary>
    Default Public ReadOnly Property PanelID(ByVal Index As Integer) As Integer

        Get
            If Index < PanelCount Then
                Dim colIndex As Integer
                colIndex = (Index Mod Col)
                Dim rowIndex As Integer
                ' Index minus its column is an exact multiple of Col, so the floating-point
                ' division converts back to an integer without rounding.
                rowIndex = ((Index - colIndex) / Col)
                If Me.HorAddress4 Then
                    rowIndex <<= 4
                Else
                    rowIndex <<= 5
                End If

                Return StartCode + rowIndex + colIndex
            Else
                ' Any position at or past PanelCount returns 65535 instead of an address.
                Return 65535
            End If
        End Get
    End Property

    Sub New()
        _Row = 3
        _Col = 3
        ' Under the 4-bit split, 17 is row 1 and column 1, so the default 3x3 group covers
        ' addresses 17 to 19, 33 to 35 and 49 to 51.
        _StartCode = 17
        _HorAddress4 = True
        _PanelBrand = enumPanelID.Odin
        _Description = "No Name"
        _SingleImage = True
        _panelResolution = ClassOutputPoint.OutputResolutionType.Resolution_1920_1080

    End Sub


End Class
