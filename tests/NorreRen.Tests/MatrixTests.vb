Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks
Imports OdinMatrix
Imports Xunit

''' <summary>
''' The video matrices: Matrix.bin, and the switch ExecuteArrayCommand sends through the
''' controller (a listener of the test stands in for it on 127.0.0.1).
''' </summary>
Public Class MatrixTests

    ''' <summary>
    ''' The command PanelBackground.SwitchMatrix builds: the 1-based input low byte first, then the
    ''' 1-based output positions.
    ''' </summary>
    Private Shared Function SwitchCmd(ByVal Input As Integer, ParamArray Outputs() As Byte) As Byte()
        Dim aCmd(255) As Byte
        aCmd(0) = Input And 255
        aCmd(1) = Input >> 8
        Outputs.CopyTo(aCmd, 2)
        Return aCmd
    End Function

    ''' <summary>
    ''' Connects curExternal to a listener of the test, runs Send while answering each RS232
    ''' pass-through on/off frame (7E 08 00 00 60 04 xx CS) with done, and returns every byte the
    ''' controller received.
    ''' </summary>
    Friend Shared Function SentToController(ByVal Send As Action) As Byte()
        Dim aListener As New TcpListener(IPAddress.Loopback, 0)
        aListener.Start()
        Try
            ModuleGL.curExternal.ResetSocketBGWorker()
            ModuleGL.curExternal.Select_Port = ClassExternal.enumClassPortType.PORT_Intranet
            ModuleGL.curExternal.RemoteIpAddr = "127.0.0.1"
            ModuleGL.curExternal.RemotePort = CType(aListener.LocalEndpoint, IPEndPoint).Port
            Assert.True(ModuleGL.curExternal.Connect())
            Using aClient As Socket = aListener.AcceptSocket()
                aClient.ReceiveTimeout = 300
                Dim aSend As Task = Task.Run(Send)
                Dim aReceived As New List(Of Byte)
                Dim aBuffer(4095) As Byte
                Dim aAnswered As Integer = 0
                Do
                    Dim aDone As Boolean = aSend.IsCompleted
                    Try
                        Dim n As Integer = aClient.Receive(aBuffer)
                        If n = 0 Then Exit Do
                        aReceived.AddRange(aBuffer.Take(n))
                    Catch ex As SocketException
                        If aDone Then Exit Do
                    End Try
                    Do
                        Dim aAt As Integer = Find(aReceived.ToArray(), Hex("7E 08 00 00 60 04"), aAnswered)
                        If aAt < 0 Then Exit Do
                        aClient.Send(Hex("7E 08 00 00 60 04 00 15"))
                        aAnswered = aAt + 1
                    Loop
                Loop
                aSend.Wait()
                Return aReceived.ToArray()
            End Using
        Finally
            ModuleGL.curExternal.ResetSocketBGWorker()
            aListener.Stop()
        End Try
    End Function

    ''' <summary>Where Part starts in Bytes at or after From, or -1.</summary>
    Private Shared Function Find(ByVal Bytes() As Byte, ByVal Part() As Byte, Optional ByVal From As Integer = 0) As Integer
        For i As Integer = From To Bytes.Length - Part.Length
            If Bytes.Skip(i).Take(Part.Length).SequenceEqual(Part) Then Return i
        Next
        Return -1
    End Function

    Friend Shared Function Hex(ByVal Text As String) As Byte()
        Return Text.Split(" "c).Select(Function(t) Convert.ToByte(t, 16)).ToArray()
    End Function

    <Fact>
    Public Sub WrittenMatricesAreReadBackWithInputsOutputsAndScenes()
        Using New TestFolder()
            Dim aMatrixs As New Matrixs
            Dim aMatrix As New Matrixs.Matrix With {.MatrixName = "M1", .MatrixType = 3, .MatrixID = 7, .MatrixInputAnd = 511,
                .MatrixSwitchCmd = "{I}V{O}.", .MatrixCSMethod = 1, .MatrixCSWord = True, .Show = True, .RcycleTime = 30}
            aMatrix.MatrixInput.Add(2)
            aMatrix.MatrixInput.Add(0)
            aMatrix.MatrixOutput.Add(New Matrixs.OutPut With {.OutType = 1, .OutChannal = 4, .Rcycle = True, .MinInput = 1, .MaxInput = 9})
            aMatrix.Scene.Add(New Matrixs.MatrixScene With {.SceneNo = 5, .SceneName = "早会"})
            aMatrixs.curMatrixs.Add(aMatrix)
            Assert.True(aMatrixs.WriteMatrixData())

            Dim aRead As New Matrixs
            aRead.curMatrixs.Add(New Matrixs.Matrix)
            Assert.True(aRead.ReadMatrixData())
            Dim aBack = Assert.Single(aRead.curMatrixs)
            Assert.Equal({"M1", "3", "7", "511", "{I}V{O}.", "1", "True", "True", "30"},
                         {aBack.MatrixName, aBack.MatrixType, aBack.MatrixID, aBack.MatrixInputAnd, aBack.MatrixSwitchCmd,
                          aBack.MatrixCSMethod, aBack.MatrixCSWord, aBack.Show, aBack.RcycleTime}.Select(Function(v) v.ToString()))
            Assert.Equal({2, 0}, aBack.MatrixInput)
            Assert.Equal(2, aBack.MatrixRealInput(0))
            Dim aOutput = Assert.Single(aBack.MatrixOutput)
            Assert.Equal({1, 4, 1, 9}, {aOutput.OutType, aOutput.OutChannal, aOutput.MinInput, aOutput.MaxInput})
            Assert.True(aOutput.Rcycle)
            Dim aScene = Assert.Single(aBack.Scene)
            Assert.Equal(5, aScene.SceneNo)
            Assert.Equal("早会", aScene.SceneName)
        End Using
    End Sub

    <Fact>
    Public Sub ReadingWithoutAFileEmptiesTheList()
        Using New TestFolder()
            Dim aMatrixs As New Matrixs
            aMatrixs.curMatrixs.Add(New Matrixs.Matrix)
            Assert.False(aMatrixs.ReadMatrixData())
            Assert.Empty(aMatrixs.curMatrixs)
        End Using
    End Sub

    ''' <summary>
    ''' Input 12 to output 3 of "A5 00 {I} {O} {C}": the length at byte 2, the input in two bytes
    ''' (And above 255), both numbers BCD, the checksum over bytes 1 to 5.
    ''' </summary>
    <Theory>
    <InlineData(0, False, False, "A5 06 00 12 03 C0")>
    <InlineData(1, False, False, "A5 06 00 12 03 B2")>
    <InlineData(0, True, False, "A5 07 00 12 03 00 C1")>
    <InlineData(0, False, True, "A5 06 00 12 03 5A")>
    Public Sub BinaryTemplateMatrixGetsTheBytesItsFieldsDescribe(ByVal Method As Integer, ByVal TwoBytes As Boolean, ByVal Fixed As Boolean, ByVal Expected As String)
        Dim aMatrix As New Matrixs.Matrix With {.MatrixCommandType = 1, .MatrixSwitchCmd = "A5 00 {I} {O} {C}",
            .MatrixLengthStart = 2, .MatrixLengthEnd = 2, .MatrixInputAnd = 65535, .MatrixInOutBCD = True,
            .MatrixCSMethod = Method, .MatrixCSWord = TwoBytes, .MatrixCSCalValue = If(TwoBytes, 65535, 255),
            .MatrixCSStartBit = 1, .MatrixCSEndBit = 5, .MatrixFixCSSum = Fixed, .MatrixCSSum = &H5A}
        Dim aSent = SentToController(Sub() aMatrix.ExecuteArrayCommand(SwitchCmd(12, 3), 3, 3))
        Assert.NotEqual(-1, Find(aSent, Hex(Expected)))
    End Sub

    ''' <summary>
    ''' ASCII: one command per output, each followed by the second command; the input is
    ''' redirected (input 2 is stored as 5) and counted from 0, outputs from 1.
    ''' </summary>
    <Fact>
    Public Sub AsciiTemplateMatrixSendsOneCommandPerOutput()
        Dim aMatrix As New Matrixs.Matrix With {.MatrixSwitchCmd = "{I}V{O}.", .MatrixSwitchCmd2 = "GO",
            .MatrixInputRedirect = True, .MatrixInputStart = True}
        For Each aInput In {0, 5, 2}
            aMatrix.MatrixInput.Add(aInput)
        Next
        Dim aSent = SentToController(Sub() aMatrix.ExecuteArrayCommand(SwitchCmd(2, 1, 4), 4, 3))
        ' The RS232 pass-through is switched on before the commands and off after them.
        Dim aAt As Integer = Find(aSent, Hex("7E 08 00 00 60 04 01"))
        Assert.True(aAt >= 0, "RS232 on")
        For Each aPart In {"5V1.", "GO", "5V4.", "GO"}
            aAt = Find(aSent, Encoding.ASCII.GetBytes(aPart), aAt)
            Assert.True(aAt >= 0, aPart)
        Next
        Assert.True(Find(aSent, Hex("7E 08 00 00 60 04 00"), aAt) >= 0, "RS232 off")
    End Sub

    <Fact>
    Public Sub OutputsByBitGoInOneCommand()
        Dim aMatrix As New Matrixs.Matrix With {.MatrixCommandType = 1, .MatrixSwitchCmd = "5B {I} {O} 5D",
            .MatrixFixSize = True, .MatrixOutputStart = True, .MatrixOutputBit = True}
        Dim aSent = SentToController(Sub() aMatrix.ExecuteArrayCommand(SwitchCmd(1, 1, 3), 4, 3))
        Assert.NotEqual(-1, Find(aSent, Hex("5B 01 05 5D")))
    End Sub

    <Fact>
    Public Sub BuiltInMatrixGetsTheFFFrame()
        Dim aMatrix As New Matrixs.Matrix With {.MatrixDefinedBySystem = True, .MatrixType = 2}
        Dim aSent = SentToController(Sub() aMatrix.ExecuteArrayCommand(SwitchCmd(3, 1, 2), 4, 2))
        ' The checksum is FF less the low byte of the sum before it: FF+08+02+02+03+01+02 = 111, FF-11 = EE.
        Assert.NotEqual(-1, Find(aSent, Hex("FF 08 02 02 03 01 02 EE")))
    End Sub
End Class
