Imports Ixtelix.Obolus.Controls
Imports Xunit

Public Class PanelTests

    <Fact>
    Public Sub OpeningTheWorkbookShowsLogoAndPanelInTheChosenLanguage()
        Using bench As New Workbench("E")
            Dim host = bench.Start()
            Assert.Single(bench.All(Of ControlLogo)())
            Assert.Single(bench.All(Of ControlParameters)())
            Assert.Equal({"Data", "Periods", "Columns"}, bench.All(Of ControlCollapsible)().Single().Controls.OfType(Of Button)().Reverse().Select(Function(b) b.Text))
            Assert.Equal("Client", bench.One(Of ControlClients)().Title)
            Assert.True(host.Application.DisplayDocumentActionTaskPane)
            Assert.Equal(450, host.Application.CommandBars("Task Pane").Width)
            Assert.Empty(bench.Messages)
        End Using
    End Sub

End Class
