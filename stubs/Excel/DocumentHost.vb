' Stand-in for the host's part of Excel with the VSTO runtime: opens the workbook document, creates its
' customization's workbook class (StartupObjectAttribute(0)) with the factory and runs its lifecycle; on
' closing, saves the document and every workbook that the code added. The host program and the tests
' start a workbook through it.
Imports System.IO
Imports ClosedXML.Excel
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Excel
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Excel = Microsoft.Office.Interop.Excel

Namespace ExcelHost

    Public Class DocumentHost
        Private ReadOnly _factory As New Factory
        Public ReadOnly Property Application As New Excel.Application
        Public ReadOnly Property Workbook As Excel.Workbook
        Public ReadOnly Property Customization As WorkbookBase
        Private ReadOnly _documentPath As String

        ''' <summary>Opens documentPath with the customization in assemblyPath, starts it and activates it.</summary>
        Public Sub New(documentPath As String, assemblyPath As String)
            _documentPath = Path.GetFullPath(documentPath)
            Workbook = Application.Workbooks.Open(New XLWorkbook(_documentPath))
            Dim startup As Type = Reflection.Assembly.LoadFrom(assemblyPath).GetTypes().First(
                Function(t) t.GetCustomAttributes(GetType(StartupObjectAttribute), False).Cast(Of StartupObjectAttribute)().Any(Function(a) a.Index = 0))
            Customization = CType(Activator.CreateInstance(startup, _factory, New Services(Workbook)), WorkbookBase)
            Customization.Start()
            Customization.Activate()
        End Sub

        Public ReadOnly Property ActionsPane As ActionsPane
            Get
                Return _factory.Pane
            End Get
        End Property

        ''' <summary>The workbooks that the code added, in the order it added them.</summary>
        Public ReadOnly Property Added As IEnumerable(Of Excel.Workbook)
            Get
                Return Application.Workbooks.Items.Skip(1)
            End Get
        End Property

        ''' <summary>Closes the document as Excel does; then saves each added workbook beside it as BookN.xlsx
        ''' and prints its path. False when the customization cancelled the close.</summary>
        Public Function Close() As Boolean
            If Not Customization.Close() Then Return False
            Dim n As Integer = 0
            For Each book As Excel.Workbook In Added
                n += 1
                Dim file As String = Path.Combine(Path.GetDirectoryName(_documentPath), "Book" & n & ".xlsx")
                book.SaveAs(file)
                Console.WriteLine(file)
            Next
            Return True
        End Function

        Private Class Services
            Implements IServiceProvider

            Private ReadOnly _workbook As Excel.Workbook

            Public Sub New(workbook As Excel.Workbook)
                _workbook = workbook
            End Sub

            Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
                Return If(serviceType.IsInstanceOfType(_workbook), _workbook, Nothing)
            End Function
        End Class
    End Class

End Namespace
