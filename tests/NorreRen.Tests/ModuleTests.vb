Imports Xunit

''' <summary>
''' ModuleGL's rules that the window, switch and capture jobs rest on, and its jobs that reach the
''' controller through curExternal (a listener of the test, see MatrixTests.SentToController).
''' </summary>
Public Class ModuleTests

    ''' <summary>
    ''' GetInputType's ranges name the groups of card codes that the controller reports.
    ''' </summary>
    <Fact>
    Public Sub GetInputTypeSortsTheCardCodesIntoTheirGroups()
        Dim aTypes() As ClassInputPoint.InputPortType = {ClassInputPoint.InputPortType.H_HDMI4, ClassInputPoint.InputPortType.HI_VGA4,
            ClassInputPoint.InputPortType.IP_VGA, ClassInputPoint.InputPortType.IP_CAMERA4, ClassInputPoint.InputPortType.MI_MAX}
        Dim aExpected() As InputType = {InputType.Input_HardWareNoFeedBack, InputType.Input_HardWareFeedBack, InputType.Input_IP,
            InputType.Input_IPCamera, InputType.Input_Unknown}
        curExternal.InputPoints.Clear()
        Try
            For Each aType In aTypes
                curExternal.InputPoints.Add(New ClassInputPoint With {.Type = aType})
            Next
            For i As Integer = 0 To aTypes.Length - 1
                Assert.Equal(aExpected(i), GetInputType(i))
            Next
            Assert.Equal(InputType.Input_Unknown, GetInputType(aTypes.Length))
        Finally
            curExternal.InputPoints.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' The brand of the first panel group picks the panels' power frames, sent inside the RS232
    ''' pass-through on (60 04 01) and off (60 04 00), each answered by the controller. Brands go as
    ''' their values (Ralnebex 0, GuangFengDLP 2, YangMingDLP 3), as in UsersTests.
    ''' </summary>
    <Theory>
    <InlineData(0, "D5 10 11 FF 01 09")>
    <InlineData(2, "5A FF FF 00 10 00 01 00 00 00 00 00 00 00 11 5A 5A FF FF 00 10 00 01 00 00 00 00 00 00 00 11 5A")>
    <InlineData(3, "02 04 FF FF 50 57 52 57 30 31 00 00 00 00 03")>
    Public Sub PowerOnOffPanelsSendsTheBrandsFramesThroughRS232(ByVal Brand As Integer, ByVal Frames As String)
        Dim aOld As classPanelGroup = CurPanelGroup.PanelGroup(0)
        CurPanelGroup.PanelGroup(0) = New classPanelGroup With {.PanelBrand = CType(Brand, classPanelGroup.enumPanelID)}
        Try
            Dim aSent() As Byte = MatrixTests.SentToController(Sub() PowerOnOffPanels(True))
            Assert.Equal(MatrixTests.Hex("7E 08 00 00 60 04 01 14 " & Frames & " 7E 08 00 00 60 04 00 15"), aSent)
        Finally
            CurPanelGroup.PanelGroup(0) = aOld
        End Try
    End Sub

    ''' <summary>
    ''' DownConfigureAll: the address form (64 03, 00 for 5-bit columns), one 64 04 frame per panel
    ''' (count, position, PanelID, resolution), then the panels' background image on (61 05 FFFF 01).
    ''' </summary>
    <Fact>
    Public Sub DownConfigureAllSendsAddressesPanelsAndImageOn()
        Dim aOld As classPanelGroup = CurPanelGroup.PanelGroup(0)
        CurPanelGroup.PanelGroup(0) = New classPanelGroup With {.Col = 2, .Row = 1, .HorAddress4 = False}
        curExternal.OutputPoints.Add(New ClassOutputPoint With {.PanelID = &H11, .Resolution = ClassOutputPoint.OutputResolutionType.Resolution_1920_1080})
        curExternal.OutputPoints.Add(New ClassOutputPoint With {.PanelID = &H12, .Resolution = ClassOutputPoint.OutputResolutionType.Resolution_1366_768})
        curExternal.BackImgOn = True
        Try
            Using New TestFolder()
                Dim aDone As Boolean
                Dim aSent() As Byte = MatrixTests.SentToController(Sub() aDone = DownConfigureAll())
                Assert.True(aDone)
                Assert.Equal(MatrixTests.Hex("7E 08 00 00 64 03 00 12 7E 0B 00 00 64 04 02 01 11 01 F9 7E 0B 00 00 64 04 02 02 12 00 F8 " &
                                             "7E 0A 00 00 61 05 FF FF 01 12"), aSent)
            End Using
        Finally
            curExternal.BackImgOn = False
            curExternal.OutputPoints.Clear()
            CurPanelGroup.PanelGroup(0) = aOld
        End Try
    End Sub

    ''' <summary>
    ''' An LED file that cannot be opened (here a folder of that name) leaves ClassLED as it is:
    ''' reading and writing return without an exception.
    ''' </summary>
    <Fact>
    Public Sub LedFileThatCannotBeOpenedIsLeftAlone()
        Using New TestFolder()
            IO.Directory.CreateDirectory(LEDFile)
            ReadLedScene()
            WriteLedScene()
        End Using
    End Sub
End Class
