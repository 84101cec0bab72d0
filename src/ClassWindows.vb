' Keeps window layout records in an observable collection and saves them to CurWindows.bin under
' the current directory or to a named file. The file is an Int32 count followed by one record per
' window. Each record holds twelve Int32 values, two Booleans, eight Doubles, RecycleInternal, the
' URL as a length-prefixed string, and a counted list of Int32 recycle entries. SaveWindows writes
' this layout, LoadWindows reads it back into WindowList and FillWindowsByScene reads it into a
' caller's list, so all three must keep the same field order. InsideScene, IPCMode, RecycleSarted,
' RecycleIndex and RecycleTick are not stored.
Imports System.Collections.ObjectModel

Public Class ClassWindows
    ''' <summary>
    ''' One window's placement, input selection, optional part-window values and recycle settings.
    ''' </summary>
    Public Class Window

        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property LeftTop As Integer
        Public Property RightBottom As Integer
        Public Property WinID As Integer
        Public Property Index As Integer
        Public Property UserZIndex As Integer
        Public Property Input As Integer
        Public Property SubInput As Integer
        Public Property URL As String
        Public Property PanelGroupID As Integer
        Public Property WinFixed As Boolean
        Public Property InsideScene As Boolean
        ''' <summary>
        ''' The default of 10 applies to windows created in code. Loading replaces it with the
        ''' stored value.
        ''' </summary>
        Public Property RecycleInternal As Integer = 10
        Public Property RecycleSarted As Boolean
        Public Property RecycleIndex As Integer
        Public Property RecycleTick As Integer
        ''' <summary>
        ''' Stays Nothing on windows created in code until it is assigned. SaveWindows writes a
        ''' count of 0 for it, and loading always gives a list, which may be empty.
        ''' </summary>
        Public RecycleLists As List(Of Integer)
        ''' <summary>
        ''' Not saved, so every loaded window has it False.
        ''' </summary>
        Public Property IPCMode As Boolean = False
        Public Property HasPartWindow As Boolean
        Public Property PartWindowLeft As Double
        Public Property PartWindowTop As Double
        Public Property PartWindowSizeX As Double
        Public Property PartWindowSizeY As Double
        Public Property PartWindowLeftData As Double
        Public Property PartWindowTopData As Double
        Public Property PartWindowSizeXData As Double
        Public Property PartWindowSizeYData As Double
    End Class
    Private mExtFile As String = Environment.CurrentDirectory + "\CurWindows.bin"
    Public WindowList As New ObservableCollection(Of Window)

    ''' <summary>
    ''' Not written to or read from the window file.
    ''' </summary>
    Public Property RecycleStart As Boolean


    Public Function SaveWindows(Optional mFileName As String = Nothing) As Boolean
        ' Only Nothing selects the default file here. The loaders compare with =, which in Visual
        ' Basic also treats an empty string as missing.
        If mFileName Is Nothing Then
            mFileName = mExtFile
        End If
        Dim bw As New System.IO.BinaryWriter(System.IO.File.Open(mFileName, IO.FileMode.OpenOrCreate))
        ' The fixed part of each record is 48 bytes of Int32 values, 2 Boolean bytes, 64 bytes of
        ' Doubles and 4 for RecycleInternal, 118 in all. A window with an empty URL and no recycle
        ' list therefore takes 118 + 1 + 4 = 123 bytes after this 4-byte count.
        bw.Write(WindowList.Count)
        For i As Integer = 0 To WindowList.Count - 1
            bw.Write(WindowList(i).WinID)
            bw.Write(WindowList(i).Index)
            bw.Write(WindowList(i).UserZIndex)
            bw.Write(WindowList(i).Input)
            bw.Write(WindowList(i).SubInput)
            bw.Write(WindowList(i).PanelGroupID)
            bw.Write(WindowList(i).Left)
            bw.Write(WindowList(i).Top)
            bw.Write(WindowList(i).Width)
            bw.Write(WindowList(i).Height)
            bw.Write(WindowList(i).LeftTop)
            bw.Write(WindowList(i).RightBottom)
            bw.Write(WindowList(i).WinFixed)
            bw.Write(WindowList(i).HasPartWindow)
            bw.Write(WindowList(i).PartWindowLeft)
            bw.Write(WindowList(i).PartWindowTop)
            bw.Write(WindowList(i).PartWindowSizeX)
            bw.Write(WindowList(i).PartWindowSizeY)
            bw.Write(WindowList(i).PartWindowLeftData)
            bw.Write(WindowList(i).PartWindowTopData)
            bw.Write(WindowList(i).PartWindowSizeXData)
            bw.Write(WindowList(i).PartWindowSizeYData)
            bw.Write(WindowList(i).RecycleInternal)
            ' A null URL is replaced in the list itself because writing a null string throws.
            If WindowList(i).URL Is Nothing Then
                WindowList(i).URL = ""
            End If
            bw.Write(WindowList(i).URL)
            ' A null list is written as an empty one so the reader always finds a count.
            If WindowList(i).RecycleLists Is Nothing Then
                bw.Write(0)
            Else
                bw.Write(WindowList(i).RecycleLists.Count)
                For j As Integer = 0 To WindowList(i).RecycleLists.Count - 1
                    bw.Write(WindowList(i).RecycleLists(j))
                Next
            End If

        Next


        bw.Close()
        Return True
    End Function

    ''' <summary>
    ''' Reads a window file into the caller's list instead of WindowList. A missing file returns
    ''' False and leaves the list untouched. Any other failure closes the reader, shows the message
    ''' and stack trace in a message box and returns False, possibly leaving the list partly filled.
    ''' </summary>
    Public Function FillWindowsByScene(ByRef mWindowList As List(Of Window), Optional mFileName As String = Nothing) As Boolean
        If mFileName = Nothing Then
            mFileName = mExtFile
        End If
        Dim br As System.IO.BinaryReader = Nothing
        Try
            If Not System.IO.File.Exists(mFileName) Then
                Return False
            End If
            br = New System.IO.BinaryReader(System.IO.File.Open(mFileName, IO.FileMode.Open))
            Dim i, j As Integer

            mWindowList.Clear()
            Dim data_len As UInteger = br.ReadInt32()
            If data_len > 0 Then
                For i = 0 To data_len - 1
                    ' Object initializer members run in the order written, which makes these reads
                    ' follow the file's field order. RecycleSarted is reset rather than read.
                    mWindowList.Add(New Window() With {
                                    .WinID = br.ReadInt32(),
                                    .Index = br.ReadInt32(),
                                    .UserZIndex = br.ReadInt32(),
                                    .Input = br.ReadInt32(),
                                    .SubInput = br.ReadInt32(),
                                    .PanelGroupID = br.ReadInt32(),
                                    .Left = br.ReadInt32(),
                                    .Top = br.ReadInt32(),
                                    .Width = br.ReadInt32(),
                                    .Height = br.ReadInt32(),
                                    .LeftTop = br.ReadInt32(),
                                    .RightBottom = br.ReadInt32(),
                                    .WinFixed = br.ReadBoolean(),
                                    .HasPartWindow = br.ReadBoolean(),
                                    .PartWindowLeft = br.ReadDouble(),
                                    .PartWindowTop = br.ReadDouble(),
                                    .PartWindowSizeX = br.ReadDouble(),
                                    .PartWindowSizeY = br.ReadDouble(),
                                    .PartWindowLeftData = br.ReadDouble(),
                                    .PartWindowTopData = br.ReadDouble(),
                                    .PartWindowSizeXData = br.ReadDouble(),
                                    .PartWindowSizeYData = br.ReadDouble(),
                                    .RecycleSarted = False,
                                    .RecycleInternal = br.ReadInt32(),
                                    .URL = br.ReadString(),
                                    .RecycleLists = New List(Of Integer)
                                    })
                    ' The list was cleared first, so index i is the window just added.
                    Dim ListCount As Integer = br.ReadInt32()
                    For j = 0 To ListCount - 1
                        mWindowList(i).RecycleLists.Add(br.ReadInt32())
                    Next
                Next
            End If
            br.Close()
        Catch ex As Exception
            If br IsNot Nothing Then br.Close()
            MsgBox(ex.Message + ex.StackTrace)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Deletes only the default file, never one passed to the save or load methods, and reports
    ''' whether it existed.
    ''' </summary>
    Public Function InitWindows() As Boolean
        If System.IO.File.Exists(mExtFile) Then
            System.IO.File.Delete(mExtFile)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Fills WindowList from the file. A missing file returns False before the list is cleared.
    ''' Read errors are not caught, and the Finally only closes the reader, so an exception reaches
    ''' the caller with WindowList partly filled.
    ''' </summary>
    Public Function LoadWindows(Optional mFileName As String = Nothing) As Boolean
        If mFileName = Nothing Then
            mFileName = mExtFile
        End If
        If System.IO.File.Exists(mFileName) Then
            Dim br As New System.IO.BinaryReader(System.IO.File.Open(mFileName, IO.FileMode.Open))
            Dim i, j As Integer

            Try
                WindowList.Clear()
                Dim data_len As UInteger = br.ReadInt32()
                If data_len > 0 Then
                    For i = 0 To data_len - 1
                        WindowList.Add(New Window() With {
                                        .WinID = br.ReadInt32(),
                                        .Index = br.ReadInt32(),
                                        .UserZIndex = br.ReadInt32(),
                                        .Input = br.ReadInt32(),
                                        .SubInput = br.ReadInt32(),
                                        .PanelGroupID = br.ReadInt32(),
                                        .Left = br.ReadInt32(),
                                        .Top = br.ReadInt32(),
                                        .Width = br.ReadInt32(),
                                        .Height = br.ReadInt32(),
                                        .LeftTop = br.ReadInt32(),
                                        .RightBottom = br.ReadInt32(),
                                        .WinFixed = br.ReadBoolean(),
                                        .HasPartWindow = br.ReadBoolean(),
                                        .PartWindowLeft = br.ReadDouble(),
                                        .PartWindowTop = br.ReadDouble(),
                                        .PartWindowSizeX = br.ReadDouble(),
                                        .PartWindowSizeY = br.ReadDouble(),
                                        .PartWindowLeftData = br.ReadDouble(),
                                        .PartWindowTopData = br.ReadDouble(),
                                        .PartWindowSizeXData = br.ReadDouble(),
                                        .PartWindowSizeYData = br.ReadDouble(),
                                        .RecycleSarted = False,
                                        .RecycleInternal = br.ReadInt32(),
                                        .URL = br.ReadString(),
                                        .RecycleLists = New List(Of Integer)
                                        })
                        ' Each record ends with its recycle-list count and entries, which are read
                        ' after the window is added.
                        Dim ListCount As Integer = br.ReadInt32()
                        For j = 0 To ListCount - 1
                            WindowList(i).RecycleLists.Add(br.ReadInt32())
                        Next

                    Next
                End If
            Finally
                br.Close()
            End Try
        Else
            Return False
        End If

        Return True

    End Function

    Function AddWindow(CurWin As Window) As Boolean
        WindowList.Add(CurWin)
        Return True
    End Function

    ''' <summary>
    ''' Removes only the first window whose WinID matches and then stops. Returns False when no
    ''' window matches.
    ''' </summary>
    Public Function DelWindow(CurWinID As Integer) As Boolean
        Dim i As Integer
        For i = 0 To WindowList.Count - 1
            If WindowList(i).WinID = CurWinID Then
                WindowList.RemoveAt(i)
                Return True
            End If
        Next
        Return False
    End Function
End Class
