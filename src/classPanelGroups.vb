' Keeps the ordered list of panel groups for the video wall and saves it to, loads it from, or
' deletes a binary file named Panel.bin in the process's current directory. The file holds a
' version string and the group count, then each group's eight fields in a fixed order. LoadPanels
' reads them back in that same order, so the write sequence in SavePanels and the With initializer
' in LoadPanels must change together. The constructor fixes the file path and starts the list with
' one default group, which a successful open in LoadPanels clears.
Imports System.Collections.ObjectModel
Imports System.IO

Public Class classPanelGroups
    ''' <summary>
    ''' Resolved once in the constructor, so a later change of the current directory does not move
    ''' the file.
    ''' </summary>
    Dim mPanelFile As String
    Private _PanelGroup As ObservableCollection(Of classPanelGroup)
    Public Property PanelGroup() As ObservableCollection(Of classPanelGroup)
        Get
            Return _PanelGroup
        End Get
        Set(ByVal value As ObservableCollection(Of classPanelGroup))
            _PanelGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Sums PanelCount over all groups; with only the single default group this is 9.
    ''' </summary>
    Public ReadOnly Property PanelCount() As Integer
        Get
            Dim Index As Integer
            Index = 0
            Dim lcount As Integer = 0
            For Index = 0 To PanelGroup.Count - 1
                lcount = lcount + PanelGroup(Index).PanelCount
            Next
            Return lcount
        End Get

    End Property

    Public ReadOnly Property Version() As String
        Get
            Return "V1.0"
        End Get
    End Property

    Public Function SavePanels() As Boolean

        ' OpenOrCreate keeps an existing file's length, so bytes past the newly written data
        ' remain; LoadPanels reads only the stored count of groups and never reaches them.
        Dim fs As BinaryWriter = New BinaryWriter(File.Open(mPanelFile, FileMode.OpenOrCreate))
        Try
            'write version
            fs.Write(Version)
            'write count
            fs.Write(PanelGroup.Count)
            Dim Index As Integer = 0
            For Index = 0 To PanelGroup.Count - 1
                fs.Write(PanelGroup(Index).Col)
                fs.Write(PanelGroup(Index).Row)
                fs.Write(PanelGroup(Index).StartCode)
                fs.Write(PanelGroup(Index).HorAddress4)
                ' Enums are written as their Int32 values, so reordering or renumbering an enum
                ' changes what older files load as.
                fs.Write(CInt(PanelGroup(Index).panelResolution))
                fs.Write(PanelGroup(Index).SingleImage)
                fs.Write(CInt(PanelGroup(Index).PanelBrand))
                fs.Write(PanelGroup(Index).Description)
            Next
        Finally
            fs.Close()
        End Try
        ' Returns True whenever no exception occurs; a write failure propagates after the Finally
        ' block closes the writer.
        Return True
    End Function

    Public Function InitPanels() As Boolean
        If File.Exists(mPanelFile) Then
            ' Deleting the file makes the next LoadPanels return False and leave the list as it
            ' was.
            File.Delete(mPanelFile)
            Return True
        End If
        Return False
    End Function

    Public Function LoadPanels() As Boolean

        If File.Exists(mPanelFile) Then
            Dim fs As BinaryReader = New BinaryReader(File.Open(mPanelFile, FileMode.Open))
            Try
                ' The list is emptied before the version check, so a file with another version
                ' leaves no groups at all and returns False.
                PanelGroup.Clear()
                Dim i As Integer
                Dim lcount As UInteger
                Dim lver As String = fs.ReadString()
                If lver = Version Then
                    lcount = fs.ReadUInt32
                    ' The guard is needed because lcount is unsigned: for a count of 0, lcount - 1
                    ' would overflow instead of skipping the loop.
                    If lcount > 0 Then
                        For i = 0 To lcount - 1
                            ' Member initializers run top to bottom, which reproduces the write
                            ' order; assigning the Int32 reads to the enum properties relies on
                            ' implicit conversion.
                            PanelGroup.Add(New classPanelGroup() With {.Col = fs.ReadInt32(),
                                                                       .Row = fs.ReadInt32(),
                                                                       .StartCode = fs.ReadInt32(),
                                                                       .HorAddress4 = fs.ReadBoolean(),
                                                                       .panelResolution = fs.ReadInt32(),
                                                                       .SingleImage = fs.ReadBoolean(),
                                                                       .PanelBrand = fs.ReadInt32(),
                                                                       .Description = fs.ReadString()
                                                                       })
                        Next
                    End If
                Else
                    Return False
                End If
            Finally
                fs.Close()
            End Try
        Else
            Return False
        End If


        Return True
    End Function

    Public Sub New()
        PanelGroup = New ObservableCollection(Of classPanelGroup)
        mPanelFile = Environment.CurrentDirectory & "\" & "Panel.bin"
        ' Starts with one 3x3 default group, so PanelCount is 9 before anything is loaded.
        PanelGroup.Add(New classPanelGroup)
    End Sub


End Class
