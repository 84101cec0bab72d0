Imports System.IO
Class Application
    ''' <summary>
    ''' AsServer.ini holds only ServerOrNot; any other type in the file is refused.
    ''' </summary>
    Private Class ServerOrNotBinder
        Inherits System.Runtime.Serialization.SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim foundType As Type = Type.GetType(typeName & ", " & assemblyName)
            If foundType Is GetType(ServerOrNot) Then Return foundType
            Throw New System.Runtime.Serialization.SerializationException("Unexpected type in server file.")
        End Function
    End Class

    ''' <summary>
    ''' The start: classServer from AsServer.ini, the strings of its language, the Scene folder,
    ''' InitGlobalClass, the login (WinLogin), then MainWindow, whose closing ends the program and saves everything.
    ''' </summary>
    Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        If File.Exists(AsServerFile) Then
            Try
                Using aStream As New FileStream(AsServerFile, FileMode.Open, FileAccess.Read)
                    Dim aBinary As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    aBinary.Binder = New ServerOrNotBinder
                    classServer = aBinary.Deserialize(aStream)
                End Using
            Catch ex As Exception
            End Try
        End If
        WITH_SERVER = classServer.asServer
        Me.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri(If(classServer.LanguageChiness, "Languages/zh-CN.xaml", "Languages/en-US.xaml"), UriKind.Relative)})
        Directory.CreateDirectory(Environment.CurrentDirectory & "\Scene")

        ' The splash is drawn before InitGlobalClass holds the UI thread, and closed before the login.
        Dim aSplash As New WinSplash
        aSplash.Show()
        aSplash.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Render, New Action(Sub()
                                                                                                 End Sub))
        InitGlobalClass()
        ' The switch of a distributed installation, from Switch.bin; MainWindow_Loaded registers
        ' the IP inputs with it.
        CurSwitcher = New SwitcherH3C
        If curExternal.DistributeExist Then CurSwitcher.Connect()

        aSplash.Close()

        ' The login comes before MainWindow, which reads LoginAsOdin once at load; a cancelled
        ' login ends the program.
        Dim aLogin As New WinLogin
        aLogin.ShowDialog()
        If CurGlobalConfigure.bLoginSuccess = False Then
            Me.Shutdown()
            Return
        End If

        mMainWin = New MainWindow
        Me.MainWindow = mMainWin
        Me.ShutdownMode = ShutdownMode.OnMainWindowClose
        mMainWin.Show()

        ' The first-run set-up, once MainWindow has loaded (the Panel Structure page downloads only
        ' then), opened as Settings > Wizard opens it; its Finish clears ShowWizard.
        If CurGlobalConfigure.ShowWizard Then
            mMainWin.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ApplicationIdle,
                New Action(Sub() mMainWin.BtnWizard.RaiseEvent(New RoutedEventArgs(MenuItem.ClickEvent))))
        End If
    End Sub
End Class
