' Shows one scene as a tile with an image, a name and a call count, and ties its check box to the
' shared RecycleList. Checking the box adds a ReycleItem keyed by SceneNo and SceneType unless one
' already exists. Unchecking removes the first matching entry. Both steps hold _mutex around the
' list. After either step, KeepChecked copies the tick onto the matching scene in
' CurScenes.SceneList, for tiles of type "云图" only. Set SceneNo and SceneType before the box is
' toggled, since every match uses them.
Imports System.Windows.Controls
Imports System.Windows.Media

' ReSharper disable once CheckNamespace
Public Class ControlScene
    Inherits UserControl
    Private _type As String
    Public Property Source() As ImageSource
        Get
            Return mImage.Source
        End Get
        Set(ByVal value As ImageSource)
            mImage.Source = value
        End Set
    End Property
    Dim mFrequency As Integer
    Public Property Selected() As Boolean
        Get
            Return CheSelect.IsChecked
        End Get
        Set(ByVal value As Boolean)
            ' Changing IsChecked raises the Checked or Unchecked handler below, which already
            ' updates RecycleList and calls KeepChecked; the block that follows only adds an entry
            ' if none exists yet, so the list stays free of duplicates.
            If CheSelect.IsChecked <> value Then
                CheSelect.IsChecked = value
                _mutex.WaitOne()
                Dim isExistItem As Boolean
                Dim i As Integer
                If RecycleList.Count > 0 Then
                    For i = 0 To RecycleList.Count - 1
                        If Me.SceneNo = RecycleList(i).SceneNo And _type = RecycleList(i).type Then
                            isExistItem = True
                            Exit For
                        End If
                    Next
                End If
                ' For False the Unchecked handler has already taken the entry out.
                If value And Not isExistItem Then
                    Dim oItem As New ReycleItem
                    oItem.SceneNo = Me.SceneNo
                    oItem.type = _type
                    RecycleList.Add(oItem)
                End If
                _mutex.ReleaseMutex()
            End If
        End Set
    End Property
    Public Property SceneType() As String
        Get
            Return _type
        End Get
        Set(ByVal value As String)
            _type = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return MTxtName.Text
        End Get
        Set(ByVal value As String)
            MTxtName.Text = value
        End Set
    End Property

    Public Property Frequency() As Integer
        Get
            Return mFrequency
        End Get
        Set(ByVal value As Integer)
            mFrequency = value
            ' The label is the resource text followed by the number, so Frequency = 3 shows that
            ' text then "3"; FindResource throws if the key is missing.
            MTxtFrequency.Text = FindResource("ControlsScene_CallCount").ToString & mFrequency.ToString
        End Set
    End Property
    Private _SceneNo As Integer
    Public Property SceneNo() As Integer
        Get
            Return _SceneNo
        End Get
        Set(ByVal value As Integer)
            _SceneNo = value
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
        mFrequency = 0
    End Sub

    Private Sub CheSelect_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheSelect.Unchecked
        _mutex.WaitOne()
        If RecycleList.Count > 0 Then
            Dim i As Integer
            For i = 0 To RecycleList.Count - 1
                ' Only the first entry with this scene number and type is removed; Exit For also
                ' stops the loop from indexing past the shortened list, whose upper bound was
                ' fixed when the loop began.
                If Me.SceneNo = RecycleList(i).SceneNo And _type = RecycleList(i).type Then
                    RecycleList.RemoveAt(i)
                    Exit For
                End If
            Next
        End If
        _mutex.ReleaseMutex()
        KeepChecked(False)
    End Sub

    ''' <summary>
    ''' A scene tile's tick is its scene's Checked, which Scenelist.bin keeps; matrix scenes keep none.
    ''' </summary>
    Private Sub KeepChecked(ByVal Value As Boolean)
        ' Tiles of any other type leave the scene list untouched.
        If _type <> "云图" Then Exit Sub
        For Each aScene As ClassScenes.Scene In CurScenes.SceneList
            If aScene.SceneNo = Me.SceneNo Then aScene.Checked = Value
        Next
    End Sub

    Private Sub CheSelect_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheSelect.Checked
        _mutex.WaitOne()
        Dim isExistItem As Boolean
        Dim i As Integer
        If RecycleList.Count > 0 Then
            For i = 0 To RecycleList.Count - 1
                If Me.SceneNo = RecycleList(i).SceneNo And _type = RecycleList(i).type Then
                    isExistItem = True
                    Exit For
                End If
            Next
        End If
        ' Entries are unique per scene number and type, so checking a tile that is already listed
        ' adds nothing.
        If Not isExistItem Then
            Dim oItem As New ReycleItem
            oItem.SceneNo = Me.SceneNo
            oItem.type = _type
            RecycleList.Add(oItem)
        End If
        _mutex.ReleaseMutex()
        KeepChecked(True)
    End Sub

End Class
