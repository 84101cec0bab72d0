Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO

''' <summary>
''' The user accounts, stored in User.bin, and the user logged in now. MainWindow binds its menus
''' to AdminAuthorization and OperatorAuthorization and its status bar to UserName; PageUser binds
''' its grid to UserList. There is no account outside UserList.
''' </summary>
Public Class ClassUsers
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Operator: view and operate. Admin: also the settings (both rights). Factory: admin and the
    ''' Tools menu (LoginAsOdin). The values are stored in the file.
    ''' </summary>
    Public Enum UserLevel
        User_Operator = 0
        User_Admin = 1
        User_Factory = 2
    End Enum

    ''' <summary>
    ''' One account, one row of the PageUser grid.
    ''' </summary>
    Public Class User
        <System.ComponentModel.DisplayName("用户名")>
        Public Property Name As String
        <System.ComponentModel.DisplayName("密码")>
        Public Property Password As String
        <System.ComponentModel.DisplayName("权限")>
        Public Property Level As UserLevel
    End Class

    Private mUserFile As String = Environment.CurrentDirectory + "\User.bin"
    Private mCurUser As User
    Private _UserList As New ObservableCollection(Of User)
    Public Property UserList() As ObservableCollection(Of User)
        Get
            Return _UserList
        End Get
        Set(ByVal value As ObservableCollection(Of User))
            _UserList = value
        End Set
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return "V1.0"
        End Get
    End Property

    ''' <summary>
    ''' The name of the user logged in, "" before the first login.
    ''' </summary>
    Public ReadOnly Property UserName As String
        Get
            If mCurUser Is Nothing Then Return ""
            Return mCurUser.Name
        End Get
    End Property
    Public ReadOnly Property OperatorAuthorization As Boolean
        Get
            Return mCurUser IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property AdminAuthorization As Boolean
        Get
            Return mCurUser IsNot Nothing AndAlso mCurUser.Level >= UserLevel.User_Admin
        End Get
    End Property
    Public ReadOnly Property LoginAsOdin As Boolean
        Get
            Return mCurUser IsNot Nothing AndAlso mCurUser.Level = UserLevel.User_Factory
        End Get
    End Property

    ''' <summary>
    ''' Makes the account with this name and password the current user. An empty name or a wrong
    ''' name or password returns False and leaves the current user as it was.
    ''' </summary>
    Public Function Login(ByVal aName As String, ByVal aPassword As String) As Boolean
        If String.IsNullOrEmpty(aName) Then Return False
        For Each aUser As User In UserList
            If aUser.Name = aName And aUser.Password = aPassword Then
                mCurUser = aUser
                NotifyPropertyChanged("UserName")
                NotifyPropertyChanged("OperatorAuthorization")
                NotifyPropertyChanged("AdminAuthorization")
                NotifyPropertyChanged("LoginAsOdin")
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The file holds the version string, the count as Int32, then for each user: Name, Password,
    ''' Level as Int32.
    ''' </summary>
    Public Function SaveUsers() As Boolean
        Dim bw As New BinaryWriter(File.Open(mUserFile, FileMode.Create))
        bw.Write(Version)
        bw.Write(UserList.Count)
        For i As Integer = 0 To UserList.Count - 1
            ' BinaryWriter.Write(String) throws on Nothing; an empty cell of the grid is stored as "".
            bw.Write(If(UserList(i).Name, ""))
            bw.Write(If(UserList(i).Password, ""))
            bw.Write(CInt(UserList(i).Level))
        Next
        bw.Close()
        Return True
    End Function

    ''' <summary>
    ''' First start: the list holds one administrator, admin with the password admin, and is saved.
    ''' </summary>
    Public Function InitUsers() As Boolean
        UserList.Clear()
        UserList.Add(New User() With {.Name = "admin", .Password = "admin", .Level = UserLevel.User_Admin})
        Return SaveUsers()
    End Function

    ''' <summary>
    ''' Reads User.bin. Without the file nobody could log in, so the first-start list is made.
    ''' </summary>
    Public Function LoadUser() As Boolean
        If Not File.Exists(mUserFile) Then Return InitUsers()
        Dim br As New BinaryReader(File.Open(mUserFile, FileMode.Open))
        UserList.Clear()
        br.ReadString()
        Dim data_len As Integer = br.ReadInt32()
        For i As Integer = 0 To data_len - 1
            UserList.Add(New User() With {
                            .Name = br.ReadString(),
                            .Password = br.ReadString(),
                            .Level = CType(br.ReadInt32(), UserLevel)
                            })
        Next
        br.Close()
        Return True
    End Function

    Private Sub NotifyPropertyChanged(Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
