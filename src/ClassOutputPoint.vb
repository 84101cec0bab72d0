''' <summary>
''' Holds the settings of one display output and, when constructed with a current external device,
''' places it on the video wall in ModuleGL.CurPanelGroup. The constructor numbers the output one
''' past curExternal.OutputPoints.Count and walks the panel groups in list order to find the group
''' whose panels cover that number. It copies that group's resolution and turns the output's
''' position inside the group into a PanelID that packs a row and a column address. The resulting
''' PanelID equals classPanelGroup's indexer for the same panel taken zero-based.
''' </summary>
Public Class ClassOutputPoint


    Private _Index As Integer
    <System.ComponentModel.DisplayName("输出编号")>
    <DevComponents.WPF.Controls.NumericEditorSettings(MinValue:=1, MaxValue:=255, EnforceMinMax:=True, Precision:=1, IsButtonHighlightedOnMouseOver:=True, Increment:=1, IsInCellEditingEnabled:=True, StringFormat:="N0")>
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property

    ''' <summary>
    ''' NVRMicro..NVRSmall and ActData_HDMI..EncoderDVI are compared with an input's Type: they
    ''' stand on the distributed inputs (IP_AV..IP_HDMI) and the inputs with feedback (HI_AV4..HI_HDMI4).
    ''' </summary>
    Enum OutputPortType
        H_HDMI2 = &H90
        IP_HDMI = &H80
        NVRMicro = ClassInputPoint.InputPortType.IP_AV
        NVRSmall = ClassInputPoint.InputPortType.IP_HDMI
        ActData_HDMI = ClassInputPoint.InputPortType.HI_AV4
        EncoderDVI = ClassInputPoint.InputPortType.HI_HDMI4
        Out_MAX = &HFFFF
    End Enum

    ''' <summary>
    ''' Resolution_1366_768 is value 0, so any output whose resolution the constructor does not set
    ''' reads as 1366x768.
    ''' </summary>
    Enum OutputResolutionType
        Resolution_1366_768 = 0
        Resolution_1920_1080 = 1
    End Enum
    Private _Type As OutputPortType
    <System.ComponentModel.DisplayName("输出类型")>
    Public Property Type() As OutputPortType
        Get
            Return _Type
        End Get
        Set(ByVal value As OutputPortType)
            _Type = value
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
    Private _PanelID As Integer
    <DevComponents.WPF.Controls.NumericEditorSettings(MinValue:=1, MaxValue:=255, EnforceMinMax:=True, Precision:=1, IsButtonHighlightedOnMouseOver:=True, Increment:=1, IsInCellEditingEnabled:=True, StringFormat:="N0")>
    <System.ComponentModel.DisplayName("屏幕编号")>
    Public Property PanelID() As Integer
        Get
            Return _PanelID
        End Get
        Set(ByVal value As Integer)
            _PanelID = value
        End Set
    End Property

    Private _Resolution As OutputResolutionType
    <System.ComponentModel.DisplayName("分辨率")>
    Public Property Resolution() As OutputResolutionType
        Get
            Return _Resolution
        End Get
        Set(ByVal value As OutputResolutionType)
            _Resolution = value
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

    Private _Description As String
    <System.ComponentModel.DisplayName("描述")>
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property


    Public Sub New()
        'we need to check output point index 
        ' and auto set the Resolution type
        If ModuleGL.curExternal IsNot Nothing Then
            Dim lPanelGroupIndex = 0
            Dim lPanelCountIndex = 0
            Dim lOutputStartIndex = 0
            ' The new output's 1-based number; it is assumed not to be counted in OutputPoints
            ' yet.
            lOutputStartIndex = ModuleGL.curExternal.OutputPoints.Count + 1
            If ModuleGL.CurPanelGroup IsNot Nothing Then
                ' Running totals of PanelCount pick the first group whose cumulative count reaches
                ' the number. With groups of 9 and 4 panels, output 11 exceeds 9 but fits within
                ' 13, so it takes the second group's resolution. Past the last group, Resolution
                ' stays at its default.
                For lPanelGroupIndex = 0 To ModuleGL.CurPanelGroup.PanelGroup.Count - 1
                    lPanelCountIndex = lPanelCountIndex + ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).PanelCount
                    If lOutputStartIndex <= lPanelCountIndex Then
                        'top
                        Resolution = ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).panelResolution
                        Exit For
                    End If
                Next
            Else
                ' With no panel groups at all, the output defaults to full HD and PanelID stays 0.
                Resolution = ClassOutputPoint.OutputResolutionType.Resolution_1920_1080
            End If

            Dim lTopHorAddr As Integer
            Dim lTopVerAddr As Integer

            Dim lStartCode As Integer
            Dim lRowIndex As Integer
            Dim lColIndex As Integer
            Type = OutputPortType.H_HDMI2
            SubIndex = 1
            MACAddr = ModuleGL.curExternal.OutputBaseMACAddr
            ' The sub-address is a fixed placeholder, unlike the main address, which is copied
            ' from the device base.
            SubMACAddr = "0000-0000-0000"
            ' Index and Description must be taken here, because the loop below rewrites
            ' lOutputStartIndex into a position inside one group.
            Index = lOutputStartIndex

            Description = lOutputStartIndex.ToString
            If ModuleGL.CurPanelGroup IsNot Nothing Then
                For lPanelGroupIndex = 0 To ModuleGL.CurPanelGroup.PanelGroup.Count - 1
                    ' Subtracting each earlier group's count leaves a 1-based position within the
                    ' matching group; this reaches the same group as the cumulative test above.
                    If lOutputStartIndex > ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).PanelCount Then
                        lOutputStartIndex = lOutputStartIndex - ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).PanelCount
                    Else
                        'top
                        lStartCode = ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).StartCode
                        ' StartCode is split into a row part and a column part. With HorAddress4
                        ' the column takes the low 4 bits, otherwise the low 5, and the same split
                        ' is used to repack the result.
                        If ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).HorAddress4 Then
                            lTopHorAddr = lStartCode >> 4
                            lTopVerAddr = lStartCode And 15
                        Else
                            lTopHorAddr = lStartCode >> 5
                            lTopVerAddr = lStartCode And 31
                        End If
                        ' A Mod result of 0 means the last column, so column positions run 1..Col
                        ' rather than 0..Col-1.
                        lColIndex = lOutputStartIndex Mod ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).Col
                        If lColIndex = 0 Then lColIndex = ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).Col
                        lRowIndex = (lOutputStartIndex - lColIndex) \ ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).Col
                        lTopHorAddr = lTopHorAddr + lRowIndex
                        ' Both indices are 1-based, so the column offset drops one and the row
                        ' offset, already zero-based from the division, is added as is.
                        lTopVerAddr = lTopVerAddr + lColIndex - 1
                        If ModuleGL.CurPanelGroup.PanelGroup(lPanelGroupIndex).HorAddress4 Then
                            ' For a 3x3 group with StartCode 17 and 4-bit columns, output 5 gives
                            ' row 1 and column 1 from 17, column index 2 and row index 1, hence
                            ' row 2 and column 2 and PanelID 34. The indexer gives the same 34 for
                            ' zero-based index 4.
                            PanelID = (lTopHorAddr << 4) + lTopVerAddr
                        Else
                            PanelID = (lTopHorAddr << 5) + lTopVerAddr
                        End If
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
End Class
