' Lets the user sort camera records into a tree of named groups, and edit those records in a grid
' bound to the shared CurIPCLists object. On load, the tree is rebuilt from the XML root that
' CurIPCLists holds, and the grid's ItemsSource is bound to its IPCLists collection. The buttons
' add or remove groups, pull cameras from curDecoder into the list, copy grid rows into the
' selected group, and bulk-edit user name, password or port. Several handlers create CurIPCLists
' if it is missing and then rebind the grid. Tree edits are handed back to CurIPCLists only when
' the page unloads.
Imports DevComponents.WPF.Controls
Imports Microsoft.VisualBasic
Imports System.Windows.Interop
Imports System
Imports Microsoft.Win32
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports System.Drawing.Graphics
Imports System.IO
Imports System.Data.SqlClient
Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Data
Imports System.Xml

' ReSharper disable once RedundantExtendsListEntry
Partial Public Class PageDecoder
    Inherits Page

    ''' <summary>
    ''' This one Binding is reapplied after every bulk edit. Any handler that creates CurIPCLists
    ''' must replace it, because the instance made in Loaded keeps whatever Source it was given
    ''' there, which may be Nothing.
    ''' </summary>
    Private mIPCBinding As New Binding

    ''' <summary>
    ''' Walks the XML subtree depth-first, so the tree's nesting matches the XML nesting. Every
    ''' child element must carry Description, Type and Name attributes, because reading .Value on a
    ''' missing attribute throws. Description becomes the visible header, Type goes into Tag (which
    ''' later tells groups from "IPC" leaves), and Name is kept as the node's key.
    ''' </summary>
    Private Sub FillIPCList(ByVal ParentNode As AdvTreeNode, ByVal mXMLNode As XmlNode) 
        If (mXMLNode.HasChildNodes) Then
            For i As Integer = 0 To mXMLNode.ChildNodes.Count - 1
                Dim mNode = New AdvTreeNode()
                mNode.Header = mXMLNode.ChildNodes(i).Attributes("Description").Value
                mNode.Tag = mXMLNode.ChildNodes(i).Attributes("Type").Value

                mNode.Name = mXMLNode.ChildNodes(i).Attributes("Name").Value

                ParentNode.Items.Add(mNode)
                ' The recursion stops at elements with no children, since HasChildNodes is then
                ' False.
                FillIPCList( mNode, mXMLNode.ChildNodes(i))
            Next
        End If
    End Sub

    Private Sub PageDecoder_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Only the root's direct children are built here; FillIPCList handles every deeper level.
        ' When CurIPCLists or its root is Nothing, the tree starts empty, but the binding below is
        ' still set up.
        If (CurIPCLists IsNot Nothing) Then
            If (CurIPCLists.IPCRootNode IsNot Nothing)
                For i As Integer = 0 To CurIPCLists.IPCRootNode.ChildNodes.Count - 1
                    Dim mNode = New AdvTreeNode()
                    mNode.Header = CurIPCLists.IPCRootNode.ChildNodes(i).Attributes("Description").Value
                    mNode.Tag = CurIPCLists.IPCRootNode.ChildNodes(i).Attributes("Type").Value

                    mNode.Name = CurIPCLists.IPCRootNode.ChildNodes(i).Attributes("Name").Value

                    AdvTreeIPC.Items.Add(mNode)
                    FillIPCList(mNode, CurIPCLists.IPCRootNode.ChildNodes(i))
                Next
            End If
        End If

        ' The binding's Source is the CurIPCLists instance present at load (or the one the page
        ' creates later), and the same Binding object is reused whenever the grid is rebound.
        mIPCBinding.Source = CurIPCLists
        mIPCBinding.Path = new PropertyPath("IPCLists")

        ' DataContext is set to curDecoder, but ItemsSource comes from the explicit Source on
        ' mIPCBinding, not from this context.
        AdvGridIPC.DataContext = curDecoder

        BindingOperations.SetBinding(AdvGridIPC, AdvTabularControl.ItemsSourceProperty, mIPCBinding)
    End Sub

    Private Sub BtnDel_Click(sender As Object, e As RoutedEventArgs) Handles BtnDel.Click
        ' Picks which node to select after the removal: the previous sibling first, then the next
        ' sibling. If neither exists, the first top-level item is chosen at the end of the method.
        Dim mItemnode = CType(AdvTreeIPC.SelectedItem, AdvTreeNode)
        If mItemnode Is Nothing Then
            Exit Sub
        End If
        Dim mNext As AdvTreeNode = Nothing
        If mItemnode.PreviousNode IsNot Nothing then
            mNext = mItemnode.PreviousNode
        elseif  mItemnode.NextNode IsNot Nothing Then
            mNext = mItemnode.NextNode
        elseif  mItemnode.ParentNode Is Nothing Then
            mNext = mItemnode.NextNode

        End If
        If classServer.LanguageChiness Then
            ' Confirmation is asked only when the node has children, because removing it also
            ' drops every nested group and camera. A leaf is removed without asking. If the user
            ' declines, the node stays, but selection still moves to mNext.
            If (mItemnode.HasItems = True) Then
                If ShowMetroDlg("删除", "分组：" & mItemnode.Header.toString & "和下面的所有分组都将删除，确定？", "确定",
                                 FindResource("NO").ToString) Then
                    AdvTreeIPC.Remove(mItemnode)
                End If
            Else
                AdvTreeIPC.Remove(mItemnode)
            End If
        Else
            If (mItemnode.HasItems = True) Then
                If ShowMetroDlg("Remove the ", "Group：" & mItemnode.Header.toString & " and all the Groups of it", "Sure", "Cancel") Then
                    AdvTreeIPC.Remove(mItemnode)
                End If
            Else
                AdvTreeIPC.Remove(mItemnode)
            End If
        End If

        ' The neighbour was captured before removal, because afterwards the removed node's sibling
        ' links can no longer be used to find it.
        If ( mNext IsNot Nothing)
            mNext.IsSelected = True
        elseif  (AdvTreeIPC.HasItems()) then
            mNext = CType(AdvTreeIPC.Items(0), AdvTreeNode)
            mNext.IsSelected = True
        End If
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As RoutedEventArgs) Handles BtnAdd.Click
        Dim mNode As AdvTreeNode
        Dim mNewNode As New AdvTreeNode()
        mNewNode.Header = "未命名"
        ' Name gets "T" plus the current file time as a key, and Tag "Folder" marks it as a group,
        ' so BtnLoad will accept cameras into it.
        mNewNode.Name = "T"+DateAndTime.Now.ToFileTime.ToString
        mNewNode.Tag = "Folder"
        mNode = mNewNode
        If classServer.LanguageChiness = False Then
            mNode.Header = "NoName"
        End If

        ' The new group becomes a sibling of the selected node (added to that node's parent), not
        ' a child of it. It goes to the top level when nothing is selected or the selected node is
        ' already top-level. The old selection is cleared.
        Dim mAddedNode = CType(AdvTreeIPC.SelectedItem, AdvTreeNode)
        If (mAddedNode Is Nothing) Then
            AdvTreeIPC.Items.Add(mNode)
        Else
            mAddedNode.IsSelected = False
            mAddedNode = mAddedNode.ParentNode
            If mAddedNode IsNot Nothing then
                mAddedNode.Items.Add(mNode)
            Else
                AdvTreeIPC.Items.Add(mNode)
            End If
        End If
    End Sub

    Private Sub PageDecoder_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Tree edits reach CurIPCLists only here, through SaveIPCLists, with LoadIPCLists run
        ' right after it. When CurIPCLists is Nothing, the edits are not kept.
        If (CurIPCLists IsNot Nothing) Then
            CurIPCLists.SaveIPCLists(AdvTreeIPC)
            CurIPCLists.LoadIPCLists()
        End If
    End Sub

    Private Sub BtnAddCamera_Click(sender As Object, e As RoutedEventArgs) Handles BtnAddCamera.Click
        ' When no list exists yet, a new one is created together with a new Binding, so the grid
        ' points at the new list and not at the Nothing source captured on load.
        If (CurIPCLists Is Nothing) Then
            CurIPCLists = New ClassIPCLists
            mIPCBinding = New Binding("IPCLists") With {.Source = CurIPCLists}
        End If

        Dim Dlg As New WinIPC()
        Dlg.ShowDialog()
        ' Clearing and then setting the same binding makes the grid read IPCLists again, so
        ' records added by the dialog show up.
        BindingOperations.ClearBinding(Me.AdvGridIPC, DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty)
        BindingOperations.SetBinding(Me.AdvGridIPC, DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mIPCBinding)
    End Sub

    Private Sub BtnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles BtnRefresh.Click
        If (curDecoder Is Nothing) Then
            Exit Sub
        End If

        ' When CurIPCLists is created here, the binding is applied at once. An existing list is
        ' already bound, so new records appear through that binding.
        Dim mCameras = curDecoder.GetCameras
        If (CurIPCLists Is Nothing) Then
            CurIPCLists = New ClassIPCLists
            mIPCBinding = New Binding("IPCLists") With {.Source = CurIPCLists}
            BindingOperations.SetBinding(Me.AdvGridIPC, DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mIPCBinding)
        End If

        If (mCameras IsNot Nothing) Then
            For i As Integer = 0 To mCameras.Count - 1
                Dim sArray As String() = mCameras(i).ip.Split("."c)
                ' Missing parts are read as empty ones, which become 192 below.
                If sArray.Length < 4 Then sArray = (mCameras(i).ip + "...").Split("."c)

                For j As Integer = 0 To 3
                    Try
                        Byte.Parse(sArray(j))
                    Catch excep As Exception
                        sArray(j) = "192"
                        mCameras(i).ip = sArray(0).ToString + "." + sArray(1).ToString + "." + sArray(2).ToString + "." + sArray(3).ToString
                    End Try
                Next
            Next

            Dim mNewCameras As New List(Of WSQCamera)
            Dim iCout As Long
            Dim mNode As ClassIPCNode

            ' One timestamp is taken for the whole batch, and the loop index is added to it, so
            ' that every new record in this refresh gets a different "T…" key.
            iCout = Now.ToFileTime

            For i As Integer = 0 To mCameras.Count - 1
                mCameras(i).ip = Trim(mCameras(i).ip)

                Dim j As Integer

                ' Removes duplicates by trimmed address, keeping the first camera seen for each
                ' one. When no match is found, the For loop leaves j equal to mNewCameras.Count,
                ' and that is the test used below.
                For j = 0 To mNewCameras.Count - 1
                    If (mCameras(i).ip = mNewCameras(j).ip) Then
                        Exit For
                    End If
                Next

                If (j = mNewCameras.Count) Then
                    mNewCameras.Add(mCameras(i))
                End If
            Next

            For i As Integer = 0 To mNewCameras.Count - 1
                ' Each unique camera becomes an Onvif record at position 0,0 with fixed default
                ' credentials. The records are added to the existing list with no check against
                ' records it already holds, so refreshing twice adds the same addresses again.
                mNode = New ClassIPCNode

                mNode.IPAddr = mNewCameras(i).ip
                mNode.Protocol = IPC_Type.Onvif
                mNode.Name = "IP_" + mNewCameras(i).ip
                mNode.Port = mNewCameras(i).port
                mNode.Key = "T" + (iCout + i).ToString
                mNode.XPos = 0.0
                mNode.YPos = 0.0
                mNode.UserPassword = "12345"
                mNode.UserName = "admin"

                CurIPCLists.IPCLists.Add(mNode)
            Next
        End If
    End Sub

    Private Sub BtnLoad_Click(sender As Object, e As RoutedEventArgs) Handles BtnLoad.Click
        If (classServer.LanguageChiness) Then
            ' Both language branches stop when no list exists, and show the same message in the
            ' current language.
            If (CurIPCLists Is Nothing) Then
                ShowMetroDlg(FindResource("ERROR").ToString, "系统中没有解码器，无法进行检查","确定", Nothing)
                exit Sub
            End If
        Else
            If (CurIPCLists Is Nothing) Then
                ShowMetroDlg("Error", "No Decoder", "Sure",Nothing)
                exit sub
            end if

        End If


        If AdvGridIPC.SelectedItems.Count <= 0 then
            Exit Sub
        End If
        ' Uses the grid indexes of the first and last selected items and covers every row between
        ' them inclusive, including rows between them that are not selected. The BtnModify
        ' handlers use the same range.
        Dim iStart = AdvGridIPC.IndexFromItem(AdvGridIPC.SelectedItems.First) 
        Dim iStop = AdvGridIPC.IndexFromItem(AdvGridIPC.SelectedItems.Last) 
        Dim mSelect  = CType(AdvTreeIPC.SelectedItem, AdvTreeNode)

        If  mSelect IsNot Nothing then
            ' Cameras can be added only under a group. A node tagged "IPC" is a camera leaf and is
            ' skipped. Each copied leaf shows the record's Name and keeps its Key as the node
            ' Name, so the tree refers to records by key.
            If mSelect.Tag <> "IPC" Then
                For k As Integer = iStart  To iStop
                    Dim mNode As AdvTreeNode

                    ' Skips indexes past the end of IPCLists, in case the grid holds rows the list
                    ' does not.
                    If (k < CurIPCLists.IPCLists.Count) Then
                        mNode = New AdvTreeNode
                        mNode.Header = CurIPCLists.IPCLists.Item(k).Name
                        mNode.Name = CurIPCLists.IPCLists.Item(k).Key
                        mNode.Tag = "IPC"

                        mSelect.Items.Add(mNode)
                    End If
                Next
            End If
        End If

    End Sub

    Private Sub BtnModifyUser_Click(sender As Object, e As RoutedEventArgs) Handles BtnModifyUser.Click
        Dim mInputDlg As New WinInput
        If (classServer.LanguageChiness) Then
            If (CurIPCLists Is Nothing) Then
                ShowMetroDlg(FindResource("ERROR").ToString, "系统中没有解码器，无法进行检查","确定", Nothing)
                exit Sub
            End If
        Else
            If (CurIPCLists Is Nothing) Then
                ShowMetroDlg("Error", "No Decoder", "Sure",Nothing)
                exit sub
            end if
        End If
        If AdvGridIPC.SelectedItems.Count <= 0 then
            Exit Sub
        End If
        If (classServer.LanguageChiness) Then
            mInputDlg.message = "请输入用户名："
        Else
            mInputDlg.message = "Please Input The UserName："
        End If

        mInputDlg.ShowDialog()
        ' Input is trimmed, and an empty result, including a closed or cancelled dialog, leaves
        ' every record unchanged.
        Dim sUser = Trim(mInputDlg.Text)
        If  (sUser <> "") then
            Dim iStart = AdvGridIPC.IndexFromItem(AdvGridIPC.SelectedItems.First) 
            Dim iStop = AdvGridIPC.IndexFromItem(AdvGridIPC.SelectedItems.Last) 
            For k As Integer = iStart  To iStop
                If (k < CurIPCLists.IPCLists.Count) Then
                    CurIPCLists.IPCLists.Item(k).UserName = sUser
                End If
            Next
            ' The records are changed in place, so the binding is reset to make the grid show the
            ' new values.
            BindingOperations.ClearBinding(Me.AdvGridIPC, DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty)
            BindingOperations.SetBinding(Me.AdvGridIPC, DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mIPCBinding)
        End If
    End Sub

    Private Sub BtnModifyPassword_Click(sender As Object, e As RoutedEventArgs) Handles BtnModifyPassword.Click
        Dim mInputDlg As New WinInput
        If (classServer.LanguageChiness) Then
            If (CurIPCLists Is Nothing) Then
                ShowMetroDlg(FindResource("ERROR").ToString, "系统中没有解码器，无法进行检查","确定", Nothing)
                exit Sub
            End If
        Else
            If (CurIPCLists Is Nothing) Then
                ShowMetroDlg("Error", "No Decoder", "Sure",Nothing)
                exit sub
            end if
        End If
        If AdvGridIPC.SelectedItems.Count <= 0 then
            Exit Sub
        End If

        If (classServer.LanguageChiness) Then
            mInputDlg.Message = "请输入用户密码："
        Else
            mInputDlg.Message = "Please Input The Password："
        End If


        mInputDlg.ShowDialog()
        ' Like the user-name change, this applies the trimmed text to every row in the
        ' first-to-last selection range, and an empty input changes nothing.
        Dim sPassword = Trim(mInputDlg.Text)
        If  (sPassword <> "") then
            Dim iStart = AdvGridIPC.IndexFromItem(AdvGridIPC.SelectedItems.First)
            Dim iStop = AdvGridIPC.IndexFromItem(AdvGridIPC.SelectedItems.Last)
            For k As Integer = iStart  To iStop
                If (k < CurIPCLists.IPCLists.Count) Then
                    CurIPCLists.IPCLists.Item(k).UserPassword = sPassword
                End If
            Next
            BindingOperations.ClearBinding(Me.AdvGridIPC, DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty)
            BindingOperations.SetBinding(Me.AdvGridIPC, DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mIPCBinding)
        End If
    End Sub

    Private Sub BtnModifyPort_Click(sender As Object, e As RoutedEventArgs) Handles BtnModifyPort.Click
        Dim mInputDlg As New WinInput
        If (classServer.LanguageChiness) Then
            If (CurIPCLists Is Nothing) Then
                ShowMetroDlg(FindResource("ERROR").ToString, "系统中没有解码器，无法进行检查", "确定", Nothing)
                exit Sub
            End If
        Else
            If (CurIPCLists Is Nothing) Then
                ShowMetroDlg("Error", "No Decoder", "Sure", Nothing)
                exit sub
            end if
        End If

        If AdvGridIPC.SelectedItems.Count <= 0 then
            Exit Sub
        End If

        If (classServer.LanguageChiness) Then
            mInputDlg.Message = "请输入端口号："
        Else
            mInputDlg.message = "Please Input The Port："
        End If

        mInputDlg.ShowDialog()
        Dim InputPort As Integer
        Dim InputStr = Trim(mInputDlg.Text)

        If InputStr <> "" Then
            ' The range check uses CDbl, so fractional input passes it. CInt then rounds to the
            ' nearest even value on ties, so "80.6" gives 81 and "80.5" gives 80. Input outside
            ' 0–65535 or not numeric shows an error and changes no record.
            If IsNumeric(InputStr) AndAlso CDbl(InputStr) >= 0 AndAlso CDbl(InputStr) <= 65535
                InputPort = CInt (InputStr)
                Dim iStart = AdvGridIPC.IndexFromItem(AdvGridIPC.SelectedItems.First)
                Dim iStop = AdvGridIPC.IndexFromItem(AdvGridIPC.SelectedItems.Last)
                For k As Integer = iStart  To iStop
                    If (k < CurIPCLists.IPCLists.Count) Then
                        CurIPCLists.IPCLists.Item(k).Port= InputPort
                    End If
                Next
                BindingOperations.ClearBinding(Me.AdvGridIPC, DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty)
                BindingOperations.SetBinding(Me.AdvGridIPC, DevComponents.WPF.Controls.AdvTabularControl.ItemsSourceProperty, mIPCBinding)
            Else
                If (classServer.LanguageChiness) Then
                    ShowMetroDlg(FindResource("ERROR").ToString, "输入的必须为数字", "确定", Nothing)
                Else
                    ShowMetroDlg("Error", "Please Input Number", "Sure", Nothing)
                End If
            End If
        End If
    End Sub
End Class
