' Keeps the program's IPC entries in an ObservableCollection and moves them to and from
' IPCList.xml in the current directory. LoadIPCLists reads the file, keeps its first node as
' IPCRootNode and walks every level, with FillIPCList recursing into deeper children, turning each
' element whose Type attribute is IPC into a ClassIPCNode. SaveIPCLists goes the other way: it
' walks an AdvTree of nodes, with AddTree recursing, and writes one element per tree node, looking
' up each IPC node's connection details in IPCLists by Key. IPCLists must therefore already hold
' an entry for every IPC node in the tree before saving.
Imports System.Xml
Imports System.Collections.ObjectModel
Imports DevComponents.WPF.Controls
Public Class ClassIPCLists
    Dim mXmlTextWriter As XmlTextWriter
    ''' <summary>
    ''' Built once when the object is created, so a later change of current directory does not move
    ''' the file this object loads and saves.
    ''' </summary>
    Dim mFilePath As String = System.Environment.CurrentDirectory & "\" & "IPCList.xml"
    Public Property IPCRootNode As XmlNode = Nothing
    Public Property IPCLists As New ObservableCollection(Of ClassIPCNode)
    ''' <summary>
    ''' Depth-first walk. For each child it first adds the child if it is an IPC element, then
    ''' descends into it, so IPC entries land in IPCLists in document order. Every child must carry
    ''' a Type attribute, because the indexer yields Nothing for a missing name and .Value then
    ''' throws; IPC elements also need every attribute read below.
    ''' </summary>
    Private Sub FillIPCList(mXMLNode As XmlNode)
        If mXMLNode.HasChildNodes Then
            For ii = 0 To mXMLNode.ChildNodes.Count - 1
                If mXMLNode.ChildNodes(ii).Attributes("Type").Value = "IPC" Then
                    Dim mIPCNode As New ClassIPCNode
                    ' Description holds the tree header text written by save and becomes Name. The
                    ' Name attribute holds the tree node's Name and becomes Key, which is what
                    ' save matches entries on.
                    mIPCNode.Name = mXMLNode.ChildNodes(ii).Attributes("Description").Value
                    mIPCNode.Key = mXMLNode.ChildNodes(ii).Attributes("Name").Value
                    mIPCNode.IPAddr = mXMLNode.ChildNodes(ii).Attributes("IpAddr").Value
                    mIPCNode.Port = mXMLNode.ChildNodes(ii).Attributes("Port").Value
                    mIPCNode.UserName = mXMLNode.ChildNodes(ii).Attributes("UserName").Value
                    mIPCNode.UserPassword = mXMLNode.ChildNodes(ii).Attributes("Password").Value
                    mIPCNode.Protocol = CType(mXMLNode.ChildNodes(ii).Attributes("Protocol").Value, IPC_Type)
                    mIPCNode.XPos = mXMLNode.ChildNodes(ii).Attributes("XPos").Value
                    mIPCNode.YPos = mXMLNode.ChildNodes(ii).Attributes("YPos").Value
                    mIPCNode.StreamAddr = mXMLNode.ChildNodes(ii).Attributes("StreamAddr").Value
                    IPCLists.Add(mIPCNode)
                End If
                FillIPCList(mXMLNode.ChildNodes(ii))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns False without touching IPCLists or IPCRootNode when the file is missing. Otherwise
    ''' it rebuilds the list from every level of the file: the root's children are handled here and
    ''' deeper levels by FillIPCList, so each element is visited once. A parse error or a missing
    ''' attribute throws to the caller instead of returning False.
    ''' </summary>
    Public Function LoadIPCLists() As Boolean
        If System.IO.File.Exists(mFilePath) Then
            Dim xmlNew As XmlDocument = New XmlDocument()
            xmlNew.Load(mFilePath)
            ' FirstChild is the root element here because SaveIPCLists never calls
            ' WriteStartDocument, so no XML declaration comes before the root in a file it wrote.
            IPCRootNode = xmlNew.FirstChild
            ' Cleared only after Load has parsed the file, so a parse error leaves the previous
            ' list in place.
            IPCLists.Clear()
            For ii = 0 To IPCRootNode.ChildNodes.Count - 1
                If IPCRootNode.ChildNodes(ii).Attributes("Type").Value = "IPC" Then
                    Dim mIPCNode As New ClassIPCNode
                    mIPCNode.Name = IPCRootNode.ChildNodes(ii).Attributes("Description").Value
                    mIPCNode.Key = IPCRootNode.ChildNodes(ii).Attributes("Name").Value
                    mIPCNode.IPAddr = IPCRootNode.ChildNodes(ii).Attributes("IpAddr").Value
                    mIPCNode.Port = IPCRootNode.ChildNodes(ii).Attributes("Port").Value
                    mIPCNode.UserName = IPCRootNode.ChildNodes(ii).Attributes("UserName").Value
                    mIPCNode.UserPassword = IPCRootNode.ChildNodes(ii).Attributes("Password").Value
                    mIPCNode.Protocol = CType(IPCRootNode.ChildNodes(ii).Attributes("Protocol").Value, IPC_Type)
                    mIPCNode.XPos = IPCRootNode.ChildNodes(ii).Attributes("XPos").Value
                    mIPCNode.YPos = IPCRootNode.ChildNodes(ii).Attributes("YPos").Value
                    mIPCNode.StreamAddr = IPCRootNode.ChildNodes(ii).Attributes("StreamAddr").Value
                    IPCLists.Add(mIPCNode)
                End If
                FillIPCList(IPCRootNode.ChildNodes(ii))
            Next
        Else
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Writes the whole AdvTree to mFilePath, replacing the file. Returns False if an IPC node has
    ''' no IPCLists entry with a matching Key, or if writing throws. In both cases a dialog is shown
    ''' and the writer is closed, so the file keeps only what was written up to that point.
    ''' </summary>
    Public Function SaveIPCLists(ByRef mAdvTree As DevComponents.WPF.Controls.AdvTree) As Boolean
        Try
            ' Copies the current file to IPCListBackUp.xml before it is overwritten. Any exception
            ' from the copy is swallowed, and saving goes on regardless.
            If System.IO.File.Exists("IPCList.xml") Then
                System.IO.File.Copy("IPCList.xml", "IPCListBackUp.xml")
            End If
        Catch ex As Exception

        End Try
        ' A Nothing encoding makes XmlTextWriter write UTF-8. The file is created or truncated
        ' here, before any node has been checked.
        Dim mXMLWriter As New XmlTextWriter(mFilePath, Nothing)
        Try
            mXMLWriter.WriteStartElement("IPCLists")
            If mAdvTree.HasItems Then
                For ii = 0 To mAdvTree.Items.Count - 1
                    Dim mItemNode As DevComponents.WPF.Controls.AdvTreeNode = DirectCast(mAdvTree.Items(ii), DevComponents.WPF.Controls.AdvTreeNode)
                    Dim strTemp As String = mItemNode.Header.ToString
                    Dim strOut As String = ""
                    If mItemNode.Tag = "IPC" Then
                        ' IPC nodes get an element name built from the node's Name, and other
                        ' nodes a fixed prefix plus their index among siblings. The loader ignores
                        ' element names and tests only the Type attribute.
                        mXMLWriter.WriteStartElement("IPC" & mItemNode.Name)
                    Else
                        mXMLWriter.WriteStartElement("区域" & ii.ToString)
                    End If
                    ' Each UTF-16 unit is checked on its own. Any unit that IsLegalXmlChar
                    ' rejects, such as control character 0x01, becomes "_". The writer escapes
                    ' the rest.
                    For iii = 0 To strTemp.Length - 1
                        Dim mchar As String = strTemp.Substring(iii, 1)
                        If Not IsLegalXmlChar(mchar) Then
                            strOut += "_"
                        Else
                            strOut += mchar
                        End If
                    Next
                    mXMLWriter.WriteAttributeString("Description", strOut)
                    mXMLWriter.WriteAttributeString("Name", mItemNode.Name)
                    ' Type is copied from the node's Tag; this is the value LoadIPCLists compares
                    ' with IPC.
                    mXMLWriter.WriteAttributeString("Type", mItemNode.Tag)
                    If mItemNode.Tag = "IPC" Then
                        ' nn counts entries passed before a match. With three entries and a match
                        ' on the second, Exit For leaves nn at 1. With no match it reaches 3,
                        ' equal to Count, which marks the node as unknown; with IPCLists empty, nn
                        ' is 0 and equals Count, so every IPC node fails.
                        Dim nn As Integer = 0
                        For Each ipc In IPCLists
                            If ipc.Key = mItemNode.Name Then
                                mXMLWriter.WriteAttributeString("IpAddr", ipc.IPAddr)
                                mXMLWriter.WriteAttributeString("Port", ipc.Port)
                                mXMLWriter.WriteAttributeString("UserName", ipc.UserName)
                                mXMLWriter.WriteAttributeString("Password", ipc.UserPassword)
                                mXMLWriter.WriteAttributeString("Protocol", ipc.Protocol)
                                mXMLWriter.WriteAttributeString("StreamAddr", ipc.StreamAddr)
                                mXMLWriter.WriteAttributeString("XPos", ipc.XPos)
                                mXMLWriter.WriteAttributeString("YPos", ipc.YPos)
                                Exit For
                            End If
                            nn += 1
                        Next
                        If nn = IPCLists.Count Then
                            If classServer.LanguageChiness Then
                                ShowMetroDlg("在写入：" & strOut & "的时候似乎出现了问题,文件写入将停止", "确定", "退出")
                            Else
                                ShowMetroDlg("There is something wrong when write " & strOut & " to files", "Sure", "Exit")
                            End If

                            mXMLWriter.Close()
                            Return False
                        End If
                    End If

                    ' AddTree writes the node's children inside this element before it is closed.
                    ' On failure AddTree has already closed the writer, so this only returns.
                    If Not AddTree(mXMLWriter, mItemNode) Then Return False
                    mXMLWriter.WriteEndElement()
                Next
            End If
            ' Closes the root element; Close then flushes and releases the file.
            mXMLWriter.WriteEndElement()
            mXMLWriter.Close()

        Catch ex As Exception
            ShowMetroDlg("错误", ex.Message & ex.StackTrace, "确认")
            mXMLWriter.Close()
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Takes one UTF-16 unit as a string and tests its code against the XML character ranges.
    ''' Encoding.Unicode gives little-endian bytes, so reading them from last to first rebuilds the
    ''' number. For "A" the bytes are 41 00: the loop gives 0*256+0 = 0, then 0*256+0x41 = 65, which
    ''' lies in the range from 0x20 and returns True.
    ''' </summary>
    Function IsLegalXmlChar(ByVal str As String) As Boolean
        Dim buffUnicode() As Byte = System.Text.Encoding.Unicode.GetBytes(str)
        Dim buffUTF8() As Byte = System.Text.Encoding.UTF8.GetBytes(str)
        Dim resultNo As Integer = 0
        For i As Integer = buffUnicode.Length - 1 To 0 Step -1
            resultNo *= 256
            resultNo += buffUnicode(i)
        Next
        If resultNo = &H9 Or resultNo = &HA Or resultNo = &HD Or _
            (resultNo >= &H20 And resultNo < &HD7FF) Or _
            (resultNo >= &HE000 And resultNo <= &HFFFD) Or _
            (resultNo >= &H10000 And resultNo <= &H10FFFF) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Recursive counterpart of the loop in SaveIPCLists. It writes each child of mAdvTreeNode as a
    ''' nested element with the same attributes, then recurses into it, so nesting in the file
    ''' follows the tree. When an IPC child has no matching entry it closes the writer and returns
    ''' False, and that False passes up through every level unchanged.
    ''' </summary>
    Private Function AddTree(ByRef mXMLWriter As XmlTextWriter, ByRef mAdvTreeNode As DevComponents.WPF.Controls.AdvTreeNode) As Boolean
        If mAdvTreeNode.HasItems Then
            For iii = 0 To mAdvTreeNode.Items.Count - 1
                Dim mItemNode As DevComponents.WPF.Controls.AdvTreeNode = DirectCast(mAdvTreeNode.Items(iii), DevComponents.WPF.Controls.AdvTreeNode)
                Dim strTemp As String = mItemNode.Header.ToString
                Dim strOut As String = ""
                If mItemNode.Tag = "IPC" Then
                    mXMLWriter.WriteStartElement("IPC" & mItemNode.Name)
                Else
                    ' iii is the child's position under its own parent, so group elements under
                    ' different parents can share a name.
                    mXMLWriter.WriteStartElement("区域" & iii.ToString)
                End If
                For ii = 0 To strTemp.Length - 1
                    Dim mChar As String = strTemp.Substring(ii, 1)
                    If Not IsLegalXmlChar(mChar) Then
                        strOut += "_"
                    Else
                        strOut += mChar
                    End If
                Next
                mXMLWriter.WriteAttributeString("Description", strOut)
                mXMLWriter.WriteAttributeString("Name", mItemNode.Name)
                mXMLWriter.WriteAttributeString("Type", mItemNode.Tag)
                If mItemNode.Tag = "IPC" Then
                    Dim nn As Integer = 0
                    For Each ipc In IPCLists
                        If ipc.Key = mItemNode.Name Then
                            mXMLWriter.WriteAttributeString("IpAddr", ipc.IPAddr)
                            mXMLWriter.WriteAttributeString("Port", ipc.Port)
                            mXMLWriter.WriteAttributeString("UserName", ipc.UserName)
                            mXMLWriter.WriteAttributeString("Password", ipc.UserPassword)
                            mXMLWriter.WriteAttributeString("Protocol", ipc.Protocol)
                            mXMLWriter.WriteAttributeString("StreamAddr", ipc.StreamAddr)
                            mXMLWriter.WriteAttributeString("XPos", ipc.XPos)
                            mXMLWriter.WriteAttributeString("YPos", ipc.YPos)
                            Exit For
                        End If
                        nn += 1
                    Next
                    If nn = IPCLists.Count Then
                        If classServer.LanguageChiness Then
                            ShowMetroDlg("在写入：" & strOut & "的时候似乎出现了问题,文件写入将停止", "确定", "退出")
                        Else
                            ShowMetroDlg("There is something wrong when write " & strOut & " to files", "Sure", "Exit")
                        End If

                        mXMLWriter.Close()
                        Return False
                    End If
                End If
                If Not AddTree(mXMLWriter, mItemNode) Then Return False
                mXMLWriter.WriteEndElement()

            Next
        End If
        Return True
    End Function
    ''' <summary>
    ''' Linear scan of IPCLists. Returns the first entry whose Key equals Key, so with duplicate
    ''' keys later entries are never returned, and returns Nothing if none matches.
    ''' </summary>
    Public Function GetIPCNodeByKey(ByVal Key As String) As ClassIPCNode
        For Each aIPC In IPCLists
            If aIPC.Key = Key Then
                Return aIPC
            End If
        Next
        Return Nothing
    End Function
End Class
