' Hosts the report workbook: at startup it logs into the Obolus API and, when the login returns 0,
' fills the actions pane with a logo and a parameters control; any other result leaves a login
' button that reruns startup. An update click checks the parameter selections, opens a new
' workbook and passes the selections to LoadReportData. The LoadingData and LoadedData events from
' LoadReportData toggle the parameters control's UpdatingData flag. Localized texts come from the
' Resources sheet through LoadResource. On close, settings are saved before the API instance is
' disposed and cleared from both holders.
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Excel
Imports Microsoft.Office.Tools.Excel.Extensions
Imports Microsoft.Office.Core
Imports Ixtelix.Obolus.Controls
Imports Ixtelix.Obolus.Api
Imports System.Windows.Forms

Public NotInheritable Class ThisWorkbook

    ''' <summary>
    ''' Created only after a successful login, so it stays Nothing otherwise and BeforeClose checks
    ''' it first.
    ''' </summary>
    Private WithEvents ctrlParameters As ControlParameters
    Private WithEvents lrd As LoadReportData
    Private WithEvents cmdLogin As New System.Windows.Forms.Button
    Private ctrlLogo As ControlLogo
    Private oboApp As Ixtelix.Obolus.Api.Application
    ''' <summary>
    ''' Zero means success. Any other value keeps the login button shown.
    ''' </summary>
    Private loginResult As Integer
    Private isKilled As Boolean

    Private Sub ThisWorkbook_Startup(sender As Object, e As EventArgs) Handles Me.Startup
        Try
            oboApp = New Ixtelix.Obolus.Api.Application
            oboApp.LoginTimeout = 30

            ' Login is called with empty strings. Its result alone decides whether the pane gets
            ' built.
            loginResult = oboApp.Login("", "", "")
            ' Must run after loginResult is assigned, since it branches on that value.
            InitLoginButton()

            If loginResult = 0 Then

                ctrlLogo = New Ixtelix.Obolus.Controls.ControlLogo
                Me.ActionsPane.Controls.Add(ctrlLogo)

                ctrlParameters = New ControlParameters(Me)
                ctrlParameters.DocumentProperties = Me.CustomDocumentProperties
                ctrlParameters.oboApp = oboApp
                Me.ActionsPane.Controls.Add(ctrlParameters)
                ctrlParameters.Dock = DockStyle.Fill
                ActionsPane.Focus()

            End If

        Catch ex As Exception

            ' Any exception during startup replaces the pane content with an error control.
            ClearActionPaneAndShowError(ex)


        End Try

    End Sub

    Private Sub CheckIfDebug()
      
    End Sub

    Private Sub InitLoginButton()

        ' After a successful retry, this removes the button that an earlier failed attempt added.
        If loginResult = 0 Then

            If Me.ActionsPane.Controls.Contains(cmdLogin) Then
                Me.ActionsPane.Controls.Remove(cmdLogin)

            End If

          Else

            ' The Contains check keeps repeated failed attempts from adding the same button twice.
            If Not (Me.ActionsPane.Controls.Contains(cmdLogin)) Then
                cmdLogin.Text = Me.LoadResource("cmdLoginText")

                cmdLogin.Width = 232
                cmdLogin.Height = 28

                cmdLogin.Dock = DockStyle.Top
                    cmdLogin.UseVisualStyleBackColor = True
                Me.ActionsPane.Controls.Add(cmdLogin)

            End If
        End If


    End Sub


    Private Sub ThisWorkbook_ActivateEvent() Handles Me.ActivateEvent


        ' The pane is shown and widened on every activation, but only while isKilled is False.
        If isKilled = False Then

            Application.DisplayDocumentActionTaskPane = True
        Application.CommandBars("Task Pane").Width = 450
        End If

    End Sub

    Friend Sub ClearActionPaneAndShowError(ex As Exception)

        ' With no active window nothing happens, so the exception is not shown.
        If Application.ActiveWindow IsNot Nothing Then
            Dim ctrlError As New Ixtelix.Obolus.Controls.ControlError
            ctrlError.Exception = ex


            ' Clears all columns of this workbook's Report sheet before the error control alone is
            ' placed in the pane.
            CType(Me.Worksheets("Report"), Excel.Worksheet).Columns.Clear()
            Me.ActionsPane.Controls.Clear()
            Me.ActionsPane.Controls.Add(ctrlError)

            Application.ScreenUpdating = True

        End If

    End Sub

    Private Sub ThisWorkbook_BeforeClose(ByRef Cancel As Boolean) Handles Me.BeforeClose

        ' Settings are saved while oboApp is still alive, before it is disposed.
        If ctrlParameters IsNot Nothing Then
            ctrlParameters.SaveLastSettings()
        End If

        ' Dispose inner application instance.
        If oboApp IsNot Nothing Then
            oboApp.Dispose()
        End If

        ' Both references are cleared so neither this class nor the parameters control keeps the
        ' disposed instance.
        oboApp = Nothing
        If ctrlParameters IsNot Nothing Then
            ctrlParameters.oboApp = Nothing
        End If

    End Sub

    Private Sub ThisWorkbook_BeforeSave(ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean) _
               Handles Me.BeforeSave

    End Sub


    Private Sub ctrlParameters_UpdateFired() Handles ctrlParameters.cmdUpdateClicked


        ' Each of the four difference selections must hold exactly 0 or 2 entries. For example, a
        ' count of 1 or 3 in any of them shows the error and stops the update.
        If ((ctrlParameters.SelectedDiff.Count <> 2) And (ctrlParameters.SelectedDiff.Count <> 0)) OrElse ((ctrlParameters.SelectedDiffPerc.Count <> 2) And (ctrlParameters.SelectedDiffPerc.Count <> 0)) OrElse ((ctrlParameters.SelectedDiff2.Count <> 2) And (ctrlParameters.SelectedDiff2.Count <> 0)) OrElse ((ctrlParameters.SelectedDiffPerc2.Count <> 2) And (ctrlParameters.SelectedDiffPerc2.Count <> 0)) Then


            MessageBox.Show(LoadResource("ErrorDiff"), LoadResource("ErrorTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub

        End If


        ' Both design-node selections need at least one entry.
        If ((ctrlParameters.SelectedDesignNodes.Count < 1) Or (ctrlParameters.SelectedDesignNodes2.Count < 1)) Then


            MessageBox.Show(LoadResource("ErrorDesignNodes"), LoadResource("ErrorTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub

        End If


        ' Parameters are saved only after both checks pass.
        ctrlParameters.SaveParameters()
        lrd = New LoadReportData()

        Dim wb As Excel.Workbook
        ' The report goes into a newly added workbook, with its first sheet as the target. This
        ' workbook's Resources sheet is also passed along. Workbooks.Add normally activates the
        ' new workbook, so gridlines are turned off there.
        wb = Application.Workbooks.Add()
        lrd.Workbook = wb
        lrd.WsResource = Me.Worksheets("Resources")
        lrd.Ws = wb.Worksheets(1)
        Application.ActiveWindow.DisplayGridlines = False

        lrd.LoadData(ctrlParameters.SelectedClient, ctrlParameters.SelectedBusinessYear, ctrlParameters.SelectedBAB, ctrlParameters.SelectedDesignView, ctrlParameters.SelectedPeriods, ctrlParameters.SelectedPeriods2, ctrlParameters.SelectedDesignNodes, ctrlParameters.SelectedDesignNodes2, ctrlParameters.SelectedDiff, ctrlParameters.SelectedDiff2, ctrlParameters.SelectedDiffPerc, ctrlParameters.SelectedDiffPerc2, ctrlParameters.IsCheckboxChecked, ctrlParameters.FirstSelectedPeriod, ctrlParameters.LastSelectedPeriod, ctrlParameters.FirstSelectedPeriod2, ctrlParameters.LastSelectedPeriod2)

    End Sub


    Private Sub lrd_LoadedData(sender As Object, e As EventArgs) Handles lrd.LoadedData

        ctrlParameters.UpdatingData = False

    End Sub

    Private Sub lrd_LoadingData(sender As Object, e As EventArgs) Handles lrd.LoadingData

        ctrlParameters.UpdatingData = True

    End Sub

    Private Sub cmdLogin_Click(sender As Object, e As EventArgs) Handles cmdLogin.Click

        ' Reruns the whole startup. This creates a new Application instance and logs in again.
        ThisWorkbook_Startup(sender, e)

    End Sub

    Private Function LoadResource(ByVal resourceKey As String) As String

        Dim wsSuche As Excel.Worksheet = Me.Worksheets("Resources")
        If wsSuche Is Nothing Then Return ""

        ' Only keys in A2:A100 are searched, and only a cell holding the whole key matches.
        Dim searchRange As Excel.Range = wsSuche.Range("A2:A100").Find(resourceKey, , Excel.XlFindLookIn.xlValues, Excel.XlLookAt.xlWhole, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext, False)

        ' Returned when the key is missing; e.g. a missing "ErrorTitle" yields "ERR_ErrorTitle".
        Dim retval As String = "ERR_" & resourceKey

        If searchRange Is Nothing Then Return retval

        ' For more than one matching cell, it shows a message built from resources and returns an
        ' empty string.
        If searchRange.Count > 1 Then

            MessageBox.Show(String.Format(Me.LoadResource("ErrorResourceKeyNotUnique"), resourceKey, searchRange.Count.ToString), Me.LoadResource("ErrorTitle"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""

        End If


        './. aus den Einstellungen die ausgewählte Sprache ermitteln
        Dim language As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\IXTELIX\Obolus\Projekt", "Sprache", "D")

        ' An empty registry value falls back to "D".
        If String.IsNullOrWhiteSpace(language) Then

            language = "D"

        End If

        Dim colResource As Integer = 3


        ' Column 2 holds E, column 3 holds D and column 4 holds F. Any other language code keeps
        ' column 3.
        Select Case language

            Case "E" : colResource = 2

            Case "D" : colResource = 3

            Case "F" : colResource = 4

        End Select


        Dim retObj As Object = wsSuche.Cells.Item(searchRange.Row, colResource).Value

        If retObj Is Nothing OrElse retObj.ToString.Length < 1 Then

            ' Empty cells fall back from F to D, then to E. For example, with language F, an empty
            ' column 4 and text in column 3, the column 3 text is returned; if column 3 is also
            ' empty, column 2 is read.
            If colResource = 4 Then

                'Stelle nicht befüllt, also im Fallback nachsehen
                colResource = 3
                retObj = wsSuche.Cells.Item(searchRange.Row, colResource).Value

            End If

            If retObj Is Nothing OrElse (Len(retObj.ToString) < 1 And colResource = 3) Then
                'Stelle nicht befüllt, also im Fallback nachsehen
                colResource = 2
                retObj = wsSuche.Cells.Item(searchRange.Row, colResource).Value

            End If


        End If

        ' If the last cell read is empty but not Nothing, an empty string is returned instead of
        ' the ERR_ default.
        If retObj IsNot Nothing Then retval = retObj.ToString

        ' Releases the COM references held for the sheet and the found range.
        If System.Runtime.InteropServices.Marshal.IsComObject(wsSuche) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(wsSuche)
        If System.Runtime.InteropServices.Marshal.IsComObject(searchRange) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(searchRange)


        Return retval

    End Function

End Class
