' Stand-in for the shared Office library (Microsoft.Office.Core), which cannot be had here: the document's
' custom properties, held in the ClosedXML workbook so that they are saved with it, and the command bars.
' Only the members that src calls.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Core

    Public Enum MsoDocProperties
        msoPropertyTypeNumber = 1
        msoPropertyTypeBoolean = 2
        msoPropertyTypeDate = 3
        msoPropertyTypeString = 4
        msoPropertyTypeFloat = 5
    End Enum

    Public Enum MsoTextOrientation
        msoTextOrientationHorizontal = 1
    End Enum

    Public Class DocumentProperties
        Implements IEnumerable

        Private ReadOnly _document As XLWorkbook

        Friend Sub New(document As XLWorkbook)
            _document = document
        End Sub

        Public Function Add(Name As String, LinkToContent As Boolean, Optional Type As Object = Nothing, Optional Value As Object = Nothing,
                            Optional LinkSource As Object = Nothing) As DocumentProperty
            Select Case CType(Type, MsoDocProperties)
                Case MsoDocProperties.msoPropertyTypeNumber, MsoDocProperties.msoPropertyTypeFloat
                    _document.CustomProperties.Add(Name, CDbl(Value))
                Case MsoDocProperties.msoPropertyTypeBoolean
                    _document.CustomProperties.Add(Name, CBool(Value))
                Case MsoDocProperties.msoPropertyTypeDate
                    _document.CustomProperties.Add(Name, CDate(Value))
                Case Else
                    _document.CustomProperties.Add(Name, CStr(Value))
            End Select
            Return Item(Name)
        End Function

        Default Public ReadOnly Property Item(Index As Object) As DocumentProperty
            Get
                ' Lookup is by name only: a number such as 1 becomes the name "1", whereas Office
                ' also accepts a position counted from 1.
                Return New DocumentProperty(_document.CustomProperty(CStr(Index)))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _document.CustomProperties.Select(Function(p) New DocumentProperty(p)).GetEnumerator()
        End Function
    End Class

    Public Class DocumentProperty
        Private ReadOnly _property As IXLCustomProperty

        Friend Sub New([property] As IXLCustomProperty)
            _property = [property]
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _property.Name
            End Get
        End Property

        ''' <summary>The value; a number property keeps numbers.</summary>
        Public Property Value As Object
            Get
                Return _property.Value
            End Get
            Set(value As Object)
                _property.Value = If(_property.Type = XLCustomPropertyType.Number, CDbl(value), value)
            End Set
        End Property
    End Class

    Public Class CommandBars
        Private ReadOnly _bars As New Dictionary(Of String, CommandBar)

        Default Public ReadOnly Property Item(Index As Object) As CommandBar
            Get
                If Not _bars.ContainsKey(CStr(Index)) Then _bars(CStr(Index)) = New CommandBar
                Return _bars(CStr(Index))
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public Property Width As Integer
    End Class

End Namespace
