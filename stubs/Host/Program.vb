' Stand-in for Excel as the program that the user starts: opens the workbook document given on the
' command line with its customization (the .dll of the same name beside it), shows a window with the
' actions pane docked right at the task pane's width, and closes the document when the window closes.
Imports ExcelHost

Module Program

    <STAThread>
    Sub Main(args As String())
        Dim document As String = IO.Path.GetFullPath(args(0))
        Dim host As New DocumentHost(document, IO.Path.ChangeExtension(document, ".dll"))
        Dim window As New Form With {.Text = IO.Path.GetFileName(document), .Width = 1100, .Height = 760}
        host.ActionsPane.Dock = DockStyle.Right
        host.ActionsPane.Width = host.Application.CommandBars("Task Pane").Width
        host.ActionsPane.Visible = host.Application.DisplayDocumentActionTaskPane
        window.Controls.Add(host.ActionsPane)
        AddHandler window.FormClosing, Sub(sender, e) e.Cancel = Not host.Close()
        Application.Run(window)
    End Sub

End Module
