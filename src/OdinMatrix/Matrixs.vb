Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text

Namespace Global.OdinMatrix

    ''' <summary>
    ''' The video matrices and their binary file Matrix.bin. The field order written by
    ''' WriteMatrixData must match the order read by ReadMatrixData. The project names this
    ''' namespace RalnebexMatrix too.
    ''' </summary>
    Public Class Matrixs
        Dim mMatrixFile As String
        Private _curMatrixs As ObservableCollection(Of Matrix)
        Public Property curMatrixs() As ObservableCollection(Of Matrix)
            Get
                Return _curMatrixs
            End Get
            Set(ByVal value As ObservableCollection(Of Matrix))
                _curMatrixs = value
            End Set
        End Property

        Public ReadOnly Property Version() As String
            Get
                Return "V1.0"
            End Get
        End Property

        ''' <summary>
        ''' One output of a matrix: where it goes (OutType 0 = big screen, 1 = the wall controller)
        ''' on which channel, and its polling settings.
        ''' </summary>
        Public Class OutPut
            Public Property OutType As Integer
            Public Property OutChannal As Integer
            Public Property Rcycle As Boolean
            Public Property MinInput As Integer
            Public Property MaxInput As Integer

            ''' <summary>
            ''' A separate output with the same values, so a page can edit it apart from the stored one.
            ''' </summary>
            Public Function Copy() As OutPut
                Return DirectCast(MemberwiseClone(), OutPut)
            End Function
        End Class

        ''' <summary>
        ''' A preset stored in the matrix itself, called and saved by its number.
        ''' </summary>
        Public Class MatrixScene
            Public Property SceneNo As Integer
            Public Property SceneName As String = ""
        End Class

        Public Class Matrix
            Public Property MatrixType As Integer
            Public Property MatrixName As String = ""
            Public Property MatrixID As Integer
            Public Property MatrixDefinedBySystem As Boolean
            ' Per input, 0-based: the input the matrix really switches (see MatrixInputRedirect).
            Public Property MatrixInput As New ObservableCollection(Of Integer)
            Public Property MatrixInputStart As Boolean
            ' Above 255 an input takes two bytes.
            Public Property MatrixInputAnd As Integer = 255
            Public Property MatrixInputRedirect As Boolean
            Public Property MatrixInputBit As Boolean
            Public Property MatrixOutput As New ObservableCollection(Of OutPut)
            Public Property MatrixOutputStart As Boolean
            Public Property MatrixOutputAnd As Integer = 255
            Public Property MatrixOutputBit As Boolean
            Public Property MatrixInOutBCD As Boolean
            Public Property MatrixInputOutputWordAnd As Boolean
            Public Property MatrixSwitchCmd As String = ""
            Public Property MatrixSwitchCmd2 As String = ""
            Public Property MatrixSplitCmd As String = ""
            Public Property MatrixSplitCmd2 As String = ""
            ' 0 = ASCII, any other value binary.
            Public Property MatrixCommandType As Integer
            Public Property MatrixLengthStart As Integer = 1
            Public Property MatrixLengthEnd As Integer = 1
            Public Property MatrixFixSize As Boolean
            Public Property MatrixLoadScene As String = ""
            Public Property MatrixSaveScene As String = ""
            ' 0 = sum, 1 = XOR.
            Public Property MatrixCSMethod As Integer
            Public Property MatrixCSStartBit As Integer = 1
            Public Property MatrixCSEndBit As Integer = 1
            Public Property MatrixCSCalValue As Integer = 255
            Public Property MatrixCSSum As Integer
            Public Property MatrixFixCSSum As Boolean
            Public Property MatrixCSWord As Boolean
            Public Property Show As Boolean
            ' Polling interval in seconds, 5 to 120.
            Public Property RcycleTime As Integer = 5
            Public Property Scene As New ObservableCollection(Of MatrixScene)

            ''' <summary>
            ''' The same values as MatrixInput, by 0-based position.
            ''' </summary>
            Public Property MatrixRealInput(ByVal Index As Integer) As Integer
                Get
                    Return MatrixInput(Index)
                End Get
                Set(ByVal value As Integer)
                    MatrixInput(Index) = value
                End Set
            End Property

            ''' <summary>
            ''' Switches one input to several outputs. Cmd(0..1) is the 1-based input, low byte first;
            ''' Cmd(2..Length-1) are 1-based positions in MatrixOutput. A matrix of the built-in protocol
            ''' gets one FF frame through the controller: FF, length, MatrixType, 02 (switch), the input
            ''' (two bytes high first when MatrixInputAnd is above 255, as in the polling frames), the
            ''' output positions, checksum. Any other matrix gets the commands its templates describe,
            ''' sent out of the controller's RS232 port.
            ''' </summary>
            Public Function ExecuteArrayCommand(ByVal Cmd() As Byte, ByVal Length As Integer, ByVal MatrixType As Integer) As Boolean
                Dim input As Integer = Cmd(0) + (CInt(Cmd(1)) << 8)
                If MatrixDefinedBySystem Then
                    Dim sendbytes(Length + 4) As Byte
                    Dim pos As Integer = 4
                    sendbytes(0) = &HFF
                    sendbytes(2) = MatrixType
                    sendbytes(3) = &H2
                    If MatrixInputAnd > 255 Then
                        sendbytes(pos) = input >> 8
                        pos += 1
                    End If
                    sendbytes(pos) = input And 255
                    pos += 1
                    For i As Integer = 2 To Length - 1
                        sendbytes(pos) = Cmd(i)
                        pos += 1
                    Next
                    ' The length counts the checksum byte that SendBytesWithCS adds.
                    sendbytes(1) = pos + 1
                    NorreRen.ModuleGL.curExternal.SendBytesWithCS(sendbytes, pos + 1, False)
                    Return True
                End If

                ' The input the matrix switches: with redirect, the value stored for it.
                Dim inputIndex As Integer = input - 1
                If MatrixInputRedirect Then
                    inputIndex = MatrixInput(inputIndex)
                End If
                Dim inputValue As Integer = CodeNumber(inputIndex, MatrixInputStart, MatrixInputBit, MatrixInputAnd)
                Dim commands As New List(Of Byte())
                If MatrixOutputBit Then
                    ' By bit, one command carries every output.
                    Dim outputMask As Integer = 0
                    For i As Integer = 2 To Length - 1
                        outputMask = outputMask Or CodeNumber(Cmd(i) - 1, MatrixOutputStart, True, -1)
                    Next
                    AddCommands(commands, inputValue, outputMask And MatrixOutputAnd)
                Else
                    For i As Integer = 2 To Length - 1
                        AddCommands(commands, inputValue, CodeNumber(Cmd(i) - 1, MatrixOutputStart, False, MatrixOutputAnd))
                    Next
                End If

                If NorreRen.ModuleGL.curExternal.SetRS232OutputOnOff(True) Then
                    For Each aCommand As Byte() In commands
                        NorreRen.ModuleGL.curExternal.SendBytesByPass(aCommand, aCommand.Length)
                    Next
                    NorreRen.ModuleGL.curExternal.SetRS232OutputOnOff(False)
                    Return True
                End If
                Return False
            End Function

            ''' <summary>
            ''' The number sent for a 0-based input or output: counted from 0 or from 1, then as a bit
            ''' (1 shifted left by that number) when by bit, then masked with the And value.
            ''' </summary>
            Private Function CodeNumber(ByVal Index As Integer, ByVal FromZero As Boolean, ByVal ByBit As Boolean, ByVal AndValue As Integer) As Integer
                Dim number As Integer = Index
                If Not FromZero Then number += 1
                If ByBit Then number = 1 << number
                Return number And AndValue
            End Function

            ''' <summary>
            ''' Builds the switch command and, when it is set, the second switch command for one
            ''' input and output.
            ''' </summary>
            Private Sub AddCommands(ByVal Commands As List(Of Byte()), ByVal InputValue As Integer, ByVal OutputValue As Integer)
                Commands.Add(BuildCommand(MatrixSwitchCmd, InputValue, OutputValue))
                If MatrixSwitchCmd2 <> "" Then
                    Commands.Add(BuildCommand(MatrixSwitchCmd2, InputValue, OutputValue))
                End If
            End Sub

            ''' <summary>
            ''' A template marks where the input goes with {I}, the output with {O} and the checksum
            ''' with {C}. An ASCII template is plain text, and the numbers go in as decimal text; a
            ''' binary template is hex bytes separated by spaces ("BB 01 {I} {O} 00 {C}"), and the
            ''' numbers go in as one byte, two bytes high first when their And value is above 255, BCD
            ''' coded when MatrixInOutBCD is set. Binary commands without a fixed length get their
            ''' length (all bytes) at the 1-based positions MatrixLengthStart to MatrixLengthEnd. The
            ''' checksum (one byte, two high first with MatrixCSWord) is the sum or XOR of the bytes at
            ''' the 1-based positions MatrixCSStartBit to MatrixCSEndBit, its own bytes counted as 0,
            ''' masked with MatrixCSCalValue; with MatrixFixCSSum it is MatrixCSSum.
            ''' </summary>
            Private Function BuildCommand(ByVal Template As String, ByVal InputValue As Integer, ByVal OutputValue As Integer) As Byte()
                Dim bytes As New List(Of Byte)
                Dim csPos As Integer = -1
                Dim csSize As Integer = If(MatrixCSWord, 2, 1)
                If MatrixCommandType = 0 Then
                    Dim rest As String = Template
                    Do While rest <> ""
                        If rest.StartsWith("{I}") Then
                            bytes.AddRange(Encoding.ASCII.GetBytes(InputValue.ToString()))
                        ElseIf rest.StartsWith("{O}") Then
                            bytes.AddRange(Encoding.ASCII.GetBytes(OutputValue.ToString()))
                        ElseIf rest.StartsWith("{C}") Then
                            csPos = bytes.Count
                            bytes.AddRange(New Byte(csSize - 1) {})
                        Else
                            bytes.AddRange(Encoding.ASCII.GetBytes(rest.Substring(0, 1)))
                            rest = rest.Substring(1)
                            Continue Do
                        End If
                        rest = rest.Substring(3)
                    Loop
                Else
                    For Each token As String In Template.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        If token = "{I}" Then
                            AddNumber(bytes, InputValue, MatrixInputAnd)
                        ElseIf token = "{O}" Then
                            AddNumber(bytes, OutputValue, MatrixOutputAnd)
                        ElseIf token = "{C}" Then
                            csPos = bytes.Count
                            bytes.AddRange(New Byte(csSize - 1) {})
                        Else
                            bytes.Add(Convert.ToByte(token, 16))
                        End If
                    Next
                    If Not MatrixFixSize Then
                        PutValue(bytes, MatrixLengthStart - 1, MatrixLengthEnd - MatrixLengthStart + 1, bytes.Count)
                    End If
                End If

                If csPos >= 0 Then
                    Dim checkSum As Integer = 0
                    If MatrixFixCSSum Then
                        checkSum = MatrixCSSum
                    Else
                        For i As Integer = Math.Max(MatrixCSStartBit, 1) - 1 To Math.Min(MatrixCSEndBit, bytes.Count) - 1
                            If MatrixCSMethod = 1 Then
                                checkSum = checkSum Xor bytes(i)
                            Else
                                checkSum += bytes(i)
                            End If
                        Next
                        checkSum = checkSum And MatrixCSCalValue
                    End If
                    PutValue(bytes, csPos, csSize, checkSum)
                End If
                Return bytes.ToArray()
            End Function

            Private Sub AddNumber(ByVal Bytes As List(Of Byte), ByVal Value As Integer, ByVal AndValue As Integer)
                Dim size As Integer = If(AndValue > 255, 2, 1)
                If MatrixInOutBCD Then
                    Value = Convert.ToInt32(Value.ToString(), 16)
                End If
                Bytes.AddRange(New Byte(size - 1) {})
                PutValue(Bytes, Bytes.Count - size, size, Value)
            End Sub

            ''' <summary>
            ''' Writes Value over Size bytes from the 0-based Position, high byte first; bytes past the
            ''' end of the command are left out.
            ''' </summary>
            Private Sub PutValue(ByVal Bytes As List(Of Byte), ByVal Position As Integer, ByVal Size As Integer, ByVal Value As Integer)
                For i As Integer = 0 To Size - 1
                    If Position + i >= 0 AndAlso Position + i < Bytes.Count Then
                        Bytes(Position + i) = (Value >> (8 * (Size - 1 - i))) And 255
                    End If
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Clears the list and loads it from the file. With no file, or a file of another version,
        ''' the list stays empty and the result is False.
        ''' </summary>
        Public Function ReadMatrixData() As Boolean
            curMatrixs.Clear()
            If Not File.Exists(mMatrixFile) Then
                Return False
            End If
            Dim fs As BinaryReader = New BinaryReader(File.Open(mMatrixFile, FileMode.Open))
            If fs.ReadString() <> Version Then
                fs.Close()
                Return False
            End If
            Dim lcount As Integer = fs.ReadInt32()
            For i As Integer = 0 To lcount - 1
                Dim aMatrix As New Matrix
                With aMatrix
                    .MatrixType = fs.ReadInt32()
                    .MatrixName = fs.ReadString()
                    .MatrixID = fs.ReadInt32()
                    .MatrixDefinedBySystem = fs.ReadBoolean()
                    Dim inputCount As Integer = fs.ReadInt32()
                    For j As Integer = 0 To inputCount - 1
                        .MatrixInput.Add(fs.ReadInt32())
                    Next
                    .MatrixInputStart = fs.ReadBoolean()
                    .MatrixInputAnd = fs.ReadInt32()
                    .MatrixInputRedirect = fs.ReadBoolean()
                    .MatrixInputBit = fs.ReadBoolean()
                    Dim outputCount As Integer = fs.ReadInt32()
                    For j As Integer = 0 To outputCount - 1
                        .MatrixOutput.Add(New OutPut() With {.OutType = fs.ReadInt32(),
                                                             .OutChannal = fs.ReadInt32(),
                                                             .Rcycle = fs.ReadBoolean(),
                                                             .MinInput = fs.ReadInt32(),
                                                             .MaxInput = fs.ReadInt32()})
                    Next
                    .MatrixOutputStart = fs.ReadBoolean()
                    .MatrixOutputAnd = fs.ReadInt32()
                    .MatrixOutputBit = fs.ReadBoolean()
                    .MatrixInOutBCD = fs.ReadBoolean()
                    .MatrixInputOutputWordAnd = fs.ReadBoolean()
                    .MatrixSwitchCmd = fs.ReadString()
                    .MatrixSwitchCmd2 = fs.ReadString()
                    .MatrixSplitCmd = fs.ReadString()
                    .MatrixSplitCmd2 = fs.ReadString()
                    .MatrixCommandType = fs.ReadInt32()
                    .MatrixLengthStart = fs.ReadInt32()
                    .MatrixLengthEnd = fs.ReadInt32()
                    .MatrixFixSize = fs.ReadBoolean()
                    .MatrixLoadScene = fs.ReadString()
                    .MatrixSaveScene = fs.ReadString()
                    .MatrixCSMethod = fs.ReadInt32()
                    .MatrixCSStartBit = fs.ReadInt32()
                    .MatrixCSEndBit = fs.ReadInt32()
                    .MatrixCSCalValue = fs.ReadInt32()
                    .MatrixCSSum = fs.ReadInt32()
                    .MatrixFixCSSum = fs.ReadBoolean()
                    .MatrixCSWord = fs.ReadBoolean()
                    .Show = fs.ReadBoolean()
                    .RcycleTime = fs.ReadInt32()
                    Dim sceneCount As Integer = fs.ReadInt32()
                    For j As Integer = 0 To sceneCount - 1
                        .Scene.Add(New MatrixScene() With {.SceneNo = fs.ReadInt32(), .SceneName = fs.ReadString()})
                    Next
                End With
                curMatrixs.Add(aMatrix)
            Next
            fs.Close()
            Return True
        End Function

        ''' <summary>
        ''' The file holds the version string, the matrix count, then each matrix field by field,
        ''' its inputs, outputs and scenes each as a count and their records.
        ''' </summary>
        Public Function WriteMatrixData() As Boolean
            Dim fs As BinaryWriter = New BinaryWriter(File.Open(mMatrixFile, FileMode.Create))
            fs.Write(Version)
            fs.Write(curMatrixs.Count)
            For Each aMatrix As Matrix In curMatrixs
                With aMatrix
                    fs.Write(.MatrixType)
                    fs.Write(If(.MatrixName, ""))
                    fs.Write(.MatrixID)
                    fs.Write(.MatrixDefinedBySystem)
                    fs.Write(.MatrixInput.Count)
                    For Each aInput As Integer In .MatrixInput
                        fs.Write(aInput)
                    Next
                    fs.Write(.MatrixInputStart)
                    fs.Write(.MatrixInputAnd)
                    fs.Write(.MatrixInputRedirect)
                    fs.Write(.MatrixInputBit)
                    fs.Write(.MatrixOutput.Count)
                    For Each aOutput As OutPut In .MatrixOutput
                        fs.Write(aOutput.OutType)
                        fs.Write(aOutput.OutChannal)
                        fs.Write(aOutput.Rcycle)
                        fs.Write(aOutput.MinInput)
                        fs.Write(aOutput.MaxInput)
                    Next
                    fs.Write(.MatrixOutputStart)
                    fs.Write(.MatrixOutputAnd)
                    fs.Write(.MatrixOutputBit)
                    fs.Write(.MatrixInOutBCD)
                    fs.Write(.MatrixInputOutputWordAnd)
                    fs.Write(If(.MatrixSwitchCmd, ""))
                    fs.Write(If(.MatrixSwitchCmd2, ""))
                    fs.Write(If(.MatrixSplitCmd, ""))
                    fs.Write(If(.MatrixSplitCmd2, ""))
                    fs.Write(.MatrixCommandType)
                    fs.Write(.MatrixLengthStart)
                    fs.Write(.MatrixLengthEnd)
                    fs.Write(.MatrixFixSize)
                    fs.Write(If(.MatrixLoadScene, ""))
                    fs.Write(If(.MatrixSaveScene, ""))
                    fs.Write(.MatrixCSMethod)
                    fs.Write(.MatrixCSStartBit)
                    fs.Write(.MatrixCSEndBit)
                    fs.Write(.MatrixCSCalValue)
                    fs.Write(.MatrixCSSum)
                    fs.Write(.MatrixFixCSSum)
                    fs.Write(.MatrixCSWord)
                    fs.Write(.Show)
                    fs.Write(.RcycleTime)
                    fs.Write(.Scene.Count)
                    For Each aScene As MatrixScene In .Scene
                        fs.Write(aScene.SceneNo)
                        fs.Write(If(aScene.SceneName, ""))
                    Next
                End With
            Next
            fs.Close()
            Return True
        End Function

        Public Sub New()
            curMatrixs = New ObservableCollection(Of Matrix)
            ' Resolved against the working directory at construction time, as Panel.bin is.
            mMatrixFile = Environment.CurrentDirectory & "\" & "Matrix.bin"
        End Sub

    End Class

End Namespace
