Imports ClosedXML.Excel
Imports Ixtelix.Obolus.Controls
Imports Xunit

Public Class ReportTests

    ''' <summary>Sets the checks of one grid column (0 in the report, 1 Diff, 2 Diff %) on exactly these rows.</summary>
    Private Shared Sub Check(bench As Workbench, list As Integer, column As Integer, ParamArray rows As Integer())
        ' Every other row of that column is unchecked, so calling this with no rows clears the
        ' column.
        Dim grid = bench.All(Of ControlDesignNodesDataGridView)()(list)
        For i As Integer = 0 To grid.Rows.Count - 1
            grid.Rows(i).Cells(column).Value = rows.Contains(i)
        Next
    End Sub

    ''' <summary>The sum of the test data's amounts for a row and column over the months.</summary>
    Private Shared Function Amount(row As String, column As String, ParamArray months As Integer()) As Double
        ' Reads a fresh copy of the test data, so amounts a test removed from the written data
        ' file still count here. An empty month list gives 0.
        Return Workbench.Data().Descendants("amount").Where(Function(a) a.@row = row AndAlso a.@column = column AndAlso months.Contains(CInt(a.@month))).Sum(Function(a) CDbl(a.@value))
    End Function

    Private Shared Function Report(bench As Workbench) As IXLWorksheet
        ' Each update adds a workbook to the host; the first sheet of the newest one is the
        ' report.
        Return bench.Host.Added.Last().Document.Worksheet(1)
    End Function

    <Fact>
    Public Sub UpdateBuildsTheReportInANewWorkbookAndKeepsTheChoices()
        Using bench As New Workbench()
            Dim host = bench.Start()
            ' List 0 puts Actual and Plan in the report, with Diff and Diff % on both. List 1 puts
            ' Actual, Plan and Previous, with Diff on Actual and Previous.
            Check(bench, 0, 0, 0, 1)
            Check(bench, 0, 1, 0, 1)
            Check(bench, 0, 2, 0, 1)
            Check(bench, 1, 0, 0, 1, 2)
            Check(bench, 1, 1, 0, 2)
            bench.Update()
            Assert.Empty(bench.Messages)
            Dim ws = Report(bench)
            Assert.Equal("Cost elements report", ws.Cell("A1").GetString())
            ' Row 7 holds the headers: C to F belong to the January range and G to J to January
            ' through March, with each list's Diff and Diff % after its own columns.
            Assert.Equal({"No.", "Text", "Actual", "Plan", "Diff", "Diff %", "Actual", "Plan", "Previous", "Diff"}, ws.Range("A7:J7").Cells().Select(Function(c) c.GetString()))
            Assert.Equal("Period January", ws.Cell("C6").GetString())
            Assert.Equal("C6:F6", ws.Cell("C6").MergedRange().RangeAddress.ToStringRelative())
            Assert.Equal("Cumulated January to March", ws.Cell("G6").GetString())
            Assert.Equal({"r1", "r2", "r3", "t"}, ws.Range("A8:A11").Cells().Select(Function(c) c.GetString()))
            ' For r1: C8 is 100, E8 is 100 - 80 = 20, F8 is 100 / 80 - 1 = 0.25, H8 is 80 + 40 =
            ' 120 and J8 is 175 - 60 = 115.
            Assert.Equal(Amount("r1", "ist", 1), ws.Cell("C8").GetDouble())
            Assert.Equal(Amount("r1", "ist", 1) - Amount("r1", "plan", 1), ws.Cell("E8").GetDouble())
            Assert.Equal(Amount("r1", "ist", 1) / Amount("r1", "plan", 1) - 1, ws.Cell("F8").GetDouble(), 6)
            Assert.Equal(Amount("r1", "plan", 1, 2, 3), ws.Cell("H8").GetDouble())
            Assert.Equal(Amount("r1", "ist", 1, 2, 3) - Amount("r1", "prev", 1, 2, 3), ws.Cell("J8").GetDouble())
            ' r2 has no amounts, so its value cells stay empty and its Diff % is an empty text.
            ' Its row still stays in this report.
            Assert.True(ws.Cell("C9").IsEmpty() AndAlso ws.Cell("G9").IsEmpty())
            Assert.Equal("", ws.Cell("F9").GetString())
            Assert.Equal(Amount("r3", "ist", 1, 2, 3), ws.Cell("G10").GetDouble())
            Assert.Equal("0%", ws.Cell("F8").Style.NumberFormat.Format)
            ' This format matches the data's thousandsSeparator and its decimalPlaces of 1.
            Assert.Equal("#,##0.0", ws.Cell("H8").Style.NumberFormat.Format)
            Assert.True(ws.Cell("C11").Style.Font.Bold AndAlso ws.Cell("C10").Style.Font.Italic)
            Assert.Equal("Arial", ws.Cell("C10").Style.Font.FontName)
            ' The fill, font color, weight and font of r3 and t come from their node attributes in
            ' the design.
            Assert.Equal(XLColor.FromIndex(13), ws.Cell("B11").Style.Fill.BackgroundColor)
            Assert.Equal(XLColor.FromArgb(255, 0, 0), ws.Cell("B11").Style.Font.FontColor)
            Assert.Equal(XLBorderStyleValues.Thin, ws.Cell("J11").Style.Border.BottomBorder)
            Assert.Equal(XLBorderStyleValues.Thin, ws.Cell("J7").Style.Border.RightBorder)
            Assert.Equal(7, ws.SheetView.SplitRow)
            Assert.False(ws.ShowGridLines OrElse ws.ShowZeros)
            Assert.True(ws.Column("J").Width >= 15)
            Assert.False(bench.One(Of ControlUpdate)().UpdatingData)
            ' The same loader run again without Diff % keeps no percent format from the first run.
            Dim panel = bench.One(Of ControlParameters)()
            ' Runs the report loader directly on the existing report sheet, with every selection
            ' taken from the panel.
            Dim loader As New LoadReportData With {.Workbook = host.Added.Last(), .Ws = host.Added.Last().Worksheets(1), .WsResource = host.Workbook.Worksheets("Resources")}
            Dim load = Sub() loader.LoadData(panel.SelectedClient, panel.SelectedBusinessYear, panel.SelectedBAB, panel.SelectedDesignView, panel.SelectedPeriods, panel.SelectedPeriods2, panel.SelectedDesignNodes, panel.SelectedDesignNodes2, panel.SelectedDiff, panel.SelectedDiff2, panel.SelectedDiffPerc, panel.SelectedDiffPerc2, panel.IsCheckboxChecked, panel.FirstSelectedPeriod, panel.LastSelectedPeriod, panel.FirstSelectedPeriod2, panel.LastSelectedPeriod2)
            load()
            ' Clearing Diff % in list 0 puts a plain value into column F, and that cell must lose
            ' the percent format of the first run.
            Check(bench, 0, 2)
            load()
            Assert.Equal("#,##0.0", ws.Cell("F8").Style.NumberFormat.Format)
            Dim saved = host.Workbook.Document
            ' The update wrote the choices to the panel workbook's properties: client 1, year
            ' 2025, cost sheet 10, view 1, and periods 1 and 7, the flags of January and of
            ' January to March.
            Assert.Equal({1.0, 2025.0, 10.0, 1.0, 1.0, 7.0}, {"SelectedClient", "SelectedBusinessYear", "SelectedBAB", "SelectedDesignView", "SelectedPeriods1", "SelectedPeriods2"}.Select(Function(p) CDbl(saved.CustomProperty(p).Value)))
            Assert.True(host.Close())
            ' After closing, K1's comment lists the chosen client, year, cost sheet and view, one
            ' per line.
            Assert.Equal("Client: Alpha" & vbLf & "Business year: 2025" & vbLf & "Cost sheet: Main" & vbLf & "View: All", ws.Cell("K1").GetComment().Text)
        End Using
    End Sub

    <Fact>
    Public Sub OddDiffChecksOrAnEmptyColumnListBuildNoReport()
        Using bench As New Workbench()
            bench.Start()
            ' A single Diff % check in list 1 is rejected. List 1 with no report columns is then
            ' rejected too, and neither update adds a workbook.
            Check(bench, 1, 2, 0)
            bench.Update()
            Check(bench, 1, 2)
            Check(bench, 1, 0)
            bench.Update()
            Assert.Equal({"Check exactly two columns, or none, for each Diff and Diff %.", "Choose at least one column in each list."}, bench.Messages)
            Assert.Empty(bench.Host.Added)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyRowsAreDeletedOnlyWhenAskedAndAllValueColumnsAreBlank()
        Using bench As New Workbench()
            Dim data = Workbench.Data()
            ' Adds month 4 to Main and removes r1's Previous amounts before the data file is
            ' written.
            data...<bab>.First().@months = "1 2 3 4"
            data...<amount>.Where(Function(a) a.@row = "r1" AndAlso a.@column = "prev").Remove()
            data.Save(bench.DataFile)
            bench.Start()
            Workbench.Pick(bench.All(Of ControlPeriods)()(0), 2, box:=1)
            Workbench.Pick(bench.All(Of ControlPeriods)()(1), 3, box:=1)
            Workbench.Pick(bench.All(Of ControlPeriods)()(1), 3)
            bench.Update()
            ' r2 has no amounts in any column and is deleted. r1 stays because its Actual cells
            ' still hold values.
            Assert.Equal({"r1", "r3", "t", ""}, Report(bench).Range("A8:A11").Cells().Select(Function(c) c.GetString()))
            Assert.True(Report(bench).Cell("M8").IsEmpty())
            ' With the hide option off, the empty r2 row is kept.
            bench.One(Of ControlUpdate)().Controls.OfType(Of CheckBox)().Single().Checked = False
            bench.Update()
            Assert.Equal({"r1", "r2", "r3", "t"}, Report(bench).Range("A8:A11").Cells().Select(Function(c) c.GetString()))
            bench.One(Of ControlUpdate)().Controls.OfType(Of CheckBox)().Single().Checked = True
            ' Only Actual stays in each list, and r2 is again the only deleted row.
            Check(bench, 0, 0, 0)
            Check(bench, 1, 0, 0)
            bench.Update()
            Assert.Equal({"r1", "r3", "t", ""}, Report(bench).Range("A8:A11").Cells().Select(Function(c) c.GetString()))
            Assert.Empty(bench.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AnEmptyPeriodRangeIsNotEnoughDataForAReport()
        Using bench As New Workbench()
            bench.Start()
            Workbench.Pick(bench.All(Of ControlPeriods)()(1), 2)
            Workbench.Pick(bench.All(Of ControlPeriods)()(1), 1, box:=1)
            bench.Update()
            Assert.Equal({"Not enough data for the report: choose a view, both period ranges and at least one column in each list."}, bench.Messages)
            ' Unlike a rejected Diff choice, this case still adds a workbook, but it writes no
            ' cell to it.
            Assert.Empty(Report(bench).CellsUsed())
        End Using
    End Sub

End Class
