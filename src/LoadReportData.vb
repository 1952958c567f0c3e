' Builds a two-block comparison report on an Excel worksheet from the API objects handed to
' LoadData. LoadData stores the caller's selections in fields and, when a workbook is set, runs
' LoadSheet between the LoadingData and LoadedData events. LoadSheet writes a seven-row header
' through LoadHeader, then two value blocks side by side from row 8 through LoadNumbers, each
' optionally followed by a Diff and a Diff % formula column from LoadDiff and LoadDiffPerc. Column
' positions in all these methods are derived from the node counts plus CountDiff, so they must
' stay in step with one another. Afterwards LoadSheet may drop all-blank rows, formats rows
' through SetFormat, sizes columns and adds a summary text box; labels come from LoadResource,
' which reads a language column of the resource worksheet.
Imports Microsoft.Office.Interop
Imports System.Windows.Forms


Partial Class LoadReportData
    ''' <summary>
    ''' Checked by LoadData and LoadHeader; when Nothing, LoadData does nothing and raises no
    ''' events. Its Application drives ScreenUpdating, its first window gets DisplayZeros, and its
    ''' first worksheet has columns A:Z cleared.
    ''' </summary>
    Private _workbook As Excel.Workbook
    Friend Property Workbook() As Excel.Workbook
        Get
            Return _workbook
        End Get
        Set(ByVal Value As Excel.Workbook)
            _workbook = Value
        End Set
    End Property
    ''' <summary>
    ''' Lookup table for LoadResource: keys in column A, rows 2 to 100, texts in column B (English),
    ''' C (German) and D (French). When Nothing, every lookup returns an empty string.
    ''' </summary>
    Private _wsResource As Excel.Worksheet
    Friend Property WsResource() As Excel.Worksheet
        Get
            Return _wsResource
        End Get
        Set(ByVal Value As Excel.Worksheet)
            _wsResource = Value
        End Set
    End Property
    ''' <summary>
    ''' The fields from here on hold LoadData's arguments; each LoadData call with a workbook
    ''' overwrites all of them, and the other methods read them instead of taking parameters.
    ''' </summary>
    Dim _client As Ixtelix.Obolus.Api.Client
    Dim _businessYear As Ixtelix.Obolus.Api.BusinessYear
    Dim _bab As Ixtelix.Obolus.Api.Bab
    Dim _designView As Ixtelix.Obolus.Api.DesignView
    Dim _periods As Ixtelix.Obolus.Api.Periods
    Dim _periods2 As Ixtelix.Obolus.Api.Periods

    Dim _firstSelectedPeriod As Ixtelix.Obolus.Api.Periods
    Dim _lastSelectedPeriod As Ixtelix.Obolus.Api.Periods
    Dim _firstSelectedPeriod2 As Ixtelix.Obolus.Api.Periods
    Dim _lastSelectedPeriod2 As Ixtelix.Obolus.Api.Periods

    ''' <summary>
    ''' Node selections per block: the first two hold the columns to fill, while the Diff and
    ''' DiffPerc selections add a formula column only when they hold exactly two nodes (see
    ''' CountDiff).
    ''' </summary>
    Dim _selectedDesignNodes As Ixtelix.Obolus.Api.DesignNodes
    Dim _selectedDesignNodes2 As Ixtelix.Obolus.Api.DesignNodes
    Dim _selectedDiff As Ixtelix.Obolus.Api.DesignNodes
    Dim _selectedDiff2 As Ixtelix.Obolus.Api.DesignNodes
    Dim _selectedDiffPerc As Ixtelix.Obolus.Api.DesignNodes
    Dim _selectedDiffPerc2 As Ixtelix.Obolus.Api.DesignNodes
    Dim _isCheckboxChecked As Boolean
    ''' <summary>
    ''' Sheet that every write, format and row deletion goes to; it must be set before LoadData
    ''' runs.
    ''' </summary>
    Private _ws As Excel.Worksheet
    Public Property Ws() As Excel.Worksheet
        Get
            Return _ws
        End Get
        Set(ByVal Value As Excel.Worksheet)
            _ws = Value
        End Set
    End Property

    ''' <summary>
    ''' Diff % ranges of the first and second block at indexes 1 and 2, kept so LoadSheet can apply
    ''' the percent format after all rows are written; LoadData replaces the array, so ranges from
    ''' an earlier load are not formatted again.
    ''' </summary>
    Private _rngDiffPerc(2) As Excel.Range

    ''' <summary>
    ''' LoadingData fires before the fields are set and LoadedData after LoadSheet returns, even
    ''' when LoadSheet reported an error or lacked data, because LoadSheet catches its own
    ''' exceptions.
    ''' </summary>
    Friend Event LoadingData As EventHandler
    Friend Event LoadedData As EventHandler

    Friend Sub LoadData(ByVal client As Ixtelix.Obolus.Api.Client, ByVal businessYear As Ixtelix.Obolus.Api.BusinessYear, ByVal bab As Ixtelix.Obolus.Api.Bab, ByVal designView As Ixtelix.Obolus.Api.DesignView, ByVal periods As Ixtelix.Obolus.Api.Periods, ByVal periods2 As Ixtelix.Obolus.Api.Periods, ByVal selDesNodes As Ixtelix.Obolus.Api.DesignNodes, ByVal selDesNodes2 As Ixtelix.Obolus.Api.DesignNodes, ByVal selDiff As Ixtelix.Obolus.Api.DesignNodes, ByVal selDiff2 As Ixtelix.Obolus.Api.DesignNodes, ByVal selDiffPerc As Ixtelix.Obolus.Api.DesignNodes, ByVal selDiffPerc2 As Ixtelix.Obolus.Api.DesignNodes, ByVal IsCheckboxChecked As Boolean, ByVal FirstSelectedPeriod As Ixtelix.Obolus.Api.Periods, ByVal LastSelectedPeriod As Ixtelix.Obolus.Api.Periods, ByVal FirstSelectedPeriod2 As Ixtelix.Obolus.Api.Periods, ByVal LastSelectedPeriod2 As Ixtelix.Obolus.Api.Periods)
        ' Without a workbook the call is ignored entirely: no fields change and neither event is
        ' raised.
        If Not Workbook Is Nothing Then

            RaiseEvent LoadingData(Me, EventArgs.Empty)

            _client = client
            _businessYear = businessYear
            _bab = bab
            _designView = designView
            _periods = periods
            _periods2 = periods2

            _selectedDesignNodes = selDesNodes
            _selectedDesignNodes2 = selDesNodes2
            _selectedDiff = selDiff
            _selectedDiff2 = selDiff2
            _selectedDiffPerc = selDiffPerc
            _selectedDiffPerc2 = selDiffPerc2
            _isCheckboxChecked = IsCheckboxChecked
            ' Fresh array each load; an entry stays Nothing unless LoadDiffPerc runs for that
            ' block.
            _rngDiffPerc = New Excel.Range(2) {}

            _firstSelectedPeriod = FirstSelectedPeriod
            _lastSelectedPeriod = LastSelectedPeriod
            _firstSelectedPeriod2 = FirstSelectedPeriod2
            _lastSelectedPeriod2 = LastSelectedPeriod2

            LoadSheet()

            RaiseEvent LoadedData(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Formats rng row by row: the first cell of each row is read as a format code and passed, with
    ''' the design view, to the SetFormat call on that row's cells from column 1 to the next-to-last
    ''' column. An empty code cell is formatted as code "1".
    ''' </summary>
    Private Sub SetFormat(ByVal rng As Excel.Range)

        For row As Integer = 1 To rng.Rows.Count
            Dim rngValue As Excel.Range, rngText As Excel.Range
            rngText = rng.Range(Ws.Cells(row, 1), Ws.Cells(row, rng.Columns.Count - 1))
            rngValue = rng.Item(row, 1)
            If rngValue.Value() Is Nothing Then
                rngValue.Value() = "1"
            End If
            rngText.SetFormat(_designView, rngValue.Value().ToString())
            ' Comparing with "1" after the call means a code cell that held 1 ends up empty, as
            ' does one that was empty.
            If rngValue.Value() = "1" Then
                rngValue.Value() = ""
            End If
            ' Both per-row COM references are released each pass so they do not accumulate over
            ' many rows.
            If Runtime.InteropServices.Marshal.IsComObject(rngText) Then Runtime.InteropServices.Marshal.ReleaseComObject(rngText)
            If Runtime.InteropServices.Marshal.IsComObject(rngValue) Then Runtime.InteropServices.Marshal.ReleaseComObject(rngValue)
        Next
    End Sub
    ''' <summary>
    ''' Number of extra formula columns: each Diff or Diff % selection holding exactly two nodes
    ''' adds one, for the first block, the second or both, so the result is 0 to 4. Example: a
    ''' first-block Diff pair and a second-block Diff % pair give CountDiff(True, True) = 2 and
    ''' CountDiff(True, False) = 1.
    ''' </summary>
    Private Function CountDiff(ByVal firstRange As Boolean, ByVal secondRange As Boolean) As Integer
        Dim result As Integer = 0
        If firstRange Then
            If _selectedDiff.Count = 2 Then
                result += 1
            End If
            If _selectedDiffPerc.Count = 2 Then
                result += 1
            End If
        End If
        If secondRange Then
            If _selectedDiff2.Count = 2 Then
                result += 1
            End If
            If _selectedDiffPerc2.Count = 2 Then
                result += 1
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Builds the report only with a design view, two nonzero period values and at least one node
    ''' in each block; otherwise a not-enough-data message is shown. Any exception is shown in full
    ''' in a message box, and Finally restores screen updating on every path.
    ''' </summary>
    Private Sub LoadSheet()
        Try
            'Get own workspace and load datas
            If Not _designView Is Nothing And _periods <> 0 And _periods2 <> 0 AndAlso _selectedDesignNodes.Count > 0 AndAlso _selectedDesignNodes2.Count > 0 Then
                Workbook.Application.ScreenUpdating = False
                'clear workspace
                CType(Workbook.Worksheets(1), Excel.Worksheet).Columns("A:Z").Clear()

                ' Header fills rows 1 to 7; both value blocks start in row 8, the first at column
                ' 1 with two row-header columns before its nodes.
                LoadHeader(topCell:=1, leftCell:=1)
                LoadNumbers(period:=_periods, topCell:=8, leftCell:=1, rowHeaderVisible:=True)

                ' Second block starts after the first block's two header columns, its nodes and
                ' its formula columns. Example: 4 nodes with Diff and Diff % give 4 + 3 + 2 =
                ' column 9, where columns 3-6 hold nodes, 7 Diff and 8 Diff %. LoadHeader derives
                ' the same column, so both must change together.
                Dim firstColSecondDiv As Integer = _selectedDesignNodes.Count + 3 + CountDiff(True, False)
                LoadNumbers(period:=_periods2, topCell:=8, leftCell:=firstColSecondDiv, rowHeaderVisible:=False)
                ' One column past the second block: a helper column for the blank-row test and the
                ' anchor of the text box. Example: 4 and 3 nodes with no formula columns give 4 +
                ' 3 + 3 = 10, with data in columns 1-9.
                Dim lastColCheckBox As Integer = _selectedDesignNodes.Count + _selectedDesignNodes2.Count + 3
                lastColCheckBox += CountDiff(True, True)
                'add formula and format grid
                If _isCheckboxChecked Then
                    ' R1C1 formula counting blanks from column 3 to the column left of the helper,
                    ' which is lastColCheckBox - 3 cells. Example: helper in column 10 gives
                    ' =COUNTBLANK(RC[-7]:RC[-1]), columns 3 to 9.
                    Dim rng As Excel.Range = Ws.Range(Ws.Cells(2 + 6, lastColCheckBox), Ws.Cells(2 + 6 + _designView.Rows.Count - 1, lastColCheckBox))
                    rng.Formula = "=COUNTBLANK(RC[-" & (lastColCheckBox - 3) & "]:RC[-1])"
                    rng = Ws.Range(Ws.Cells(2 + 6, 1), Ws.Cells(2 + 6 + _designView.Rows.Count - 1, lastColCheckBox))
                    ' counter starts at 0, which addresses the header row just above rng; its
                    ' helper cell holds no count and is only cleared. When a row is deleted the
                    ' rows below move up into the same index, so counter advances only for kept
                    ' rows, and the loop bound is reread each pass.
                    Dim counter As Integer = 0
                    While counter <= rng.Rows.Count
                        ' A helper value equal to the number of value columns (columns 3 up to the
                        ' helper column) means all of them are blank, and the row is dropped.
                        If rng.Cells(counter, lastColCheckBox).Value = lastColCheckBox - 3 Then
                            ' Deleting the last remaining row would leave no rows to address, so
                            ' the whole range is deleted and rng set to Nothing, which skips the
                            ' formatting below.
                            If rng.Rows.Count > 1 Then
                                rng.Rows(counter).delete()
                            Else
                                rng.Delete()
                                rng = Nothing
                                Exit While
                            End If
                        Else
                            ' Kept rows lose their helper value, so the helper column ends up
                            ' empty.
                            rng.Cells(counter, lastColCheckBox).Clear()
                            counter += 1
                        End If
                    End While
                    If Not rng Is Nothing Then
                        SetFormat(rng)

                        ' Percent format on the Diff % ranges stored by LoadDiffPerc; a ratio of
                        ' 0.25 shows as 25%.
                        If Not _rngDiffPerc(1) Is Nothing Then _rngDiffPerc(1).NumberFormat() = "0%"
                        If Not _rngDiffPerc(2) Is Nothing Then _rngDiffPerc(2).NumberFormat() = "0%"

                        rng.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle() = Excel.XlLineStyle.xlContinuous
                        'clear border bottom after checkbox column
                        rng = rng.Cells(counter - 1, lastColCheckBox)
                        ' rng is now the helper cell of the last kept row, since the loop left
                        ' counter at Rows.Count + 1; removing its border makes the bottom line
                        ' stop at the last data column.
                        rng.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle() = Excel.XlLineStyle.xlLineStyleNone
                    End If
                Else

                    ' Without the blank-row filter the whole grid through the helper column is
                    ' formatted, but the bottom border below stops one column earlier, so the
                    ' helper column gets none.
                    Dim rng As Excel.Range = Ws.Range(Ws.Cells(2 + 6, 1), Ws.Cells(2 + 6 + _designView.Rows.Count - 1, lastColCheckBox))
                    If Not rng Is Nothing Then
                        SetFormat(rng)

                        If Not _rngDiffPerc(1) Is Nothing Then _rngDiffPerc(1).NumberFormat() = "0%"
                        If Not _rngDiffPerc(2) Is Nothing Then _rngDiffPerc(2).NumberFormat() = "0%"
                    End If

                    rng = Ws.Range(Ws.Cells(2 + 6, 1), Ws.Cells(2 + 6 + _designView.Rows.Count - 1, lastColCheckBox - 1))
                    rng.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle() = Excel.XlLineStyle.xlContinuous
                End If

                ' After autofit, columns 2 through lastColCheckBox - 1 are widened to at least 15;
                ' the loop bound adds 2 to the node and formula column count to reach exactly that
                ' column.
                Ws.Columns.AutoFit()
                ' Zero values, whether fetched or from Diff formulas, show as blank in the
                ' workbook's first window.
                Workbook.Windows(1).DisplayZeros = False
                For col As Integer = 0 To _selectedDesignNodes.Count + _selectedDesignNodes2.Count + CountDiff(True, True)
                    If Ws.Columns(col + 2).ColumnWidth() < 15 Then Ws.Columns(col + 2).ColumnWidth() = 15
                Next

                ' Text box sits at row 1 of the helper column, to the right of the report.
                DrawTextBox(lastColCheckBox)
            Else
                MsgBox(LoadResource("ActionPane_NotEnoughDataForReport"))
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString(), LoadResource("ErrorLoadingData"), MessageBoxButtons.OK)
        Finally
            Workbook.Application.ScreenUpdating = True
        End Try
    End Sub
    ''' <summary>
    ''' Writes rows topCell to topCell + 6: a merged title, a merged period label above each block
    ''' in row topCell + 5 and column captions in row topCell + 6, then boxes the area in bold. Diff
    ''' and Diff % captions are written into the same caption row by LoadDiff and LoadDiffPerc.
    ''' </summary>
    Private Sub LoadHeader(ByVal topCell As Integer, ByVal leftCell As Integer)
        If Not Workbook Is Nothing Then
            'Set 7 Rows to freeze panel
            Ws.Rows(topCell + 7 & "").Select()
            Workbook.Application.ActiveWindow.FreezePanes = True

            Dim rng As Excel.Range = Ws.Range(Ws.Cells(topCell, leftCell), Ws.Cells(topCell + 1, leftCell + 1))
            rng.Cells.Merge()
            rng.Font.Size() = 14
            rng.Value() = LoadResource("ReportName")
            rng.Select()

            ' The first two design view columns name the two row-header columns filled by
            ' LoadNumbers.
            Ws.Cells(topCell + 6, leftCell).Value() = _designView.Columns(0).Name()
            Ws.Cells(topCell + 6, leftCell + 1).Value() = _designView.Columns(1).Name()


            Dim colNum As Integer = 2
            For Each DesNode As Ixtelix.Obolus.Api.DesignNode In _selectedDesignNodes
                Ws.Cells(topCell + 6, leftCell + colNum).Value() = DesNode.Name()
                Ws.Cells(topCell + 6, leftCell + colNum).HorizontalAlignment() = Excel.XlHAlign.xlHAlignRight
                colNum += 1
            Next
            'Load bab period name
            rng = Ws.Range(Ws.Cells(topCell + 5, leftCell + 2), Ws.Cells(topCell + 5, leftCell + colNum - 1 + CountDiff(True, False)))
            ' The label spans the first block's node columns plus its formula columns: with
            ' leftCell 1, 4 nodes and both formula columns, columns 3 to 8.
            rng.Cells.Merge()
            rng.HorizontalAlignment() = Excel.XlHAlign.xlHAlignCenter
            ' _periods is tested as a Boolean, so any nonzero value writes a label; equal first
            ' and last periods give a single-period label, otherwise the From/To placeholders of
            ' the resource text are replaced with the period names.
            If _periods Then
                If _firstSelectedPeriod = _lastSelectedPeriod Then
                    rng.Value() = LoadResource("MainReportSheet_OnlyCumulation") & Ixtelix.Obolus.Controls.ControlPeriods.GetPeriodName(_firstSelectedPeriod)
                Else
                    rng.Value() = LoadResource("MainReportSheet_Cumulation").Replace("<Period_From>", Ixtelix.Obolus.Controls.ControlPeriods.GetPeriodName(_firstSelectedPeriod)).Replace("<Period_To>", Ixtelix.Obolus.Controls.ControlPeriods.GetPeriodName(_lastSelectedPeriod))
                End If
            End If
            ' Skips the first block's formula columns; colNum is now the offset of the second
            ' block, e.g. 2 + 4 + 2 = 8, which is column 9 as in LoadSheet.
            colNum += CountDiff(True, False)
            Dim firstColSecondDiv As Integer = colNum

            For Each DesNode2 As Ixtelix.Obolus.Api.DesignNode In _selectedDesignNodes2
                Ws.Cells(topCell + 6, leftCell + colNum).Value() = DesNode2.Name()
                Ws.Cells(topCell + 6, leftCell + colNum).HorizontalAlignment() = Excel.XlHAlign.xlHAlignRight
                colNum += 1
            Next

            ' Back to the offset of the last second-block node, so the merged label below ends at
            ' that node plus the second block's formula columns.
            colNum = colNum - 1

            rng = Ws.Range(Ws.Cells(topCell + 5, leftCell + firstColSecondDiv), Ws.Cells(topCell + 5, leftCell + colNum + CountDiff(False, True)))
            rng.Cells.Merge()
            rng.HorizontalAlignment() = Excel.XlHAlign.xlHAlignCenter
            If _periods2 Then
                If _firstSelectedPeriod2 = _lastSelectedPeriod2 Then
                    rng.Value() = LoadResource("MainReportSheet_OnlyCumulation") & Ixtelix.Obolus.Controls.ControlPeriods.GetPeriodName(_firstSelectedPeriod2)
                Else
                    rng.Value() = LoadResource("MainReportSheet_Cumulation").Replace("<Period_From>", Ixtelix.Obolus.Controls.ControlPeriods.GetPeriodName(_firstSelectedPeriod2)).Replace("<Period_To>", Ixtelix.Obolus.Controls.ControlPeriods.GetPeriodName(_lastSelectedPeriod2))
                End If
            End If

            ' Box around rows 1 to 7 from column 1 to the report's last data column.
            rng = Ws.Range(Ws.Cells(topCell, leftCell), Ws.Cells(topCell + 6, leftCell + colNum + CountDiff(False, True)))
            rng.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle() = Excel.XlLineStyle.xlContinuous
            rng.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle() = Excel.XlLineStyle.xlContinuous
            rng.Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle() = Excel.XlLineStyle.xlContinuous
            rng.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle() = Excel.XlLineStyle.xlContinuous
            rng.Font.Bold = True
        End If
    End Sub
    ''' <summary>
    ''' Writes a Diff column right after a block's nodes: its caption goes one row above topCell and
    ''' each row gets an A1 formula subtracting the second selected node's cell from the first's.
    ''' Example: in the first block with leftCell 1 and 4 nodes, nodes at indexes 0 and 2 map to
    ''' columns C and E, the Diff column is 7, and row 8 gets =C8-E8.
    ''' </summary>
    Private Sub LoadDiff(ByVal topCell As Integer, ByVal leftCell As Integer, ByVal rowHeaderVisible As Boolean)
        'get index of diff column within selected nodes 
        Dim nodeIndex1 As Integer
        Dim nodeIndex2 As Integer
        Dim lastCol As Integer
        If rowHeaderVisible Then
            nodeIndex1 = _selectedDesignNodes.IndexOf(_selectedDiff(0))
            nodeIndex2 = _selectedDesignNodes.IndexOf(_selectedDiff(1))
        Else
            nodeIndex1 = _selectedDesignNodes2.IndexOf(_selectedDiff2(0))
            nodeIndex2 = _selectedDesignNodes2.IndexOf(_selectedDiff2(1))
        End If
        'adjust index column number with sheet column number + 1
        Dim diffColumn1 As Integer = nodeIndex1 + leftCell
        Dim diffColumn2 As Integer = nodeIndex2 + leftCell
        ' First-block nodes sit after two row-header columns, hence the extra 2; the second block
        ' has none, so index 0 maps to its leftCell.
        If rowHeaderVisible Then
            'adjust index column number with sheet column number + 2
            diffColumn1 += 2
            diffColumn2 += 2

            'get first or last column of diff range
            lastCol = leftCell + _selectedDesignNodes.Count + 2
        Else
            lastCol = leftCell + _selectedDesignNodes2.Count
        End If

        Dim rng As Excel.Range = Ws.Range(Ws.Cells(topCell, lastCol), Ws.Cells(topCell + _designView.Rows.Count - 1, lastCol))
        'add diff formula
        For row As Integer = 0 To rng.Rows.Count
            If row = 0 Then
                rng.Cells(row, 1).Value() = "Diff"
                rng.Cells(row, 1).HorizontalAlignment() = Excel.XlHAlign.xlHAlignRight
            Else
                Dim currentRow As Integer = topCell + row - 1
                'add formula
                Dim formulaDiff As String = "=" & ColumnNumberToLetter(diffColumn1) & currentRow.ToString() & "-" & ColumnNumberToLetter(diffColumn2) & currentRow.ToString()
                rng.Cells(row, 1).Formula = formulaDiff
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same layout as LoadDiff, one column further right when the block also has a Diff column; the
    ''' range is kept in _rngDiffPerc for LoadSheet's percent format. Each row gets the first node's
    ''' value divided by the second's, minus 1, or an empty text when the divisor is 0. Example: C8
    ''' = 150 and D8 = 120 give 150 / 120 - 1 = 0.25, shown as 25%.
    ''' </summary>
    Private Sub LoadDiffPerc(ByVal topCell As Integer, ByVal leftCell As Integer, ByVal rowHeaderVisible As Boolean)
        Dim col1 As Integer, col2 As Integer, lastCol As Integer
        If rowHeaderVisible Then
            col1 = _selectedDesignNodes.IndexOf(_selectedDiffPerc(0))
            col2 = _selectedDesignNodes.IndexOf(_selectedDiffPerc(1))
        Else
            col1 = _selectedDesignNodes2.IndexOf(_selectedDiffPerc2(0))
            col2 = _selectedDesignNodes2.IndexOf(_selectedDiffPerc2(1))
        End If
        Dim percColumn1 As Integer = col1 + leftCell
        Dim percColumn2 As Integer = col2 + leftCell
        If rowHeaderVisible Then
            percColumn1 += 2
            percColumn2 += 2

            lastCol = leftCell + _selectedDesignNodes.Count + 2
            ' Diff % follows Diff when both exist: with 4 nodes in the first block, Diff is column
            ' 7 and Diff % column 8.
            If _selectedDiff.Count = 2 Then lastCol += 1
        Else
            lastCol = leftCell + _selectedDesignNodes2.Count()
            If _selectedDiff2.Count = 2 Then lastCol += 1
        End If

        Dim rng As Excel.Range = Ws.Range(Ws.Cells(topCell, lastCol), Ws.Cells(topCell + _designView.Rows.Count - 1, lastCol))
        If rowHeaderVisible Then
            _rngDiffPerc(1) = rng
        Else
            _rngDiffPerc(2) = rng
        End If
        For row As Integer = 0 To rng.Rows.Count
            If row = 0 Then
                rng.Cells(row, 1).Value() = "Diff %"
                rng.Cells(row, 1).HorizontalAlignment() = Excel.XlHAlign.xlHAlignRight
            Else
                Dim currentRow As Integer = topCell + row - 1

                Dim divisorCell As String = ColumnNumberToLetter(percColumn2) & currentRow.ToString()
                Dim ratioTerm As String = "(" & ColumnNumberToLetter(percColumn1) & currentRow.ToString() & "/" & divisorCell & "-1" & ")"
                ' The IF guards against division by zero; the doubled quotes become "" in the
                ' formula, e.g. =IF(D8=0,"",(C8/D8-1)).
                Dim formulaDiffPerc As String = "=IF(" & divisorCell & "=0,""""," & ratioTerm & ")"
                rng.Cells(row, 1).Formula = formulaDiffPerc
            End If
        Next
    End Sub
    ''' <summary>
    ''' Fills one block with the period's values and adds its formula columns, then draws borders.
    ''' The first block spans two row-header columns plus its nodes, the second only its nodes; both
    ''' have one row per design view row from topCell.
    ''' </summary>
    Private Sub LoadNumbers(ByVal period As Ixtelix.Obolus.Api.Periods, ByVal topCell As Integer, ByVal leftCell As Integer, ByVal rowHeaderVisible As Boolean)
        Dim rng As Excel.Range
        If rowHeaderVisible Then
            rng = Ws.Range(Ws.Cells(topCell, leftCell), Ws.Cells(topCell + _designView.Rows.Count - 1, leftCell + _selectedDesignNodes.Count + 1))
            ' One assignment writes the whole block from GetBABinVariant; its fourth argument is
            ' True here, where the block is two columns wider for the row headers, and False for
            ' the second block.
            rng.Value() = _bab.GetBABinVariant(period, _selectedDesignNodes, _designView.Rows, True, False)
            If _selectedDiff.Count = 2 Then LoadDiff(topCell, leftCell, True)
            If _selectedDiffPerc.Count = 2 Then LoadDiffPerc(topCell, leftCell, True)

            'w/o diff cols
            Ws.Range(Ws.Cells(topCell, leftCell), Ws.Cells(topCell + _designView.Rows.Count - 1, leftCell + 1)).Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle() = Excel.XlLineStyle.xlContinuous
            ' The right border just drawn falls after the second row-header column, splitting
            ' headers from numbers; this left border closes the block on the left.
            rng.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle() = Excel.XlLineStyle.xlContinuous
        Else
            rng = Ws.Range(Ws.Cells(topCell, leftCell), Ws.Cells(topCell + _designView.Rows.Count - 1, leftCell + _selectedDesignNodes2.Count - 1))
            rng.Value() = _bab.GetBABinVariant(period, _selectedDesignNodes2, _designView.Rows, False, False)
            If _selectedDiff2.Count = 2 Then LoadDiff(topCell, leftCell, False)
            If _selectedDiffPerc2.Count = 2 Then LoadDiffPerc(topCell, leftCell, False)
        End If

        rng.Font.Size = 10
        ' The bottom border covers only the value columns; the right border below uses the block
        ' widened by its formula columns, e.g. a first block with 4 nodes and both formula columns
        ' ends at 1 + 4 + 1 + 2 = column 8.
        rng.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle() = Excel.XlLineStyle.xlContinuous
        If rowHeaderVisible Then
            Dim lastcolRow As Integer = leftCell + _selectedDesignNodes.Count + 1 + CountDiff(True, False)
            rng = Ws.Range(Ws.Cells(topCell, leftCell), Ws.Cells(topCell + _designView.Rows.Count - 1, lastcolRow))
        Else
            Dim lastcolRow As Integer = leftCell + _selectedDesignNodes2.Count - 1 + CountDiff(False, True)
            rng = Ws.Range(Ws.Cells(topCell, leftCell), Ws.Cells(topCell + _designView.Rows.Count - 1, lastcolRow))
        End If
        rng.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle() = Excel.XlLineStyle.xlContinuous
    End Sub
    ''' <summary>
    ''' Text box at the top of column col, right of the report, naming the report's client, business
    ''' year, cost sheet and view, each after the caption the panel shows for it.
    ''' </summary>
    Private Sub DrawTextBox(ByVal col As Integer)
        Dim cell As Excel.Range = Ws.Cells(1, col)
        ' The box is 250 by 75 points, its top-left corner at the cell's Left and Top.
        Dim textBox As Excel.Shape = Ws.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, cell.Left, cell.Top, 250, 75)
        textBox.TextFrame.Characters.Text = LoadResource("ControlClientsTitle") & ": " & _client.Name & vbLf &
            LoadResource("ControlBysTitle") & ": " & _businessYear.Name & vbLf &
            LoadResource("ControlBabsTitle") & ": " & _bab.Name & vbLf &
            LoadResource("ControlViewsTitle") & ": " & _designView.Name
    End Sub

    ''' <summary>
    ''' Finds a text by key in the resource sheet and takes the column for the user's language,
    ''' falling back from French to German and from German to English. Returns an empty string
    ''' without a resource sheet, and ERR_ followed by the key when the key is absent or no fallback
    ''' cell has a value.
    ''' </summary>
    Friend Function LoadResource(ByVal resourceKey As String) As String
        ' If the WsResource was not defined (database is not installed on the client) 
        If WsResource Is Nothing Then
            Return ""
        End If

        ' Whole match on column A: the first cell holding the key is used.
        Dim rngFound As Excel.Range = WsResource.Range("A2:A100").Find(resourceKey, , Excel.XlFindLookIn.xlValues, Excel.XlLookAt.xlWhole, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext, False)
        ' The search ignores case (MatchCase False); failed lookups return this ERR_ text, so a
        ' missing key shows up in the sheet as ERR_ plus its name.
        Dim err As String = "ERR_" & resourceKey 'Error Value

        'The requested ResourceKey was not found
        If rngFound Is Nothing Then
            Return err
        End If
        If rngFound.Count > 1 Then
            MessageBox.Show(String.Format(LoadResource("ErrorResourceKeyNotUnique"), resourceKey, rngFound.Count.ToString()), LoadResource("ErrorTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If

        ' Sprache is read under the current user's registry key, defaulting to D when absent; any
        ' code other than E, D or F keeps the German column.
        Dim language As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\IXTELIX\Obolus\Projekt", "Sprache", "D") 'read User reg key
        'User reg key Sprache could be empty. In this case the default language is German.
        If String.IsNullOrWhiteSpace(language) Then language = "D"
        Dim colResource As Integer = 3 'German
        Select Case language
            Case "E"
                colResource = 2 'English
            Case "D"
                colResource = 3 'German
            Case "F"
                colResource = 4 'French
        End Select

        'Test for a text in the chosen language column
        Dim oVal
        oVal = WsResource.Cells(rngFound.Row, colResource).Value()
        ' An empty French cell retries German; then a Nothing value, or an empty German text,
        ' retries English, since And binds tighter than OrElse. Example: F requested with columns
        ' D and C empty ends in column B.
        If oVal Is Nothing OrElse oVal.ToString.Length < 1 Then
            'Try German
            If colResource = 4 Then
                colResource = 3
                oVal = WsResource.Cells(rngFound.Row, colResource).Value()
            End If
            'Try English
            If oVal Is Nothing OrElse Len(oVal.ToString) < 1 And colResource = 3 Then
                colResource = 2
                oVal = WsResource.Cells(rngFound.Row, colResource).Value()
            End If
        End If
        ' A value still Nothing after all fallbacks yields the ERR_ text; an empty text is
        ' returned as it is.
        If Not oVal Is Nothing Then
            Return oVal.ToString
        Else
            Return err
        End If

    End Function

    ''' <summary>
    ''' Converts a 1-based column number to A1 letters: up to 26 one letter, above that a prefix
    ''' from (n - 1) / 26 floored and a suffix from (n - 1) Mod 26, so two letters reach 702 (ZZ).
    ''' Example: 28 gives 27 / 26 floored = 1, letter A, and 27 Mod 26 = 1, letter B, so AB; 52
    ''' gives AZ.
    ''' </summary>
    Public Shared Function ColumnNumberToLetter(ByVal ColumnNumber As Integer) As String
        'this function receives an integer < 256 and returns an alphabetic string
        'if the number is higher than 26 it loops with more than 1 character
        If ColumnNumber > 26 Then
            ColumnNumberToLetter = Chr((Math.Floor((ColumnNumber - 1) / 26)) + 64).ToString() & Chr(((ColumnNumber - 1) Mod 26) + 65).ToString()
        Else
            ColumnNumberToLetter = Chr(ColumnNumber + 64).ToString()
        End If
    End Function

End Class
