' Stand-in for the wall controller that src/ClassExternal.vb drives, written for this project.
' It listens on 127.0.0.1:<port>, answers the heartbeat, the device type and the card lists with the
' cards named on its command line, acknowledges the other commands of the frame table, refuses to set
' a trial time and answers the trial-time query with no time left. Other bytes (panel, matrix and
' client pass-through) are only printed.
'
'   dotnet run --project stubs/Controller -- <port> [--type N] [--in 22,22,10] [--out 90,90,90,90]
'
' --in:  input card codes in hex, four inputs a card (22 = HI_HDMI4 with feedback, 3 = H_HDMI4,
'        10 = IP_CAMERA4, 42 = IP_HDMI). --out: one hex code per output (90 = H_HDMI2, 80 = IP_HDMI).
' --type: the device type reported (default 1).
' Console lines send card notices (cards count from 0): "add <card> <code>", "remove <card>",
' "insert <card>".
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    ' The codes of the frame table at the top of src/ClassExternal.vb (GRP * 256 + FN).
    Const HeartBeat As Integer = &H6001
    Const DeviceType As Integer = &H6002
    Const TrialTime As Integer = &H600E
    Const InputCards As Integer = &H6101
    Const OutputCards As Integer = &H6102
    Const IPCardAddr As Integer = &H6103
    Const CardNotice As Integer = &H6104
    ' The commands answered with 00 (done).
    ReadOnly Commands As Integer() = {&H6003, &H6004, &H6105, &H6106, &H6107, &H6108,
                                      &H6201, &H6202, &H6203, &H6204, &H6205, &H6206, &H6207,
                                      &H6301, &H6302, &H6303,
                                      &H6401, &H6402, &H6403, &H6404, &H6405, &H6406, &H6407,
                                      &H6501, &H6502, &H6503, &H6504,
                                      &H6601, &H6602, &H6603, &H6604, &H6605}
    Const InputsPerCard As Integer = 4

    Private mType As Byte = 1
    Private ReadOnly mInputs As New List(Of Byte)
    Private ReadOnly mOutputs As New List(Of Byte)
    Private mStream As NetworkStream
    Private ReadOnly mSendLock As New Object

    Function Main(args As String()) As Integer
        Dim aPort As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), aPort) Then
            Console.WriteLine("usage: Controller <port> [--type N] [--in 22,22] [--out 90,90]")
            Return 1
        End If
        For i As Integer = 1 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--type" : mType = CByte(args(i + 1))
                Case "--in"
                    For Each aCode In args(i + 1).Split(","c)
                        For k As Integer = 1 To InputsPerCard
                            mInputs.Add(Convert.ToByte(aCode, 16))
                        Next
                    Next
                Case "--out"
                    For Each aCode In args(i + 1).Split(","c)
                        mOutputs.Add(Convert.ToByte(aCode, 16))
                    Next
            End Select
        Next
        Dim aListener As New TcpListener(IPAddress.Loopback, aPort)
        aListener.Start()
        Console.WriteLine("Controller stand-in on 127.0.0.1:" & aPort & ", " & mInputs.Count & " inputs, " & mOutputs.Count & " outputs")
        Dim aConsole As New Thread(AddressOf ReadConsole) With {.IsBackground = True}
        aConsole.Start()
        Do
            Using aClient As TcpClient = aListener.AcceptTcpClient()
                Console.WriteLine("program connected")
                Serve(aClient.GetStream())
                Console.WriteLine("program disconnected")
            End Using
        Loop
    End Function

    Private Sub Serve(aStream As NetworkStream)
        mStream = aStream
        Dim aBuffer(4095) As Byte
        Dim aReceived As New List(Of Byte)
        Dim aSkipped As New List(Of Byte)
        Do
            Dim aLength As Integer
            Try
                aLength = aStream.Read(aBuffer, 0, aBuffer.Length)
            Catch ex As Exception
                Exit Do
            End Try
            If aLength = 0 Then Exit Do
            aReceived.AddRange(aBuffer.Take(aLength))
            Do While aReceived.Count >= 2
                Dim aFrameLength As Integer = aReceived(1)
                If aReceived(0) = &H7E AndAlso aFrameLength >= 7 AndAlso aReceived.Count < aFrameLength Then Exit Do
                If aReceived(0) = &H7E AndAlso aFrameLength >= 7 AndAlso CheckSum(aReceived, aFrameLength - 1) = aReceived(aFrameLength - 1) Then
                    Answer(aReceived.GetRange(0, aFrameLength).ToArray())
                    aReceived.RemoveRange(0, aFrameLength)
                Else
                    aSkipped.Add(aReceived(0))
                    aReceived.RemoveAt(0)
                End If
            Loop
            If aSkipped.Count > 0 Then
                Console.WriteLine("pass-through: " & BitConverter.ToString(aSkipped.ToArray()))
                aSkipped.Clear()
            End If
        Loop
        mStream = Nothing
    End Sub

    Private Function CheckSum(aBytes As IList(Of Byte), aCount As Integer) As Byte
        Dim aSum As Integer = 0
        For i As Integer = 0 To aCount - 1
            aSum += aBytes(i)
        Next
        Return CByte(&HFF - (aSum And &HFF))
    End Function

    Private Sub Answer(aFrame As Byte())
        Dim aCode As Integer = aFrame(4) * 256 + aFrame(5)
        Console.WriteLine("frame: " & BitConverter.ToString(aFrame))
        Select Case aCode
            Case HeartBeat
                Send(HeartBeat, {0})
            Case DeviceType
                Dim aFlags As Integer = 0
                ' Feedback images come from the codes IP_NEWMOINITOR (08) up to FunctionLCK (60):
                ' cameras, cards with feedback and distributed inputs, all read by the capture.
                If mInputs.Any(Function(c) c >= &H8 AndAlso c < &H60) Then aFlags = aFlags Or 1
                If mInputs.Contains(&H10) Then aFlags = aFlags Or 2
                If mInputs.Any(Function(c) c >= &H40 AndAlso c <= &H42) Then aFlags = aFlags Or 4
                Send(DeviceType, {mType, CByte(aFlags)})
            Case InputCards
                Send(InputCards, {CByte(mInputs.Count)}.Concat(mInputs).ToArray())
            Case OutputCards
                Send(OutputCards, {CByte(mOutputs.Count)}.Concat(mOutputs).ToArray())
            Case IPCardAddr
                Send(IPCardAddr, {aFrame(6), 127, 0, 0, 1})
            Case TrialTime
                ' Grants nothing: the query gets 0 seconds left, setting a time is refused.
                If aFrame(6) = 2 Then
                    Send(TrialTime, {2, 0, 0, 0, 0})
                ElseIf aFrame(6) = 1 Then
                    Send(TrialTime, {1})
                Else
                    Send(TrialTime, {0})
                End If
            Case Else
                If Commands.Contains(aCode) Then Send(aCode, {0})
        End Select
    End Sub

    Private Sub Send(aCode As Integer, aParams As Byte())
        Dim aFrame(6 + aParams.Length) As Byte
        aFrame(0) = &H7E
        aFrame(1) = CByte(aFrame.Length)
        aFrame(4) = CByte(aCode >> 8)
        aFrame(5) = CByte(aCode And &HFF)
        aParams.CopyTo(aFrame, 6)
        aFrame(aFrame.Length - 1) = CheckSum(aFrame, aFrame.Length - 1)
        SyncLock mSendLock
            Try
                If mStream IsNot Nothing Then mStream.Write(aFrame, 0, aFrame.Length)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Private Sub ReadConsole()
        Do
            Dim aLine As String = Console.ReadLine()
            If aLine Is Nothing Then Return
            Dim aWords As String() = aLine.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            Dim aCard As Integer
            If aWords.Length < 2 OrElse Not Integer.TryParse(aWords(1), aCard) Then Continue Do
            Dim aCodeAt As Integer = aCard * InputsPerCard
            Select Case aWords(0)
                Case "add"
                    If aWords.Length < 3 Then Continue Do
                    Dim aCode As Byte = Convert.ToByte(aWords(2), 16)
                    For k As Integer = 1 To InputsPerCard
                        mInputs.Add(aCode)
                    Next
                    Send(CardNotice, {1, CByte(aCard), aCode})
                Case "remove", "insert"
                    Dim aCode As Byte = If(aCodeAt < mInputs.Count, mInputs(aCodeAt), CByte(0))
                    Send(CardNotice, {If(aWords(0) = "remove", CByte(2), CByte(3)), CByte(aCard), aCode})
            End Select
        Loop
    End Sub
End Module
