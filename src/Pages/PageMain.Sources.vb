' Builds the page's source tree (mNetSignal) and scene tree (mListScenes) from the global device
' state in ModuleGL. FillSourceSignal drives the work: InitWinpCAPData first brings the capture
' object's input points in line with the external configuration, then input tiles, cloud scenes,
' the IPC list and the matrices are added in that order. The input tiles take their live bitmaps
' from CurWinpCAP, so the capture sync has to come before them. FillIPCNodeList mirrors an XML
' tree into nodes, and FillMatrixTree replaces MatrixSceneArea on every call. The click handlers
' wired here store the current matrix and input in ModuleGL for the shared selection handlers to
' use.
#Region "Imports"

Imports System.Windows.Threading
Imports System.Xml
Imports NorreRen.ClassLanguages
Imports System.Environment
Imports System.Runtime.Serialization.Formatters.Binary

Imports Microsoft.Win32
Imports DevComponents.WPF.Controls
Imports DevComponents
Imports System.Windows.Media.Media3D
Imports System.Windows.Controls.Primitives




Imports System.Threading.Thread
Imports System.Windows.Ink


Imports System.Windows.Interop

Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

#End Region

Partial Public Class PageMain
    Inherits Page

    ''' <summary>
    ''' Win32 list box message that asks for the item under a given client point.
    ''' </summary>
    Private Const LB_ITEMFROMPOINT = &H1A9

    ''' <summary>
    ''' Size of every source tile built here: signal, IPC and matrix inputs. Scene tiles use a
    ''' literal width of 240, which matches LIST_SOURCE_WIDTH.
    ''' </summary>
    Private Const LIST_SOURCE_HEIGHT As Integer = 54
    Private Const LIST_SOURCE_WIDTH As Integer = 240

#Region "Properties && Variant"

    '当前选中的Window窗口索引，与ClassInPort对象的Index等效

    Private mCurSceneWin As ControlScene  '被鼠标点击的场景名称窗口，类型为右键菜单窗口

    Private mBackGround As Brush '与Backgound复制，用于页面规划模式时使用


    ' Get the last selected advtree node.
    Public WithEvents mSelAdvTreeNode As AdvTreeNode

#End Region

#Region "UI  Common use"

    ''' <summary>
    ''' Set by FillSourceSignal only when an IPC exists. While it is set, local input tiles go under
    ''' it instead of the top of mNetSignal.
    ''' </summary>
    Private mLocalRootNode As AdvTreeNode
    Private waitWindow As winWaite

    '每个场景一个节点

    Private recyIndex As Integer

#End Region

#Region "Other"


    ''' <summary>
    ''' Used by FillSourceSignal only when mPanelBacks is Nothing. Otherwise every entry of
    ''' mPanelBacks is set instead.
    ''' </summary>
    Public WithEvents mCurPanelBack As PanelBackground
    Private WithEvents mPanelBacks As List(Of PanelBackground)
    Private WithEvents mPanelBack As PanelBackground '当前激活的PanelBackgound

    Private WithEvents mPanelContain As TransitioningSelector

#End Region

#Region "场景循环控制"
    ' 场景轮询                                                               

#End Region

    Public curSelAdvtreeNode As AdvTreeNode

    Private sv As ScrollViewer
    Private mScrollViews As List(Of ScrollViewer)

#Region "Matrix"
    ''' <summary>
    ''' Root node of the matrix scenes in mListScenes, holding one child per shown matrix.
    ''' FillMatrixTree removes it and builds it anew on every call.
    ''' </summary>
    Private MatrixSceneArea As AdvTreeNode       '远程Matrix个数

    Private curMatrixSceneArea As AdvTreeNode
#End Region


    Private sceneIsSelected As Boolean  '记录当前是否有场景被鼠标选定

    ''' <summary>
    ''' Makes CurWinpCAP mirror curExternal's input points, with main and sub MAC, type, feedback
    ''' size and multicast MACs for IP inputs. Receiving is paused during the rebuild and restarted
    ''' afterwards.
    ''' </summary>
    Private Sub InitWinpCAPData()
        Try
            ' Without feedback images, CurWinpCAP is neither created nor changed, so the tiles
            ' built later fall back to type icons unless it already exists.
            If Not ModuleGL.curExternal.FeedbackImageExist Then Exit Sub
            Dim buf(12) As Byte
            Dim submac(6) As Byte
            Dim tmp As Long
            If ModuleGL.CurWinpCAP Is Nothing Then ModuleGL.CurWinpCAP = New ClassWinpCAP
            ' With 8 inputs, a capture object holding 9 points is kept as it is. One holding 8
            ' points has receiving stopped, gets 100 ms to settle, and is then cleared.
            If ModuleGL.CurWinpCAP.InputPointCount <> (ModuleGL.curExternal.InputPortCount + 1) Then
                ModuleGL.CurWinpCAP.ResetAllWinCapBGReceive(True)
                Sleep(100)
                ModuleGL.CurWinpCAP.ClearInputPoints()
            End If

            ModuleGL.CurWinpCAP.ExternalType = ModuleGL.curExternal.ExternalType
            ' Points are added only when fewer are held than there are inputs. ExternalType above
            ' is updated either way.
            If ModuleGL.CurWinpCAP.InputPointCount < ModuleGL.curExternal.InputPortCount Then
                For tmp = 0 To (ModuleGL.curExternal.InputPortCount - 1)
                    ' buf has indices 0 to 12. Bytes 6 to 11 are overwritten with the first six
                    ' bytes of the sub MAC before the buffer is passed to AddInputPoint.
                    ModuleGL.MACToBytes(ModuleGL.curExternal.InputPoints(tmp).MACAddr, buf)
                    ModuleGL.MACToBytes(ModuleGL.curExternal.InputPoints(tmp).SubMACAddr, submac)
                    For k As Integer = 0 To 5
                        buf(6 + k) = submac(k)
                    Next
                    ModuleGL.CurWinpCAP.AddInputPoint(ModuleGL.curExternal.InputPoints(tmp).Type, ModuleGL.curExternal.InputPoints(tmp).FeedBackSize, buf)

                    ' The switcher's multicast MACs are written to CurWinpCAP.InputPoints(tmp).
                    ' This relies on the points being added in the same order as curExternal's
                    ' inputs.
                    If GetInputType(tmp) = InputType.Input_IP Then
                        ModuleGL.CurSwitcher.AddInputPort(ModuleGL.curExternal.InputPoints(tmp).Index, ModuleGL.curExternal.InputPoints(tmp).SubIndex,
                                                      ModuleGL.curExternal.InputPoints(tmp).MACAddr, ModuleGL.curExternal.InputPoints(tmp).SubMACAddr)
                        ModuleGL.MACToBytes(ModuleGL.CurSwitcher.GetInputMultiCastMainMACAddr(tmp), ModuleGL.CurWinpCAP.InputPoints(tmp).MulticastMainMACAddr)
                        ModuleGL.MACToBytes(ModuleGL.CurSwitcher.GetInputMultiCastSubMACAddr(tmp), ModuleGL.CurWinpCAP.InputPoints(tmp).MulticastSubMACAddr)
                    End If
                Next
                ' Six slots are copied from curExternal, so the arrays on both sides need at least
                ' six entries.
                For tmp = 0 To 5
                    ModuleGL.CurWinpCAP.IntranetInputUse(tmp) = ModuleGL.curExternal.IntranetInputUse(tmp)
                    ModuleGL.CurWinpCAP.NIXWinpCAPIndex(tmp) = ModuleGL.curExternal.NIXWinpCAPIndex(tmp)
                    ModuleGL.CurWinpCAP(tmp) = ModuleGL.curExternal(tmp)
                Next

                ' Receiving restarts only after every point and slot has been set.
                ModuleGL.CurWinpCAP.ResetAllWinCapBGReceive(False)
            End If
        Catch ex As Exception
            ' Any failure is shown and then swallowed, so FillSourceSignal goes on with whatever
            ' state CurWinpCAP is left in.
            MsgBox(ex.Message & ex.StackTrace)
        End Try

    End Sub

#Region "Signal"

    ''' <summary>
    ''' Rebuilds the source tree and, unless SourceOnly is set, the cloud scene list. Each part runs
    ''' in turn, and a failure in one does not skip the IPC and matrix steps that follow.
    ''' </summary>
    Private Sub FillSourceSignal(Optional ByVal SourceOnly As Boolean = False)
        Try
            InitWinpCAPData()
            ' Clearing the tree drops the old tiles along with the handlers attached to them, so
            ' nothing is added twice.
            mNetSignal.Items.Clear()
            If ModuleGL.curExternal.IPCExist Then
                mLocalRootNode = New AdvTreeNode With {.Header = "本地信号"}
                If ModuleGL.classServer.LanguageChiness Then
                    mLocalRootNode.Header = "本地信号"
                Else
                    mLocalRootNode.Header = "Local Input"
                End If
                mNetSignal.Items.Add(mLocalRootNode)
            End If

            For tmp As Integer = 0 To ModuleGL.curExternal.InputPortCount - 1
                If GetInputType(tmp) = InputType.Input_IP Then
                    ' The last two hex digits of an IP input's MAC decide visibility. For
                    ' "…:3B", 0x3B = 59 is odd, so the input is skipped. For "…:3A", 58 is
                    ' shown. A tail that is not hex makes CInt throw, and the catch below then
                    ' reports it and abandons the rest of the fill.
                    Dim macTail As String = Right(ModuleGL.curExternal.InputPoints(tmp).MACAddr, 2)
                    Dim macValue As Integer = CInt("&h" & macTail)
                    If (macValue And 1) <> 0 Then Continue For
                End If

                Dim signalSourceWin As New SourceWin
                signalSourceWin.Width = LIST_SOURCE_WIDTH
                signalSourceWin.Height = LIST_SOURCE_HEIGHT
                signalSourceWin.WinIndex = CUInt(tmp)
                signalSourceWin.MainText = ModuleGL.curExternal.InputPoints(tmp).Name
                signalSourceWin.ContentText = ModuleGL.curExternal.InputPoints(tmp).OverLapText
                signalSourceWin.InputIndex = ModuleGL.curExternal.InputPoints(tmp).Index
                ' A capture object gives every tile its live bitmap whatever the port type.
                ' Without one, AV, VGA and HDMI/DP types get a fixed icon, and any other type gets
                ' no image.
                If ModuleGL.CurWinpCAP IsNot Nothing Then
                    signalSourceWin.Source = ModuleGL.CurWinpCAP.GetWriteableBitmap(tmp)
                ElseIf ModuleGL.curExternal.InputPoints(tmp).Type = ClassInputPoint.InputPortType.H_AV4 Or ModuleGL.curExternal.InputPoints(tmp).Type = ClassInputPoint.InputPortType.HI_AV4 Or ModuleGL.curExternal.InputPoints(tmp).Type = ClassInputPoint.InputPortType.IP_CAMERA4 Then
                    Dim avBmi As New BitmapImage
                    avBmi.BeginInit()
                    avBmi.UriSource = New Uri("/Images/AV.png", UriKind.Relative)
                    avBmi.EndInit()
                    signalSourceWin.Source = avBmi
                ElseIf ModuleGL.curExternal.InputPoints(tmp).Type = ClassInputPoint.InputPortType.H_VGA4 Or ModuleGL.curExternal.InputPoints(tmp).Type = ClassInputPoint.InputPortType.HI_VGA4 Then
                    Dim vgaBmi As New BitmapImage
                    vgaBmi.BeginInit()
                    vgaBmi.UriSource = New Uri("/Images/VGA.png", UriKind.Relative)
                    vgaBmi.EndInit()
                    signalSourceWin.Source = vgaBmi
                ElseIf ModuleGL.curExternal.InputPoints(tmp).Type = ClassInputPoint.InputPortType.H_HDMI4 Or ModuleGL.curExternal.InputPoints(tmp).Type = ClassInputPoint.InputPortType.HI_HDMI4 Or ModuleGL.curExternal.InputPoints(tmp).Type = ClassInputPoint.InputPortType.H_DP2 Then
                    Dim hdmiBmi As New BitmapImage
                    hdmiBmi.BeginInit()
                    hdmiBmi.UriSource = New Uri("/Images/HDMI.png", UriKind.Relative)
                    hdmiBmi.EndInit()
                    signalSourceWin.Source = hdmiBmi
                End If

                Dim signalNode As New AdvTreeNode With {.Header = signalSourceWin}
                ' Tag holds the position in InputPoints as text, not the input's Index value.
                signalNode.Tag = tmp.ToString()
                If mLocalRootNode IsNot Nothing Then
                    mLocalRootNode.Items.Add(signalNode)
                Else
                    mNetSignal.Items.Add(signalNode)
                End If
                ' The same selection handler serves local inputs, IPC cameras and matrix inputs.
                AddHandler signalNode.PreviewMouseDown, AddressOf mSelAdvTreeNode_PreviewMouseDown
            Next

            ' Every panel background starts out showing the first input.
            If ModuleGL.curExternal.InputPortCount > 0 Then
                If mPanelBacks IsNot Nothing Then
                    For Each panelBack As PanelBackground In mPanelBacks
                        ' The first input's Index is taken as one-based, so Index 1 gives
                        ' window 0. An Index of 0 makes CUInt(-1) throw, which the catch below
                        ' reports.
                        panelBack.SourceWinIndex = CUInt(ModuleGL.curExternal.InputPoints(0).Index - 1)
                        If ModuleGL.CurWinpCAP IsNot Nothing Then
                            panelBack.Source = ModuleGL.CurWinpCAP.InputPoints(0).mWriteableBitmaps
                        End If
                    Next
                Else
                    mCurPanelBack.SourceWinIndex = CUInt(ModuleGL.curExternal.InputPoints(0).Index - 1)
                    If ModuleGL.CurWinpCAP IsNot Nothing Then
                        mCurPanelBack.Source = ModuleGL.CurWinpCAP.InputPoints(0).mWriteableBitmaps
                    End If
                End If
            End If

            ' FillSourceSignal(True) refreshes only the sources and leaves the cloud scene area as
            ' it is.
            If Not SourceOnly Then
                SourceSceneArea.Header = FindResource("YUNTUSCENE").ToString()
                mListScenes.Items.Add(SourceSceneArea)
                ' Filled again on every InitPageMain, so the old tiles go first.
                SourceSceneArea.Items.Clear()
                For tmp As Integer = 0 To ModuleGL.CurScenes.SceneList.Count - 1
                    Dim sceneControl As New ControlScene
                    Dim sceneBmi As New BitmapImage
                    sceneControl.Description = ModuleGL.CurScenes.SceneList(tmp).Name
                    sceneControl.Frequency = ModuleGL.CurScenes.SceneList(tmp).Frequency
                    sceneControl.Width = 240
                    sceneControl.SceneNo = ModuleGL.CurScenes.SceneList(tmp).SceneNo
                    sceneControl.SceneType = "云图"
                    sceneControl.Selected = ModuleGL.CurScenes.SceneList(tmp).Checked
                    sceneBmi.BeginInit()
                    ' OnLoad decodes the whole image at EndInit, so the file is not read again
                    ' later.
                    sceneBmi.CacheOption = BitmapCacheOption.OnLoad
                    ' Picture is appended to the working directory with no separator in between,
                    ' so it has to start with one. For example, "\Scenes\1.png" after "C:\App"
                    ' gives "C:\App\Scenes\1.png".
                    sceneBmi.UriSource = New Uri(Environment.CurrentDirectory & ModuleGL.CurScenes.SceneList(tmp).Picture, UriKind.Absolute)
                    sceneBmi.EndInit()
                    sceneControl.Source = sceneBmi
                    AddHandler sceneControl.PreviewMouseDown, AddressOf mSceneControl_PreviewMouseDown
                    SourceSceneArea.Items.Add(sceneControl)
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message & ex.StackTrace)
        End Try

        ' This step runs even if the signal or scene fill above failed.
        Try
            ' The IPC list is added only when one has been loaded. Its errors get their own dialog
            ' about illegal characters.
            If ModuleGL.CurIPCLists IsNot Nothing Then
                FillAdvTree(mNetSignal)
            End If
        Catch ex As Exception
            If ModuleGL.classServer.LanguageChiness Then
                ModuleGL.ShowMetroDlg(FindResource("ERROR").ToString(), "IPC列表存在非法字符，请返回修正", "确定", Nothing)
            Else
                ModuleGL.ShowMetroDlg("Error", "Some Illegal Characters", "Sure", Nothing)
            End If
        End Try

        ' Called outside any Try, so an exception raised here reaches the caller of
        ' FillSourceSignal.
        FillMatrixTree(mNetSignal)
    End Sub

#End Region

#Region "IPC List"

    ''' <summary>
    ''' Walks the XML depth first. Each child element becomes a node under ParentNode, and its own
    ''' children go under that node.
    ''' </summary>
    Private Sub FillIPCNodeList(ByVal ParentNode As AdvTreeNode, ByVal mXMLNode As XmlNode)

        If mXMLNode.HasChildNodes Then

            For tmp As Integer = 0 To mXMLNode.ChildNodes.Count - 1

                Dim tmpNode As New AdvTreeNode
                ' A child without a Type, Name or Description attribute gets Nothing from
                ' Attributes, so the .Value call throws. Nothing here catches it.
                tmpNode.Tag = mXMLNode.ChildNodes(tmp).Attributes("Type").Value
                tmpNode.Name = mXMLNode.ChildNodes(tmp).Attributes("Name").Value
                ' Only IPC entries get a camera tile and a selection handler. Any other type is
                ' shown as plain Description text, grouping the nodes below it.
                If tmpNode.Tag = "IPC" Then
                    Dim camerasourcewin As New SourceWin
                    camerasourcewin.MainText = mXMLNode.ChildNodes(tmp).Attributes("Description").Value
                    camerasourcewin.ContentText = mXMLNode.ChildNodes(tmp).Attributes("IpAddr").Value

                    camerasourcewin.Width = LIST_SOURCE_WIDTH
                    camerasourcewin.Height = LIST_SOURCE_HEIGHT
                    camerasourcewin.Tag = "IPC"
                    Dim bgbmi As New BitmapImage
                    bgbmi.BeginInit()
                    bgbmi.UriSource = New Uri("/Images/GunCamera.png", UriKind.Relative)
                    bgbmi.EndInit()
                    camerasourcewin.Source = bgbmi
                    tmpNode.Header = camerasourcewin
                    AddHandler tmpNode.PreviewMouseDown, AddressOf mSelAdvTreeNode_PreviewMouseDown

                Else
                    tmpNode.Header = mXMLNode.ChildNodes(tmp).Attributes("Description").Value
                End If


                ParentNode.Items.Add(tmpNode)
                ' The node is added to its parent before its children are filled in.
                FillIPCNodeList(tmpNode, mXMLNode.ChildNodes(tmp))

            Next

        End If
    End Sub

#End Region

#Region "Matrix Tree"

    ''' <summary>
    ''' Adds each shown matrix to the source tree, its inputs as source tiles (Tag "Matrix"), and
    ''' its scenes to a node of its own under MatrixSceneArea in the scene tree. Pressing an input
    ''' sets curMatrixIndex and curMatrixInputIndex (0-based) before mSelAdvTreeNode_PreviewMouseDown
    ''' runs; pressing a scene sets curMatrixIndex, which the scene menus use with the scene's
    ''' position in its node.
    ''' </summary>
    Private Sub FillMatrixTree(ByVal mAdvTree As AdvTree)
        ' FillSourceSignal(True) leaves the scene tree as it is, so the old matrix scenes go first.
        If MatrixSceneArea IsNot Nothing Then mListScenes.Items.Remove(MatrixSceneArea)
        ' A new node on every call, so scenes removed from curMatrixs also disappear from the
        ' tree.
        MatrixSceneArea = New AdvTreeNode With {.FontSize = 14}
        If ModuleGL.classServer.LanguageChiness Then
            MatrixSceneArea.Header = "矩阵预案"
        Else
            MatrixSceneArea.Header = "Matrix Scene"
        End If

        For tmp As Integer = 0 To ModuleGL.curMatrixs.curMatrixs.Count - 1
            Dim aMatrix = ModuleGL.curMatrixs.curMatrixs(tmp)
            ' A hidden matrix is left out of both trees, but the indices stored on click still
            ' count it. If matrix 0 is hidden, pressing the next one sets curMatrixIndex to 1.
            If Not aMatrix.Show Then Continue For
            ' Each lambda captures these per-iteration copies rather than the loop variable, so
            ' every node keeps its own matrix and input number.
            Dim matrixIndex As Integer = tmp
            Dim matrixNode As New AdvTreeNode With {.Header = aMatrix.MatrixName}
            For inputIndex As Integer = 0 To aMatrix.MatrixInput.Count - 1
                Dim matrixInputIndex As Integer = inputIndex
                Dim matrixSourceWin As New SourceWin
                matrixSourceWin.Width = LIST_SOURCE_WIDTH
                matrixSourceWin.Height = LIST_SOURCE_HEIGHT
                If ModuleGL.classServer.LanguageChiness Then
                    matrixSourceWin.MainText = "输入" & (inputIndex + 1).ToString()
                Else
                    matrixSourceWin.MainText = "Input " & (inputIndex + 1).ToString()
                End If
                matrixSourceWin.ContentText = aMatrix.MatrixName
                ' No input of the controller: a double-click opens nothing.
                matrixSourceWin.InputIndex = -1
                Dim inputNode As New AdvTreeNode With {.Header = matrixSourceWin, .Tag = "Matrix"}
                AddHandler inputNode.PreviewMouseDown, Sub(sender As Object, e As MouseButtonEventArgs)
                                                           ModuleGL.curMatrixIndex = matrixIndex
                                                           ModuleGL.curMatrixInputIndex = matrixInputIndex
                                                       End Sub
                AddHandler inputNode.PreviewMouseDown, AddressOf mSelAdvTreeNode_PreviewMouseDown
                matrixNode.Items.Add(inputNode)
            Next
            mAdvTree.Items.Add(matrixNode)

            ' A scene node is added for every shown matrix, even one without scenes.
            Dim sceneNode As New AdvTreeNode With {.Header = aMatrix.MatrixName}
            For Each aScene In aMatrix.Scene
                Dim sceneControl As New ControlScene
                sceneControl.SceneType = "矩阵"
                sceneControl.SceneNo = aScene.SceneNo
                sceneControl.Description = aScene.SceneName
                sceneControl.Width = 240
                AddHandler sceneControl.PreviewMouseDown, Sub(sender As Object, e As MouseButtonEventArgs)
                                                              ModuleGL.curMatrixIndex = matrixIndex
                                                          End Sub
                AddHandler sceneControl.PreviewMouseDown, AddressOf mSceneControl_PreviewMouseDown
                sceneNode.Items.Add(sceneControl)
            Next
            MatrixSceneArea.Items.Add(sceneNode)
        Next

        ' MatrixSceneArea appears only when at least one matrix is shown.
        If MatrixSceneArea.Items.Count > 0 Then mListScenes.Items.Add(MatrixSceneArea)
    End Sub

#End Region

End Class
