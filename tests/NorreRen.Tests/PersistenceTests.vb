Imports System.IO
Imports Xunit

''' <summary>
''' The files the program keeps in its working folder: each is saved by one instance and loaded
''' by a fresh one, as on the next start. The classes fix their file name when they are created,
''' so every instance is made inside the test's folder.
''' </summary>
Public Class PersistenceTests

    ''' <summary>
    ''' Saves two scenes, creates the layout and picture files for one of them, and checks that a
    ''' fresh ClassScenes loads back only that scene, with its five saved fields intact.
    ''' </summary>
    <Fact>
    Public Sub ScenesLoadBackThoseWhoseLayoutAndPictureExist()
        Using aFolder As New TestFolder()
            Dim aScenes As New ClassScenes
            aScenes.AddScene(New ClassScenes.Scene With {.SceneNo = 7, .Frequency = 60, .Checked = True, .Name = "Hall", .Picture = "\Scene\10007.png"})
            aScenes.AddScene(New ClassScenes.Scene With {.SceneNo = 8})
            Assert.True(aScenes.SaveScenes())
            ' Scene 7 has its layout and picture; scene 8 has neither (nor a Picture name, which
            ' saves as an empty one) and is dropped on load.
            File.WriteAllBytes(aFolder.Path & "\Scene\10007.bin", {})
            ' Both files are empty: the load is satisfied by their existence, not by their
            ' contents.
            File.WriteAllBytes(aFolder.Path & "\Scene\10007.png", {})

            Dim aLoaded As New ClassScenes
            Assert.True(aLoaded.LoadScenes())
            Dim aScene As ClassScenes.Scene = Assert.Single(aLoaded.SceneList)
            ' Joining the fields puts all five in one assertion; the picture path comes back
            ' exactly as saved, leading backslash included.
            Assert.Equal("7 60 True Hall \Scene\10007.png", String.Join(" ", aScene.SceneNo, aScene.Frequency, aScene.Checked, aScene.Name, aScene.Picture))
        End Using
    End Sub

    ''' <summary>
    ''' Round-trips one window with every field set and one with only WinID, then checks both on the
    ''' fresh instance.
    ''' </summary>
    <Fact>
    Public Sub WindowsLoadBackWithTheirRecycleList()
        Using New TestFolder()
            Dim aWindows As New ClassWindows
            aWindows.AddWindow(New ClassWindows.Window With {.WinID = 3, .Index = 2, .UserZIndex = 4, .Input = 5, .SubInput = 1, .PanelGroupID = 1,
                                                             .Left = 10, .Top = 20, .Width = 300, .Height = 200, .LeftTop = &H11, .RightBottom = &H23,
                                                             .WinFixed = True, .HasPartWindow = True, .PartWindowLeft = 0.25, .PartWindowSizeYData = 0.5,
                                                             .RecycleInternal = 30, .URL = "rtsp://cam", .RecycleLists = New List(Of Integer) From {3, 5, 9}})
            aWindows.AddWindow(New ClassWindows.Window With {.WinID = 4})
            Assert.True(aWindows.SaveWindows())

            Dim aLoaded As New ClassWindows
            Assert.True(aLoaded.LoadWindows())
            Assert.Equal(2, aLoaded.WindowList.Count)
            ' WindowList(0) is the first window added, so LoadWindows keeps the order in which
            ' SaveWindows wrote them.
            Dim aWin As ClassWindows.Window = aLoaded.WindowList(0)
            ' LeftTop &H11 and RightBottom &H23 appear here in decimal as 17 and 35, and the
            ' recycle list 3, 5, 9 comes back in its order as "3,5,9".
            Assert.Equal("3 2 4 5 1 1 10 20 300 200 17 35 True True 0.25 0.5 30 rtsp://cam 3,5,9",
                         String.Join(" ", aWin.WinID, aWin.Index, aWin.UserZIndex, aWin.Input, aWin.SubInput, aWin.PanelGroupID,
                                     aWin.Left, aWin.Top, aWin.Width, aWin.Height, aWin.LeftTop, aWin.RightBottom, aWin.WinFixed,
                                     aWin.HasPartWindow, aWin.PartWindowLeft, aWin.PartWindowSizeYData, aWin.RecycleInternal, aWin.URL,
                                     String.Join(",", aWin.RecycleLists)))
            ' A window without URL or recycle list comes back with empty ones.
            Assert.Equal("", aLoaded.WindowList(1).URL)
            Assert.Empty(aLoaded.WindowList(1).RecycleLists)
        End Using
    End Sub

    ''' <summary>
    ''' Saves one 4 x 2 group, yet the loaded list holds two groups, with the saved one at index 1.
    ''' </summary>
    <Fact>
    Public Sub PanelGroupsLoadBack()
        Using New TestFolder()
            Dim aPanels As New classPanelGroups
            aPanels.PanelGroup.Add(New classPanelGroup With {.Col = 4, .Row = 2, .StartCode = 1, .HorAddress4 = False, .SingleImage = False,
                                                             .panelResolution = ClassOutputPoint.OutputResolutionType.Resolution_1366_768,
                                                             .PanelBrand = classPanelGroup.enumPanelID.YangMingDLP, .Description = "West"})
            Assert.True(aPanels.SavePanels())

            Dim aLoaded As New classPanelGroups
            Assert.True(aLoaded.LoadPanels())
            Assert.Equal(2, aLoaded.PanelGroup.Count)
            ' 17 is the saved 4 x 2 group's 8 panels plus 9, the panel count of a default 3 x 3
            ' group as used in the test below.
            Assert.Equal(17, aLoaded.PanelCount)
            Dim aGroup As classPanelGroup = aLoaded.PanelGroup(1)
            Assert.Equal("4 2 1 False False Resolution_1366_768 YangMingDLP West",
                         String.Join(" ", aGroup.Col, aGroup.Row, aGroup.StartCode, aGroup.HorAddress4, aGroup.SingleImage,
                                     aGroup.panelResolution, aGroup.PanelBrand, aGroup.Description))
        End Using
    End Sub

    ''' <summary>
    ''' Panels count from 0 along each row of three, so panel 4 is 1 * 3 + 1; with 4-bit columns a
    ''' row adds 16, giving 17 + 16 + 1 = 34.
    ''' </summary>
    <Fact>
    Public Sub PanelIDStepsRowsBy16Or32FromStartCode()
        Dim aGroup As New classPanelGroup
        ' 3 x 3 from 17 with 4-bit columns: panel 4 is row 1, column 1.
        Assert.Equal(34, aGroup.PanelID(4))
        ' Panel 9 lies past the last of the nine panels (0 to 8), and PanelID gives 65535 for it.
        Assert.Equal(65535, aGroup.PanelID(9))
        aGroup.HorAddress4 = False
        ' With 5-bit columns a row adds 32: panel 8 is row 2, column 2, so 17 + 2 * 32 + 2 = 83.
        Assert.Equal(17 + 64 + 2, aGroup.PanelID(8))
    End Sub

    ''' <summary>
    ''' The file holds one camera at the top level and one nested two areas deep, so the load must
    ''' walk the whole tree.
    ''' </summary>
    <Fact>
    Public Sub IPCListLoadsCamerasAtAnyDepth()
        Using aFolder As New TestFolder()
            ' As SaveIPCLists writes it: UTF-8, no declaration, one element per area or camera.
            File.WriteAllText(aFolder.Path & "\IPCList.xml",
                "<IPCLists>" &
                "<IPCT1 Description=""Gate"" Name=""T1"" Type=""IPC"" IpAddr=""127.0.0.1"" Port=""554"" UserName=""admin"" Password=""pw"" Protocol=""5"" StreamAddr=""media"" XPos=""1.5"" YPos=""2"" />" &
                "<区域0 Description=""Hall"" Name=""A0"" Type=""Folder""><区域0 Description=""Floor"" Name=""A1"" Type=""Folder"">" &
                "<IPCT2 Description=""Door"" Name=""T2"" Type=""IPC"" IpAddr=""127.0.0.2"" Port=""80"" UserName=""u"" Password="""" Protocol=""0"" StreamAddr="""" XPos=""0"" YPos=""3.25"" />" &
                "</区域0></区域0></IPCLists>")

            Dim aLists As New ClassIPCLists
            Assert.True(aLists.LoadIPCLists())
            ' Only elements of Type IPC become nodes, keyed by their Name attribute and in
            ' document order; the area elements A0 and A1 are not listed.
            Assert.Equal({"T1", "T2"}, aLists.IPCLists.Select(Function(aNode) aNode.Key))
            Dim aCam As ClassIPCNode = aLists.GetIPCNodeByKey("T2")
            ' Description is read into Name, the empty password and stream address leave double
            ' spaces in the joined string, and Protocol 0 reads back as Onvif.
            Assert.Equal("Door 127.0.0.2 80 u  Onvif  0 3.25",
                         String.Join(" ", aCam.Name, aCam.IPAddr, aCam.Port, aCam.UserName, aCam.UserPassword, aCam.Protocol, aCam.StreamAddr, aCam.XPos, aCam.YPos))
            ' Protocol 5 in the file reads back as RTSP.
            Assert.Equal(ModuleWSQDecoder.IPC_Type.RTSP, aLists.GetIPCNodeByKey("T1").Protocol)
        End Using
    End Sub

    <Fact>
    Public Sub DecodersLoadBackWithSplitModesAndCameras()
        Using New TestFolder()
            Dim aDecoders As New ClassDecoder
            Dim aPoint As New ClassDecoderPoint With {.Position = 2, .IpAddr = "127.0.0.1", .Port = 8000, .Mask = "255.255.255.0", .GateWay = "",
                                                      .UserName = "admin", .UserPassword = "12345"}
            aPoint.SplitMode(1) = 4
            aPoint.Port2CameraSource(3) = "T2"
            aPoint.Port4CameraSource(15) = "T9"
            aDecoders.AddDecoder(aPoint)
            Assert.True(aDecoders.SaveDecoders())

            Dim aLoaded As New ClassDecoder
            Assert.True(aLoaded.LoadDecoders())
            Dim aBack As ClassDecoderPoint = Assert.Single(aLoaded.WSQDecoders)
            ' SplitMode comes back with four entries, the unset ones as 1; the empty gateway
            ' leaves a double space; index 15 of Port4CameraSource survives the round trip.
            Assert.Equal("2 127.0.0.1 8000 255.255.255.0  admin 12345 1,4,1,1 T2 T9",
                         String.Join(" ", aBack.Position, aBack.IpAddr, aBack.Port, aBack.Mask, aBack.GateWay, aBack.UserName, aBack.UserPassword,
                                     String.Join(",", aBack.SplitMode), aBack.Port2CameraSource(3), aBack.Port4CameraSource(15)))
        End Using
    End Sub

    ''' <summary>
    ''' Octets above 127 (200 in the address and the last field, 128 in the mask, 254 in the
    ''' gateway) pass the address check, since that call gets as far as the native library.
    ''' </summary>
    <Fact>
    Public Sub SetNetParaTakesHighOctetsAndRefusesMalformedAddresses()
        Dim aDecoder As New ModuleWSQDecoder.WSQDecoder
        ' A valid address gets as far as the native decoder library, which is missing here.
        Assert.Throws(Of DllNotFoundException)(Sub() aDecoder.WSQSetNetPara(0, "192.168.1.200", "255.255.255.128", "192.168.1.254", 8000, "8.8.8.200"))
        ' An address of only three parts fails the check with a plain Exception whose message is
        ' "IP Address Invalid", raised before the native library is reached.
        Assert.Equal("IP Address Invalid", Assert.Throws(Of Exception)(Sub() aDecoder.WSQSetNetPara(0, "192.168.1", "", "", 8000, "")).Message)
    End Sub
End Class
