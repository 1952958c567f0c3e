' Stand-in for the Obolus cost accounting API (Ixtelix.Obolus.Api), the maker's library and server, which
' cannot be had here. Only the members that src calls. Every answer is read or computed from the XML data
' file named by the environment variable OBOLUS_DATA (see SampleData.xml beside this file).

Namespace Ixtelix.Obolus.Api

    ''' <summary>Calculation periods: one flag a month.</summary>
    <Flags>
    Public Enum Periods
        None = 0
        January = 1
        February = 2
        March = 4
        April = 8
        May = 16
        June = 32
        July = 64
        August = 128
        September = 256
        October = 512
        November = 1024
        December = 2048
        All = 4095
    End Enum

    ''' <summary>A session with the cost accounting data; ClientNumber and BusinessYearNr choose what Babs holds.</summary>
    Public Class Application
        Implements IDisposable

        Public Property LoginTimeout As Integer
        Public Property ClientNumber As Integer
        Public Property BusinessYearNr As Integer
        Public ReadOnly Property Clients As New Clients
        Public ReadOnly Property GlobalBABFormats As New GlobalBABFormats

        ''' <summary>0 once the data file is read; 1 when it is missing or unreadable.</summary>
        Public Function Login(user As String, password As String, connection As String) As Integer
            Try
                Dim data As XElement = XElement.Load(Environment.GetEnvironmentVariable("OBOLUS_DATA"))
                GlobalBABFormats.ThousandsSeparator = CBool(data.Attribute("thousandsSeparator"))
                GlobalBABFormats.DefDecimalPlaces = CInt(data.Attribute("decimalPlaces"))
                Dim designs As Dictionary(Of String, Design) = data.Elements("design").ToDictionary(Function(d) d.@id, Function(d) New Design(Me, d))
                Clients.Clear()
                For Each client As XElement In data.Elements("client")
                    Clients.Add(New Client(client, designs))
                Next
                Return 0
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is ArgumentException
                Return 1
            End Try
        End Function

        Public ReadOnly Property SelectedClient As Client
            Get
                Return Clients.ItemById(ClientNumber)
            End Get
        End Property

        ''' <summary>The cost sheets of the chosen client and business year; empty when there is no such year.</summary>
        Public ReadOnly Property Babs As Babs
            Get
                Dim year As BusinessYear = SelectedClient?.BusinessYears.ItemById(BusinessYearNr)
                Return If(year?.Babs, New Babs)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Clients.Clear()
        End Sub
    End Class

    Public Class GlobalBABFormats
        Public Property ThousandsSeparator As Boolean
        Public Property DefDecimalPlaces As Integer
    End Class

    ''' <summary>A list whose items have an Id.</summary>
    Public Class ItemList(Of T)
        Inherits List(Of T)

        ''' <summary>The item with this Id; Nothing when there is none.</summary>
        Public Function ItemById(id As Integer) As T
            Return Find(Function(item) CObj(item).Id = id)
        End Function
    End Class

    Public Class Clients
        Inherits ItemList(Of Client)
    End Class

    Public Class BusinessYears
        Inherits ItemList(Of BusinessYear)
    End Class

    Public Class Babs
        Inherits ItemList(Of Bab)
    End Class

    Public Class DesignViews
        Inherits ItemList(Of DesignView)
    End Class

    Public Class DesignNodes
        Inherits List(Of DesignNode)
    End Class

    Public Class Client
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property BusinessYears As New BusinessYears

        Friend Sub New(data As XElement, designs As Dictionary(Of String, Design))
            Id = CInt(data.Attribute("id"))
            Name = data.@name
            For Each year As XElement In data.Elements("year")
                BusinessYears.Add(New BusinessYear(year, designs))
            Next
        End Sub
    End Class

    Public Class BusinessYear
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String
        Friend ReadOnly Babs As New Babs

        Friend Sub New(data As XElement, designs As Dictionary(Of String, Design))
            Id = CInt(data.Attribute("id"))
            Name = data.@name
            For Each bab As XElement In data.Elements("bab")
                Babs.Add(New Bab(bab, designs))
            Next
        End Sub
    End Class

    ''' <summary>A cost sheet: its design, the months calculated so far and its amounts.</summary>
    Public Class Bab
        Private ReadOnly _amounts As XElement()
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property Design As Design
        Public ReadOnly Property CalculatedPeriods As Periods

        Friend Sub New(data As XElement, designs As Dictionary(Of String, Design))
            Id = CInt(data.Attribute("id"))
            Name = data.@name
            Design = designs(data.@design)
            For Each month As String In (data.@months & "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                CalculatedPeriods = CalculatedPeriods Or MonthPeriod(month)
            Next
            _amounts = data.Elements("amount").ToArray()
        End Sub

        Private Shared Function MonthPeriod(month As String) As Periods
            Return CType(1 << (CInt(month) - 1), Periods)
        End Function

        ''' <summary>
        ''' One row per row node: with rowHeaders its Id and Name first, then per column node the sum of the
        ''' row's amounts in that column over the months in periods (Nothing where there is none).
        ''' </summary>
        Public Function GetBABinVariant(periods As Periods, columns As DesignNodes, rows As DesignNodes, rowHeaders As Boolean, last As Boolean) As Object(,)
            Dim first As Integer = If(rowHeaders, 2, 0)
            Dim result(rows.Count - 1, first + columns.Count - 1) As Object
            For r As Integer = 0 To rows.Count - 1
                If rowHeaders Then
                    result(r, 0) = rows(r).Id
                    result(r, 1) = rows(r).Name
                End If
                For c As Integer = 0 To columns.Count - 1
                    Dim row As String = rows(r).Id, column As String = columns(c).Id
                    Dim amounts As Double() = (From a In _amounts
                                               Where a.@row = row AndAlso a.@column = column AndAlso (periods And MonthPeriod(a.@month)) <> Periods.None
                                               Select CDbl(a.Attribute("value"))).ToArray()
                    If amounts.Length > 0 Then result(r, first + c) = amounts.Sum()
                Next
            Next
            Return result
        End Function
    End Class

    ''' <summary>The layout of cost sheets: its nodes, the columns among them, and its views.</summary>
    Public Class Design
        Private ReadOnly _nodes As New Dictionary(Of String, DesignNode)
        Public ReadOnly Property Application As Application
        Public ReadOnly Property Columns As New DesignNodes
        Public ReadOnly Property Views As New DesignViews

        Friend Sub New(application As Application, data As XElement)
            Me.Application = application
            For Each node As XElement In data.Elements("node")
                _nodes(node.@id) = New DesignNode(Me, node)
            Next
            Columns.AddRange(Nodes(data.@columns))
            For Each view As XElement In data.Elements("view")
                Views.Add(New DesignView(Me, view))
            Next
        End Sub

        Friend Function Nodes(ids As String) As IEnumerable(Of DesignNode)
            Return (ids & "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(id) _nodes(id))
        End Function

        ''' <summary>The node with this Id; Nothing when there is none.</summary>
        Public Function FindNodeById(id As String) As DesignNode
            Return If(_nodes.ContainsKey(id), _nodes(id), Nothing)
        End Function
    End Class

    ''' <summary>A view: its two header columns (id and name) and the row nodes it shows.</summary>
    Public Class DesignView
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property Design As Design
        Public ReadOnly Property Columns As New DesignNodes
        Public ReadOnly Property Rows As New DesignNodes

        Friend Sub New(design As Design, data As XElement)
            Me.Design = design
            Id = CInt(data.Attribute("id"))
            Name = data.@name
            Columns.AddRange(design.Nodes(data.@header))
            Rows.AddRange(design.Nodes(data.@rows))
        End Sub
    End Class

    Public Class DesignNode
        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As String
        Public ReadOnly Property Format As DesignNodeFormat
        Public ReadOnly Property Design As Design

        Friend Sub New(design As Design, data As XElement)
            Me.Design = design
            Id = data.@id
            Name = data.@name
            Type = data.@type
            Format = New DesignNodeFormat(data)
        End Sub
    End Class

    ''' <summary>How a node's cells look; FontColor is RGB with red in the low byte, BackColorId a colour of
    ''' Excel's palette (-4142 for none).</summary>
    Public Class DesignNodeFormat
        Public ReadOnly Property Bold As Boolean
        Public ReadOnly Property Italic As Boolean
        Public ReadOnly Property Underline As Boolean
        Public ReadOnly Property FontColor As Integer
        Public ReadOnly Property BackColorId As Integer
        Public ReadOnly Property FontType As String
        Public ReadOnly Property FontSize As Single

        Friend Sub New(data As XElement)
            Bold = data.@bold = "true"
            Italic = data.@italic = "true"
            Underline = data.@underline = "true"
            FontColor = CInt(If(data.@fontColor, "0"))
            BackColorId = CInt(If(data.@backColor, "-4142"))
            FontType = If(data.@font, "Calibri")
            FontSize = CSng(If(data.Attribute("size"), New XAttribute("size", 10)))
        End Sub
    End Class

End Namespace
