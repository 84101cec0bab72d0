' Exposes application-wide shortcuts for a WPF project and is compiled only when the _MyType
' symbol is not "Empty". The Application property casts the running WPF application to the
' project's own Application type. Computer, User, Log and Windows each read their object from a
' ThreadSafeObjectProvider field through GetInstance. MyWindows holds one lazily created instance
' per window type: reading a property builds the window on first use and keeps it, and setting the
' property to Nothing drops it. Create__Instance__ marks the type being built in a per-thread
' table so that a window constructor cannot ask My.Windows for its own type.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider is created once when the module initializes, and every property read goes
        ''' back to its GetInstance, so the module itself never caches the returned object in a
        ''' field of its own.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' CType gives Nothing when no WPF application is running, because
                ' Application.Current is then Nothing. It throws InvalidCastException if the
                ' current application is not this project's Application type.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' Callers get whatever the provider hands out on each read, so code that needs the
                ' same Computer object across calls should go through this property rather than
                ' assume a copy.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                ' Same delegation as Computer, using the provider that holds the User object.
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                ' Same delegation as Computer, using the provider that holds the Log object.
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF windows defined in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' Returns the MyWindows holder only. No window is constructed until one of the
                ' holder's properties is read.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Every System.Windows.Window type in the project has a field and a property below.
        ''' Create__Instance__ serves as the getter and Dispose__Instance__ as the
        ''' setter for Nothing. A window type added here needs a field and a property that follow
        ''' the same pattern as the ones below.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' The fields are public, so code can test whether a window exists without creating it.
            ''' Writing a field directly bypasses the setter rule that only Nothing may be assigned.
            ''' </summary>
            Public m_frmInputAdjust As frmInputAdjust
            Public m_MainWindow As MainWindow
            Public m_MetroDlg As MetroDlg
            Public m_WinAbout As WinAbout
            Public m_WinDecoder As WinDecoder
            Public m_WindowWizard As WindowWizard
            Public m_WinInput As WinInput
            Public m_WinIPC As WinIPC
            Public m_WinLED As WinLED
            Public m_WinLock As WinLock
            Public m_WinLogin As WinLogin
            Public m_WinManufacting As WinManufacting
            Public m_WinMatrixRcycle As WinMatrixRcycle
            Public m_WinOverText As WinOverText
            Public m_WinPanelAdjust As WinPanelAdjust
            Public m_WinPanelImage As WinPanelImage
            Public m_WinSetSwitch As WinSetSwitch
            Public m_WinSplash As WinSplash
            Public m_WinSystem As WinSystem
            Public m_WinTrialTime As WinTrialTime
            Public m_WinVersion As WinVersion
            Public m_WinWaite As WinWaite

            ''' <summary>
            ''' ThreadStatic gives each thread its own table, which starts as Nothing on every
            ''' thread. For that reason the re-entry check in Create__Instance__ only sees
            ''' constructions under way on the calling thread.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' All the window properties follow this pattern. Reading calls Create__Instance__ and
            ''' stores the result. Assigning the stored instance does nothing, assigning Nothing
            ''' clears the field, and any other window raises ArgumentException. For example, after
            ''' frmInputAdjust = Nothing, the next read constructs a fresh frmInputAdjust.
            ''' </summary>
            Public Property frmInputAdjust() As frmInputAdjust
                Get
                    ' The result is written back into the field. The first read therefore
                    ' constructs the window, and later reads return that same object until the
                    ' field is cleared.
                    m_frmInputAdjust = Create__Instance__(m_frmInputAdjust)
                    Return m_frmInputAdjust
                End Get
                Set(value As frmInputAdjust)
                    ' This early return also covers assigning Nothing when the field is already
                    ' Nothing, so clearing twice is harmless.
                    If value Is m_frmInputAdjust Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_frmInputAdjust)
                        Return
                    End If
                    ' Only windows the holder built itself may be stored. Handing it an outside
                    ' instance is rejected rather than silently replacing the field.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property MainWindow() As MainWindow
                Get
                    ' Reading this property just to test it constructs a MainWindow if none exists
                    ' yet. Checking m_MainWindow instead avoids creating one.
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set(value As MainWindow)
                    If value Is m_MainWindow Then Return
                    If value Is Nothing Then
                        ' Only the holder's reference is dropped here. See Dispose__Instance__ for
                        ' what happens to the window object.
                        Dispose__Instance__(m_MainWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property MetroDlg() As MetroDlg
                Get
                    m_MetroDlg = Create__Instance__(m_MetroDlg)
                    Return m_MetroDlg
                End Get
                Set(value As MetroDlg)
                    If value Is m_MetroDlg Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_MetroDlg)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinAbout() As WinAbout
                Get
                    m_WinAbout = Create__Instance__(m_WinAbout)
                    Return m_WinAbout
                End Get
                Set(value As WinAbout)
                    If value Is m_WinAbout Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinAbout)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinDecoder() As WinDecoder
                Get
                    m_WinDecoder = Create__Instance__(m_WinDecoder)
                    Return m_WinDecoder
                End Get
                Set(value As WinDecoder)
                    If value Is m_WinDecoder Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinDecoder)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WindowWizard() As WindowWizard
                Get
                    m_WindowWizard = Create__Instance__(m_WindowWizard)
                    Return m_WindowWizard
                End Get
                Set(value As WindowWizard)
                    If value Is m_WindowWizard Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WindowWizard)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinInput() As WinInput
                Get
                    m_WinInput = Create__Instance__(m_WinInput)
                    Return m_WinInput
                End Get
                Set(value As WinInput)
                    If value Is m_WinInput Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinInput)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinIPC() As WinIPC
                Get
                    m_WinIPC = Create__Instance__(m_WinIPC)
                    Return m_WinIPC
                End Get
                Set(value As WinIPC)
                    If value Is m_WinIPC Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinIPC)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinLED() As WinLED
                Get
                    m_WinLED = Create__Instance__(m_WinLED)
                    Return m_WinLED
                End Get
                Set(value As WinLED)
                    If value Is m_WinLED Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinLED)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinLock() As WinLock
                Get
                    m_WinLock = Create__Instance__(m_WinLock)
                    Return m_WinLock
                End Get
                Set(value As WinLock)
                    If value Is m_WinLock Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinLock)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinLogin() As WinLogin
                Get
                    m_WinLogin = Create__Instance__(m_WinLogin)
                    Return m_WinLogin
                End Get
                Set(value As WinLogin)
                    If value Is m_WinLogin Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinLogin)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinManufacting() As WinManufacting
                Get
                    m_WinManufacting = Create__Instance__(m_WinManufacting)
                    Return m_WinManufacting
                End Get
                Set(value As WinManufacting)
                    If value Is m_WinManufacting Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinManufacting)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinMatrixRcycle() As WinMatrixRcycle
                Get
                    m_WinMatrixRcycle = Create__Instance__(m_WinMatrixRcycle)
                    Return m_WinMatrixRcycle
                End Get
                Set(value As WinMatrixRcycle)
                    If value Is m_WinMatrixRcycle Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinMatrixRcycle)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinOverText() As WinOverText
                Get
                    m_WinOverText = Create__Instance__(m_WinOverText)
                    Return m_WinOverText
                End Get
                Set(value As WinOverText)
                    If value Is m_WinOverText Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinOverText)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinPanelAdjust() As WinPanelAdjust
                Get
                    m_WinPanelAdjust = Create__Instance__(m_WinPanelAdjust)
                    Return m_WinPanelAdjust
                End Get
                Set(value As WinPanelAdjust)
                    If value Is m_WinPanelAdjust Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinPanelAdjust)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinPanelImage() As WinPanelImage
                Get
                    m_WinPanelImage = Create__Instance__(m_WinPanelImage)
                    Return m_WinPanelImage
                End Get
                Set(value As WinPanelImage)
                    If value Is m_WinPanelImage Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinPanelImage)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinSetSwitch() As WinSetSwitch
                Get
                    m_WinSetSwitch = Create__Instance__(m_WinSetSwitch)
                    Return m_WinSetSwitch
                End Get
                Set(value As WinSetSwitch)
                    If value Is m_WinSetSwitch Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinSetSwitch)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinSplash() As WinSplash
                Get
                    m_WinSplash = Create__Instance__(m_WinSplash)
                    Return m_WinSplash
                End Get
                Set(value As WinSplash)
                    If value Is m_WinSplash Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinSplash)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinSystem() As WinSystem
                Get
                    m_WinSystem = Create__Instance__(m_WinSystem)
                    Return m_WinSystem
                End Get
                Set(value As WinSystem)
                    If value Is m_WinSystem Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinSystem)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinTrialTime() As WinTrialTime
                Get
                    m_WinTrialTime = Create__Instance__(m_WinTrialTime)
                    Return m_WinTrialTime
                End Get
                Set(value As WinTrialTime)
                    If value Is m_WinTrialTime Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinTrialTime)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinVersion() As WinVersion
                Get
                    m_WinVersion = Create__Instance__(m_WinVersion)
                    Return m_WinVersion
                End Get
                Set(value As WinVersion)
                    If value Is m_WinVersion Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinVersion)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            Public Property WinWaite() As WinWaite
                Get
                    m_WinWaite = Create__Instance__(m_WinWaite)
                    Return m_WinWaite
                End Get
                Set(value As WinWaite)
                    If value Is m_WinWaite Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_WinWaite)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
                If Instance Is Nothing Then
                    ' A non-Nothing table means this thread has already built a window before, or
                    ' is building one now.
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Only the same type counts as re-entry. A MainWindow constructor that
                        ' reads My.Windows.WinLogin adds a second key and is allowed.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The table is allocated on the first window creation on each thread and
                        ' is then reused for that thread's later creations.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' Hashtable.Add throws on a duplicate key. The ContainsKey test above
                    ' guarantees the key is absent at this point.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' Returning from inside Try still runs Finally, after the constructor
                        ' finishes and before the caller stores the result.
                        Return New T()
                    Finally
                        ' Removal happens even when the constructor throws. Without it, a failed
                        ' construction would leave the type marked, and every later read would be
                        ' reported as re-entry.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                End If
                ' Reads after the first all reach this line and return the same reference until
                ' the property is set to Nothing.
                Return Instance
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Equals
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                ' Object.Equals compares references, so two holders are equal only when they are
                ' the same object.
                Return MyBase.Equals(o)
            End Function

            ''' <summary>
            ''' GetHashCode
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                ' Object.GetHashCode is used unchanged, which keeps it consistent with the
                ' reference equality of Equals.
                Return MyBase.GetHashCode
            End Function

            ''' <summary>
            ''' GetType
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' Calls to GetType inside this assembly bind to this Friend overload instead of
                ' Object.GetType. Because the class is NotInheritable, the runtime type is always
                ' MyWindows, so returning the constant gives the same answer.
                Return GetType(MyWindows)
            End Function

            ''' <summary>
            ''' ToString
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                ' Object.ToString yields the type's full name. Like the other overrides here, it
                ' is hidden from the editor's member list.
                Return MyBase.ToString
            End Function
        End Class
    End Module
End Namespace

#End If
