' Keeps the scene list in an observable collection and persists it to Scene\Scenelist.bin under
' the current directory. SaveScenes and LoadScenes share one record layout, so their field order
' must change together. Loading keeps only scenes whose .bin and .png files, named 10000 plus
' SceneNo, both exist. DelScene removes a scene's files and its list entry.
Imports System.Collections.ObjectModel

Public Class ClassScenes
    Public Class Scene
        Public Property Index As Integer
        Public Property Name As String
        Public Property Picture As String
        Public Property Frequency As Integer
        Public Property [Checked] As Boolean
        Public Property SceneNo As Integer
    End Class
    ''' <summary>
    ''' Fixed when the object is created, so a later change of the current directory does not move
    ''' the file.
    ''' </summary>
    Private mExtFile As String = Environment.CurrentDirectory + "\Scene\Scenelist.bin"
    Public SceneList As New ObservableCollection(Of Scene)

    Public Function SaveScenes() As Boolean
        Dim bw As New System.IO.BinaryWriter(System.IO.File.Open(mExtFile, IO.FileMode.OpenOrCreate))
        Try
            bw.Write(SceneList.Count)
            For i As Integer = 0 To SceneList.Count - 1
                ' The list position is written rather than the Index property, so a reloaded
                ' scene's Index is its position at save time.
                bw.Write(i)
                bw.Write(SceneList(i).SceneNo)
                bw.Write(SceneList(i).Frequency)
                bw.Write(SceneList(i).Checked)
                ' A null Name is replaced in the list itself because writing a null string throws.
                ' Picture gets the same guard without changing the scene.
                If SceneList(i).Name Is Nothing Then
                    SceneList(i).Name = ""
                End If
                bw.Write(SceneList(i).Name)

                bw.Write(If(SceneList(i).Picture, ""))
            Next
        Finally
            bw.Close()
        End Try
        Return True
    End Function

    Public Function InitScenes() As Boolean
        If System.IO.File.Exists(mExtFile) Then
            System.IO.File.Delete(mExtFile)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function LoadScenes() As Boolean
        If System.IO.File.Exists(mExtFile) Then
            Dim br As New System.IO.BinaryReader(System.IO.File.Open(mExtFile, IO.FileMode.Open))
            Dim i As Integer

            Try
                SceneList.Clear()
                ' Record count written by SaveScenes. Each record is three Int32 values, a Boolean
                ' and two length-prefixed strings.
                Dim data_len As UInteger = br.ReadInt32()
                If data_len > 0 Then
                    For i = 0 To data_len - 1
                        SceneList.Add(New Scene() With {
                                        .Index = br.ReadInt32(),
                                        .SceneNo = br.ReadInt32(),
                                        .Frequency = br.ReadInt32(),
                                        .Checked = br.ReadBoolean(),
                                        .Name = br.ReadString(),
                                        .Picture = br.ReadString()
                                        })
                        ' SceneNo is offset by 10000, so SceneNo 3 maps to 10003.bin and
                        ' 10003.png. The record is read in full before it can be dropped, so the
                        ' reader stays aligned with the next record.
                        Dim mExtBinFile As String = Environment.CurrentDirectory + "\Scene\" + (10000 + SceneList(SceneList.Count - 1).SceneNo).ToString() + ".bin"
                        Dim mExtBmpFile As String = Environment.CurrentDirectory + "\Scene\" + (10000 + SceneList(SceneList.Count - 1).SceneNo).ToString() + ".png"
                        If Not System.IO.File.Exists(mExtBinFile) Or Not System.IO.File.Exists(mExtBmpFile) Then
                            SceneList.RemoveAt(SceneList.Count - 1)
                        End If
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

    Public Function AddScene(CurScene As Scene) As Boolean
        SceneList.Add(CurScene)
        Return True
    End Function

    Public Function DelScene(SceneIndex As Integer) As Boolean
        If SceneIndex < SceneList.Count Then
            ' Picture is appended to the current directory with no separator added. Scenelist.bin
            ' is not rewritten here until SaveScenes runs.
            Dim mExtPic As String = Environment.CurrentDirectory + SceneList(SceneIndex).Picture
            If System.IO.File.Exists(mExtPic) Then
                System.IO.File.Delete(mExtPic)
            End If
            mExtPic = Environment.CurrentDirectory + "\Scene\" + (10000 + SceneList(SceneIndex).SceneNo).ToString() + ".bin"
            If System.IO.File.Exists(mExtPic) Then
                System.IO.File.Delete(mExtPic)
            End If
            SceneList.RemoveAt(SceneIndex)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the smallest number from 0 upward that no scene uses as SceneNo, because j only
    ''' reaches Count when the scan finds no match. With SceneNos 0 and 2, i=0 matches and i=1 does
    ''' not, so 1 is returned. If 0 to Count-1 are all taken, the loop ends with i = Count, which is
    ''' then free. An empty list gives 0.
    ''' </summary>
    Public Function GetFreeSceneNo() As Integer
        Dim minIndex As Integer = UShort.MaxValue
        Dim i, j As Integer

        For i = 0 To SceneList.Count - 1
            For j = 0 To SceneList.Count - 1
                If i = SceneList(j).SceneNo Then
                    Exit For
                End If
            Next
            If j = SceneList.Count Then
                Return i
            End If
        Next
        Return i
    End Function

End Class
