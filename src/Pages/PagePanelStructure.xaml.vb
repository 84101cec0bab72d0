' Edits the panel groups held in CurPanelGroup.PanelGroup, keeping mListGroup's items aligned with
' that collection by index so a list position always names the same group. Selecting an item
' copies that group into the controls, Set appends a new group and Modify writes the controls back
' into the selected one. On unload, start codes are packed from row and column counters. The
' groups are saved, and when the main window is loaded each group's panels are spread over
' consecutive output points before the external configuration is saved and possibly downloaded.
Imports System.Windows
Imports System.Windows.Controls

Public Class PagePanelStructure

    Private Sub BtnSet_Click(sender As Object, e As RoutedEventArgs) Handles BtnSet.Click
        ' The collection is a reference type, so adding through mPanels adds to CurPanelGroup's
        ' own list.
        Dim mPanels As ObjectModel.ObservableCollection(Of classPanelGroup) = CurPanelGroup.PanelGroup
        Dim mPanelGroup As New classPanelGroup
        With mPanelGroup
            .Col = numHor.Value
            .Row = NumVer.Value
            ' The stored flag is the inverse of the checkbox: unchecked means 4 column bits and
            ' checked means 5.
            .HorAddress4 = Not mChe5Addr.IsChecked
            ' This start code is only provisional; the unload handler recomputes start codes from
            ' the group order.
            .StartCode = &H11
            .PanelBrand = ComBrand.SelectedIndex
            .Description = TxtName.Text
            .panelResolution = ComResolution.SelectedIndex
        End With
        mPanels.Add(mPanelGroup)
        ' Appending to both the list box and the collection keeps their indices equal, which
        ' Modify and Delete rely on.
        mListGroup.Items.Add(TxtName.Text)
    End Sub

    Private Sub SetControlValue(ByVal Index As Integer)
        ' An index not below PanelCount returns without touching the controls.
        If Index >= CurPanelGroup.PanelCount Then Exit Sub
        numHor.Value = CurPanelGroup.PanelGroup(Index).Col
        NumVer.Value = CurPanelGroup.PanelGroup(Index).Row
        TxtName.Text = CurPanelGroup.PanelGroup(Index).Description
        mChe5Addr.IsChecked = Not CurPanelGroup.PanelGroup(Index).HorAddress4
        ' A brand index past the last item leaves the current selection unchanged.
        If CurPanelGroup.PanelGroup(Index).PanelBrand < ComBrand.Items.Count Then
            ComBrand.SelectedIndex = CurPanelGroup.PanelGroup(Index).PanelBrand
        End If
        ComResolution.SelectedIndex = CurPanelGroup.PanelGroup(Index).panelResolution
    End Sub

    Private Sub PagePanelStructure_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        For i As Integer = 0 To CurPanelGroup.PanelGroup.Count - 1
            mListGroup.Items.Add(CurPanelGroup.PanelGroup(i).Description)
        Next
        mListGroup.SelectedIndex = 0
    End Sub

    Private Sub mListGroup_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles mListGroup.SelectionChanged
        ' SelectedIndex is -1 when nothing is selected, so no group is loaded then.
        If mListGroup.SelectedIndex >= 0 Then SetControlValue(mListGroup.SelectedIndex)
    End Sub

    Private Sub BtnModify_Click(sender As Object, e As RoutedEventArgs) Handles BtnModify.Click
        Dim mindex As Integer = mListGroup.SelectedIndex
        If mindex < 0 Then Exit Sub
        With CurPanelGroup.PanelGroup(mindex)
            .Col = numHor.Value
            .Row = NumVer.Value
            .HorAddress4 = Not mChe5Addr.IsChecked
            .Description = TxtName.Text
            .PanelBrand = ComBrand.SelectedIndex
            .panelResolution = ComResolution.SelectedIndex
        End With
        mListGroup.Items.Item(mindex) = TxtName.Text
    End Sub

    Private Sub BtnDel_Click(sender As Object, e As RoutedEventArgs) Handles BtnDel.Click
        ' The last remaining group can't be deleted, so the collection never becomes empty through
        ' this button.
        If CurPanelGroup.PanelGroup.Count <= 1 Then
            If classServer.LanguageChiness Then
                ShowMetroDlg("警告", "至少需要一组屏", "确定", Nothing)
            Else
                ShowMetroDlg("Warnning", "Need One Group Of Screens At Least", "Sure", Nothing)
            End If
            Exit Sub
        End If
        Dim mindex As Integer = mListGroup.SelectedIndex
        ' After removal the previous item is selected, or item 0 when the first was removed; with
        ' no selection (-1) nothing is deleted.
        If mindex > 0 Then
            CurPanelGroup.PanelGroup.RemoveAt(mindex)
            mListGroup.Items.RemoveAt(mindex)
            mListGroup.SelectedIndex = mindex - 1
        ElseIf mindex = 0 Then
            CurPanelGroup.PanelGroup.RemoveAt(mindex)
            mListGroup.Items.RemoveAt(mindex)
            mListGroup.SelectedIndex = 0
        End If
    End Sub

    Private Sub PagePanelStructure_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Row and column counters start at 1, so the first group's code is row 1, column 1.
        Dim varCol As Integer = 1
        Dim varRow As Integer = 1
        Dim CurCode As Integer

        For i As Integer = 0 To CurPanelGroup.PanelGroup.Count - 1
            ' The checkbox state at unload, not each group's HorAddress4, decides the packing
            ' width here.
            If mChe5Addr.IsChecked Then
                CurCode = (varRow << 5) + varCol
            Else
                CurCode = (varRow << 4) + varCol
            End If
            CurPanelGroup.PanelGroup(i).StartCode = CurCode
            If mChe5Addr.IsChecked Then
                ' Example with 5 bits: the first code is (1<<5)+1 = 33; a group with Col 4 gives
                ' varCol = (33 And 31)+4 = 5, so the next group starts at (1<<5)+5 = 37. Once
                ' varCol exceeds 31 the row moves down by the group's Row and the column resets to
                ' 1; a row of 8 or more stops the loop, leaving later groups' start codes
                ' unchanged.
                varCol = (CurCode And &H1F) + CurPanelGroup.PanelGroup(i).Col
                If varCol > 31 Then
                    varRow = (CurCode >> 5) + CurPanelGroup.PanelGroup(i).Row
                    If varRow < 8 Then
                        varCol = 1
                    Else
                        If classServer.LanguageChiness Then
                            ShowMetroDlg("信息", "超过最大屏幕，请和您的供应商联系", "确定", Nothing)
                        Else
                            ShowMetroDlg("Warnning", "Too More Screens", "Sure", Nothing)
                        End If
                        Exit For
                    End If
                End If
            Else
                ' Same scheme with 4 column bits: columns above 15 wrap, and rows must stay below
                ' 16.
                varCol = (CurCode And &HF) + CurPanelGroup.PanelGroup(i).Col
                If varCol > 15 Then
                    varRow = (CurCode >> 4) + CurPanelGroup.PanelGroup(i).Row
                    If varRow < 16 Then
                        varCol = 1
                    Else
                        If classServer.LanguageChiness Then
                            ShowMetroDlg("信息", "超过最大屏幕，请和您的供应商联系", "确定", Nothing)
                        Else
                            ShowMetroDlg("Warnning", "Too More Screens", "Sure", Nothing)
                        End If
                        Exit For
                    End If
                End If
            End If

        Next

        ' Panels are saved even when the loop stopped on overflow.
        CurPanelGroup.SavePanels()
        If CurGlobalConfigure.MainWinLoaded Then
            ' With too few output points the external configuration is neither saved nor
            ' downloaded.
            If RefreshOutputPanelID() = False Then Exit Sub
            curExternal.SaveExternal()
            If curExternal.ExternalConnected Then curExternal.DownLoadConfigure(CurPanelGroup.PanelCount)
        End If
    End Sub

    Private Function RefreshOutputPanelID() As Boolean
        Dim mRow, mCol As Integer
        Dim outputLast As Integer = 0
        Dim OutputCu As Integer
        ' Every panel needs its own output point, so fewer points than PanelCount fails the whole
        ' mapping.
        If curExternal.OutputPoints.Count < CurPanelGroup.PanelCount Then
            Return False
        End If
        For i As Integer = 0 To CurPanelGroup.PanelGroup.Count - 1
            Dim startcode As Integer = CurPanelGroup.PanelGroup(i).StartCode
            Dim mrowStart, mColStart As Integer
            ' Decoding uses the group's own HorAddress4, with the same widths used to rebuild
            ' PanelID below.
            If CurPanelGroup.PanelGroup(i).HorAddress4 Then
                mrowStart = startcode >> 4
                mColStart = startcode And &HF
            Else
                mrowStart = startcode >> 5
                mColStart = startcode And &H1F
            End If
            ' Each group takes the next PanelCount output points. Example: with Col 3 starting at
            ' output 0, output 4 is offset column 1, row 1 from the group's start.
            OutputCu = CurPanelGroup.PanelGroup(i).PanelCount + outputLast
            For j As Integer = outputLast To OutputCu - 1
                mCol = ((j - outputLast) Mod CurPanelGroup.PanelGroup(i).Col())
                mRow = ((j - outputLast) \ CurPanelGroup.PanelGroup(i).Col())
                mRow = mrowStart + mRow
                mCol = mColStart + mCol
                curExternal.OutputPoints(j).Resolution = CurPanelGroup.PanelGroup(i).panelResolution
                If CurPanelGroup.PanelGroup(i).HorAddress4 Then
                    curExternal.OutputPoints(j).PanelID = (mRow << 4) + mCol
                Else
                    curExternal.OutputPoints(j).PanelID = (mRow << 5) + mCol
                End If
            Next
            outputLast = OutputCu
        Next
        Return True
    End Function
End Class
