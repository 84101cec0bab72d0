' Holds one decoder card's settings as plain properties over backing fields: network address,
' port, mask, gateway, DNS, login, an ID, a FreeChannel value, a SplitMode list and four
' PortNCameraSource lists. The constructor sizes every list property, so callers can index into
' them straight after construction without adding entries first.
Imports System.ComponentModel
Public Class ClassDecoderPoint

    Private _Position As Integer
    ''' <summary>
    ''' With EnforceMinMax set, the numeric editor keeps Position between 1 and 255, in steps of 1
    ''' and shown with no decimals. The setter itself stores any integer, so code that assigns
    ''' Position directly is not held to that range.
    ''' </summary>
    <DisplayName("卡编号")>
    <DevComponents.WPF.Controls.NumericEditorSettings(Increment:=1, EnforceMinMax:=True, MinValue:=1, MaxValue:=255, StringFormat:="N0", Precision:=1, IsButtonHighlightedOnMouseOver:=True, IsInCellEditingEnabled:=True)>
    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(ByVal value As Integer)
            _Position = value
        End Set
    End Property
    Private _IpAddr As String
    Public Property IpAddr() As String
        Get
            Return _IpAddr
        End Get
        Set(ByVal value As String)
            _IpAddr = value
        End Set
    End Property
    Private _Port As Integer
    ''' <summary>
    ''' EnforceMinMax is not given here, unlike Position, so the 1 to 1000000 range is only passed
    ''' to the editor as settings; the setter stores any integer it receives.
    ''' </summary>
    <DisplayName("端口号")>
    <DevComponents.WPF.Controls.NumericEditorSettings(Increment:=1, MinValue:=1, MaxValue:=1000000, StringFormat:="N0", Precision:=1, IsButtonHighlightedOnMouseOver:=True, IsInCellEditingEnabled:=True)>
    Public Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value
        End Set
    End Property

    Private _Mask As String
    Public Property Mask() As String
        Get
            Return _Mask
        End Get
        Set(ByVal value As String)
            _Mask = value
        End Set
    End Property
    Private _GateWay As String
    Public Property GateWay() As String
        Get
            Return _GateWay
        End Get
        Set(ByVal value As String)
            _GateWay = value
        End Set
    End Property
    Private _DNS As String
    Public Property DNS() As String
        Get
            Return _DNS
        End Get
        Set(ByVal value As String)
            _DNS = value
        End Set
    End Property
    Private _UserName As String
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property
    Private _UserPassword As String
    Public Property UserPassword() As String
        Get
            Return _UserPassword
        End Get
        Set(ByVal value As String)
            _UserPassword = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at -1 rather than 0, so code reading ID gets -1 until something assigns a value.
    ''' </summary>
    Private _ID As Integer = -1
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the stored list itself, so changes made through it alter this object.
    ''' Assigning a new list replaces it outright, and the four-entry size set up in New is not kept
    ''' for the new list.
    ''' </summary>
    Private _SplitMode As List(Of Integer)
    Public Property SplitMode() As List(Of Integer)
        Get
            Return _SplitMode
        End Get
        Set(ByVal value As List(Of Integer))
            _SplitMode = value
        End Set
    End Property
    ''' <summary>
    ''' Like SplitMode, the list is shared by reference. Replacing it through the setter drops the
    ''' 16 slots made in New.
    ''' </summary>
    Private _Port1CameraSource As List(Of String)
    Public Property Port1CameraSource() As List(Of String)
        Get
            Return _Port1CameraSource
        End Get
        Set(ByVal value As List(Of String))
            _Port1CameraSource = value
        End Set
    End Property
    Private _Port2CameraSource As List(Of String)
    Public Property Port2CameraSource() As List(Of String)
        Get
            Return _Port2CameraSource
        End Get
        Set(ByVal value As List(Of String))
            _Port2CameraSource = value
        End Set
    End Property
    Private _Port3CameraSource As List(Of String)
    Public Property Port3CameraSource() As List(Of String)
        Get
            Return _Port3CameraSource
        End Get
        Set(ByVal value As List(Of String))
            _Port3CameraSource = value
        End Set
    End Property
    Private _Port4CameraSource As List(Of String)
    Public Property Port4CameraSource() As List(Of String)
        Get
            Return _Port4CameraSource
        End Get
        Set(ByVal value As List(Of String))
            _Port4CameraSource = value
        End Set
    End Property
    Private _FreeChannel As Integer = 0
    Public Property FreeChannel() As Integer
        Get
            Return _FreeChannel
        End Get
        Set(ByVal value As Integer)
            _FreeChannel = value
        End Set
    End Property
    ''' <summary>
    ''' Fills the list properties so that indexes 0 to 3 of SplitMode and 0 to 15 of each
    ''' camera-source list are valid as soon as the object exists.
    ''' </summary>
    Public Sub New()

        Me.SplitMode = New List(Of Integer)
        ' ii runs 0 To 3 inclusive, so SplitMode ends with four entries, each 1.
        For ii = 0 To 3
            Me.SplitMode.Add(1)
        Next

        Me.Port1CameraSource = New List(Of String)
        Me.Port2CameraSource = New List(Of String)
        Me.Port3CameraSource = New List(Of String)
        Me.Port4CameraSource = New List(Of String)
        ' 0 To 15 inclusive gives 16 passes. Each pass appends one empty string to every list, so
        ' all four lists end with 16 entries of equal length.
        For ii = 0 To 15
            Me.Port1CameraSource.Add("")
            Me.Port2CameraSource.Add("")
            Me.Port3CameraSource.Add("")
            Me.Port4CameraSource.Add("")
        Next
    End Sub
End Class
