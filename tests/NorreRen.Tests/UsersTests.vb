Imports Xunit

''' <summary>
''' Users: the first-start account, the login and the rights MainWindow binds to, and User.bin.
''' </summary>
Public Class UsersTests

    <Fact>
    Public Sub FirstStartAdminLogsInWithBothRights()
        Using New TestFolder()
            Dim aUsers As New ClassUsers
            aUsers.InitUsers()
            Dim aChanged As New List(Of String)
            ' The handler is added after InitUsers, so only the changes raised by Login are
            ' recorded.
            AddHandler aUsers.PropertyChanged, Sub(s, e) aChanged.Add(e.PropertyName)
            ' Nobody is logged in yet, so even the lowest right is off.
            Assert.False(aUsers.OperatorAuthorization)
            Assert.True(aUsers.Login("admin", "admin"))
            Assert.True(aUsers.AdminAuthorization)
            Assert.True(aUsers.OperatorAuthorization)
            Assert.False(aUsers.LoginAsOdin)
            Assert.Equal("admin", aUsers.UserName)
            ' Names are matched as plain strings, so each property must raise its change under
            ' exactly these names, or bound controls keep stale values.
            Assert.Contains("AdminAuthorization", aChanged)
            Assert.Contains("OperatorAuthorization", aChanged)
            Assert.Contains("UserName", aChanged)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefusedAndRightsStay()
        Using New TestFolder()
            Dim aUsers As New ClassUsers
            aUsers.InitUsers()
            ' The user goes straight into UserList without SaveUsers, so Login works on the
            ' in-memory list.
            aUsers.UserList.Add(New ClassUsers.User With {.Name = "op", .Password = "1", .Level = ClassUsers.UserLevel.User_Operator})
            Assert.True(aUsers.Login("admin", "admin"))
            ' Both failures are checked after a good login: a wrong password or unknown name
            ' returns False and must not clear the admin's rights or name.
            Assert.False(aUsers.Login("op", "2"))
            Assert.False(aUsers.Login("nobody", "1"))
            Assert.True(aUsers.AdminAuthorization)
            Assert.Equal("admin", aUsers.UserName)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyRowOfTheGridGivesNoLogin()
        Using New TestFolder()
            Dim aUsers As New ClassUsers
            ' A User with nothing set, like a blank grid row, must not match an empty name and
            ' password.
            aUsers.UserList.Add(New ClassUsers.User)
            Assert.False(aUsers.Login("", ""))
            Assert.False(aUsers.OperatorAuthorization)
        End Using
    End Sub

    ''' <summary>
    ''' The level rule: Admin and above get the admin right, Factory alone the Tools menu. The levels
    ''' go as their stored values (Operator 0, Admin 1, Factory 2): xunit's discovery does not list
    ''' rows whose data are enums of the program.
    ''' </summary>
    <Theory>
    <InlineData(0, False, False)>
    <InlineData(1, True, False)>
    <InlineData(2, True, True)>
    Public Sub EachLevelGivesItsRights(ByVal Level As Integer, ByVal Admin As Boolean, ByVal Odin As Boolean)
        Dim aUsers As New ClassUsers
        ' The integer is cast to the enum, so 2 becomes User_Factory, which the row expects to
        ' give operator, admin and Odin rights.
        aUsers.UserList.Add(New ClassUsers.User With {.Name = "u", .Password = "1", .Level = CType(Level, ClassUsers.UserLevel)})
        Assert.True(aUsers.Login("u", "1"))
        ' All three rights are compared as one array, so a failure shows them together.
        Assert.Equal({True, Admin, Odin}, {aUsers.OperatorAuthorization, aUsers.AdminAuthorization, aUsers.LoginAsOdin})
    End Sub

    <Fact>
    Public Sub SaveThenLoadGivesTheSameList()
        Using New TestFolder()
            Dim aUsers As New ClassUsers
            aUsers.InitUsers()
            ' The Password is Nothing here and is expected back as an empty string after the save
            ' and load.
            aUsers.UserList.Add(New ClassUsers.User With {.Name = "f", .Password = Nothing, .Level = ClassUsers.UserLevel.User_Factory})
            aUsers.SaveUsers()
            Dim aLoaded As New ClassUsers
            Assert.True(aLoaded.LoadUser())
            ' Two entries are expected: the first-start admin, then "f", in the order they were
            ' added.
            Assert.Equal(2, aLoaded.UserList.Count)
            Assert.Equal("admin", aLoaded.UserList(0).Name)
            Assert.Equal("admin", aLoaded.UserList(0).Password)
            Assert.Equal(ClassUsers.UserLevel.User_Admin, aLoaded.UserList(0).Level)
            Assert.Equal("f", aLoaded.UserList(1).Name)
            Assert.Equal("", aLoaded.UserList(1).Password)
            Assert.Equal(ClassUsers.UserLevel.User_Factory, aLoaded.UserList(1).Level)
        End Using
    End Sub

    <Fact>
    Public Sub LoadWithoutFileStartsTheFirstAccountAndSavesIt()
        Using New TestFolder()
            Dim aUsers As New ClassUsers
            Assert.True(aUsers.LoadUser())
            Assert.True(aUsers.Login("admin", "admin"))
            ' The path is joined with "\" as the program does, so the check finds the same name
            ' the program wrote.
            Assert.True(IO.File.Exists(Environment.CurrentDirectory & "\User.bin"))
        End Using
    End Sub
End Class
