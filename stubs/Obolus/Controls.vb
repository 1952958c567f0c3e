' Stand-in for the Obolus WinForms controls (Ixtelix.Obolus.Controls), the maker's library, which cannot be
' had here: plain, working WinForms controls over the classes of the API stand-in. Only the members that
' src calls. Their events are raised when the user picks or clicks, never when code sets a value.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports Ixtelix.Obolus.Api

Namespace Ixtelix.Obolus.Controls

    ''' <summary>
    ''' The pickers share one base that fills a drop-down list from a collection of API items, shows
    ''' each by its Name, and sets a flag around every change it makes itself, so its
    ''' SelectedIndexChanged handler calls the subclass's OnPicked only for changes the user makes.
    ''' The month range control keeps the available months in calendar order in a list, so an index
    ''' in either drop-down maps straight to one Periods flag, and the selected range is the OR of
    ''' the flags between the two indexes. The node selector builds a DataTable of each node's Id,
    ''' Name and Type and lets a DataView apply Filter to it. It keeps the nodes that pass in a list
    ''' parallel to the grid's rows, and reads the three checkbox columns back through that list,
    ''' both for the selected node lists and for the semicolon-separated DocProperty text. The
    ''' update and collapsible controls stack their children as top-docked rows, the update control
    ''' resizing itself to the sum of their heights, and both turn OLE colour integers into WinForms
    ''' colours.
    ''' </summary>
    Public Enum CtrlPeriodsMaskType
        SoloAlcuniPeriodi
        Mensili
    End Enum

    ''' <summary>A title over a drop-down of the names of a list's items.</summary>
    Public MustInherit Class ControlPicker
        Inherits UserControl

        Private ReadOnly _title As New Label With {.Dock = DockStyle.Top, .Height = 18}
        Protected ReadOnly Combo As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Name"}
        Private _byCode As Boolean
        Protected List As IEnumerable

        Public Sub New()
            Height = 46
            Controls.Add(Combo)
            Controls.Add(_title)
            AddHandler Combo.SelectedIndexChanged, Sub() If Not _byCode Then OnPicked()
        End Sub

        Public Property Title As String
            Get
                Return _title.Text
            End Get
            Set(value As String)
                _title.Text = value
            End Set
        End Property

        ''' <summary>Offers the items and selects the first (none when there are none); the list it already
        ''' offers keeps its selection.</summary>
        Protected Sub SetItems(items As IEnumerable)
            If items IsNot Nothing AndAlso items Is List Then Exit Sub
            List = items
            _byCode = True
            Combo.Items.Clear()
            If items IsNot Nothing Then Combo.Items.AddRange(items.Cast(Of Object)().ToArray())
            Combo.SelectedIndex = Math.Min(0, Combo.Items.Count - 1)
            _byCode = False
        End Sub

        Protected Sub SetSelected(item As Object)
            _byCode = True
            Combo.SelectedItem = item
            _byCode = False
        End Sub

        Protected MustOverride Sub OnPicked()
    End Class

    Public Class ControlClients
        Inherits ControlPicker

        Public Event SelectedClientChanged()

        Public Property Clients As Clients
            Get
                Return CType(List, Clients)
            End Get
            Set(value As Clients)
                SetItems(value)
            End Set
        End Property

        Public Property SelectedClient As Client
            Get
                Return CType(Combo.SelectedItem, Client)
            End Get
            Set(value As Client)
                SetSelected(value)
            End Set
        End Property

        Protected Overrides Sub OnPicked()
            RaiseEvent SelectedClientChanged()
        End Sub
    End Class

    Public Class ControlBusinessYears
        Inherits ControlPicker

        Public Event SelectedBusinessYearChanged()

        Public Property BusinessYears As BusinessYears
            Get
                Return CType(List, BusinessYears)
            End Get
            Set(value As BusinessYears)
                SetItems(value)
            End Set
        End Property

        Public Property SelectedBusinessYear As BusinessYear
            Get
                Return CType(Combo.SelectedItem, BusinessYear)
            End Get
            Set(value As BusinessYear)
                SetSelected(value)
            End Set
        End Property

        Protected Overrides Sub OnPicked()
            RaiseEvent SelectedBusinessYearChanged()
        End Sub
    End Class

    Public Class ControlBabs
        Inherits ControlPicker

        Public Event SelectedBABChanged()

        Public Property Babs As Babs
            Get
                Return CType(List, Babs)
            End Get
            Set(value As Babs)
                SetItems(value)
            End Set
        End Property

        Public Property SelectedBAB As Bab
            Get
                Return CType(Combo.SelectedItem, Bab)
            End Get
            Set(value As Bab)
                SetSelected(value)
            End Set
        End Property

        Protected Overrides Sub OnPicked()
            RaiseEvent SelectedBABChanged()
        End Sub
    End Class

    Public Class ControlDesignViews
        Inherits ControlPicker


        Public Property DesignViews As DesignViews
            Get
                Return CType(List, DesignViews)
            End Get
            Set(value As DesignViews)
                SetItems(value)
            End Set
        End Property

        Public Property SelectedView As DesignView
            Get
                Return CType(Combo.SelectedItem, DesignView)
            End Get
            Set(value As DesignView)
                SetSelected(value)
            End Set
        End Property

        Protected Overrides Sub OnPicked()
        End Sub
    End Class

    ''' <summary>A range of months: a From and a To drop-down over the available months.</summary>
    Public Class ControlPeriods
        Inherits UserControl

        Private ReadOnly _title As New Label With {.Dock = DockStyle.Top, .Height = 18}
        Private ReadOnly _fromLabel As New Label With {.Location = New Point(0, 22), .Width = 60}
        Private ReadOnly _from As New ComboBox With {.Location = New Point(62, 20), .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly _toLabel As New Label With {.Location = New Point(0, 50), .Width = 60}
        Private ReadOnly _to As New ComboBox With {.Location = New Point(62, 48), .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly _months As New List(Of Periods)

        Public Sub New()
            Height = 76
            Controls.AddRange({_title, _fromLabel, _from, _toLabel, _to})
        End Sub

        Public Property Title As String
            Get
                Return _title.Text
            End Get
            Set(value As String)
                _title.Text = value
            End Set
        End Property

        Public Property FromLabelTitle As String
            Get
                Return _fromLabel.Text
            End Get
            Set(value As String)
                _fromLabel.Text = value
            End Set
        End Property

        Public Property ToLabelTitle As String
            Get
                Return _toLabel.Text
            End Get
            Set(value As String)
                _toLabel.Text = value
            End Set
        End Property

        ''' <summary>Offers the available months and selects from the first to the last month of selected,
        ''' or the first available month when selected holds none of them.</summary>
        Public Sub Init(available As Periods, selected As Periods, mask As CtrlPeriodsMaskType)
            _months.Clear()
            _from.Items.Clear()
            _to.Items.Clear()
            For m As Integer = 0 To 11
                Dim month As Periods = CType(1 << m, Periods)
                If (available And month) = Periods.None Then Continue For
                _months.Add(month)
                _from.Items.Add(GetPeriodName(month))
                _to.Items.Add(GetPeriodName(month))
            Next
            If _months.Count = 0 Then Exit Sub
            Dim chosen As List(Of Periods) = _months.Where(Function(month) (selected And month) <> Periods.None).ToList()
            If chosen.Count = 0 Then chosen.Add(_months(0))
            _from.SelectedIndex = _months.IndexOf(chosen.First())
            _to.SelectedIndex = _months.IndexOf(chosen.Last())
        End Sub

        ''' <summary>Every available month from From to To; None when there is none.</summary>
        Public ReadOnly Property SelectedPeriods As Periods
            Get
                Dim result As Periods = Periods.None
                For i As Integer = Math.Max(_from.SelectedIndex, 0) To _to.SelectedIndex
                    result = result Or _months(i)
                Next
                Return result
            End Get
        End Property

        Public ReadOnly Property FirstSelectedPeriod As Periods
            Get
                Return If(_from.SelectedIndex < 0, Periods.None, _months(_from.SelectedIndex))
            End Get
        End Property

        Public ReadOnly Property LastSelectedPeriod As Periods
            Get
                Return If(_to.SelectedIndex < 0, Periods.None, _months(_to.SelectedIndex))
            End Get
        End Property

        ''' <summary>The name of the first month in period.</summary>
        Public Shared Function GetPeriodName(period As Periods) As String
            For m As Integer = 0 To 11
                If (period And CType(1 << m, Periods)) <> Periods.None Then Return Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(m + 1)
            Next
            Return ""
        End Function
    End Class

    ''' <summary>The grid of design nodes: a check for "in the report", a Diff and a Diff % check, and the name.</summary>
    Public Class ControlDesignNodesDataGridView
        Inherits DataGridView

        Public Enum CheckdeItemsTypes
            None
            FirstColumn
        End Enum

        Public Sub New()
            AllowUserToAddRows = False
            RowHeadersVisible = False
            Columns.Add(New DataGridViewCheckBoxColumn With {.Width = 30})
            Columns.Add(New DataGridViewCheckBoxColumn With {.Width = 45})
            Columns.Add(New DataGridViewCheckBoxColumn With {.Width = 55})
            Columns.Add(New DataGridViewTextBoxColumn With {.ReadOnly = True, .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        End Sub
    End Class

    ''' <summary>Design nodes to pick for the report, each with a Diff and a Diff % check.</summary>
    Public Class ControlSelNodesDiff
        Inherits UserControl

        Private ReadOnly _title As New Label With {.Dock = DockStyle.Top, .Height = 18}
        Private ReadOnly _search As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly _grid As New ControlDesignNodesDataGridView With {.Dock = DockStyle.Fill}
        Private ReadOnly _shown As New List(Of DesignNode)
        Private _nodes As DesignNodes

        Public Property Filter As String = ""
        Public Property StartupCheckedItems As ControlDesignNodesDataGridView.CheckdeItemsTypes
        Public Property OboApp As Application

        Public Sub New()
            Height = 190
            Controls.AddRange({_grid, _search, _title})
            AddHandler _search.TextChanged, Sub()
                                                For i As Integer = 0 To _shown.Count - 1
                                                    _grid.Rows(i).Visible = _shown(i).Name.IndexOf(_search.Text, StringComparison.OrdinalIgnoreCase) >= 0
                                                Next
                                            End Sub
        End Sub

        Public Property Title As String
            Get
                Return _title.Text
            End Get
            Set(value As String)
                _title.Text = value
            End Set
        End Property

        Public Property LiveSearchEnabled As Boolean
            Get
                Return _search.Visible
            End Get
            Set(value As Boolean)
                _search.Visible = value
            End Set
        End Property

        Public WriteOnly Property dgvCheckboxDiffTitle As String
            Set(value As String)
                _grid.Columns(1).HeaderText = value
            End Set
        End Property

        Public WriteOnly Property dgvCheckboxDiffTooltipText As String
            Set(value As String)
                _grid.Columns(1).ToolTipText = value
            End Set
        End Property

        Public WriteOnly Property dgvCheckboxDiffPercentTitle As String
            Set(value As String)
                _grid.Columns(2).HeaderText = value
            End Set
        End Property

        Public WriteOnly Property dgvCheckboxDiffPercentTooltipText As String
            Set(value As String)
                _grid.Columns(2).ToolTipText = value
            End Set
        End Property

        Public WriteOnly Property dgvTxtDescriptionTitle As String
            Set(value As String)
                _grid.Columns(3).HeaderText = value
            End Set
        End Property

        Public WriteOnly Property dgvTxtDescriptionTooltipText As String
            Set(value As String)
                _grid.Columns(3).ToolTipText = value
            End Set
        End Property

        ''' <summary>Shows one row per node that passes Filter (over Id, Name and Type); Nothing empties the grid.</summary>
        Public Property DesignNodes As DesignNodes
            Get
                Return _nodes
            End Get
            Set(value As DesignNodes)
                _nodes = value
                _grid.Rows.Clear()
                _shown.Clear()
                If value Is Nothing Then Exit Property
                Dim table As New DataTable
                table.Columns.Add("Id")
                table.Columns.Add("Name")
                table.Columns.Add("Type")
                For Each node As DesignNode In value
                    table.Rows.Add(node.Id, node.Name, node.Type)
                Next
                ' The maker's filter takes strings in double quotes as well; a DataView takes single ones.
                For Each row As DataRowView In New DataView(table, Filter.Replace("""", "'"), "", DataViewRowState.CurrentRows)
                    Dim node As DesignNode = value(table.Rows.IndexOf(row.Row))
                    _shown.Add(node)
                    _grid.Rows.Add(StartupCheckedItems = ControlDesignNodesDataGridView.CheckdeItemsTypes.FirstColumn, False, False, node.Name)
                Next
            End Set
        End Property

        Private Function Checked(column As Integer) As DesignNodes
            Dim result As New DesignNodes
            result.AddRange(_shown.Where(Function(node, i) CBool(_grid.Rows(i).Cells(column).Value)))
            Return result
        End Function

        Public ReadOnly Property SelectedDesignNodes As DesignNodes
            Get
                Return Checked(0)
            End Get
        End Property

        Public ReadOnly Property SelectedDiff As DesignNodes
            Get
                Return Checked(1)
            End Get
        End Property

        Public ReadOnly Property SelectedDiffPerc As DesignNodes
            Get
                Return Checked(2)
            End Get
        End Property

        ''' <summary>The three checks of every row, as "id|1|0|0;…"; setting it restores them for the ids in the grid.</summary>
        Public Property DocProperty As String
            Get
                Return String.Join(";", _shown.Select(Function(node, i) node.Id & String.Concat(
                    Enumerable.Range(0, 3).Select(Function(c) If(CBool(_grid.Rows(i).Cells(c).Value), "|1", "|0")))))
            End Get
            Set(value As String)
                For Each entry As String In (value & "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim parts() As String = entry.Split("|"c)
                    Dim i As Integer = _shown.FindIndex(Function(node) node.Id = parts(0))
                    If i < 0 Then Continue For
                    For c As Integer = 0 To Math.Min(2, parts.Length - 2)
                        _grid.Rows(i).Cells(c).Value = parts(c + 1) = "1"
                    Next
                Next
            End Set
        End Property
    End Class

    ''' <summary>The update button with its options, its busy state and notices under it.</summary>
    Public Class ControlUpdate
        Inherits UserControl

        Private ReadOnly _title As New Label With {.Dock = DockStyle.Top, .Height = 18}
        Private ReadOnly _button As New Button With {.Dock = DockStyle.Top, .Height = 28, .Text = "Update"}
        Private ReadOnly _busy As New Label With {.Dock = DockStyle.Top, .Height = 18, .Text = "Updating…", .Visible = False}
        Private ReadOnly _checkboxes As New List(Of CheckBox)
        Private ReadOnly _labels As New List(Of Label)
        Public Event UpdateFired()

        Public Sub New()
            AddRow(_title)
            AddRow(_button)
            AddRow(_busy)
            AddHandler _button.Click, Sub() RaiseEvent UpdateFired()
        End Sub

        Private Sub AddRow(row As Control)
            Controls.Add(row)
            row.BringToFront()
            Height = Controls.Cast(Of Control)().Sum(Function(c) c.Height) + Padding.Vertical
        End Sub

        Public Property Title As String
            Get
                Return _title.Text
            End Get
            Set(value As String)
                _title.Text = value
            End Set
        End Property

        Public Sub AddCheckbox(text As String, checked As Boolean)
            Dim box As New CheckBox With {.Text = text, .Checked = checked, .Dock = DockStyle.Top, .Height = 22}
            _checkboxes.Add(box)
            AddRow(box)
        End Sub

        Public Function IsCheckboxChecked(text As String) As Boolean
            Return _checkboxes.Any(Function(box) box.Text = text AndAlso box.Checked)
        End Function

        ''' <summary>While True the button is disabled and the control says it is busy.</summary>
        Public Property UpdatingData As Boolean
            Get
                Return _busy.Visible
            End Get
            Set(value As Boolean)
                _busy.Visible = value
                _button.Enabled = Not value
                UseWaitCursor = value
            End Set
        End Property

        Public Sub AddLabelOnBottom(name As String, text As String)
            If _labels.Any(Function(label) label.Name = name) Then Exit Sub
            Dim notice As New Label With {.Name = name, .Text = text, .ForeColor = Color.Red, .Dock = DockStyle.Top, .Height = 32}
            _labels.Add(notice)
            AddRow(notice)
        End Sub

        Public Sub RemoveLabelOnBottom()
            For Each notice As Label In _labels
                Controls.Remove(notice)
                Height -= notice.Height
            Next
            _labels.Clear()
        End Sub

        Public WriteOnly Property BackgroundColor As Integer
            Set(value As Integer)
                BackColor = ColorTranslator.FromOle(value)
            End Set
        End Property

        Public WriteOnly Property ForegroundColor As Integer
            Set(value As Integer)
                ForeColor = ColorTranslator.FromOle(value)
            End Set
        End Property
    End Class

    ''' <summary>Sections one under another, each a title bar that collapses and expands its controls.</summary>
    Public Class ControlCollapsible
        Inherits UserControl

        Public Sub AddSection(section As CollapsingControlsSection)
            Dim body As New Panel With {.Dock = DockStyle.Top}
            For Each control As Control In section.Controls
                control.Dock = DockStyle.Top
                body.Controls.Add(control)
                control.BringToFront()
            Next
            body.Height = section.Controls.Sum(Function(c) c.Height)
            Dim header As New Button With {.Text = section.Title, .Dock = DockStyle.Top, .Height = 26, .TextAlign = ContentAlignment.MiddleLeft}
            AddHandler header.Click, Sub() body.Visible = Not body.Visible
            Controls.Add(header)
            header.BringToFront()
            Controls.Add(body)
            body.BringToFront()
        End Sub

        Public WriteOnly Property BackgroundColor As Integer
            Set(value As Integer)
                BackColor = ColorTranslator.FromOle(value)
            End Set
        End Property

        Public WriteOnly Property ForegroundColor As Integer
            Set(value As Integer)
                ForeColor = ColorTranslator.FromOle(value)
            End Set
        End Property
    End Class

    ''' <summary>A title and its controls; it only holds them until a ControlCollapsible places them.</summary>
    Public Class CollapsingControlsSection
        Public ReadOnly Property Title As String
        Public ReadOnly Property Controls As Collection(Of Control)

        Public Sub New(title As String, controls As Collection(Of Control))
            Me.Title = title
            Me.Controls = controls
        End Sub
    End Class

    ''' <summary>A blank placeholder of the logo's size.</summary>
    Public Class ControlLogo
        Inherits UserControl

        Public Sub New()
            Size = New Size(232, 60)
        End Sub
    End Class

    ''' <summary>An error's message and details in a read-only text box.</summary>
    Public Class ControlError
        Inherits UserControl

        Private ReadOnly _text As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}
        Private _exception As Exception

        Public Sub New()
            Height = 300
            Controls.Add(_text)
        End Sub

        Public Property Exception As Exception
            Get
                Return _exception
            End Get
            Set(value As Exception)
                _exception = value
                _text.Text = value.Message & Environment.NewLine & Environment.NewLine & value.ToString()
            End Set
        End Property
    End Class

End Namespace
