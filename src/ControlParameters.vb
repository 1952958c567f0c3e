' Builds the side panel that collects report parameters: client, business year, BAB, design view,
' two period ranges and two sets of comparison columns. It keeps these cascading selections
' consistent. Once DocumentProperties and then oboApp are assigned, LoadParameters fills the
' controls, taking each value from the workbook's custom document properties first and the user's
' saved settings second. The selection-change handlers push each choice into oboApp and reload the
' dependent controls, ending in ctrlBabs_SelectedBABChanged, which sets up the period controls and
' enables or disables the update panel. SaveParameters writes the current choices into the
' workbook and SaveLastSettings into user settings, while the update button is relayed outward as
' cmdUpdateClicked.
Imports System.Collections.ObjectModel
Imports Ixtelix.Obolus.Api
Imports Ixtelix.Obolus.Controls
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools

Friend Class ControlParameters

#Region "Private Controls"

    ''' <summary>
    ''' API application object, assigned only through the oboApp property, whose setter also hands
    ''' it to both comparison controls and triggers loading.
    ''' </summary>
    Private _oboApp As Ixtelix.Obolus.Api.Application

    ''' <summary>
    ''' Handlers in this class exist for ctrlClients, ctrlBys and ctrlBabs; the update button is
    ''' handled through the designer field ControlUpdate1, which ctrlUpdate also points to.
    ''' </summary>
    Private WithEvents ctrlClients As ControlClients
    Private WithEvents ctrlBys As ControlBusinessYears
    Private WithEvents ctrlBabs As ControlBabs
    ''' <summary>
    ''' Two independent instances of each: the first feeds SelectedPeriods and SelectedDesignNodes,
    ''' the second the properties ending in 2, and each is persisted under its own document property
    ''' and setting.
    ''' </summary>
    Private ctrlPeriods, ctrlPeriods2 As ControlPeriods
    Private ctrlDiff, ctrlDiff2 As ControlSelNodesDiff
    Private WithEvents ctrlUpdate As ControlUpdate
    Private WithEvents ctrlViews As ControlDesignViews

#End Region

#Region "Documents properties"

    ''' <summary>
    ''' Period selections read in LoadParameters and handed to the period controls every time
    ''' ctrlBabs_SelectedBABChanged runs; nothing else assigns them, so later BAB changes
    ''' reinitialise the controls with these loaded values rather than the user's latest picks.
    ''' </summary>
    Dim _selPeriods As Integer = 0
    Dim _selPeriods2 As Integer = 0

    ''' <summary>
    ''' Workbook custom properties used for per-file persistence. While it is Nothing every read
    ''' returns its default, and AddCustomDocProperty would call Add on Nothing, so it must be
    ''' assigned before oboApp.
    ''' </summary>
    Private _docProperties As Microsoft.Office.Core.DocumentProperties

    ''' <summary>
    ''' SaveParameters writes and LoadParameters reads exactly these names, so renaming one makes
    ''' values already stored in existing workbooks invisible.
    ''' </summary>
    Private Const docSelectedClient As String = "SelectedClient"
    Private Const docSelectedBusinessYear As String = "SelectedBusinessYear"
    Private Const docSelectedBAB As String = "SelectedBAB"
    Private Const docSelectedDesignView As String = "SelectedDesignView"
    Private Const docSelectedPeriods As String = "SelectedPeriods1"
    Private Const docSelectedPeriods2 As String = "SelectedPeriods2"
    Private Const docSelectedDesignNodes As String = "SelectedDesignNodes1"
    Private Const docSelectedDesignNodes2 As String = "SelectedDesignNodes2"

#End Region

    Public Sub New(ByVal wb As ThisWorkbook)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try

            ' Every selector is created here except the update panel, which reuses the
            ' designer-placed ControlUpdate1 so its UpdateFired event reaches
            ' ControlUpdate1_Click.
            ctrlClients = New ControlClients
            ctrlBys = New ControlBusinessYears
            ctrlBabs = New ControlBabs
            ctrlPeriods = New ControlPeriods
            ctrlPeriods2 = New ControlPeriods
            ctrlDiff = New ControlSelNodesDiff
            ctrlDiff2 = New ControlSelNodesDiff
            ctrlUpdate = ControlUpdate1
            ctrlViews = New ControlDesignViews

            ' Must be set before any LoadResource call, because all captions are read from this
            ' workbook's Resources sheet.
            Me.Workbook = wb

            ctrlDiff.LiveSearchEnabled = False
            ' Row filter for the comparison grid: keeps nodes whose Type is Total or whose Id
            ' equals one of the two listed values; both grids use the same filter and start with
            ' their first column checked.
            ctrlDiff.Filter = "Type = ""Total"" or (Id = ""abg"" or Id = ""ub"")"
            ctrlDiff.StartupCheckedItems = ControlDesignNodesDataGridView.CheckdeItemsTypes.FirstColumn

            ctrlDiff2.LiveSearchEnabled = False
            ctrlDiff2.Filter = "Type = ""Total"" or (Id = ""abg"" or Id = ""ub"")"
            ctrlDiff2.StartupCheckedItems = ControlDesignNodesDataGridView.CheckdeItemsTypes.FirstColumn

            ' Groups become collapsible sections in this order: the four selectors, then both
            ' period ranges, then both comparison grids.
            Dim ctrlGroup1 As New Collection(Of Control)
            ctrlGroup1.Add(ctrlClients)
            ctrlGroup1.Add(ctrlBys)
            ctrlGroup1.Add(ctrlBabs)
            ctrlGroup1.Add(ctrlViews)
            Dim ctrlGroup2 As New Collection(Of Control)
            ctrlGroup2.Add(ctrlPeriods)
            ctrlGroup2.Add(ctrlPeriods2)
            Dim ctrlGroup3 As New Collection(Of Control)
            ctrlGroup3.Add(ctrlDiff)
            ctrlGroup3.Add(ctrlDiff2)
            Dim ctrlGroup4 As New Collection(Of Control)
            ctrlGroup4.Add(ctrlUpdate)
            Dim SectionBegin As New CollapsingControlsSection("", ctrlGroup4)
            Dim Section1 As New CollapsingControlsSection(LoadResource("ControlsToolbox1_Title"), ctrlGroup1)
            ControlCollapsible1.AddSection(Section1)
            Dim Section2 As New CollapsingControlsSection(LoadResource("ControlsToolbox2_Title"), ctrlGroup2)
            ControlCollapsible1.AddSection(Section2)
            Dim Section3 As New CollapsingControlsSection(LoadResource("ControlsToolbox3_Title"), ctrlGroup3)
            ControlCollapsible1.AddSection(Section3)

            ' Runs only after all controls exist because it sets their titles; it also adds the
            ' checkbox whose label IsCheckboxChecked later looks up.
            InitializeTranslations()

            ' With AutoSize off the label keeps its set size so MiddleCenter alignment applies,
            ' and the height is raised by 10 to fit the 14-point font.
            Me.Label1.Text = "Cost Elements Report"
            Me.Label1.Font = New System.Drawing.Font(Me.Label1.Font.FontFamily, 14)
            Me.Label1.AutoSize = False
            Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            With Me.Label1
                .Height += 10
            End With
        Catch ex As Exception
            ' Any setup error is shown with its full text and the constructor still returns,
            ' leaving the panel partly built.
            MessageBox.Show(ex.ToString, "Error", MessageBoxButtons.OK)
        End Try
    End Sub

#Region "Properties"

    Friend Property Workbook As ThisWorkbook
    Friend Property DocumentProperties As Microsoft.Office.Core.DocumentProperties
        Get
            Return _docProperties
        End Get
        Set(ByVal value As Microsoft.Office.Core.DocumentProperties)
            _docProperties = value
        End Set
    End Property

    ''' <summary>
    ''' The setter passes the application to both comparison grids before loading; assigning Nothing
    ''' only clears those references and loads nothing.
    ''' </summary>
    Friend Property oboApp As Ixtelix.Obolus.Api.Application
        Get
            Return Me._oboApp
        End Get
        Set(ByVal value As Ixtelix.Obolus.Api.Application)
            Me._oboApp = value
            ctrlDiff.OboApp = Me._oboApp
            ctrlDiff2.OboApp = Me._oboApp
            If Not (Me._oboApp Is Nothing) Then
                LoadParameters()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The Selected and period properties read live from their controls, so they reflect the UI at
    ''' the moment of the call, not what was last saved.
    ''' </summary>
    Friend ReadOnly Property SelectedClient As Ixtelix.Obolus.Api.Client
        Get
            Return ctrlClients.SelectedClient
        End Get
    End Property
    Friend ReadOnly Property SelectedBusinessYear As Ixtelix.Obolus.Api.BusinessYear
        Get
            Return ctrlBys.SelectedBusinessYear
        End Get
    End Property
    Friend ReadOnly Property SelectedBAB As Ixtelix.Obolus.Api.Bab
        Get
            Return ctrlBabs.SelectedBAB
        End Get
    End Property
    Friend ReadOnly Property SelectedDesignView As Ixtelix.Obolus.Api.DesignView
        Get
            Return ctrlViews.SelectedView
        End Get
    End Property
    Friend ReadOnly Property SelectedPeriods As Ixtelix.Obolus.Api.Periods
        Get
            Return ctrlPeriods.SelectedPeriods
        End Get
    End Property
    Friend ReadOnly Property SelectedPeriods2 As Ixtelix.Obolus.Api.Periods
        Get
            Return ctrlPeriods2.SelectedPeriods
        End Get
    End Property
    Friend ReadOnly Property SelectedDesignNodes As Ixtelix.Obolus.Api.DesignNodes
        Get
            Return ctrlDiff.SelectedDesignNodes
        End Get
    End Property
    Friend ReadOnly Property SelectedDesignNodes2 As Ixtelix.Obolus.Api.DesignNodes
        Get
            Return ctrlDiff2.SelectedDesignNodes
        End Get
    End Property
    Friend ReadOnly Property SelectedDiff As Ixtelix.Obolus.Api.DesignNodes
        Get
            Return ctrlDiff.SelectedDiff
        End Get
    End Property
    Friend ReadOnly Property SelectedDiff2 As Ixtelix.Obolus.Api.DesignNodes
        Get
            Return ctrlDiff2.SelectedDiff
        End Get
    End Property
    Friend ReadOnly Property SelectedDiffPerc As Ixtelix.Obolus.Api.DesignNodes
        Get
            Return ctrlDiff.SelectedDiffPerc
        End Get
    End Property
    Friend ReadOnly Property SelectedDiffPerc2 As Ixtelix.Obolus.Api.DesignNodes
        Get
            Return ctrlDiff2.SelectedDiffPerc
        End Get
    End Property
    Friend Property UpdatingData As Boolean
        Get
            Return ctrlUpdate.UpdatingData
        End Get
        Set(ByVal value As Boolean)
            ctrlUpdate.UpdatingData = value
        End Set
    End Property
    Friend ReadOnly Property IsCheckboxChecked As Boolean
        Get
            ' Looks the checkbox up by its translated label, the same LoadResource text
            ' InitializeTranslations gave to AddCheckbox, so both must use the same key.
            Return ctrlUpdate.IsCheckboxChecked(LoadResource("UpdateControl_Param_HideEmptyString"))
        End Get
    End Property
    Friend ReadOnly Property FirstSelectedPeriod As Ixtelix.Obolus.Api.Periods
        Get
            Return ctrlPeriods.FirstSelectedPeriod
        End Get
    End Property
    Friend ReadOnly Property LastSelectedPeriod As Ixtelix.Obolus.Api.Periods
        Get
            Return ctrlPeriods.LastSelectedPeriod
        End Get
    End Property
    Friend ReadOnly Property FirstSelectedPeriod2 As Ixtelix.Obolus.Api.Periods
        Get
            Return ctrlPeriods2.FirstSelectedPeriod
        End Get
    End Property
    Friend ReadOnly Property LastSelectedPeriod2 As Ixtelix.Obolus.Api.Periods
        Get
            Return ctrlPeriods2.LastSelectedPeriod
        End Get
    End Property

#End Region

#Region "Init and load initial data"

    ''' <summary>Initialize translations of control.</summary>
    Private Sub InitializeTranslations()
        ' Every caption comes from the Resources sheet; a missing key shows as ERR_ followed by
        ' the key instead of raising an error.
        ctrlClients.Title = LoadResource("ControlClientsTitle")
        ctrlBabs.Title = LoadResource("ControlBabsTitle")
        ctrlBys.Title = LoadResource("ControlBysTitle")
        ctrlViews.Title = LoadResource("ControlViewsTitle")

        ctrlPeriods.Title = LoadResource("PeriodsControl_Title")
        ctrlPeriods.FromLabelTitle = LoadResource("ControlPeriodsFromLabel")
        ctrlPeriods.ToLabelTitle = LoadResource("ControlPeriodsToLabel")

        ctrlPeriods2.Title = LoadResource("Periods2Control_Title")
        ctrlPeriods2.FromLabelTitle = LoadResource("ControlPeriods2FromLabel")
        ctrlPeriods2.ToLabelTitle = LoadResource("ControlPeriods2ToLabel")


        ctrlDiff.Title = LoadResource("ControlDiffTitle")
        ctrlDiff.dgvCheckboxDiffPercentTitle = LoadResource("ControlDiffDiffPercTitle")
        ctrlDiff.dgvCheckboxDiffPercentTooltipText = LoadResource("ControlDiffDiffPercToolTip")
        ctrlDiff.dgvCheckboxDiffTitle = LoadResource("ControlDiffDiffTitle")
        ctrlDiff.dgvCheckboxDiffTooltipText = LoadResource("ControlDiffDiffToolTip")
        ctrlDiff.dgvTxtDescriptionTitle = LoadResource("ControlDiffDescrTitle")
        ctrlDiff.dgvTxtDescriptionTooltipText = LoadResource("ControlDiffDescrToolTip")

        ctrlDiff2.Title = LoadResource("ControlDiff2Title")
        ctrlDiff2.dgvCheckboxDiffPercentTitle = LoadResource("ControlDiff2DiffPercTitle")
        ctrlDiff2.dgvCheckboxDiffPercentTooltipText = LoadResource("ControlDiff2DiffPercToolTip")
        ctrlDiff2.dgvCheckboxDiffTitle = LoadResource("ControlDiff2DiffTitle")
        ctrlDiff2.dgvCheckboxDiffTooltipText = LoadResource("ControlDiff2DiffToolTip")
        ctrlDiff2.dgvTxtDescriptionTitle = LoadResource("ControlDiff2DescrTitle")
        ctrlDiff2.dgvTxtDescriptionTooltipText = LoadResource("ControlDiff2DescrToolTip")

        ctrlUpdate.Title = LoadResource("UpdateControl_Title")
        ctrlUpdate.AddCheckbox(LoadResource("UpdateControl_Param_HideEmptyString"), True)

    End Sub

    ''' <summary>Get data from obolus then load parameters data in controls).</summary>
    Private Sub LoadParameters()
        ' An empty client list leaves the controls unfilled. An ArgumentOutOfRangeException
        ' anywhere below ends loading quietly with whatever was set so far, while any other
        ' exception is rethrown to the code that assigned oboApp.
        Try

            ' Rete vuota
            ' ----------
            If oboApp.Clients.Count = 0 Then Exit Sub

            ctrlClients.Clients = oboApp.Clients

            If My.Settings.ClientId <> 0 Then
                ' The workbook value wins over the user setting. For example, a stored
                ' SelectedClient of 5 with ClientId 3 in settings selects client 5. The default
                ' argument is evaluated even when the property exists, so a setting that names no
                ' item of the list falls back to the first item.
                oboApp.ClientNumber = ReadDocumentProperty(docSelectedClient, If(oboApp.Clients.ItemById(My.Settings.ClientId), oboApp.Clients(0)).Id)
            Else
                oboApp.ClientNumber = ReadDocumentProperty(docSelectedClient, oboApp.Clients(0).Id)
            End If

            ' Clients is assigned again after ClientNumber is set, and the selection is taken from
            ' oboApp.SelectedClient, so the control shows the client just resolved.
            ctrlClients.Clients = oboApp.Clients
            ctrlClients.SelectedClient = oboApp.SelectedClient

            ' Business years are taken from the resolved client's entry in the control's list,
            ' found by ClientNumber.
            ctrlBys.BusinessYears = ctrlClients.Clients.ItemById(oboApp.ClientNumber).BusinessYears

            If My.Settings.BusinessYearId <> 0 Then
                ' Same precedence as for the client: stored workbook value first, then the saved
                ' year if this client has it, then the first year.
                oboApp.BusinessYearNr = ReadDocumentProperty(docSelectedBusinessYear, If(ctrlBys.BusinessYears.ItemById(My.Settings.BusinessYearId), ctrlBys.BusinessYears(0)).Id)
            Else
                oboApp.BusinessYearNr = ReadDocumentProperty(docSelectedBusinessYear, ctrlBys.BusinessYears(0).Id)
            End If

            ctrlBys.SelectedBusinessYear = ctrlBys.BusinessYears.ItemById(oboApp.BusinessYearNr)

            ctrlBabs.Babs = oboApp.Babs

            If My.Settings.BabId <> 0 Then
                ' Unlike client and year, the BAB and view ids only select an item in their
                ' controls and are not pushed into oboApp.
                ctrlBabs.SelectedBAB = ctrlBabs.Babs.ItemById(ReadDocumentProperty(docSelectedBAB, If(ctrlBabs.Babs.ItemById(My.Settings.BabId), ctrlBabs.Babs(0)).Id))
            Else
                ctrlBabs.SelectedBAB = ctrlBabs.Babs.ItemById(ReadDocumentProperty(docSelectedBAB, ctrlBabs.Babs(0).Id))
            End If

            ' Views come from the BAB just selected, so a stored view id is matched only within
            ' that BAB's design.
            ctrlViews.DesignViews = ctrlBabs.SelectedBAB.Design.Views

            If My.Settings.ViewId <> 0 Then
                ctrlViews.SelectedView = ctrlViews.DesignViews.ItemById(ReadDocumentProperty(docSelectedDesignView, If(ctrlViews.DesignViews.ItemById(My.Settings.ViewId), ctrlViews.DesignViews(0)).Id))
            Else
                ctrlViews.SelectedView = ctrlViews.DesignViews.ItemById(ReadDocumentProperty(docSelectedDesignView, ctrlViews.DesignViews(0).Id))
            End If

            ' These are Integer forms of period selections written by SaveParameters or
            ' SaveLastSettings; a setting of 0 and a missing property both yield 0.
            If My.Settings.PeriodStarts <> 0 Then
                _selPeriods = ReadDocumentProperty(docSelectedPeriods, My.Settings.PeriodStarts)
            Else
                _selPeriods = ReadDocumentProperty(docSelectedPeriods, 0)
            End If

            If My.Settings.PeriodEnds <> 0 Then
                _selPeriods2 = ReadDocumentProperty(docSelectedPeriods2, My.Settings.PeriodEnds)
            Else
                _selPeriods2 = ReadDocumentProperty(docSelectedPeriods2, 0)
            End If
            ' Called directly so the period controls are initialised with the two values just
            ' read; it also fills views and both comparison grids for the selected BAB.
            ctrlBabs_SelectedBABChanged() 'Open function for select Periods control

            If Not String.IsNullOrWhiteSpace(My.Settings.DocProperty1) Then
                ' The control shows the workbook value when it exists; a workbook without one
                ' gets the user setting.
                ctrlDiff.DocProperty = ReadDocumentProperty(docSelectedDesignNodes, My.Settings.DocProperty1)
                ' Writes the resolved value back at once, so the workbook carries the node
                ' selection even before SaveParameters runs.
                AddCustomDocProperty(docSelectedDesignNodes, ReadDocumentProperty(docSelectedDesignNodes, My.Settings.DocProperty1))
            Else
                ctrlDiff.DocProperty = ReadDocumentProperty(docSelectedDesignNodes, "")
            End If
            If Not String.IsNullOrWhiteSpace(My.Settings.DocProperty2) Then
                ctrlDiff2.DocProperty = ReadDocumentProperty(docSelectedDesignNodes2, My.Settings.DocProperty2)
                AddCustomDocProperty(docSelectedDesignNodes2, ReadDocumentProperty(docSelectedDesignNodes2, My.Settings.DocProperty2))
            Else
                ' Without a saved setting only the workbook value is used and nothing is written
                ' back.
                ctrlDiff2.DocProperty = ReadDocumentProperty(docSelectedDesignNodes2, "")
            End If

        Catch ex2 As ArgumentOutOfRangeException
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>Save last selection settings.</summary>
    Friend Sub SaveLastSettings()

        ' Stores current choices as per-user defaults; missing selections, Periods.None and blank
        ' node strings are skipped, so the previous setting survives.
        If ctrlClients.SelectedClient IsNot Nothing Then My.Settings.ClientId = ctrlClients.SelectedClient.Id
        If ctrlBys.SelectedBusinessYear IsNot Nothing Then My.Settings.BusinessYearId = ctrlBys.SelectedBusinessYear.Id
        If ctrlBabs.SelectedBAB IsNot Nothing Then My.Settings.BabId = ctrlBabs.SelectedBAB.Id
        If ctrlViews.SelectedView IsNot Nothing Then My.Settings.ViewId = ctrlViews.SelectedView.Id
        If Not ctrlPeriods.SelectedPeriods = Periods.None Then My.Settings.PeriodStarts = ctrlPeriods.SelectedPeriods
        If Not ctrlPeriods2.SelectedPeriods = Periods.None Then My.Settings.PeriodEnds = ctrlPeriods2.SelectedPeriods
        If Not String.IsNullOrWhiteSpace(ctrlDiff.DocProperty) Then My.Settings.DocProperty1 = ctrlDiff.DocProperty
        If Not String.IsNullOrWhiteSpace(ctrlDiff2.DocProperty) Then My.Settings.DocProperty2 = ctrlDiff2.DocProperty
        ' Save persists the user settings beyond the current session.
        My.Settings.Save()

    End Sub

    ''' <summary>Read document property.</summary>
    ''' <typeparam name="T">Type of value.</typeparam>
    ''' <param name="propertyName">Property name to search.</param>
    ''' <param name="defaultValue">Value returned as default.</param>
    ''' <returns>Property value if exist or default value if not exist.</returns>
    Private Function ReadDocumentProperty(Of T)(ByVal propertyName As String, ByVal defaultValue As T) As T
        ' A missing property, or no DocumentProperties at all, yields the default; otherwise the
        ' stored Value is converted to T on return. Example: with SelectedClient stored as 5,
        ' ReadDocumentProperty(docSelectedClient, 3) returns 5.
        If Not IsDocPropertyExist(propertyName) Then
            Return defaultValue
        Else
            Return DocumentProperties.Item(propertyName).Value
        End If
    End Function

    ''' <summary>Add new custom document property, if exist update it.</summary>
    ''' <typeparam name="T">Type of value.</typeparam>
    ''' <param name="propName">Property name to search.</param>
    ''' <param name="value">The value of property.</param>
    Private Sub AddCustomDocProperty(Of T)(ByVal propName As String, ByVal value As T)
        ' Nothing values are ignored, so a Nothing node string leaves any stored property as it
        ' was.
        If value IsNot Nothing Then
            Dim propertyType As MsoDocProperties
            ' The Office property type follows T, not the runtime value: Integer maps to Number,
            ' Long to Float, and String, Date and Boolean to their own types; any other T shows a
            ' translated error and writes nothing.
            Dim valueType As Type = GetType(T)
            If valueType Is GetType(String) Then
                propertyType = MsoDocProperties.msoPropertyTypeString
            ElseIf valueType Is GetType(Integer) Then
                propertyType = MsoDocProperties.msoPropertyTypeNumber
            ElseIf valueType Is GetType(Date) Then
                propertyType = MsoDocProperties.msoPropertyTypeDate
            ElseIf valueType Is GetType(Boolean) Then
                propertyType = MsoDocProperties.msoPropertyTypeBoolean
            ElseIf valueType Is GetType(Long) Then
                propertyType = MsoDocProperties.msoPropertyTypeFloat
            Else
                MessageBox.Show(
                    String.Format(LoadResource("ErrorCustomDocProperty"), valueType.ToString()),
                    LoadResource("ErrorTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            ' An existing property only has its Value replaced, keeping its original type; a new
            ' one is added without a content link, hence False and Type.Missing.
            If Not IsDocPropertyExist(propName) Then
                DocumentProperties.Add(propName, False, propertyType, value, Type.Missing)
            Else
                DocumentProperties.Item(propName).Value = value
            End If
        End If

    End Sub

    ''' <summary>Check if document property exist.</summary>
    ''' <param name="propertyName">Property name to search.</param>
    Private Function IsDocPropertyExist(ByVal propertyName As String) As Boolean
        ' Returns False when no properties object is set, which makes every read fall back to its
        ' default.
        If DocumentProperties Is Nothing Then Return False
        For Each p As Microsoft.Office.Core.DocumentProperty In DocumentProperties
            If p.Name = propertyName Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region "Control Events"

    ''' <summary>Client selected changed.</summary>
    Private Sub ctrlClients_SelectedClientChanged() Handles ctrlClients.SelectedClientChanged
        Try
            ' Does nothing until oboApp is assigned, so selection changes raised before then are
            ' ignored.
            If Me.oboApp Is Nothing Then Return

            If ctrlClients.SelectedClient Is Nothing Then Return

            oboApp.ClientNumber = ctrlClients.SelectedClient.Id
            ctrlBys.BusinessYears = ctrlClients.SelectedClient.BusinessYears
            ' A client change always resets the business year to the new client's first year, not
            ' to any saved value.
            Me.oboApp.BusinessYearNr = ctrlBys.BusinessYears(0).Id

            ctrlBabs.Babs = oboApp.Babs
            ' The null-conditional leaves views Nothing when no BAB is selected; the BAB handler
            ' then clears both grids and disables the period and update controls.
            ctrlViews.DesignViews = ctrlBabs.SelectedBAB?.Design.Views
            ctrlBabs_SelectedBABChanged() ' Open updates for Periods control

        Catch ex As Exception
            MessageBox.Show(ex.ToString, LoadResource("ErrorSelectedClient"), MessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>Business year selected changed.</summary>
    Private Sub ctrlBys_SelectedBusinessYearChanged() Handles ctrlBys.SelectedBusinessYearChanged
        Try
            If Me.oboApp Is Nothing Then Return
            If ctrlBys.SelectedBusinessYear Is Nothing Then Return

            oboApp.BusinessYearNr = ctrlBys.SelectedBusinessYear.Id

            ctrlBabs.Babs = oboApp.Babs

            ' Without a cost sheet, views and comparison columns are cleared, and the period
            ' controls are reset and disabled with the update.
            If ctrlBabs.SelectedBAB Is Nothing Then

                ctrlViews.DesignViews = Nothing
                ctrlDiff.DesignNodes = Nothing
                ctrlDiff2.DesignNodes = Nothing
                ctrlBabs_SelectedBABChanged()
                Exit Sub
            End If

            'Open updates for Periods control
            ctrlViews.DesignViews = ctrlBabs.SelectedBAB.Design.Views
            ctrlBabs_SelectedBABChanged()


        Catch ex As Exception
            MessageBox.Show(ex.ToString, LoadResource("ErrorSelectedBusinessYear"), MessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>BAB selected changed.</summary>
    Private Sub ctrlBabs_SelectedBABChanged() Handles ctrlBabs.SelectedBABChanged
        Try
            If Me.oboApp Is Nothing Then Return

            ' Three outcomes: a BAB with views fills views and both grids and initialises periods
            ' from its calculated periods; a BAB without views, or no BAB, resets both period
            ' controls with Periods.None and Periods.All under the Mensili mask and disables
            ' views, periods and update, with grids cleared only when there is no BAB.
            Dim bab As Ixtelix.Obolus.Api.Bab = ctrlBabs.SelectedBAB

            If bab IsNot Nothing Then
                If bab.Design.Views.Count > 0 Then
                    ctrlViews.DesignViews = bab.Design.Views
                    ctrlDiff.DesignNodes = bab.Design.Columns
                    ctrlDiff2.DesignNodes = bab.Design.Columns
                    ' The first control gets the loaded _selPeriods as its selection, limited to
                    ' the BAB's calculated periods under the SoloAlcuniPeriodi mask.
                    ctrlPeriods.Init(bab.CalculatedPeriods, _selPeriods, CtrlPeriodsMaskType.SoloAlcuniPeriodi)
                    ' Example: with no stored second selection (_selPeriods2 = 0) the second
                    ' control starts with all calculated periods selected; otherwise it gets the
                    ' stored value.
                    If _selPeriods2 = 0 Then
                        ctrlPeriods2.Init(bab.CalculatedPeriods, bab.CalculatedPeriods, CtrlPeriodsMaskType.SoloAlcuniPeriodi)
                    Else
                        ctrlPeriods2.Init(bab.CalculatedPeriods, _selPeriods2, CtrlPeriodsMaskType.SoloAlcuniPeriodi)
                    End If

                    ctrlViews.Enabled = True

                    ' Views stay usable without calculated periods, but periods and update are
                    ' then disabled and a bottom label named lblErrorPeriods is shown; a later run
                    ' that finds calculated periods removes that label.
                    If bab.CalculatedPeriods <> Periods.None Then
                        ctrlPeriods.Enabled = True
                        ctrlPeriods2.Enabled = True
                        ctrlUpdate.Enabled = True
                        ctrlUpdate.RemoveLabelOnBottom()
                    Else ' no calculated periods
                        ctrlPeriods.Enabled = False
                        ctrlPeriods2.Enabled = False
                        ctrlUpdate.Enabled = False

                        ctrlUpdate.AddLabelOnBottom("lblErrorPeriods", LoadResource("LabelNoCalculatedPeriods"))
                    End If

                Else 'bab.Design.Views.Count <= 0

                    ctrlPeriods.Init(Periods.None, Periods.All, CtrlPeriodsMaskType.Mensili)
                    ctrlPeriods2.Init(Periods.None, Periods.All, CtrlPeriodsMaskType.Mensili)
                    ctrlViews.Enabled = False
                    ctrlPeriods.Enabled = False
                    ctrlPeriods2.Enabled = False
                    ctrlUpdate.Enabled = False

                End If

            Else 'bab is nothing

                ctrlDiff.DesignNodes = Nothing
                ctrlDiff2.DesignNodes = Nothing
                ctrlPeriods.Init(Periods.None, Periods.All, CtrlPeriodsMaskType.Mensili)
                ctrlPeriods2.Init(Periods.None, Periods.All, CtrlPeriodsMaskType.Mensili)
                ctrlViews.Enabled = False
                ctrlPeriods.Enabled = False
                ctrlPeriods2.Enabled = False
                ctrlUpdate.Enabled = False

            End If

        Catch ex As Exception
            MessageBox.Show(ex.ToString, LoadResource("ErrorSelectedBab"), MessageBoxButtons.OK)
        End Try
    End Sub

#End Region

#Region "Save Parameters"

    ''' <summary>Save data on file before update excel sheets.</summary>
    Public Sub SaveParameters()
        ' Writes current choices into the workbook, so reopening it restores them ahead of the
        ' user settings. Ids are written only when something is selected; periods are always
        ' written, cast to Integer so they become Number properties; node strings that are Nothing
        ' are skipped by AddCustomDocProperty.
        If ctrlClients.SelectedClient IsNot Nothing Then AddCustomDocProperty(docSelectedClient, ctrlClients.SelectedClient.Id)
        If ctrlBys.SelectedBusinessYear IsNot Nothing Then AddCustomDocProperty(docSelectedBusinessYear, ctrlBys.SelectedBusinessYear.Id)
        If ctrlBabs.SelectedBAB IsNot Nothing Then AddCustomDocProperty(docSelectedBAB, ctrlBabs.SelectedBAB.Id)
        If ctrlViews.SelectedView IsNot Nothing Then AddCustomDocProperty(docSelectedDesignView, ctrlViews.SelectedView.Id)
        AddCustomDocProperty(docSelectedPeriods, CInt(ctrlPeriods.SelectedPeriods))
        AddCustomDocProperty(docSelectedPeriods2, CInt(ctrlPeriods2.SelectedPeriods))
        AddCustomDocProperty(docSelectedDesignNodes, ctrlDiff.DocProperty)
        AddCustomDocProperty(docSelectedDesignNodes2, ctrlDiff2.DocProperty)

    End Sub

#End Region

#Region "Translation"

    ''' <summary>Carica una stringa dalla tabella Risorse</summary>
    ''' <param name="resourceKey">Chiave della stringa da caricare</param>
    Friend Function LoadResource(ByVal resourceKey As String) As String

        ' Column A of the Resources sheet holds keys; the text comes from column 2, 3 or 4 of the
        ' matching row, chosen by language.
        Dim wsRes As Excel.Worksheet = Me.Workbook.Worksheets("Resources")
        If wsRes Is Nothing Then Return ""

        ' Searches only A2:A100, case-insensitive, for the whole key.
        Dim rngF As Excel.Range = wsRes.Range("A2:A100").Find(resourceKey, , XlFindLookIn.xlValues, XlLookAt.xlWhole, XlSearchOrder.xlByRows, XlSearchDirection.xlNext, False)
        ' A missing key returns ERR_ plus the key, so untranslated text stays visible in the UI
        ' rather than raising an error.
        Dim strErrorMessage As String = String.Concat("ERR_", resourceKey)
        If rngF Is Nothing Then Return strErrorMessage
        ' More than one matching cell shows an error and returns an empty string; the error texts
        ' themselves are loaded through LoadResource as well.
        If rngF.Count > 1 Then
            MessageBox.Show(
                    String.Format(LoadResource("ErrorResourceKeyNotUnique"), resourceKey, rngF.Count.ToString),
                    LoadResource("ErrorTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If
        ' The language code is read from the current user's registry and falls back to D when
        ' missing or blank; E selects column 2, D column 3, F column 4, and any other code keeps
        ' column 3.
        Dim strLanguage As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\IXTELIX\Obolus\Projekt", "Sprache", "D")
        If String.IsNullOrWhiteSpace(strLanguage) Then strLanguage = "D"
        Dim colResource As Integer = 3
        Select Case strLanguage
            Case "E"
                colResource = 2
            Case "D"
                colResource = 3
            Case "F"
                colResource = 4
        End Select

        Dim objValue As Object = wsRes.Cells(rngF.Row, colResource).Value
        ' Empty cells fall back toward column 2: F tries column 3 and then column 2, while D goes
        ' to column 2. Example: F with column 4 empty and column 3 filled returns column 3's text.
        ' If the last cell read is still Nothing, the ERR_ text is returned.
        If objValue Is Nothing OrElse objValue.ToString.Length < 1 Then
            If colResource = 4 Then
                colResource = 3
                objValue = wsRes.Cells(rngF.Row, colResource).Value
            End If
            If objValue Is Nothing OrElse (Len(objValue.ToString) < 1 And colResource = 3) Then
                colResource = 2
                objValue = wsRes.Cells(rngF.Row, colResource).Value
            End If
        End If
        If objValue IsNot Nothing Then strErrorMessage = objValue.ToString
        ' COM references to the sheet and found range are released before the normal return.
        If System.Runtime.InteropServices.Marshal.IsComObject(wsRes) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(wsRes)
        If System.Runtime.InteropServices.Marshal.IsComObject(rngF) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rngF)
        Return strErrorMessage
    End Function

#End Region

    ''' <summary>
    ''' Occurs when update button is clicked.
    ''' </summary>
    Public Event cmdUpdateClicked()

    ''' <summary>
    ''' Relays the update panel's UpdateFired as cmdUpdateClicked, so code outside this panel that
    ''' subscribes to it performs the update.
    ''' </summary>
    Friend Sub ControlUpdate1_Click() Handles ControlUpdate1.UpdateFired
        RaiseEvent cmdUpdateClicked()
    End Sub
End Class
