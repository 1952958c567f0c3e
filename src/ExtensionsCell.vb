Imports Ixtelix.Obolus.Api
Imports Microsoft.Office.Interop.Excel

Module ExtensionsCell

    ''' <summary>
    ''' Da formattare
    ''' </summary>
    ''' <param name="range">modificare su intero array righe se piu' di una colonna</param>
    ''' <param name="designView"></param>
    ''' <param name="designNodeId"></param>
    <Runtime.CompilerServices.Extension()> _
    Public Sub SetFormat(range As Microsoft.Office.Interop.Excel.Range, designView As DesignView, designNodeId As String)

        If designView Is Nothing Then Exit Sub
        If range Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(designNodeId.Trim) Then Exit Sub
        Dim designNode As DesignNode = designView.Design.FindNodeById(designNodeId.Trim)
        If designNode Is Nothing Then Exit Sub

        With range
            .Font.Bold = designNode.Format.Bold
            .Font.Italic = designNode.Format.Italic
            .Font.Underline = designNode.Format.Underline
            .Font.Color = designNode.Format.FontColor
            .Interior.ColorIndex = designNode.Format.BackColorId
            .Font.Name = designNode.Format.FontType
            .Font.Size = designNode.Format.FontSize
        End With

        'modifico solo se piu' di una colonna (es gestione anni)
        'modificazione eseguita su intera riga e solo a partire da colonna breakdown ovvero quelle numeriche
        If range.Columns.Count > 1 Then
            ' When more than one column is passed, only this narrowed block gets the number
            ' format; font and colours above were already applied to the whole range.
            range = range.Range(range.Worksheet.Cells(1, 3), range.Worksheet.Cells(range.Rows.Count, range.Columns.Count))
        End If

        With range
            ' For example, a thousands separator with 2 decimal places gives "#,##0.00", and no
            ' separator with 0 places gives "###0".
            Dim pattern As String = "#"
            If designNode.Design.Application.GlobalBABFormats.ThousandsSeparator Then pattern &= ","
            pattern &= "##0"
            Dim nrDec As Integer = designNode.Design.Application.GlobalBABFormats.DefDecimalPlaces
            For i As Integer = 1 To nrDec
                ' The decimal point is added only when there is at least one decimal place, so
                ' zero or a negative count gives an integer format.
                If i = 1 Then pattern &= "."
                pattern &= "0"
            Next
            .NumberFormat = pattern
        End With

    End Sub

    ''' <summary>
    ''' Nessun controllo di appartenenza al ws passato
    ''' </summary>
    ''' <param name="range"></param>
    ''' <param name="designView"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetDesignNode(range As Microsoft.Office.Interop.Excel.Range, designView As DesignView) As DesignNode

        If designView Is Nothing Then Return Nothing
        If range Is Nothing Then Return Nothing
        If range.Value Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(range.Value.ToString) Then Return Nothing
        ' Unlike SetFormat, the cell value is used untrimmed as the node id.
        Dim designNode As DesignNode = designView.Design.FindNodeById(range.Value.ToString)
        Return designNode

    End Function

End Module
