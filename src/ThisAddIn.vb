' Runs the Excel add-in: the generated half binds the host Application and factory, builds the
' task-pane and smart-tag collections and raises Startup, which expands a collapsed ribbon, adds a
' Refresh entry to the cell context menu and runs an update check. Globals holds the single add-in
' and factory, each settable once, and builds the ribbon collection lazily from that factory.
' Office gets the ribbon from CreateRibbonExtensibilityObject and a shared COM automation object
' from RequestComAddInAutomationService. Workbook events recognise the program's own workbooks,
' bring their ribbon tab forward and close them without a save prompt.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports AlveNo.Secure
Imports WMMain

''' <summary>
''' Registered for COM with a fixed GUID and ProgID and no generated class interface, so COM callers
''' reach members only through interfaces the class implements.
''' </summary>
<ComVisible(True), Guid("3AA0FD25-F099-4C44-830C-5F273DE90355"), ClassInterface(ClassInterfaceType.None), ProgId("WMExcelAddIn1.AddInUtilities")>
Public NotInheritable Class ThisAddIn

    ''' <summary>
    ''' Kept as a WithEvents field so the Refresh button's COM wrapper stays referenced and its
    ''' Click keeps reaching ctxMenu_Button1_Click; a local variable could be collected and stop
    ''' raising events.
    ''' </summary>
    Public WithEvents ctxMenu_Button1 As CommandBarButton
    Public WithEvents ctxMenu_Pop1 As CommandBarPopup

    ''' <summary>
    ''' Created on the first request by RequestComAddInAutomationService and returned unchanged on
    ''' every later request.
    ''' </summary>
    Public utilities As AddInUtilities
    ''' <summary>
    ''' Read by Application_WorkbookActivate to invalidate the ribbon and switch tabs; while it is
    ''' Nothing those calls throw and the errors are swallowed.
    ''' </summary>
    Public myRibbon As IRibbonUI
    ''' <summary>
    ''' Holds the time, formatted hh:mm, at which Office asked for the ribbon.
    ''' </summary>
    Public buttonLabel As String
    Public tabVisible As Boolean
    ''' <summary>
    ''' Filled through checkVersion together with newerVersion and downloadURL, and set to False
    ''' when the check fails.
    ''' </summary>
    Public foundNewer As Boolean
    ''' <summary>
    ''' Package version string sent to the update check, or "0" if it could not be read.
    ''' </summary>
    Public currentVersion As String
    Public newerVersion As String
    Public downloadURL As String

    ''' <summary>
    ''' Created in the constructor, so projectList and projectIndex can be used before Startup runs.
    ''' </summary>
    Public oProjects As wm_Projects
    Public codeShort As String


    Public ReadOnly Property projectList() As String()
        Get
            ' Passes Nothing for both arguments and turns any failure into Nothing, so callers
            ' must handle a missing list rather than an exception.
            Try
                Return oProjects.getProjectArray(Nothing, Nothing)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the active index directly on oProjects with no range check here; any
    ''' validation is left to wm_Projects.
    ''' </summary>
    Public Property projectIndex() As Integer
        Get
            Return oProjects.activeProjectIndex
        End Get
        Set(ByVal value As Integer)
            oProjects.activeProjectIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Office asks for this object to expose as the add-in's COM automation object; creating it
    ''' lazily means every caller shares one AddInUtilities instance.
    ''' </summary>
    Protected Overrides Function RequestComAddInAutomationService() As Object
        If utilities Is Nothing Then
            utilities = New AddInUtilities()
        End If

        Return utilities
    End Function


    Protected Overrides Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
        Try
            ' hh is the 12-hour clock, so 14:05 gives "02:05" with no AM/PM marker.
            buttonLabel = Format(Now, "hh:mm")
            Return New Ribbon2
        Catch ex As Exception
            ' On failure the error is shown and Nothing is returned, so Office loads no custom
            ' ribbon for this add-in.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    '******************************************************
    '* Initialisation process
    '******************************************************
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        Try

            '******************************************************
            '* Check, if CTRL+F1 Funktionality is needed
            '******************************************************
            Dim rHeight As Integer = -1
            Try
                rHeight = Application.CommandBars("Ribbon").Height
            Catch ex As Exception
            End Try
            ' Only a height of exactly 0 starts DoWork, which sends Ctrl+F1 from a worker thread
            ' after a one-second delay to toggle the ribbon open.
            If rHeight = 0 Then
                Task.Factory.StartNew(Sub() DoWork(), System.Threading.Tasks.TaskCreationOptions.AttachedToParent)
            End If


            '******************************************************
            '* add context menu function "refresh"
            '******************************************************
            Try

                Dim cbCell As Microsoft.Office.Core.CommandBar
                cbCell = Globals.ThisAddIn.Application.CommandBars("Cell")
                ' Adds a temporary button, which Excel drops on exit, with Before set to the
                ' current count so it lands just ahead of the last existing entry; with 30 entries
                ' it becomes entry 30 and the old last entry moves to 31.
                ctxMenu_Button1 = TryCast(cbCell.Controls.Add(MsoControlType.msoControlButton, 1, System.Reflection.Missing.Value, cbCell.Controls.Count, True), CommandBarButton)
                If ctxMenu_Button1 IsNot Nothing Then
                    With ctxMenu_Button1
                        .Caption = "Refresh"
                        .[BeginGroup] = True
                        ' The tag lets this button be located again among the command bar controls
                        ' by tag.
                        .Tag = "MYRIGHTCLICKMENU"
                        .Enabled = True
                    End With
                End If

            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try

        '******************************************************
        '* Version Check
        '******************************************************
        checkVersion()

    End Sub


    ''' <summary>
    ''' Collects the package version, a user id, a machine fingerprint and a platform string, each
    ''' with its own fallback, and hands them to c_wmVCheck; passing True first calls
    ''' clearStoredResponse on the checker. Returns foundNewer, which is False if anything outside
    ''' the inner fallbacks throws.
    ''' </summary>
    Public Function checkVersion(Optional ByVal clearStoredData As Boolean = False) As Boolean

        Try

            ' Prüfen, ob neuere Version verfügbar ist
            Dim wm_version As String
            wm_version = "0"
            ' "0" is sent as the version when the package cannot report one.
            Try
                wm_version = (New c_WMPackage).packageVersionString(100)
            Catch ex As Exception
            End Try

            Dim wm_user As String
            ' The user id falls back in order: the licence, then "win_" plus the Windows user
            ' name, then "AnyUser".
            Try
                Dim oUser As New c_wmUser
                Dim userCheck As String
                userCheck = "AnyUser"
                userCheck = oUser.licence
                wm_user = userCheck

            Catch ex As Exception
                Try
                    wm_user = "win_" & Environment.UserName
                Catch ex0 As Exception
                    wm_user = "AnyUser"
                End Try
            End Try

            Dim wm_fingerprint As String
            ' This default is sent when the fingerprint cannot be read; otherwise the code is sent
            ' trimmed of surrounding spaces.
            wm_fingerprint = "000"
            Try
                wm_fingerprint = Trim((New c_WMReg).getFingerprintCode)
            Catch ex As Exception
            End Try

            Dim wm_platform As String

            Try
                wm_platform = Application.Version
            Catch ex As Exception
                wm_platform = String.Empty
            End Try

            ' Builds e.g. "16.0.4266 64-bit" from Version 16.0 and Build 4266; if Build throws,
            ' the string keeps only the version part.
            Try
                wm_platform = wm_platform & "." & Application.Build
                wm_platform = wm_platform & " " & XLBitness() & "-bit"
            Catch ex As Exception
            End Try

            Dim myVChk = New c_wmVCheck
            myVChk.version = wm_version
            ' currentVersion is set before the check, so it holds the version even when
            ' checkNewerVersion fails.
            currentVersion = wm_version

            If clearStoredData Then
                myVChk.clearStoredResponse()
            End If

            ' foundNewer, newerVersion and downloadURL are handed to the checker as the fields to
            ' receive its result.
            myVChk.checkNewerVersion(foundNewer, newerVersion, downloadURL, wm_user, wm_fingerprint, False, wm_platform)

        Catch ex As Exception
            foundNewer = False
        End Try

        Return foundNewer

    End Function


    ''' <summary>
    ''' Measures the boxed instance handle: 8 bytes means 64-bit pointers and so 64-bit Excel, since
    ''' the add-in runs inside Excel's process. If that throws the product code is checked, and if
    ''' that also throws 32 is assumed.
    ''' </summary>
    Private Function XLBitness() As Int32
        Try
            If System.Runtime.InteropServices.Marshal.SizeOf(Application.HinstancePtr) = 8 Then
                Return 64
            Else
                Return 32
            End If
        Catch ex As Exception
            Try
                If IsOfficex64() Then
                    Return 64
                Else
                    Return 32
                End If

            Catch ex1 As Exception
                Return 32
            End Try
        End Try
    End Function

    Private Function IsOfficex64() As Boolean
        ' Reads the character at zero-based position 20 of the product code; a code shorter than
        ' 21 characters throws, which XLBitness catches.
        Dim sProductCode As String = Application.ProductCode
        ' Determine if 64 bit excel (Microsoft.Office.Interop.Excel.Application.ProductCode Property)
        Return String.Equals("1", sProductCode.Substring(20, 1), StringComparison.InvariantCulture)
    End Function

    ''' <summary>
    ''' Sleeps one second on the worker thread, then sends Ctrl+F1, which toggles the ribbon between
    ''' collapsed and shown.
    ''' </summary>
    Public Sub DoWork()
        System.Threading.Thread.Sleep(1000)
        Application.SendKeys("^{F1}")
    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

    End Sub


#Region "Application_"



    ''' <summary>
    ''' Runs on every workbook switch: it sets tabVisible, invalidates the ribbon so Office queries
    ''' its callbacks again, and brings the AlveNo2013 tab forward only for workbooks that
    ''' isAlveNoWorkbook accepts.
    ''' </summary>
    Private Sub Application_WorkbookActivate(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook) Handles Application.WorkbookActivate
        Try


            Dim isWMWB As Boolean = False

            tabVisible = True
            Try
                ' A missing workbook counts as foreign; a failing check is reported in a message
                ' box and also leaves isWMWB False.
                If IsNothing(Wb) Then
                    isWMWB = False
                Else
                    isWMWB = isAlveNoWorkbook(Wb)
                End If
            Catch ex As Exception
                MsgBox(ex.ToString, MsgBoxStyle.OkOnly, Title:="Error in Workbook activation (A)")
            End Try


            Try
                Try
                    ' Each ribbon call has its own Try, so a failed Invalidate does not prevent
                    ' the tab switch.
                    Globals.ThisAddIn.myRibbon.Invalidate()
                Catch ex As Exception
                End Try

                Try
                    If isWMWB Then
                        Globals.ThisAddIn.myRibbon.ActivateTab("AlveNo2013")
                    End If
                Catch ex As Exception
                End Try

            Catch ex As Exception
                MsgBox("Das AlveNo Menüband konnte nicht erstellt werden!" & vbCrLf &
                        "Die Installation ist fehlerhaft. Bitte wenden Sie sich an unseren Support." & vbCrLf &
                        ex.ToString, MsgBoxStyle.Critical, "WMExcelAddin")
            End Try


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marking a recognised workbook as saved makes Excel close it without asking, so unsaved
    ''' changes in it are dropped; if the check throws, the workbook keeps the normal save prompt.
    ''' </summary>
    Private Sub Application_WorkbookBeforeClose(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook, ByRef Cancel As Boolean) Handles Application.WorkbookBeforeClose
        Dim isWMWB As Boolean = False
        Try
            isWMWB = isAlveNoWorkbook(Wb)
        Catch ex As Exception

        End Try
        If isWMWB Then
            Wb.Saved = True
        End If
    End Sub

#End Region
#Region "ctxMenu"

    Private Sub ctxMenu_Button1_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles ctxMenu_Button1.Click
        ' Shows the caption of the clicked button; CancelDefault is left unchanged.
        MsgBox(String.Format("button {0} pressed", Ctrl.Caption))
    End Sub


#End Region

End Class

Public Class wm_log
End Class


<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 System.Security.Permissions.PermissionSetAttribute(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Partial Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    ''' <summary>
    ''' Created in InitializeControls and disposed in OnShutdown.
    ''' </summary>
    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection
    Friend WithEvents VstoSmartTags As Microsoft.Office.Tools.SmartTagCollection

    ''' <summary>
    ''' Set in Initialize from the host; its WithEvents binding feeds the workbook event handlers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0")> _
    Friend WithEvents Application As Microsoft.Office.Interop.Excel.Application

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub New(ByVal factory As Microsoft.Office.Tools.Excel.ApplicationFactory, ByVal serviceProvider As System.IServiceProvider)
        ' oProjects is created here, ahead of Initialize and Startup; Globals.Factory is
        ' write-once, so a second add-in instance would throw NotSupportedException at this point.
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        Me.oProjects = New WMMain.wm_Projects
        Globals.Factory = factory
    End Sub


    ''' <summary>
    ''' Initializes internal data of the add-in.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' Application is fetched before any Startup handler runs; Globals.ThisAddIn is write-once,
        ' so this assignment succeeds only the first time.
        Me.Application = Me.GetHostItem(Of Microsoft.Office.Interop.Excel.Application)(GetType(Microsoft.Office.Interop.Excel.Application), "Application")

        Globals.ThisAddIn = Me

        System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        ' InitializeControls depends on Globals.Factory from the constructor to build the
        ' task-pane and smart-tag collections.
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    ''' <summary>
    ''' Allows the add-in to complete the initialization after startup.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event, which runs ThisAddIn_Startup.
        Me.OnStartup()
    End Sub


    ''' <summary>
    ''' Initializes the cached data in the current host item. 
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub InitializeDataBindings()
        Me.BeginInitialization()
        ' BindToData runs between BeginInit and EndInit so the collections stay in their
        ' initialising state while binding.
        Me.BindToData()

        Me.EndInitialization()
    End Sub


    ''' <summary>
    ''' Clears the cached data in the current host item.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' Cached data is filled only when a data host exists and its cache is initialised;
        ' otherwise nothing is loaded.
        If (Not Me.DataHost Is Nothing) _
                    AndAlso Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    '''<summary>
    '''Initializes internal data of the add-in.
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    ''' <summary>
    ''' Performs data binding logic in the current host item upon startup of the document or application.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    ''' <summary>
    ''' Gets the cached data context of the current host item.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        ' Relies on DataHost being set; these caching helpers do not check it for Nothing.
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    ''' <summary>
    ''' Stops caching the data context of the current host item.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    ''' <summary>
    ''' Gets whether the tool or document-level customization is caching data.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

#Region "VSTO Designer generated code"

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        Me.BeginInit()
        CType(Me.CustomTaskPanes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VstoSmartTags, System.ComponentModel.ISupportInitialize).BeginInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        ' Ends initialisation in the reverse order of BeginInitialization.
        CType(Me.VstoSmartTags, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CustomTaskPanes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.EndInit()
    End Sub

    '''<summary>
    '''Initializes the collections of the application otherwise null at startup.
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
        ' Both collections are owned by this add-in and disposed in OnShutdown.
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
        Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
    End Sub


    '''<summary>
    '''Initializes ThisAddin-level components.
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeComponents()
    End Sub


    ''' <summary>
    ''' Gets whether the tool or document-level customization has cached data that needs to be filled.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    ''' <summary>
    ''' Performs cleanup of property backings.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        ' Disposes the collections from InitializeControls before the base shutdown runs.
        Me.VstoSmartTags.Dispose()
        Me.CustomTaskPanes.Dispose()

        MyBase.OnShutdown()
    End Sub
#End Region
End Class



<System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0")> _
Friend NotInheritable Class Globals

    ''' <summary>
    ''' The private constructor means Globals is used only through its shared members.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    Private Shared _ThisAddIn As ThisAddIn
    Private Shared _factory As Microsoft.Office.Tools.Excel.ApplicationFactory

    Private Shared _ThisRibbonCollection As ThisRibbonCollection

    Friend Shared Property ThisAddIn() As ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As ThisAddIn)
            ' Write-once: the first value sticks and any later set throws NotSupportedException,
            ' even when the same instance is passed again.
            If (_ThisAddIn Is Nothing) Then
                _ThisAddIn = value
            Else
                Throw New NotSupportedException()
            End If
        End Set
    End Property

    Friend Shared Property Factory() As Microsoft.Office.Tools.Excel.ApplicationFactory
        Get
            Return _factory
        End Get
        Set(ByVal value As Microsoft.Office.Tools.Excel.ApplicationFactory)
            If (_factory Is Nothing) Then
                _factory = value
            Else
                Throw New NotSupportedException()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Built on first access from Factory's ribbon factory, so Factory must be set before Ribbons
    ''' is read.
    ''' </summary>
    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection
        Get
            If _ThisRibbonCollection Is Nothing Then
                _ThisRibbonCollection = New ThisRibbonCollection(Globals.Factory.GetRibbonFactory())
            End If

            Return _ThisRibbonCollection
        End Get
    End Property
End Class
