' Stand-in for the VSTO runtime (Microsoft.Office.Tools.*): the add-in base class, its factory and the designer ribbon types.
Imports System.ComponentModel
Imports Microsoft.Office.Core

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute
        Public Sub New(ByVal order As Integer)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools

    Public Interface ICachedDataHost
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(ByVal hostItem As Object)
        Sub StartCaching(ByVal hostItem As Object, ByVal memberName As String)
        Sub StopCaching(ByVal hostItem As Object, ByVal memberName As String)
        Function IsCached(ByVal hostItem As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal hostItem As Object, ByVal memberName As String) As Boolean
    End Interface

    ''' <summary>Base of ThisAddIn. The host drives it in the order VSTO does, through the Friend members.</summary>
    Public MustInherit Class AddInBase
        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        ''' <summary>
        ''' All four arguments are ignored here, unlike the VSTO base class, which needs them to
        ''' connect to its host.
        ''' </summary>
        Protected Sub New(ByVal factory As Object, ByVal serviceProvider As IServiceProvider, ByVal primaryCookie As String, ByVal identifier As String)
        End Sub

        ''' <summary>No cached data in this stand-in.</summary>
        Protected ReadOnly Property DataHost As ICachedDataHost
            Get
                Return Nothing
            End Get
        End Property

        Protected Overridable Sub Initialize()
        End Sub
        Protected Overridable Sub FinishInitialization()
        End Sub
        Protected Overridable Sub InitializeDataBindings()
        End Sub
        Protected Overridable Function RequestComAddInAutomationService() As Object
            Return Nothing
        End Function
        Protected Overridable Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
            Return Nothing
        End Function

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub
        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Function GetHostItem(Of T)(ByVal type As Type, ByVal cookie As String) As T
            ' Returns the one Excel.Application of the Host module whatever type and cookie are
            ' asked for, while the VSTO runtime looks the item up from these arguments.
            Return CObj(ExcelHost.Host.App)
        End Function
        Public Sub BeginInit()
        End Sub
        Public Sub EndInit()
        End Sub

        Friend Sub HostInitialize()
            Initialize()
        End Sub
        Friend Function HostRibbon() As IRibbonExtensibility
            Return CreateRibbonExtensibilityObject()
        End Function
        Friend Sub HostStart()
            FinishInitialization()
            InitializeDataBindings()
        End Sub
        Friend Function HostAutomation() As Object
            Return RequestComAddInAutomationService()
        End Function
        Friend Sub HostShutdown()
            OnShutdown()
        End Sub
    End Class

    Public Class CustomTaskPaneCollection
        Implements ISupportInitialize, IDisposable
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SmartTagCollection
        Inherits CustomTaskPaneCollection
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Excel
    Public Class ApplicationFactory
        Public Function CreateCustomTaskPaneCollection(ByVal a As Object, ByVal b As Object, ByVal primaryCookie As String, ByVal identifier As String, ByVal owner As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection
        End Function
        Public Function CreateSmartTagCollection(ByVal a As Object, ByVal b As Object, ByVal primaryCookie As String, ByVal identifier As String, ByVal owner As Object) As SmartTagCollection
            Return New SmartTagCollection
        End Function
        Public Function GetRibbonFactory() As Ribbon.RibbonFactory
            Return New Ribbon.RibbonFactory
        End Function
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Ribbon
    ' The designer ribbon's types; nothing loads a designer ribbon in this stand-in.
    Public Enum RibbonControlIdType
        Custom
        Office
    End Enum

    Public Class RibbonControlId
        Public Property ControlIdType As RibbonControlIdType
    End Class

    Public Class RibbonControlEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonUIEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonComponent
        Inherits Component
        Public Property Name As String
        Public Property Label As String
        Public Sub SuspendLayout()
        End Sub
        Public Sub ResumeLayout(ByVal performLayout As Boolean)
        End Sub
        Public Sub PerformLayout()
        End Sub
    End Class

    Public Class RibbonControl
        Inherits RibbonComponent
        Public Property ShowLabel As Boolean = True
    End Class

    Public Class RibbonTab
        Inherits RibbonComponent
        Public ReadOnly Property ControlId As New RibbonControlId
        Public ReadOnly Property Groups As New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Inherits RibbonComponent
        Public ReadOnly Property Items As New List(Of RibbonControl)
    End Class

    Public Class RibbonButtonGroup
        Inherits RibbonControl
        Public ReadOnly Property Items As New List(Of RibbonControl)
    End Class

    Public Class RibbonButton
        Inherits RibbonControl
        Public Event Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
    End Class

    Public Class RibbonDropDown
        Inherits RibbonControl
        Public Event SelectionChanged(ByVal sender As Object, ByVal e As RibbonControlEventArgs)
    End Class

    Public Class RibbonComboBox
        Inherits RibbonControl
        Public Property MaxLength As Integer
        Public Property Text As String
    End Class

    Public Class RibbonFactory
        Public Function CreateRibbonTab() As RibbonTab
            Return New RibbonTab
        End Function
        Public Function CreateRibbonGroup() As RibbonGroup
            Return New RibbonGroup
        End Function
        Public Function CreateRibbonButtonGroup() As RibbonButtonGroup
            Return New RibbonButtonGroup
        End Function
        Public Function CreateRibbonButton() As RibbonButton
            Return New RibbonButton
        End Function
        Public Function CreateRibbonDropDown() As RibbonDropDown
            Return New RibbonDropDown
        End Function
        Public Function CreateRibbonComboBox() As RibbonComboBox
            Return New RibbonComboBox
        End Function
    End Class

    Public Class RibbonBase
        Inherits RibbonComponent
        Public Event Load(ByVal sender As Object, ByVal e As RibbonUIEventArgs)
        Public Property RibbonType As String
        Public ReadOnly Property Factory As RibbonFactory
        Public ReadOnly Property Tabs As New List(Of RibbonTab)

        Public Sub New(ByVal factory As RibbonFactory)
            Me.Factory = factory
        End Sub
    End Class

    Public Class RibbonCollectionBase
        Private ReadOnly factory As RibbonFactory
        Public Sub New(ByVal factory As RibbonFactory)
            Me.factory = factory
        End Sub
        Public Function GetRibbon(Of T As New)() As T
            ' Returns a new T on each call, while the VSTO collection hands back the ribbon
            ' instance it already loaded.
            Return New T
        End Function
    End Class
End Namespace
