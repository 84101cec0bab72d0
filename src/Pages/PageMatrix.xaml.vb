' Edits the list of matrix definitions held in curMatrixs.curMatrixs through one WPF page. Picking
' an entry in ComMatrix copies that matrix into the form controls and into two page-owned buffers,
' curin and curout. The input and output buttons rebuild or edit those buffers, Change_Click and
' New_Click read every control and buffer back into a Matrix in the list, and Delete_Click removes
' one. ComMatrix items and the list must stay in the same order, because every handler uses the
' combo's SelectedIndex as the list index. Save_Click writes the list out, leaving the page
' reloads it, and WriteID_Click sends a short byte frame carrying the matrix ID through
' curExternal.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports OdinMatrix.Matrixs

Public Class PageMatrix2
    ''' <summary>
    ''' Gate checked first in ComMatrix_SelectionChanged. The shown code only ever holds it at True,
    ''' so every selection change reloads the form.
    ''' </summary>
    Private willchange As Boolean = True
    ''' <summary>
    ''' Working copy of the selected matrix's outputs. Index i matches OutPutNo item i+1. Edits here
    ''' reach the stored matrix only when Change_Click copies them across.
    ''' </summary>
    Private curout As New ObservableCollection(Of OutPut)
    ''' <summary>
    ''' Working copy of the selected matrix's input values, indexed like InPutNo (item 1 is index
    ''' 0). Change_Click copies it into the matrix and New_Click hands it over.
    ''' </summary>
    Private curin As New ObservableCollection(Of Integer)

    ''' <summary>
    ''' Only text data that IsNumeric accepts as a whole may be pasted. Non-text data, or text such
    ''' as "12ab", cancels the paste.
    ''' </summary>
    Private Sub TextBox_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        If (e.DataObject.GetDataPresent(GetType(String))) Then
            Dim pastetext As String = e.DataObject.GetData(GetType(String))
            If Not IsNumeric(pastetext) Then
                e.CancelCommand() ' 取消粘贴
            End If
        Else
            e.CancelCommand() ' 取消粘贴
        End If

    End Sub

    ''' <summary>
    ''' Space is stopped at key level, before any typed text reaches the numeric check below.
    ''' </summary>
    Private Sub TextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Space Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Each typed piece of text must pass IsNumeric: "7" is let through, while "x" is marked
    ''' handled and never reaches the box.
    ''' </summary>
    Private Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        If Not IsNumeric(e.Text) Then
            e.Handled = True
        Else
            e.Handled = False
        End If
    End Sub

    ''' <summary>
    ''' True only for a non-empty string whose every character is a digit by Char.IsDigit: "2024"
    ''' gives True, while "" and "-5" give False. The handlers above use VB's IsNumeric instead,
    ''' which is looser and also accepts signed values such as "-5".
    ''' </summary>
    Public Function isNumberic(_string As String) As Boolean
        If String.IsNullOrEmpty(_string) Then
            Return False
        End If

        For Each c As Char In _string
            If Not Char.IsDigit(c) Then
                Return False
            End If
        Next

        Return True
    End Function


    ''' <summary>
    ''' Runs on every load, so the combo boxes are cleared and filled again each time the page is
    ''' shown.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Hide every validation marker so each visit starts with no errors shown.
            TypeErr.Visibility = Windows.Visibility.Hidden
            SwitchCmdErr.Visibility = Windows.Visibility.Hidden
            SplitCmdErr.Visibility = Windows.Visibility.Hidden
            NameErr.Visibility = Windows.Visibility.Hidden
            CmdLenErr.Visibility = Windows.Visibility.Hidden
            CSTypeErr.Visibility = Windows.Visibility.Hidden

            ' ComMatrix gets one item per list entry, in list order. That is what lets the other
            ' handlers use its SelectedIndex as the index into curMatrixs.curMatrixs.
            ComMatrix.Items.Clear()
            ' Item order is the stored number: MatrixType is the index into these four entries.
            ComMatrixType.Items.Clear()
            ComMatrixType.Items.Add("示例视频矩阵")
            ComMatrixType.Items.Add("示例模拟矩阵")
            ComMatrixType.Items.Add("示例数字矩阵")
            ComMatrixType.Items.Add("其他厂家矩阵")
            ' MatrixCSMethod is this combo's index: 0 for the sum, 1 for XOR.
            CSFunction.Items.Clear()
            CSFunction.Items.Add("求和")
            CSFunction.Items.Add("XOR")
            If curMatrixs.curMatrixs.Count > 0 Then
                For i As Integer = 0 To curMatrixs.curMatrixs.Count - 1
                    ComMatrix.Items.Add(curMatrixs.curMatrixs(i).MatrixName)
                Next
            End If

            ' An output's OutType is the index into these two entries.
            OutPutType.Items.Clear()
            OutPutType.Items.Add("大屏")
            OutPutType.Items.Add("云图")

        Catch ex As Exception
            ' Any failure while filling the lists is shown in a dialog titled by the ERROR
            ' resource instead of escaping the load event.
            ShowMetroDlg(FindResource("ERROR").ToString, ex.Message, "确定", Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the list through ReadMatrixData on leaving the page. Within this page only
    ''' Save_Click calls WriteMatrixData.
    ''' </summary>
    Private Sub Page_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs)
        curMatrixs.ReadMatrixData()
    End Sub

    Private Sub ComMatrix_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComMatrix.SelectionChanged
        If Not willchange Then Exit Sub
        Dim selectindex As Integer = ComMatrix.SelectedIndex
        ' With no selection, every control and both buffers are reset to blank defaults: ASCII
        ' mode, masks 255, and length and checksum ranges of 1.
        If selectindex = -1 Then
            ComMatrixType.SelectedIndex = -1
            SwitchName.Text = ""
            MatrixID.Value = 0
            FixedProtecol.IsChecked = False
            InputCount.Value = 0
            InPutNo.Items.Clear()
            curin = New ObservableCollection(Of Integer)
            CheInputStart.IsChecked = False
            InputAndValue.Value = 255
            CheRedirect.IsChecked = False
            CheInputBit.IsChecked = False
            OutputCount.Value = 0
            OutPutNo.Items.Clear()
            curout = New ObservableCollection(Of OutPut)
            CheOutputStart.IsChecked = False
            NumOutputAnd.Value = 255
            CheOutputBit.IsChecked = False
            CheSplitNum.IsChecked = False
            CheInputOutputWordAnd.IsChecked = False
            SwitchCmd.Text = ""
            SwitchCmd2.Text = ""
            SplitCmd.Text = ""
            SplitCmd2.Text = ""
            AsBinary.IsChecked = False
            AsASCII.IsChecked = True
            CmdLenthStart.Text = "1"
            CmdLenthEnd.Text = "1"
            FixedCMDLenth.IsChecked = False
            CallPlanCmd.Text = ""
            SavePlanCmd.Text = ""
            CSFunction.SelectedIndex = 0
            CSStart.Text = "1"
            CSEnd.Text = "1"
            CSAnd.Text = "255"
            CSFixedValue.Text = "0"
            CsFixed.IsChecked = False
            CsTwoByte.IsChecked = False
            ShowMatrix.IsChecked = False
            Exit Sub
        End If
        ' Each matrix field maps to one control, and the combo indexes are taken to line up with
        ' the stored numbers.
        ComMatrixType.SelectedIndex = curMatrixs.curMatrixs(selectindex).MatrixType
        SwitchName.Text = curMatrixs.curMatrixs(selectindex).MatrixName
        MatrixID.Value = curMatrixs.curMatrixs(selectindex).MatrixID
        FixedProtecol.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixDefinedBySystem
        InputCount.Value = curMatrixs.curMatrixs(selectindex).MatrixInput.Count
        InPutNo.Items.Clear()
        curin = New ObservableCollection(Of Integer)
        ' InPutNo shows 1-based numbers while curin is filled 0-based from MatrixInput. Two inputs
        ' give items 1 and 2, and curin(0) and curin(1).
        For i = 0 To InputCount.Value - 1
            InPutNo.Items.Add(i + 1)
            curin.Add(curMatrixs.curMatrixs(selectindex).MatrixInput(i))
        Next
        CheInputStart.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixInputStart
        InputAndValue.Value = curMatrixs.curMatrixs(selectindex).MatrixInputAnd
        CheRedirect.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixInputRedirect
        CheInputBit.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixInputBit
        OutputCount.Value = curMatrixs.curMatrixs(selectindex).MatrixOutput.Count
        OutPutNo.Items.Clear()
        ' Outputs are cloned with Copy, so editing curout does not alter the stored matrix until
        ' Change_Click.
        curout = New ObservableCollection(Of OutPut)
        For i = 0 To OutputCount.Value - 1
            OutPutNo.Items.Add(i + 1)
            curout.Add(curMatrixs.curMatrixs(selectindex).MatrixOutput(i).Copy())
        Next
        CheOutputStart.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixOutputStart
        NumOutputAnd.Value = curMatrixs.curMatrixs(selectindex).MatrixOutputAnd
        CheOutputBit.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixOutputBit
        CheSplitNum.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixInOutBCD
        CheInputOutputWordAnd.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixInputOutputWordAnd
        SwitchCmd.Text = curMatrixs.curMatrixs(selectindex).MatrixSwitchCmd
        SwitchCmd2.Text = curMatrixs.curMatrixs(selectindex).MatrixSwitchCmd2
        SplitCmd.Text = curMatrixs.curMatrixs(selectindex).MatrixSplitCmd
        SplitCmd2.Text = curMatrixs.curMatrixs(selectindex).MatrixSplitCmd2
        ' MatrixCommandType 0 selects ASCII, and any other value shows Binary.
        If curMatrixs.curMatrixs(selectindex).MatrixCommandType = 0 Then
            AsBinary.IsChecked = False
            AsASCII.IsChecked = True
        Else
            AsBinary.IsChecked = True
            AsASCII.IsChecked = False
        End If
        CmdLenthStart.Text = curMatrixs.curMatrixs(selectindex).MatrixLengthStart
        CmdLenthEnd.Text = curMatrixs.curMatrixs(selectindex).MatrixLengthEnd
        FixedCMDLenth.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixFixSize
        CallPlanCmd.Text = curMatrixs.curMatrixs(selectindex).MatrixLoadScene
        SavePlanCmd.Text = curMatrixs.curMatrixs(selectindex).MatrixSaveScene
        CSFunction.SelectedIndex = curMatrixs.curMatrixs(selectindex).MatrixCSMethod
        CSStart.Text = curMatrixs.curMatrixs(selectindex).MatrixCSStartBit
        CSEnd.Text = curMatrixs.curMatrixs(selectindex).MatrixCSEndBit
        CSAnd.Text = curMatrixs.curMatrixs(selectindex).MatrixCSCalValue
        CSFixedValue.Text = curMatrixs.curMatrixs(selectindex).MatrixCSSum
        CsFixed.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixFixCSSum
        CsTwoByte.IsChecked = curMatrixs.curMatrixs(selectindex).MatrixCSWord
        ShowMatrix.IsChecked = curMatrixs.curMatrixs(selectindex).Show

    End Sub

    ''' <summary>
    ''' Builds the frame 255, 7, 0, 1, 0, ID, checksum. The checksum is the low byte of the sum of
    ''' the first six bytes: ID 3 gives 255+7+0+1+0+3 = 266, and 266 And 255 = 10.
    ''' </summary>
    Private Sub WriteID_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles WriteID.Click
        ' The array has eight slots (0 to 7). Only slots 0 to 6 are filled, and the send call is
        ' given 7.
        Dim sendcmd(7) As Byte
        sendcmd(0) = 255
        sendcmd(1) = 7
        sendcmd(2) = 0
        sendcmd(3) = 1
        sendcmd(4) = 0
        ' The ID is stored into a byte, so it has to lie in 0..255.
        sendcmd(5) = MatrixID.Value
        Dim sum As Integer = 0
        For i = 0 To 5
            sum = sum + sendcmd(i)
        Next
        sum = sum And 255
        sendcmd(6) = sum
        curExternal.SendBytesByPass(sendcmd, 7)


    End Sub

    ''' <summary>
    ''' Writes the whole list through WriteMatrixData. Change, New and Delete only alter the list in
    ''' memory.
    ''' </summary>
    Private Sub Save_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Save.Click
        curMatrixs.WriteMatrixData()

    End Sub

    ''' <summary>
    ''' Overwrites the selected matrix with what the controls and buffers hold.
    ''' </summary>
    Private Sub Change_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Change.Click
        If ComMatrix.SelectedIndex = -1 Then Exit Sub
        Dim curmt As Matrix
        ' The Try covers a selected index that the list no longer has, and answers it with a
        ' dialog asking for a matrix to be chosen.
        Try
            curmt = curMatrixs.curMatrixs(ComMatrix.SelectedIndex)

        Catch ex As Exception
            ShowMetroDlg(FindResource("ERROR").ToString, "请选择矩阵", "确定", Nothing)
            Exit Sub
        End Try

        With curmt
            .MatrixType = ComMatrixType.SelectedIndex
            ' The ComMatrix item text is not touched here, so a new name shows in the picker only
            ' after the page fills the combo again.
            .MatrixName = SwitchName.Text
            .MatrixID = MatrixID.Value
            .MatrixDefinedBySystem = FixedProtecol.IsChecked
            ' Inputs and outputs are copied again, outputs element by element, so the page buffers
            ' and the stored matrix stay separate after the update.
            .MatrixInput = New ObservableCollection(Of Integer)(curin)
            .MatrixInputStart = CheInputStart.IsChecked
            .MatrixInputAnd = InputAndValue.Value
            .MatrixInputRedirect = CheRedirect.IsChecked
            .MatrixInputBit = CheInputBit.IsChecked
            .MatrixOutput = New ObservableCollection(Of OutPut)(curout.Select(Function(o) o.Copy()))
            .MatrixOutputStart = CheOutputStart.IsChecked
            .MatrixOutputAnd = NumOutputAnd.Value
            .MatrixOutputBit = CheOutputBit.IsChecked
            .MatrixInOutBCD = CheSplitNum.IsChecked
            .MatrixInputOutputWordAnd = CheInputOutputWordAnd.IsChecked
            .MatrixSwitchCmd = SwitchCmd.Text
            .MatrixSwitchCmd2 = SwitchCmd2.Text
            .MatrixSplitCmd = SplitCmd.Text
            .MatrixSplitCmd2 = SplitCmd2.Text
            If AsASCII.IsChecked Then
                .MatrixCommandType = 0
            Else
                .MatrixCommandType = 1
            End If
            ' Every Integer.Parse here needs digits in its box. An empty box throws
            ' FormatException.
            .MatrixLengthStart = Integer.Parse(CmdLenthStart.Text)
            .MatrixLengthEnd = Integer.Parse(CmdLenthEnd.Text)
            .MatrixFixSize = FixedCMDLenth.IsChecked
            .MatrixLoadScene = CallPlanCmd.Text
            .MatrixSaveScene = SavePlanCmd.Text
            .MatrixCSMethod = CSFunction.SelectedIndex
            ' A failing parse leaves the exception unhandled here, after the fields above it have
            ' already been assigned to curmt.
            .MatrixCSStartBit = Integer.Parse(CSStart.Text)
            .MatrixCSEndBit = Integer.Parse(CSEnd.Text)
            .MatrixCSCalValue = Integer.Parse(CSAnd.Text)
            .MatrixCSSum = Integer.Parse(CSFixedValue.Text)
            .MatrixFixCSSum = CsFixed.IsChecked
            .MatrixCSWord = CsTwoByte.IsChecked
            curMatrixs.curMatrixs(ComMatrix.SelectedIndex).Show = ShowMatrix.IsChecked

            curMatrixs.curMatrixs(ComMatrix.SelectedIndex) = curmt

        End With
    End Sub

    ''' <summary>
    ''' The list entry is removed before the combo item, while SelectedIndex still names the same
    ''' position in both. In the reverse order, the index would be read after the combo had dropped
    ''' its selection.
    ''' </summary>
    Private Sub Delete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Delete.Click
        If ComMatrix.SelectedIndex = -1 Then Exit Sub
        curMatrixs.curMatrixs.RemoveAt(ComMatrix.SelectedIndex)
        ComMatrix.Items.RemoveAt(ComMatrix.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Appends a new Matrix built from the current controls and selects it. Any Integer.Parse that
    ''' throws stops the method before Add, so nothing is appended on bad input.
    ''' </summary>
    Private Sub New_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles [New].Click

        Dim curmt As New Matrix
        With curmt
            .MatrixType = ComMatrixType.SelectedIndex
            .MatrixName = SwitchName.Text
            .MatrixID = MatrixID.Value
            .MatrixDefinedBySystem = FixedProtecol.IsChecked
            ' curin and curout are handed over as they are, not copied. Selecting the new entry
            ' below makes ComMatrix_SelectionChanged replace both buffers with fresh copies, so
            ' the page stops editing the collections the new matrix holds.
            .MatrixInput = curin
            .MatrixInputStart = CheInputStart.IsChecked
            .MatrixInputAnd = InputAndValue.Value
            .MatrixInputRedirect = CheRedirect.IsChecked
            .MatrixInputBit = CheInputBit.IsChecked
            .MatrixOutput = curout
            .MatrixOutputStart = CheOutputStart.IsChecked
            .MatrixOutputAnd = NumOutputAnd.Value
            .MatrixOutputBit = CheOutputBit.IsChecked
            .MatrixInOutBCD = CheSplitNum.IsChecked
            .MatrixInputOutputWordAnd = CheInputOutputWordAnd.IsChecked
            .MatrixSwitchCmd = SwitchCmd.Text
            .MatrixSwitchCmd2 = SwitchCmd2.Text
            .MatrixSplitCmd = SplitCmd.Text
            .MatrixSplitCmd2 = SplitCmd2.Text
            If AsASCII.IsChecked Then
                .MatrixCommandType = 0
            Else
                .MatrixCommandType = 1
            End If
            .MatrixLengthStart = Integer.Parse(CmdLenthStart.Text)
            .MatrixLengthEnd = Integer.Parse(CmdLenthEnd.Text)
            .MatrixFixSize = FixedCMDLenth.IsChecked
            .MatrixLoadScene = CallPlanCmd.Text
            .MatrixSaveScene = SavePlanCmd.Text
            .MatrixCSMethod = CSFunction.SelectedIndex
            .MatrixCSStartBit = Integer.Parse(CSStart.Text)
            .MatrixCSEndBit = Integer.Parse(CSEnd.Text)
            .MatrixCSCalValue = Integer.Parse(CSAnd.Text)
            .MatrixCSSum = Integer.Parse(CSFixedValue.Text)
            .MatrixFixCSSum = CsFixed.IsChecked
            .MatrixCSWord = CsTwoByte.IsChecked
            .Show = ShowMatrix.IsChecked

            curMatrixs.curMatrixs.Add(curmt)
            ' The combo item is added before selecting, so the new combo index equals the list
            ' index Count - 1.
            ComMatrix.Items.Add(curmt.MatrixName)
            ComMatrix.SelectedIndex = curMatrixs.curMatrixs.Count - 1
        End With

    End Sub


    ''' <summary>
    ''' Binary and ASCII work as a pair: checking one clears the other, and Change_Click and
    ''' New_Click read only AsASCII to choose MatrixCommandType.
    ''' </summary>
    Private Sub AsBinary_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AsBinary.Checked
        Try
            If AsBinary.IsChecked Then
                AsASCII.IsChecked = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub AsASCII_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AsASCII.Checked
        Try
            If AsASCII.IsChecked Then
                AsBinary.IsChecked = False
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub FixedCMDLenth_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles FixedCMDLenth.Checked

    End Sub

    ''' <summary>
    ''' Replaces the output buffer with OutputCount blank OutPut entries, dropping earlier settings.
    ''' A count of 3 gives items 1, 2, 3 and curout(0) to curout(2). A count of 0 leaves both lists
    ''' empty.
    ''' </summary>
    Private Sub Button_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        curout.Clear()
        OutPutNo.Items.Clear()
        If OutputCount.Value > 0 Then
            For i = 0 To OutputCount.Value - 1
                OutPutNo.Items.Add(i + 1)

                curout.Add(New OutPut)
            Next
        End If
    End Sub

    Private Sub OutputReal_ValueChanged(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OutputReal.ValueChanged


        ' Needs an entry selected in OutPutNo and curout filled for it; with none selected nothing
        ' is stored.
        If OutPutNo.SelectedIndex = -1 Then Exit Sub
        ' The element is read, changed and stored back, so the new channel lands in curout whether
        ' OutPut is a reference or a value type.
        Dim curoutp As OutPut = curout(OutPutNo.SelectedIndex)
        curoutp.OutChannal = OutputReal.Value
        curout(OutPutNo.SelectedIndex) = curoutp

    End Sub

    Private Sub OutPutType_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles OutPutType.SelectionChanged

    End Sub

    ''' <summary>
    ''' Shows the stored matrix's values for the chosen output, not those in curout. VB's And
    ''' evaluates both sides, so the stored matrix is indexed even when no output is chosen. With no
    ''' matrix selected, or an output beyond the stored list, the lookup throws and the error dialog
    ''' appears.
    ''' </summary>
    Private Sub OutPutNo_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles OutPutNo.SelectionChanged
        Try

            If OutPutNo.SelectedIndex > -1 And (curMatrixs.curMatrixs(ComMatrix.SelectedIndex).MatrixOutput.Count > 0) Then
                OutPutType.SelectedIndex = curMatrixs.curMatrixs(ComMatrix.SelectedIndex).MatrixOutput(OutPutNo.SelectedIndex).OutType
                OutputReal.Value = curMatrixs.curMatrixs(ComMatrix.SelectedIndex).MatrixOutput(OutPutNo.SelectedIndex).OutChannal
            End If
        Catch ex As Exception
            ShowMetroDlg(FindResource("ERROR").ToString, "请添加后再修改", "确定", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Refills InPutNo with 1 to InputCount and leaves curin as it is.
    ''' </summary>
    Private Sub CheRedirect_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CheRedirect.Checked
        InPutNo.Items.Clear()
        If InputCount.Value > 0 Then
            For i = 1 To InputCount.Value

                InPutNo.Items.Add(i)


            Next
        End If
    End Sub


    ''' <summary>
    ''' Writes straight into the stored matrix's MatrixRealInput at the chosen slot, bypassing curin
    ''' and Change_Click. The inequality test stops the value that InPutNo_SelectionChanged loads
    ''' from that same slot from being written back. Errors from a missing matrix or slot are
    ''' dropped silently.
    ''' </summary>
    Private Sub InPutType_ValueChanged(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles InPutType.ValueChanged
        Try
            If InPutType.Value <> curMatrixs.curMatrixs(ComMatrix.SelectedIndex).MatrixRealInput(InPutNo.SelectedIndex) Then
                curMatrixs.curMatrixs(ComMatrix.SelectedIndex).MatrixRealInput(InPutNo.SelectedIndex) = InPutType.Value
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads InPutType from the stored MatrixRealInput. If that lookup throws, the 0-based index
    ''' itself is shown instead, so choosing item 3 then shows 2.
    ''' </summary>
    Private Sub InPutNo_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles InPutNo.SelectionChanged

        Try
            If InPutNo.SelectedIndex > -1 Then
                InPutType.Value = curMatrixs.curMatrixs(ComMatrix.SelectedIndex).MatrixRealInput(InPutNo.SelectedIndex)
            End If

        Catch ex As Exception
            InPutType.Value = InPutNo.SelectedIndex
        End Try
    End Sub


    Private Sub OutputReal_SourceUpdated(sender As System.Object, e As System.Windows.Data.DataTransferEventArgs) Handles OutputReal.SourceUpdated

    End Sub

    ''' <summary>
    ''' Stores both the type and the channel of the chosen output into curout, with the same read,
    ''' change and write-back step as OutputReal_ValueChanged.
    ''' </summary>
    Private Sub Button_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs)


        If OutPutNo.SelectedIndex = -1 Then Exit Sub
        Dim curoutp As OutPut = curout(OutPutNo.SelectedIndex)
        curoutp.OutType = OutPutType.SelectedIndex
        curoutp.OutChannal = OutputReal.Value
        curout(OutPutNo.SelectedIndex) = curoutp
    End Sub

    Private Sub InputCount_ValueChanged(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles InputCount.ValueChanged

    End Sub

    ''' <summary>
    ''' Resets the input buffer to the identity order: a count of 4 gives items 1 to 4 and curin 0,
    ''' 1, 2, 3. Unlike the output rebuild, a count of 0 keeps the old lists.
    ''' </summary>
    Private Sub Button_Click_2(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If InputCount.Value > 0 Then
            curin.Clear()
            InPutNo.Items.Clear()

            For i = 0 To InputCount.Value - 1
                InPutNo.Items.Add(i + 1)
                curin.Add(i)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Puts InPutType's value into curin at the chosen slot. On the next selection
    ''' InPutNo_SelectionChanged fills the box from MatrixRealInput, not from this buffer.
    ''' </summary>
    Private Sub Button_Click_3(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If InPutNo.SelectedIndex > -1 Then
            curin(InPutNo.SelectedIndex) = InPutType.Value
        End If
    End Sub
End Class
