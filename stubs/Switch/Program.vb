' Stand-in for the managed network switch of a distributed installation: its command line as the
' program's SwitcherH3C uses it over TCP (Telnet without option negotiation).
' Usage: Switch <port> [user] [password]   (listens on 127.0.0.1; user and password default to admin)
' It asks for the login, refuses a wrong one, keeps the static multicast entries that
' "mac-address multicast <mac> interface <if> vlan <v>" adds and "undo mac-address multicast <mac>
' [interface <if>] vlan <v>" removes (refusing MACs in 0100-5exx-xxxx and 3333-xxxx-xxxx, as H3C
' switches do), lists them on "display mac-address multicast", prints every line to the console and
' answers each line with its prompt.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Private mUser As String = "admin"
    Private mPassword As String = "admin"
    ' "mac vlan" -> interfaces
    Private ReadOnly mEntries As New SortedDictionary(Of String, SortedSet(Of String))

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: Switch <port> [user] [password]")
            Return 1
        End If
        If args.Length > 1 Then mUser = args(1)
        If args.Length > 2 Then mPassword = args(2)
        Dim aListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        aListener.Start()
        Console.WriteLine("Switch stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim aClient As TcpClient = aListener.AcceptTcpClient()
            Dim aThread As New Thread(Sub() Serve(aClient))
            aThread.IsBackground = True
            aThread.Start()
        Loop
    End Function

    Private Sub Serve(aClient As TcpClient)
        Try
            Using aClient
                Dim aReader As New StreamReader(aClient.GetStream(), Text.Encoding.ASCII)
                Dim aWriter As New StreamWriter(aClient.GetStream(), Text.Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                aWriter.Write(vbCrLf & "Login authentication" & vbCrLf & vbCrLf & "Username:")
                Dim aUser As String = aReader.ReadLine()
                aWriter.Write("Password:")
                Dim aPassword As String = aReader.ReadLine()
                If aUser <> mUser Or aPassword <> mPassword Then
                    Console.WriteLine("login refused: " & aUser)
                    aWriter.Write(vbCrLf & "% Login failed!" & vbCrLf & vbCrLf & "Username:")
                    Return
                End If
                Console.WriteLine("login: " & aUser)
                Dim aPrompt As String = "<Switch>"
                aWriter.Write(vbCrLf & aPrompt)
                Do
                    Dim aLine As String = aReader.ReadLine()
                    If aLine Is Nothing Then Exit Do
                    aLine = aLine.Trim()
                    Console.WriteLine(aLine)
                    Dim aAnswer As String = ""
                    Dim aWords() As String = aLine.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If aLine = "system-view" Then
                        aPrompt = "[Switch]"
                    ElseIf aLine = "quit" Then
                        If aPrompt = "<Switch>" Then Exit Do
                        aPrompt = "<Switch>"
                    ElseIf aLine = "display mac-address multicast" Then
                        SyncLock mEntries
                            For Each aEntry In mEntries
                                aAnswer &= aEntry.Key & " " & String.Join(" ", aEntry.Value) & vbCrLf
                            Next
                        End SyncLock
                    ElseIf aPrompt = "[Switch]" AndAlso aWords.Length >= 5 AndAlso String.Join(" ", aWords, 0, 2) = "mac-address multicast" AndAlso aWords(aWords.Length - 2) = "vlan" Then
                        aAnswer = ChangeEntry(aWords, 2, True)
                    ElseIf aPrompt = "[Switch]" AndAlso aWords.Length >= 5 AndAlso String.Join(" ", aWords, 0, 3) = "undo mac-address multicast" AndAlso aWords(aWords.Length - 2) = "vlan" Then
                        aAnswer = ChangeEntry(aWords, 3, False)
                    ElseIf aLine <> "" Then
                        aAnswer = " % Unrecognized command found at '^' position." & vbCrLf
                    End If
                    aWriter.Write(vbCrLf & aAnswer & aPrompt)
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>aWords(aMacPos) is the MAC; the interfaces follow "interface" up to "vlan".</summary>
    Private Function ChangeEntry(aWords() As String, aMacPos As Integer, aAdd As Boolean) As String
        Dim aKey As String = aWords(aMacPos).ToLower() & " vlan " & aWords(aWords.Length - 1)
        Dim aInterfaces As New List(Of String)
        If aWords(aMacPos + 1) = "interface" Then
            For i As Integer = aMacPos + 2 To aWords.Length - 3
                aInterfaces.Add(aWords(i))
            Next
        End If
        If aAdd And aInterfaces.Count = 0 Then Return " % Incomplete command found at '^' position." & vbCrLf
        If aAdd And (aKey.StartsWith("0100-5e") Or aKey.StartsWith("3333-")) Then Return " % Wrong parameter found at '^' position." & vbCrLf
        SyncLock mEntries
            If aAdd Then
                If Not mEntries.ContainsKey(aKey) Then mEntries(aKey) = New SortedSet(Of String)
                mEntries(aKey).UnionWith(aInterfaces)
            ElseIf mEntries.ContainsKey(aKey) Then
                If aInterfaces.Count = 0 Then
                    mEntries.Remove(aKey)
                Else
                    mEntries(aKey).ExceptWith(aInterfaces)
                    If mEntries(aKey).Count = 0 Then mEntries.Remove(aKey)
                End If
            End If
        End SyncLock
        Return ""
    End Function
End Module
