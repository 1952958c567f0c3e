' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel), which cannot be had here: no COM,
' no Excel. Only the members that src calls. The cells, formulas, formats and files are held and worked
' by ClosedXML; this file adds what Excel's object model does on top of them.
Imports ClosedXML.Excel
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFindLookIn
        xlValues = -4163
    End Enum

    Public Enum XlLookAt
        xlWhole = 1
        xlPart = 2
    End Enum

    Public Enum XlSearchOrder
        xlByRows = 1
    End Enum

    Public Enum XlSearchDirection
        xlNext = 1
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignRight = -4152
    End Enum

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
        xlLineStyleNone = -4142
    End Enum

    ''' <summary>The running Excel: its workbooks, the active window and the command bars.</summary>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks(Me)
        Public ReadOnly Property CommandBars As New CommandBars
        Public Property ActiveWindow As Window
        ''' <summary>
        ''' ScreenUpdating is a plain flag in this stub and setting it has no effect, whereas Excel
        ''' stops redrawing while it is False.
        ''' </summary>
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayDocumentActionTaskPane As Boolean

        ''' <summary>The columns of the active window's sheet.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return ActiveWindow.Workbook.ActiveSheet.Columns
            End Get
        End Property
    End Class

    Public Class Workbooks
        Private ReadOnly _application As Application
        ''' <summary>Every open workbook, the document first.</summary>
        Public ReadOnly Property Items As New List(Of Workbook)

        Friend Sub New(application As Application)
            _application = application
        End Sub

        ''' <summary>A new workbook with one empty sheet; its window becomes the active one.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            ' The Template argument is ignored in this stub and the new workbook always gets one
            ' sheet named Sheet1, whereas Excel builds it from the template and, with none, uses
            ' its setting for the number of sheets.
            Dim document As New XLWorkbook()
            document.AddWorksheet("Sheet1")
            Return Open(document)
        End Function

        Friend Function Open(document As XLWorkbook) As Workbook
            Dim wb As New Workbook(_application, document)
            Items.Add(wb)
            _application.ActiveWindow = wb.Windows(1)
            Return wb
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly _sheets As New Dictionary(Of IXLWorksheet, Worksheet)
        Private ReadOnly _window As Window
        ''' <summary>The ClosedXML workbook that holds this workbook's cells and properties.</summary>
        Public ReadOnly Property Document As XLWorkbook
        Public ReadOnly Property Application As Application
        Public ReadOnly Property Worksheets As New Sheets(Me)
        Friend Property ActiveSheet As Worksheet

        Friend Sub New(application As Application, document As XLWorkbook)
            Me.Application = application
            Me.Document = document
            _window = New Window(Me)
            ActiveSheet = Sheet(If(document.Worksheets.FirstOrDefault(Function(s) s.TabActive), document.Worksheet(1)))
        End Sub

        Public ReadOnly Property Windows(Index As Object) As Window
            Get
                ' Index is ignored and the one window is always returned, whereas Excel fails on
                ' an index beyond its open windows.
                Return _window
            End Get
        End Property

        Friend Function Sheet(xl As IXLWorksheet) As Worksheet
            If Not _sheets.ContainsKey(xl) Then _sheets(xl) = New Worksheet(Me, xl)
            Return _sheets(xl)
        End Function

        ''' <summary>Saves the workbook as .xlsx; text boxes become visible notes, as ClosedXML writes none.</summary>
        Public Sub SaveAs(Filename As String)
            For Each ws As Worksheet In _sheets.Values
                For Each box As Shape In ws.Shapes.Items
                    Dim cell As IXLCell = ws.XL.Cell(box.TopLeftCell.Row, box.TopLeftCell.Column)
                    If cell.HasComment Then cell.GetComment().Delete()
                    cell.CreateComment().AddText(box.Text)
                    cell.GetComment().Visible = True
                Next
            Next
            Document.SaveAs(Filename)
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly _workbook As Workbook

        Friend Sub New(workbook As Workbook)
            _workbook = workbook
        End Sub

        ''' <summary>A sheet by its position (from 1) or its name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then Return _workbook.Sheet(_workbook.Document.Worksheet(CStr(Index)))
                Return _workbook.Sheet(_workbook.Document.Worksheet(CInt(Index)))
            End Get
        End Property
    End Class

    Public Class Window
        Friend ReadOnly Workbook As Workbook

        Friend Sub New(workbook As Workbook)
            Me.Workbook = workbook
        End Sub

        Public WriteOnly Property DisplayGridlines As Boolean
            Set(value As Boolean)
                Workbook.ActiveSheet.XL.ShowGridLines = value
            End Set
        End Property

        Public WriteOnly Property DisplayZeros As Boolean
            Set(value As Boolean)
                Workbook.ActiveSheet.XL.ShowZeros = value
            End Set
        End Property

        ''' <summary>Freezes the rows above and the columns left of the selection.</summary>
        Public WriteOnly Property FreezePanes As Boolean
            Set(value As Boolean)
                Dim ws As Worksheet = Workbook.ActiveSheet
                ' With no selection made through Select, setting True does nothing in this stub,
                ' whereas Excel always has an active cell to freeze at.
                If Not value Then
                    ws.XL.SheetView.Freeze(0, 0)
                ElseIf ws.Selection IsNot Nothing Then
                    ws.XL.SheetView.Freeze(ws.Selection.Row - 1, ws.Selection.Column - 1)
                End If
            End Set
        End Property
    End Class

    Public Class Worksheet
        Friend ReadOnly XL As IXLWorksheet
        Friend ReadOnly Book As Workbook
        Friend Selection As Range
        Public ReadOnly Property Shapes As New Shapes(Me)

        Friend Sub New(book As Workbook, xl As IXLWorksheet)
            Me.Book = book
            Me.XL = xl
        End Sub

        Private ReadOnly Property All As Range
            Get
                Return New Range(Me, XL.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber), Global.Microsoft.Office.Interop.Excel.Range.Kind.Cells)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return All
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return All.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return All.Columns
            End Get
        End Property

        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Return All.Range(Cell1, Cell2)
        End Function

        ''' <summary>A column's width in points, as Excel draws a width given in characters.</summary>
        Friend Function ColumnPoints(column As Integer) As Double
            Return (XL.Column(column).Width * 7 + 5) * 0.75
        End Function
    End Class

    ''' <summary>
    ''' A block of cells. As in Excel, Cells, Item, Rows, Columns and Range count from the block's top
    ''' left cell (index 0 is the row above), and a block the code holds shrinks when rows in it are deleted.
    ''' </summary>
    Public Class Range
        Friend Enum Kind
            Cells
            Rows
            Columns
        End Enum

        Friend ReadOnly XL As IXLRange
        Private ReadOnly _kind As Kind
        Public ReadOnly Property Worksheet As Worksheet

        Friend Sub New(sheet As Worksheet, xl As IXLRange, kind As Kind)
            Worksheet = sheet
            Me.XL = xl
            _kind = kind
        End Sub

        Public ReadOnly Property Row As Integer
            Get
                Return XL.RangeAddress.FirstAddress.RowNumber
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return XL.RangeAddress.FirstAddress.ColumnNumber
            End Get
        End Property

        Private ReadOnly Property LastRow As Integer
            Get
                Return XL.RangeAddress.LastAddress.RowNumber
            End Get
        End Property

        Private ReadOnly Property LastColumn As Integer
            Get
                Return XL.RangeAddress.LastAddress.ColumnNumber
            End Get
        End Property

        ''' <summary>The block from row r1, column c1 to row r2, column c2, counted from this block's top left.</summary>
        Private Function Relative(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, kind As Kind) As Range
            Return New Range(Worksheet, Worksheet.XL.Range(Row + r1 - 1, Column + c1 - 1, Row + r2 - 1, Column + c2 - 1), kind)
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Worksheet, XL, Kind.Cells)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Worksheet, XL, Kind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Worksheet, XL, Kind.Columns)
            End Get
        End Property

        ''' <summary>A cell (row, column); on Rows a row and on Columns a column, by number or as "8" or "A:Z".</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim width As Integer = LastColumn - Column + 1
                Select Case _kind
                    Case Kind.Rows
                        Dim rows() As String = CStr(RowIndex).Split(":"c)
                        Return Relative(CInt(rows(0)), 1, CInt(rows(rows.Length - 1)), width, Kind.Cells)
                    Case Kind.Columns
                        If TypeOf RowIndex Is String Then
                            Dim cols() As String = CStr(RowIndex).Split(":"c)
                            Return Relative(1, XLHelper.GetColumnNumberFromLetter(cols(0)), LastRow - Row + 1, XLHelper.GetColumnNumberFromLetter(cols(cols.Length - 1)), Kind.Columns)
                        End If
                        Return Relative(1, CInt(RowIndex), LastRow - Row + 1, CInt(RowIndex), Kind.Columns)
                    Case Else
                        If ColumnIndex Is Nothing Then Return Item((CInt(RowIndex) - 1) \ width + 1, (CInt(RowIndex) - 1) Mod width + 1)
                        Return Relative(CInt(RowIndex), CInt(ColumnIndex), CInt(RowIndex), CInt(ColumnIndex), Kind.Cells)
                End Select
            End Get
        End Property

        ''' <summary>A block relative to this one, given as an address or as two corner cells.</summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            If TypeOf Cell1 Is String Then Return New Range(Worksheet, XL.Range(CStr(Cell1)), Kind.Cells)
            Dim first As Range = CType(Cell1, Range)
            Dim last As Range = If(CType(Cell2, Range), first)
            Return Relative(first.Row, first.Column, last.LastRow, last.LastColumn, Kind.Cells)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Select Case _kind
                    Case Kind.Rows : Return LastRow - Row + 1
                    Case Kind.Columns : Return LastColumn - Column + 1
                    Case Else : Return (LastRow - Row + 1) * (LastColumn - Column + 1)
                End Select
            End Get
        End Property

        ''' <summary>One cell's value, or a 2-D array (from 1) over a block; Nothing for an empty cell.</summary>
        Public Property Value As Object
            Get
                If Count = 1 Then Return ToObject(XL.FirstCell().Value)
                Dim result As Array = Array.CreateInstance(GetType(Object), {LastRow - Row + 1, LastColumn - Column + 1}, {1, 1})
                For Each cell As IXLCell In XL.CellsUsed()
                    result.SetValue(ToObject(cell.Value), cell.Address.RowNumber - Row + 1, cell.Address.ColumnNumber - Column + 1)
                Next
                Return result
            End Get
            Set(value As Object)
                Dim block As Array = TryCast(value, Array)
                ' A 2-D array smaller than the block leaves the remaining cells unchanged, where
                ' Excel writes #N/A into them. A 1-D array is not spread along a row as in Excel;
                ' it falls to the branches below as a single value.
                If block IsNot Nothing AndAlso block.Rank = 2 Then
                    For r As Integer = 0 To Math.Min(block.GetLength(0), LastRow - Row + 1) - 1
                        For c As Integer = 0 To Math.Min(block.GetLength(1), LastColumn - Column + 1) - 1
                            SetCell(XL.Cell(r + 1, c + 1), block.GetValue(r + block.GetLowerBound(0), c + block.GetLowerBound(1)))
                        Next
                    Next
                ElseIf XL.IsMerged() Then
                    SetCell(XL.FirstCell(), value)
                Else
                    For Each cell As IXLCell In XL.Cells()
                        SetCell(cell, value)
                    Next
                End If
            End Set
        End Property

        Private Shared Sub SetCell(cell As IXLCell, value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse "".Equals(value) Then
                cell.Value = Blank.Value
            Else
                cell.Value = XLCellValue.FromObject(value)
            End If
        End Sub

        Private Shared Function ToObject(value As XLCellValue) As Object
            Select Case value.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Number : Return value.GetNumber()
                Case XLDataType.Boolean : Return value.GetBoolean()
                Case XLDataType.DateTime : Return value.GetDateTime()
                Case XLDataType.Error
                    ' Excel hands an error on as its error number (CVErr), e.g. #REF! as -2146826265.
                    Return -2146828288 + {2000, 2007, 2015, 2023, 2029, 2036, 2042}(Array.IndexOf({"#NULL!", "#DIV/0!", "#VALUE!", "#REF!", "#NAME?", "#NUM!", "#N/A"}, value.ToString()))
                Case Else : Return value.ToString()
            End Select
        End Function

        ''' <summary>Sets the formula of every cell, in A1 notation or, as Excel also accepts, in R1C1.</summary>
        Public WriteOnly Property Formula As String
            Set(value As String)
                If System.Text.RegularExpressions.Regex.IsMatch(value, "(?<![A-Za-z])R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?(?![A-Za-z(])") Then
                    XL.FormulaR1C1 = value
                Else
                    XL.FormulaA1 = value
                End If
            End Set
        End Property

        ''' <summary>The first cell whose value holds (xlPart) or is (xlWhole) What, row by row; Nothing when none.</summary>
        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing,
                             Optional SearchOrder As Object = Nothing, Optional SearchDirection As XlSearchDirection = XlSearchDirection.xlNext,
                             Optional MatchCase As Object = Nothing) As Range
            ' After, LookIn, SearchOrder and SearchDirection are ignored, and the search runs in
            ' ClosedXML's used-cell order from the block's start. Excel starts after the After
            ' cell, which is the top left cell by default, so it checks that cell last.
            Dim comparison As StringComparison = If(MatchCase IsNot Nothing AndAlso CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each cell As IXLCell In XL.CellsUsed()
                Dim text As String = cell.Value.ToString()
                If If(XlLookAt.xlWhole.Equals(LookAt), text.Equals(CStr(What), comparison), text.IndexOf(CStr(What), comparison) >= 0) Then
                    Return New Range(Worksheet, cell.AsRange(), Kind.Cells)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>Deletes the cells; the cells below move up.</summary>
        Public Sub Delete()
            ' The cells always shift up, whereas Excel, given no Shift argument, picks the
            ' direction from the block's shape.
            XL.Delete(XLShiftDeletedCells.ShiftCellsUp)
        End Sub

        Public Sub Clear()
            XL.Clear()
        End Sub

        Public Sub Merge()
            XL.Merge()
        End Sub

        Public Sub [Select]()
            ' The stub also makes the range's sheet the active one. Excel instead fails when
            ' Select is called on a range whose sheet is not active.
            Worksheet.Selection = Me
            Worksheet.Book.ActiveSheet = Worksheet
        End Sub

        Public ReadOnly Property Font As New Font(Me)

        Public ReadOnly Property Interior As New Interior(Me)

        Public ReadOnly Property Borders As New Borders(Me)

        Public WriteOnly Property NumberFormat As String
            Set(value As String)
                XL.Style.NumberFormat.Format = value
            End Set
        End Property

        Public WriteOnly Property HorizontalAlignment As XlHAlign
            Set(value As XlHAlign)
                XL.Style.Alignment.Horizontal = If(value = XlHAlign.xlHAlignCenter, XLAlignmentHorizontalValues.Center, XLAlignmentHorizontalValues.Right)
            End Set
        End Property

        ''' <summary>The width of the first column, in characters; setting it sets every column of the block.</summary>
        Public Property ColumnWidth As Double
            Get
                Return Worksheet.XL.Column(Column).Width
            End Get
            Set(value As Double)
                Worksheet.XL.Columns(Column, LastColumn).Width = value
            End Set
        End Property

        Public Sub AutoFit()
            Dim lastUsed As IXLColumn = Worksheet.XL.LastColumnUsed()
            If lastUsed IsNot Nothing Then Worksheet.XL.Columns(Column, Math.Min(LastColumn, lastUsed.ColumnNumber())).AdjustToContents()
        End Sub

        ''' <summary>The distance in points from column A to this block's left edge.</summary>
        Public ReadOnly Property Left As Double
            Get
                Return Enumerable.Range(1, Column - 1).Sum(Function(c) Worksheet.ColumnPoints(c))
            End Get
        End Property

        ''' <summary>The distance in points from row 1 to this block's top edge.</summary>
        Public ReadOnly Property Top As Double
            Get
                Return Enumerable.Range(1, Row - 1).Sum(Function(r) Worksheet.XL.Row(r).Height)
            End Get
        End Property
    End Class

    Public Class Font
        Private ReadOnly _range As Range

        Friend Sub New(range As Range)
            _range = range
        End Sub

        Private ReadOnly Property XL As IXLFont
            Get
                Return _range.XL.Style.Font
            End Get
        End Property

        Public WriteOnly Property Bold As Boolean
            Set(value As Boolean)
                XL.Bold = value
            End Set
        End Property

        Public WriteOnly Property Italic As Boolean
            Set(value As Boolean)
                XL.Italic = value
            End Set
        End Property

        ''' <summary>True or xlUnderlineStyleSingle (2) underline; False, 0 or xlUnderlineStyleNone (-4142) do not.</summary>
        Public WriteOnly Property Underline As Object
            Set(value As Object)
                ' Any other underline style, such as double, becomes a single underline here.
                ' Excel keeps the style it is given.
                XL.Underline = If(CInt(value) = 0 OrElse CInt(value) = -4142, XLFontUnderlineValues.None, XLFontUnderlineValues.Single)
            End Set
        End Property

        ''' <summary>An RGB colour as Excel takes it: red in the low byte, then green, then blue.</summary>
        Public WriteOnly Property Color As Object
            Set(value As Object)
                Dim rgb As Integer = CInt(value)
                XL.FontColor = XLColor.FromArgb(rgb And 255, (rgb >> 8) And 255, (rgb >> 16) And 255)
            End Set
        End Property

        Public WriteOnly Property Name As String
            Set(value As String)
                XL.FontName = value
            End Set
        End Property

        Public WriteOnly Property Size As Double
            Set(value As Double)
                XL.FontSize = value
            End Set
        End Property
    End Class

    Public Class Interior
        Private ReadOnly _range As Range

        Friend Sub New(range As Range)
            _range = range
        End Sub

        ''' <summary>A colour of Excel's palette of 56 (1 black, 2 white, 3 red, …); none below 1.</summary>
        Public WriteOnly Property ColorIndex As Integer
            Set(value As Integer)
                _range.XL.Style.Fill.BackgroundColor = If(value > 0, XLColor.FromIndex(value + 7), XLColor.NoColor)
            End Set
        End Property
    End Class

    Public Class Borders
        Private ReadOnly _range As Range

        Friend Sub New(range As Range)
            _range = range
        End Sub

        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Return New Border(_range, Index)
            End Get
        End Property
    End Class

    ''' <summary>One edge of a block: the line on that side of its outer cells.</summary>
    Public Class Border
        Private ReadOnly _range As Range
        Private ReadOnly _edge As XlBordersIndex

        Friend Sub New(range As Range, edge As XlBordersIndex)
            _range = range
            _edge = edge
        End Sub

        Public WriteOnly Property LineStyle As XlLineStyle
            Set(value As XlLineStyle)
                Dim style As XLBorderStyleValues = If(value = XlLineStyle.xlContinuous, XLBorderStyleValues.Thin, XLBorderStyleValues.None)
                Select Case _edge
                    Case XlBordersIndex.xlEdgeLeft : _range.XL.FirstColumn().Style.Border.LeftBorder = style
                    Case XlBordersIndex.xlEdgeTop : _range.XL.FirstRow().Style.Border.TopBorder = style
                    Case XlBordersIndex.xlEdgeBottom : _range.XL.LastRow().Style.Border.BottomBorder = style
                    Case XlBordersIndex.xlEdgeRight : _range.XL.LastColumn().Style.Border.RightBorder = style
                End Select
            End Set
        End Property
    End Class

    Public Class Shapes
        Private ReadOnly _sheet As Worksheet
        Friend ReadOnly Items As New List(Of Shape)

        Friend Sub New(sheet As Worksheet)
            _sheet = sheet
        End Sub

        ''' <summary>A text box at Left, Top (points); it is kept with the sheet.</summary>
        Public Function AddTextbox(Orientation As MsoTextOrientation, Left As Single, Top As Single, Width As Single, Height As Single) As Shape
            ' Orientation, Width and Height are ignored. The box keeps only its top left position,
            ' which serves as the anchor for the note that SaveAs writes.
            Dim box As New Shape(_sheet, Left, Top)
            Items.Add(box)
            Return box
        End Function
    End Class

    Public Class Shape
        Private ReadOnly _sheet As Worksheet
        Private ReadOnly _left, _top As Double
        Friend Text As String = ""
        Public ReadOnly Property TextFrame As New TextFrame(Me)

        Friend Sub New(sheet As Worksheet, left As Double, top As Double)
            _sheet = sheet
            _left = left
            _top = top
        End Sub

        ''' <summary>The cell under the shape's top left corner.</summary>
        Public ReadOnly Property TopLeftCell As Range
            Get
                Dim row As Integer = 1, column As Integer = 1
                Dim x As Double = _sheet.ColumnPoints(1), y As Double = _sheet.XL.Row(1).Height
                While x <= _left + 0.01
                    column += 1
                    x += _sheet.ColumnPoints(column)
                End While
                While y <= _top + 0.01
                    row += 1
                    y += _sheet.XL.Row(row).Height
                End While
                Return _sheet.Cells(row, column)
            End Get
        End Property
    End Class

    Public Class TextFrame
        Private ReadOnly _shape As Shape

        Friend Sub New(shape As Shape)
            _shape = shape
        End Sub

        Public Function Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            ' Start and Length are ignored, so setting Text replaces the box's whole text. In
            ' Excel, Characters(Start, Length).Text replaces only that span.
            Return New Characters(_shape)
        End Function
    End Class

    Public Class Characters
        Private ReadOnly _shape As Shape

        Friend Sub New(shape As Shape)
            _shape = shape
        End Sub

        Public WriteOnly Property Text As String
            Set(value As String)
                _shape.Text = value
            End Set
        End Property
    End Class

End Namespace
