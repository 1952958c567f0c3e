Imports ClosedXML.Excel
Imports Ixtelix.Obolus.Api
Imports Ixtelix.Obolus.Controls
Imports Xunit

Public Class PanelTests

    ''' <summary>
    ''' The application's shared settings object. Each Workbench resets it unless it is built with
    ''' withSettings, so values set on it below hold only for the bench they are set in.
    ''' </summary>
    Private Shared ReadOnly Property Settings As Global.CostElementsReport.My.MySettings
        Get
            Return Global.CostElementsReport.My.MySettings.Default
        End Get
    End Property

    ''' <summary>
    ''' Gives the node names in list order, so Assert.Equal on the result also checks that order.
    ''' </summary>
    Private Shared Function Names(nodes As DesignNodes) As String()
        Return nodes.Select(Function(n) n.Name).ToArray()
    End Function

    <Fact>
    Public Sub OpeningTheWorkbookShowsLogoAndPanelInTheChosenLanguage()
        ' Language "E" gives the English texts asserted here. The data file is written, so the
        ' login succeeds and the full panel is built.
        Using bench As New Workbench("E")
            Dim host = bench.Start()
            Assert.Single(bench.All(Of ControlLogo)())
            Assert.Single(bench.All(Of ControlParameters)())
            ' The buttons are read from the collection in reverse, which is the top-to-bottom
            ' order Workbench.All also uses.
            Assert.Equal({"Data", "Periods", "Columns"}, bench.All(Of ControlCollapsible)().Single().Controls.OfType(Of Button)().Reverse().Select(Function(b) b.Text))
            Assert.Equal("Client", bench.One(Of ControlClients)().Title)
            Assert.Equal("Report", bench.One(Of ControlUpdate)().Title)
            Assert.True(bench.One(Of ControlUpdate)().IsCheckboxChecked("Hide empty rows"))
            Assert.True(host.Application.DisplayDocumentActionTaskPane)
            Assert.Equal(450, host.Application.CommandBars("Task Pane").Width)
            ' No message box came up while starting; the bench would have closed any that did and
            ' kept its text.
            Assert.Empty(bench.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedLoginShowsOnlyTheLoginButtonWhichTriesAgain()
        ' Without writeData no data file is written, so the login is refused and the pane holds
        ' nothing but the login button.
        Using bench As New Workbench("E", writeData:=False)
            Dim host = bench.Start()
            Dim login As Button = host.ActionsPane.Controls.Cast(Of Button)().Single()
            Assert.Equal("Log in to Obolus", login.Text)
            ' A click while the data file is still missing builds no panel.
            login.PerformClick()
            Assert.Empty(bench.All(Of ControlParameters)())
            ' Once the data file exists, the same button succeeds and is replaced by the logo and
            ' the parameter panel.
            Workbench.Data().Save(bench.DataFile)
            login.PerformClick()
            Assert.Single(bench.All(Of ControlLogo)())
            Assert.Single(bench.All(Of ControlParameters)())
            Assert.False(host.ActionsPane.Controls.Contains(login))
        End Using
    End Sub

    <Fact>
    Public Sub AnErrorAtStartupIsShownInThePane()
        Using bench As New Workbench()
            Using document As New XLWorkbook(bench.Document)
                ' The client is stored as text here, while the restore test stores it as 1.0; this
                ' start is expected to fail with an InvalidCastException.
                document.CustomProperties.Add("SelectedClient", "Alpha")
                document.Worksheet("Resources").SetTabActive()
                document.Save()
            End Using
            Dim host = bench.Start()
            ' The error control replaces everything else, so it must be the pane's single child.
            Dim shown As ControlError = Assert.IsType(Of ControlError)(host.ActionsPane.Controls.Cast(Of Control)().Single())
            Assert.IsType(Of InvalidCastException)(shown.Exception)
            ' The sheet that is active keeps its cells.
            Assert.Contains("cmdLoginText", host.Workbook.Document.Worksheet("Resources").Column(1).CellsUsed().Select(Function(c) c.GetString()))
        End Using
    End Sub

    <Fact>
    Public Sub ChoicesComeFromWorkbookPropertiesThenSettingsThenFirstItems()
        ' First start: there are no workbook properties and the settings are reset, so Alpha, Main
        ' and the view All are chosen, and the two period ranges default to January and to January
        ' through March.
        Using bench As New Workbench()
            bench.Start()
            Assert.Equal("Alpha", bench.One(Of ControlClients)().SelectedClient.Name)
            Assert.Equal("Main", bench.One(Of ControlBabs)().SelectedBAB.Name)
            Assert.Equal("All", bench.One(Of ControlDesignViews)().SelectedView.Name)
            Dim ranges = bench.All(Of ControlPeriods)()
            Assert.Equal(Periods.January, ranges(0).SelectedPeriods)
            Assert.Equal(Periods.January Or Periods.February Or Periods.March, ranges(1).SelectedPeriods)
        End Using
        Using bench As New Workbench()
            ' Second start: only settings are given. They name Beta's year 2024, its cost sheet 20
            ' (Second) and view 2 (Totals); all of these are valid, so they win over the first
            ' items.
            Settings.ClientId = 2
            Settings.BusinessYearId = 2024
            Settings.BabId = 20
            Settings.ViewId = 2
            Settings.PeriodStarts = Periods.May
            Settings.PeriodEnds = Periods.April
            ' This list setting leaves Plan as the only column unchosen in the second comparison
            ' list.
            Settings.DocProperty2 = "plan|0|0|0"
            bench.Start()
            Assert.Equal("Beta", bench.One(Of ControlClients)().SelectedClient.Name)
            Assert.Equal("2024", bench.One(Of ControlBusinessYears)().SelectedBusinessYear.Name)
            Assert.Equal("Second", bench.One(Of ControlBabs)().SelectedBAB.Name)
            Assert.Equal("Totals", bench.One(Of ControlDesignViews)().SelectedView.Name)
            Dim ranges = bench.All(Of ControlPeriods)()
            Assert.Equal(Periods.May, ranges(0).SelectedPeriods)
            Assert.Equal(Periods.April, ranges(1).SelectedPeriods)
            Assert.Equal({"Actual", "Previous", "Allocated", "Carried"}, Names(bench.All(Of ControlSelNodesDiff)()(1).SelectedDesignNodes))
        End Using
        Using bench As New Workbench()
            ' Third start: workbook properties and settings disagree. The properties' client 1
            ' (Alpha), year 2025, view 2 and periods win. The cost sheet comes only from the
            ' setting, and its 20 is not among Alpha's 2025 sheets, so the first sheet, Main, is
            ' chosen.
            Settings.ClientId = 2
            Settings.BusinessYearId = 2024
            Settings.BabId = 20
            Settings.PeriodStarts = Periods.May
            Using document As New XLWorkbook(bench.Document)
                document.CustomProperties.Add("SelectedClient", 1.0)
                document.CustomProperties.Add("SelectedBusinessYear", 2025.0)
                document.CustomProperties.Add("SelectedDesignView", 2.0)
                ' 6.0 is expected back as February Or March, so the stored periods value is the
                ' combination of the months' flags.
                document.CustomProperties.Add("SelectedPeriods1", 6.0)
                document.CustomProperties.Add("SelectedDesignNodes1", "ist|0|1|1")
                document.Save()
            End Using
            bench.Start()
            Assert.Equal("Alpha", bench.One(Of ControlClients)().SelectedClient.Name)
            Assert.Equal("2025", bench.One(Of ControlBusinessYears)().SelectedBusinessYear.Name)
            Assert.Equal("Main", bench.One(Of ControlBabs)().SelectedBAB.Name)
            Assert.Equal("Totals", bench.One(Of ControlDesignViews)().SelectedView.Name)
            Assert.Equal(Periods.February Or Periods.March, bench.All(Of ControlPeriods)()(0).SelectedPeriods)
            Dim diff As ControlSelNodesDiff = bench.All(Of ControlSelNodesDiff)()(0)
            Assert.Equal({"Plan", "Previous", "Allocated", "Carried"}, Names(diff.SelectedDesignNodes))
            Assert.Equal({"Actual"}, Names(diff.SelectedDiff))
        End Using
    End Sub

    <Fact>
    Public Sub PickingClientYearAndCostSheetOffersWhatFollows()
        Using bench As New Workbench()
            bench.Start()
            Dim clients = bench.One(Of ControlClients)(), years = bench.One(Of ControlBusinessYears)(), babs = bench.One(Of ControlBabs)()
            Dim views = bench.One(Of ControlDesignViews)(), ranges = bench.All(Of ControlPeriods)(), update = bench.One(Of ControlUpdate)()
            Dim diff = bench.All(Of ControlSelNodesDiff)()
            ' Index 1 is Beta. Only its year 2024 is offered, with its two cost sheets, and the
            ' periods offered are Second's calculated months 4 and 5, which the second range takes
            ' whole.
            Workbench.Pick(clients, 1)
            Assert.Equal({"2024"}, Workbench.Offered(years))
            Assert.Equal({"Second", "Bare"}, Workbench.Offered(babs))
            Assert.Equal({"All", "Totals"}, Workbench.Offered(views))
            Assert.Equal({"April", "May"}, Workbench.Offered(ranges(0)))
            Assert.Equal(Periods.April Or Periods.May, ranges(1).SelectedPeriods)
            ' A design without views leaves only client and year to choose.
            Workbench.Pick(babs, 1)
            Assert.False(views.Enabled OrElse ranges(0).Enabled OrElse ranges(1).Enabled OrElse update.Enabled)
            Assert.True(clients.Enabled AndAlso years.Enabled AndAlso babs.Enabled)
            ' A year without cost sheets clears views and comparison columns.
            Workbench.Pick(clients, 0)
            ' Year index 1 is Alpha's 2026, which has no bab elements.
            Workbench.Pick(years, 1)
            Assert.Empty(Workbench.Offered(babs))
            Assert.Empty(Workbench.Offered(views))
            Assert.Empty(diff(0).SelectedDesignNodes)
            Assert.Empty(diff(1).SelectedDesignNodes)
            ' A cost sheet without calculated periods disables the update and says why.
            Workbench.Pick(years, 0)
            ' Index 1 in Alpha's 2025 is Empty, whose months attribute is blank.
            Workbench.Pick(babs, 1)
            Assert.False(update.Enabled)
            Assert.Contains("This cost sheet has no calculated periods.", bench.All(Of Label)(update).Select(Function(l) l.Text))
            Workbench.Pick(babs, 0)
            Assert.True(update.Enabled AndAlso views.Enabled AndAlso ranges(0).Enabled)
            Assert.DoesNotContain("This cost sheet has no calculated periods.", bench.All(Of Label)(update).Select(Function(l) l.Text))
            ' Back on Main, the second box of the second range offers Main's calculated months 1
            ' to 3.
            Assert.Equal({"January", "February", "March"}, Workbench.Offered(ranges(1), 1))
            ' A client whose first year has no cost sheets clears what follows as well.
            Workbench.Pick(clients, 2)
            Assert.Empty(Workbench.Offered(views))
            Assert.Empty(diff(0).SelectedDesignNodes)
            Assert.False(update.Enabled OrElse ranges(0).Enabled OrElse ranges(1).Enabled)
            Assert.Empty(bench.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ComparisonListsOfferOnlyTotalsAndTheAllocatedAndCarriedColumns()
        Using bench As New Workbench()
            bench.Start()
            ' Both comparison lists offer the same rows: the design's Total and Value columns
            ' except Quantity. Cell 3 of each row holds the name, and the first column, with a
            ' blank header, is the in-report check.
            For Each list As ControlSelNodesDiff In bench.All(Of ControlSelNodesDiff)()
                Dim grid = bench.All(Of ControlDesignNodesDataGridView)(list).Single()
                Assert.Equal({"Actual", "Plan", "Previous", "Allocated", "Carried"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(3).Value)))
                Assert.Equal({"", "Diff", "Diff %", "Column"}, grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ClosingSavesTheChoicesThatTheNextStartRestores()
        Using bench As New Workbench()
            bench.Start()
            ' Client index 1 is Beta and view index 1 is Totals. On the first range, the second
            ' item of each box is May, since Beta's cost sheet offers only April and May.
            Workbench.Pick(bench.One(Of ControlClients)(), 1)
            Workbench.Pick(bench.One(Of ControlDesignViews)(), 1)
            Workbench.Pick(bench.All(Of ControlPeriods)()(0), 1, box:=1)
            Workbench.Pick(bench.All(Of ControlPeriods)()(0), 1)
            Dim grids = bench.All(Of ControlDesignNodesDataGridView)()
            ' In the first list this unchecks Plan (row 1, cell 0) and marks Diff on Actual and
            ' Previous. In the second list it drops Allocated and marks Diff % on Actual and
            ' Previous.
            grids(0).Rows(1).Cells(0).Value = False
            grids(0).Rows(0).Cells(1).Value = True
            grids(0).Rows(2).Cells(1).Value = True
            grids(1).Rows(3).Cells(0).Value = False
            grids(1).Rows(0).Cells(2).Value = True
            grids(1).Rows(2).Cells(2).Value = True
            ' Each list's DocProperty string is taken before closing, so the same strings can be
            ' compared with what is saved and with what is read back.
            Dim lists = bench.All(Of ControlSelNodesDiff)().Select(Function(c) c.DocProperty).ToArray()
            bench.Update()
            Assert.True(bench.Host.Close())
            ' Two rounds show that a start restored from the saved properties saves the same
            ' strings again on close.
            For Each start As Integer In {1, 2}
                Using saved As New XLWorkbook(bench.Document)
                    Assert.Equal(lists, {"SelectedDesignNodes1", "SelectedDesignNodes2"}.Select(Function(p) saved.CustomProperty(p).GetValue(Of String)()))
                End Using
                bench.Start()
                Assert.Equal(lists, bench.All(Of ControlSelNodesDiff)().Select(Function(c) c.DocProperty))
                Assert.True(bench.Host.Close())
            Next
        End Using
        ' This bench has a fresh document copy without properties but keeps the settings the
        ' closes left. Beta, Totals, May and the first list without Plan return from settings
        ' alone.
        Using bench As New Workbench(withSettings:=True)
            bench.Start()
            Assert.Equal("Beta", bench.One(Of ControlClients)().SelectedClient.Name)
            Assert.Equal("Totals", bench.One(Of ControlDesignViews)().SelectedView.Name)
            Assert.Equal(Periods.May, bench.All(Of ControlPeriods)()(0).SelectedPeriods)
            Assert.Equal({"Actual", "Previous", "Allocated", "Carried"}, Names(bench.All(Of ControlSelNodesDiff)()(0).SelectedDesignNodes))
        End Using
    End Sub

    <Fact>
    Public Sub TextsComeFromTheRegistryLanguageWithFallbacks()
        ' With the registry value deleted, the texts are the German ones.
        Using bench As New Workbench(language:=Nothing)
            bench.Start()
            Assert.Equal("Mandant", bench.One(Of ControlClients)().Title)
            Assert.Equal("Ansicht", bench.One(Of ControlDesignViews)().Title)
        End Using
        Using bench As New Workbench("F")
            Using document As New XLWorkbook(bench.Document)
                Dim resources = document.Worksheet("Resources")
                ' Finds the Resources row whose first cell holds the key.
                Dim row = Function(key As String) resources.Column(1).CellsUsed().First(Function(c) c.GetString() = key).WorksheetRow()
                ' Cell 4 holds this language's text. Clearing it makes the view title fall back to
                ' the text in cell 3, Ansicht, and clearing both cells 4 and 3 leaves the English
                ' Cost sheet.
                row("ControlViewsTitle").Cell(4).Clear()
                row("ControlBabsTitle").Cell(4).Clear()
                row("ControlBabsTitle").Cell(3).Clear()
                ' With the key's row gone, the title is the key with the ERR_ prefix.
                row("ControlBysTitle").Delete()
                document.Save()
            End Using
            bench.Start()
            Assert.Equal("Données", bench.All(Of ControlCollapsible)().Single().Controls.OfType(Of Button)().Last().Text)
            Assert.Equal("Ansicht", bench.One(Of ControlDesignViews)().Title)
            Assert.Equal("Cost sheet", bench.One(Of ControlBabs)().Title)
            Assert.Equal("ERR_ControlBysTitle", bench.One(Of ControlBusinessYears)().Title)
        End Using
    End Sub

End Class
