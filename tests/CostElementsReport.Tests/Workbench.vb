Imports System.IO
Imports ExcelHost
Imports Ixtelix.Obolus.Controls

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts a copy of the workbook document through the host stand-in, as Excel does, on a data file that the
''' test writes, in the language it names. Message boxes that come up are closed and their texts kept.
''' </summary>
Public Class Workbench
    Implements IDisposable

    ''' <summary>
    ''' Registry key whose value names the UI language. The value is read here, set for each bench
    ''' and restored on dispose.
    ''' </summary>
    Private Const LanguageKey As String = "HKEY_CURRENT_USER\Software\IXTELIX\Obolus\Projekt"
    ''' <summary>
    ''' Windows Forms timer whose ticks run on the UI thread, also inside a modal message box's
    ''' loop, so the handler can close the boxes that the code under test opens.
    ''' </summary>
    Private ReadOnly _closer As New Timer With {.Interval = 50, .Enabled = True}
    Private ReadOnly _window As New Form
    ''' <summary>
    ''' The language value as found before the bench changes it. It is Nothing when absent, and
    ''' Dispose turns that back into a deleted value.
    ''' </summary>
    Private ReadOnly _language As Object = Microsoft.Win32.Registry.GetValue(LanguageKey, "Sprache", Nothing)
    ''' <summary>
    ''' A random folder under the temp path that holds this bench's document copy and data file; it
    ''' is removed on dispose.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Texts of the closed message boxes, in the order they were closed.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    Public Host As DocumentHost

    Public Sub New(Optional language As String = "E", Optional writeData As Boolean = True, Optional withSettings As Boolean = False)
        ' The folder must exist before the workbook is copied into it, so every bench starts from
        ' a fresh copy of the document.
        Directory.CreateDirectory(Folder)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CostElementsReport.xlsx"), Document)
        SetLanguage(language)
        ' The settings are shared by all benches, and resetting them keeps one test's saved
        ' choices out of the next. withSettings keeps them so a start can use the choices the
        ' previous bench saved.
        If Not withSettings Then Global.CostElementsReport.My.MySettings.Default.Reset()
        ' Without writeData, the variable below names a file that does not exist.
        If writeData Then Data().Save(DataFile)
        ' This process-wide variable, the registry value and the settings are shared state, which
        ' is why the assembly's tests run one at a time.
        Environment.SetEnvironmentVariable("OBOLUS_DATA", DataFile)
        AddHandler _closer.Tick, Sub()
                                     ' OpenForms is copied to a list first because closing a box
                                     ' changes the collection. The text is read from the box's
                                     ' non-public msgbox_text field.
                                     For Each box As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                         Messages.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                                         box.Close()
                                     Next
                                 End Sub
    End Sub

    Public ReadOnly Property Document As String
        Get
            Return Path.Combine(Folder, "CostElementsReport.xlsx")
        End Get
    End Property

    Public ReadOnly Property DataFile As String
        Get
            Return Path.Combine(Folder, "data.xml")
        End Get
    End Property

    ''' <summary>Opens the document as the host program does and shows its actions pane in a window.</summary>
    Public Function Start() As DocumentHost
        ' Each start opens a new host on the same document, and only its pane is kept in the
        ' window; All and One search this host.
        Host = New DocumentHost(Document, GetType(ThisWorkbook).Assembly.Location)
        Host.ActionsPane.Dock = DockStyle.Fill
        _window.Controls.Clear()
        _window.Controls.Add(Host.ActionsPane)
        _window.Show()
        Return Host
    End Function

    ''' <summary>Every control of type T in the actions pane (or in root), top to bottom.</summary>
    Public Function All(Of T As Control)(Optional root As Control = Nothing) As List(Of T)
        Dim found As New List(Of T)
        ' Searches depth-first, adding a match before the matches inside it, and walks each
        ' level's children in reverse collection order, taken as top to bottom. Without root it
        ' searches the current host's pane, so Start must be called first.
        For Each child As Control In If(root, Host.ActionsPane).Controls.Cast(Of Control)().Reverse()
            If TypeOf child Is T Then found.Add(CType(child, T))
            found.AddRange(All(Of T)(child))
        Next
        Return found
    End Function

    Public Function One(Of T As Control)() As T
        ' Throws unless exactly one control of type T is found.
        Return All(Of T)().Single()
    End Function

    ''' <summary>Picks the item at index in a drop-down, as the user does.</summary>
    Public Shared Sub Pick(control As Control, index As Integer, Optional box As Integer = 0)
        ' box counts only the control's direct combo boxes, in collection order. Setting
        ' SelectedIndex raises the same change events as a user's pick.
        control.Controls.OfType(Of ComboBox)().ElementAt(box).SelectedIndex = index
    End Sub

    Public Shared Function Offered(control As Control, Optional box As Integer = 0) As String()
        Dim combo As ComboBox = control.Controls.OfType(Of ComboBox)().ElementAt(box)
        ' Uses GetItemText so the strings are the ones the combo box shows, not the item objects.
        Return combo.Items.Cast(Of Object)().Select(Function(item) combo.GetItemText(item)).ToArray()
    End Function

    ''' <summary>Presses the panel's update button.</summary>
    Public Sub Update()
        ' The update button is the only button inside ControlUpdate.
        All(Of Button)(One(Of ControlUpdate)()).Single().PerformClick()
    End Sub

    Private Shared Sub SetLanguage(language As Object)
        If language Is Nothing Then
            ' CreateSubKey makes sure the key exists, and DeleteValue with False does nothing when
            ' the value is missing.
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\IXTELIX\Obolus\Projekt").DeleteValue("Sprache", False)
        Else
            Microsoft.Win32.Registry.SetValue(LanguageKey, "Sprache", language)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer stops first. The registry value is then restored and the folder with its
        ' copies is deleted recursively.
        _closer.Dispose()
        _window.Dispose()
        SetLanguage(_language)
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>Two clients: Alpha with 2025 (cost sheets Main, calculated January to March, and Empty, none
    ''' calculated) and 2026 (no cost sheets); Beta with 2024 (Second, April and May; Bare, of a design
    ''' without views); Gamma with 2027 (no cost sheets).</summary>
    Public Shared Function Data() As XElement
        ' An XML literal builds a new element on every call, so a test may change and save its
        ' copy without affecting other tests.
        Return _
        <obolus thousandsSeparator="true" decimalPlaces="1">
            <design id="d" columns="ist plan prev abg ub qty">
                <node id="nr" name="No." type="Header"/>
                <node id="txt" name="Text" type="Header"/>
                <node id="r1" name="Wages" type="Account"/>
                <node id="r2" name="Rent" type="Account"/>
                <node id="r3" name="Energy" type="Account" italic="true" font="Arial" size="12"/>
                <node id="t" name="Total" type="Sum" bold="true" fontColor="255" backColor="6"/>
                <node id="ist" name="Actual" type="Total"/>
                <node id="plan" name="Plan" type="Total"/>
                <node id="prev" name="Previous" type="Total"/>
                <node id="abg" name="Allocated" type="Value"/>
                <node id="ub" name="Carried" type="Value"/>
                <node id="qty" name="Quantity" type="Value"/>
                <view id="1" name="All" header="nr txt" rows="r1 r2 r3 t"/>
                <view id="2" name="Totals" header="nr txt" rows="t"/>
            </design>
            <design id="bare" columns="ist"><node id="ist" name="Actual" type="Total"/></design>
            <client id="1" name="Alpha">
                <year id="2025" name="2025">
                    <bab id="10" name="Main" design="d" months="1 2 3">
                        <amount row="r1" column="ist" month="1" value="100"/>
                        <amount row="r1" column="ist" month="2" value="50"/>
                        <amount row="r1" column="ist" month="3" value="25"/>
                        <amount row="r1" column="plan" month="1" value="80"/>
                        <amount row="r1" column="plan" month="3" value="40"/>
                        <amount row="r1" column="prev" month="2" value="60"/>
                        <amount row="r3" column="ist" month="2" value="10"/>
                        <amount row="r3" column="abg" month="3" value="5"/>
                        <amount row="t" column="ist" month="1" value="100"/>
                        <amount row="t" column="ist" month="2" value="60"/>
                        <amount row="t" column="plan" month="1" value="80"/>
                        <amount row="t" column="ub" month="1" value="7"/>
                    </bab>
                    <bab id="11" name="Empty" design="d" months=""/>
                </year>
                <year id="2026" name="2026"/>
            </client>
            <client id="2" name="Beta">
                <year id="2024" name="2024">
                    <bab id="20" name="Second" design="d" months="4 5"/>
                    <bab id="21" name="Bare" design="bare" months="4"/>
                </year>
            </client>
            <client id="3" name="Gamma"><year id="2027" name="2027"/></client>
        </obolus>
    End Function

End Class
