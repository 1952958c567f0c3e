' Stand-in for the VSTO runtime (Microsoft.Office.Tools, Microsoft.Office.Tools.Excel and
' Microsoft.VisualStudio.Tools.Applications.Runtime), which cannot be had here: the base of the workbook
' class with its lifecycle and events, the actions pane and the factory that makes it. Only the members
' that src calls; DocumentHost runs the lifecycle as the runtime does.
Imports Microsoft.Office.Core
Imports XlApp = Microsoft.Office.Interop.Excel

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    ''' <summary>Marks the class that the runtime creates and starts for the document.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public ReadOnly Property Index As Integer

        Public Sub New(index As Integer)
            Me.Index = index
        End Sub
    End Class

    ''' <summary>The cache of data kept in the document; this stand-in keeps none.</summary>
    Public Interface IDataHost
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(hostItem As Object)
        Sub StartCaching(hostItem As Object, memberName As String)
        Sub StopCaching(hostItem As Object, memberName As String)
        Function IsCached(hostItem As Object, memberName As String) As Boolean
        Function NeedsFill(hostItem As Object, memberName As String) As Boolean
    End Interface

End Namespace

Namespace Microsoft.Office.Tools

    ''' <summary>The document's task pane: controls stack from top to bottom as they are added.</summary>
    Public Class ActionsPane
        Inherits UserControl

        Friend Sub New()
            AutoScroll = True
        End Sub

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            If e.Control.Dock = DockStyle.None Then e.Control.Dock = DockStyle.Top
            e.Control.BringToFront()
            MyBase.OnControlAdded(e)
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Excel

    Public NotInheritable Class Factory
        Friend Pane As ActionsPane

        Public Function CreateActionsPane(primaryCookie As Object, secondaryCookie As Object, name As String, identifier As String, hostItem As Object) As ActionsPane
            Pane = New ActionsPane With {.Name = name}
            Return Pane
        End Function
    End Class

    ''' <summary>The base of the document's workbook class; the host hands it the workbook through serviceProvider.</summary>
    Public MustInherit Class WorkbookBase
        Private ReadOnly _workbook As XlApp.Workbook
        Private ReadOnly _properties As DocumentProperties

        Public Event Startup As EventHandler
        Public Event ActivateEvent()
        Public Event BeforeClose(ByRef Cancel As Boolean)
        Public Event BeforeSave(SaveAsUI As Boolean, ByRef Cancel As Boolean)

        Protected Sub New(factory As Factory, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            _workbook = CType(serviceProvider.GetService(GetType(XlApp.Workbook)), XlApp.Workbook)
            _properties = New DocumentProperties(_workbook.Document)
        End Sub

        Public ReadOnly Property Application As XlApp.Application
            Get
                Return _workbook.Application
            End Get
        End Property

        Public ReadOnly Property Worksheets As XlApp.Sheets
            Get
                Return _workbook.Worksheets
            End Get
        End Property

        Public ReadOnly Property CustomDocumentProperties As DocumentProperties
            Get
                Return _properties
            End Get
        End Property

        Protected ReadOnly Property DataHost As Microsoft.VisualStudio.Tools.Applications.Runtime.IDataHost
            Get
                Return Nothing
            End Get
        End Property

        Protected Function GetHostItem(Of T)(type As Type, name As String) As T
            Return CType(CObj(_workbook.Application), T)
        End Function

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
        End Sub

        Protected Sub BeginInit()
        End Sub

        Protected Sub EndInit()
        End Sub

        ''' <summary>The runtime's start: Initialize, InitializeDataBindings, then FinishInitialization, which starts up.</summary>
        Friend Sub Start()
            Initialize()
            InitializeDataBindings()
            FinishInitialization()
        End Sub

        Friend Sub Activate()
            RaiseEvent ActivateEvent()
        End Sub

        ''' <summary>BeforeClose, then BeforeSave, then the document is saved and shut down; False when cancelled.</summary>
        Friend Function Close() As Boolean
            Dim cancel As Boolean
            RaiseEvent BeforeClose(cancel)
            If cancel Then Return False
            RaiseEvent BeforeSave(False, cancel)
            If Not cancel Then _workbook.Document.Save()
            OnShutdown()
            Return True
        End Function
    End Class

End Namespace
