' Serves Excel's ribbon by choosing the ribbon XML for the running Excel version and answering the
' label, enabled, visible and dynamic-menu callbacks. It also routes button clicks to shell
' commands, to opening workbooks or to macros in the core add-in, which is wm.xlam or wm.xla. Most
' click handlers read their instruction from the control's Tag, and the dynamic menus built here
' write buttons whose tags come back into ButtonModules and Button_SelectRangeFromTag. Macro calls
' go through runExcelMacro, which finds whichever core add-in file is open, can launch WMRun.exe
' when neither is, and reports failures in a message box. State shared with the add-in lives on
' Globals.ThisAddIn (the stored ribbon, the cached code name, the project list), while p_isWM and
' p_XLAMAddin belong to this instance. Ribbon_OnLoad must run first, because later handlers call
' Invalidate on the ribbon it stores.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Drawing
Imports System.IO
Imports AlveNo.Secure
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Security

Public Class Ribbon2
    Implements IRibbonExtensibility

#Region "Member"
    ''' <summary>
    ''' File names of the core add-in in its two formats. CheckOpenWMAddin and Prj_Load_Click look
    ''' these names up among the open workbooks.
    ''' </summary>
    Private Const WM_ADDIN As String = "wm.xla"
    Private Const WM_ADDIN_XLAM As String = "wm.xlam"
    Private p_codeShort As String
    ''' <summary>
    ''' Set by backstageShow only when the backstage context belongs to a workbook that passes the
    ''' workbook test; showing any other workbook does not clear it.
    ''' </summary>
    Private p_currentWorkbook As Excel.Workbook
    ''' <summary>
    ''' True while the backstage view shows a qualifying workbook. The two print-enabled callbacks
    ''' return opposite values of it, so exactly one of the two print paths is enabled at a time.
    ''' </summary>
    Private p_isWM As Boolean
    ''' <summary>
    ''' Set by CheckOpenWMAddin: False when wm.xla is open (even if wm.xlam is open too), True when
    ''' only wm.xlam is open, and left as it was when neither is open.
    ''' </summary>
    Private p_XLAMAddin As Boolean
    Public ReadOnly Property XLAMAddin() As Boolean
        Get
            Return p_XLAMAddin
        End Get
    End Property

#End Region


    Public Sub New()
    End Sub


#Region "IRibbonExtensibility Members"
    ''' <summary>
    ''' Returns the ribbon XML text for the running Excel, or Nothing when the version has no layout
    ''' or the resource is missing, in which case no custom ribbon is loaded.
    ''' </summary>
    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        Try
            ' Val reads the leading number of the version string, so "16.0" gives 16 and "14.0"
            ' gives 14. Version 11, version 13 and any other unmatched value fall to the branches
            ' that return Nothing.
            Select Case CLng(Val(Globals.ThisAddIn.Application.Version))
                Case 11
                    Return Nothing
                Case 12
                    Return getResourceText("ExcelAddIn1.Ribbon2007.xml")
                Case 14
                    Return getResourceText("ExcelAddIn1.Ribbon2010.xml")
                Case 15, 16
                    Return getResourceText("ExcelAddIn1.Ribbon2013.xml")
                ' Every version above 16 reuses the 2013 layout.
                Case Is > 16
                    Return getResourceText("ExcelAddIn1.Ribbon2013.xml")
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            ' Any exception is shown as text, and control then falls through to the final Return
            ' Nothing.
            MsgBox(ex.ToString)
        End Try
        Return Nothing
    End Function
#End Region

#Region "Excel Callback"

    ''' <summary>
    ''' Einschraenken von Standard Excel Funktionen auf WM Arbeitsmappen
    ''' Zur Laufzeit pruefen, ob Farbenverwaltung in WM Mappe aktiv, dann "nicht farben"-Dialog deaktivieren
    ''' </summary>
    ''' <remarks>Farben setzen greift ungefragt in die Farben einer Arbeitsmappe ein -> unmoeglich Farben zu drucken -> deaktivieren</remarks>
    Public Function ExcelTabPrintEnabled(ByVal control As IRibbonControl) As Boolean
        ' p_isWM starts False, so until backstageShow marks a qualifying workbook, Excel's own
        ' print command stays enabled.
        Return Not p_isWM
    End Function

    '--------------------------------------------------------------
    ' Setzen der Eigenschaft wmPrintEnabled
    ' Ist sie true,  ist der button der menüs oder befehlsbar aktiv
    '--------------------------------------------------------------
    Public Function WMTabPrintEnabled(ByVal control As IRibbonControl) As Boolean
        ' Always the opposite of ExcelTabPrintEnabled, so the custom print path is enabled exactly
        ' when Excel's own print is disabled.
        Return p_isWM
    End Function

    Public Function BackStageGetCustomPrintVisible(ByVal control As IRibbonControl) As Boolean
        Return False
    End Function

    Public Sub WMPrint(ByVal control As IRibbonControl)
        MsgBox("PRINT")
    End Sub

#End Region

#Region "Ribbon Callbacks"

    ''' <summary>
    ''' Only a workbook that passes isAlveNoWorkbook becomes the current one; any other workbook
    ''' clears p_isWM. Errors, such as a context without a parent, are ignored.
    ''' </summary>
    Public Sub backstageShow(ByVal contextObject As Object)
        Try
            Dim wb As Excel.Workbook
            ' The parent is converted to Excel.Workbook. Any other kind of parent throws, and the
            ' empty catch then leaves both p_isWM and p_currentWorkbook as they were.
            wb = contextObject.parent
            If isAlveNoWorkbook(wb) Then
                p_currentWorkbook = wb
                p_isWM = True
            Else
                p_isWM = False
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Sub Ribbon_OnLoad(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI)
        Try
            ' LanguageSettings returns the Office UI language ID, which is an LCID, and
            ' CultureInfo accepts it. Resource lookups such as getLabelById therefore follow
            ' Office's UI language. An ID without a matching culture throws, and the thread keeps
            ' its current UI culture.
            Dim cultureInfo As New System.Globalization.CultureInfo(Globals.ThisAddIn.Application.LanguageSettings(Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDUI))
            System.Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo
        Catch ex As Exception
        End Try

        ' The ribbon is stored so that later handlers can call Invalidate or InvalidateControl on
        ' it. Invalidate makes Office call every get-callback again.
        Globals.ThisAddIn.myRibbon = ribbonUI
        ribbonUI.Invalidate()
    End Sub
    Public Function getTabVisible(ByVal control As IRibbonControl) As Boolean
        Try
            ' Any error while reading the flag yields False, which hides the tab.
            Return Globals.ThisAddIn.tabVisible
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function MyButton1_Getlabel(ByVal control As IRibbonControl) As String
        Try
            ' Any error while reading the label yields an empty label.
            Return Globals.ThisAddIn.buttonLabel
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' The tag is consumed word by word: startsWith cuts each matched prefix off command. "RUN
    ''' wm_execute" starts a program with arguments, "RUN wm_view" opens only the part before a
    ''' comma, and a tag starting with neither RUN nor SHELL is opened as a workbook name. Tags come
    ''' from the ribbon XML or from getMenModulesContent.
    ''' </summary>
    Public Sub ButtonModules(ByVal control As IRibbonControl)
        Dim command As String
        Dim fileName As String = String.Empty
        Dim arguments As String = String.Empty
        Dim commaPos As Integer

        command = control.Tag

        ' Truncation is on, so for "RUN wm_execute calc.exe, -a" command becomes "wm_execute
        ' calc.exe, -a", and the next test leaves "calc.exe, -a".
        If Me.startsWith(command, "RUN", True) Then
            If Me.startsWith(command, "wm_execute", True) Then
                ' Removes a comma that directly follows the keyword, so "wm_execute, calc.exe"
                ' reads the same as "wm_execute calc.exe". The Boolean result is not needed here.
                Me.startsWith(command, ",", True)
                ' Splits at the first comma, so fileName gets "calc.exe" and arguments gets "-a"
                ' trimmed. Without a comma fileName is the whole command and arguments stays
                ' empty.
                fileName = command
                commaPos = InStr(command, ",")
                If commaPos > 0 Then
                    fileName = Left(command, commaPos - 1)
                    arguments = Trim(Mid(command, commaPos + 1))

                End If
                WMMain.Basics.shellExecute(fileName, arguments, Nothing)
            End If
            ' This test runs on whatever the wm_execute test left. After a successful wm_execute
            ' it therefore matches only if the remaining text itself begins with wm_view.
            If Me.startsWith(command, "wm_view", True) Then
                Me.startsWith(command, ",", True)
                fileName = command
                commaPos = InStr(command, ",")
                If commaPos > 0 Then
                    fileName = Left(command, commaPos - 1)
                    arguments = Trim(Mid(command, commaPos + 1))

                End If
                WMMain.Basics.shellExecute(fileName, "", Nothing)
            End If
        ElseIf Me.startsWith(command, "SHELL", True) Then
        Else
            Dim utilities As New AddInUtilities
            ' xlApp is a late-bound Object. If reading the Application fails, it stays Nothing,
            ' and both ScreenUpdating calls throw into their empty catches.
            Dim xlApp As Object = Nothing
            Try
                xlApp = Globals.ThisAddIn.Application
                ' Screen updating is off while the core add-in is checked and the workbook is
                ' opened, and it is switched back on after openWorkbook returns.
                xlApp.ScreenUpdating = False
            Catch ex As Exception

            End Try

            ' The core add-in is checked, and started if necessary, before the workbook named by
            ' the tag is opened.
            Call CheckOpenWMAddin()
            utilities.openWorkbook(command)
            Try
                xlApp.ScreenUpdating = True
            Catch ex As Exception

            End Try


        End If

    End Sub
    ''' <summary>
    ''' Check whether WM addin exists - 
    ''' </summary>
    Private Sub CheckOpenWMAddin()
        Dim xlApp As Object = Nothing
        Try
            xlApp = Globals.ThisAddIn.Application
        Catch ex As Exception
        End Try
        Dim found_wmxlam As Boolean
        Dim found_wmxla As Boolean

        Try
            ' Workbooks(name) throws when no open workbook or loaded add-in has that name, so a
            ' lookup that does not throw is the test for presence.
            Dim wbCheck As Object = xlApp.workbooks(WM_ADDIN)
            found_wmxla = True
        Catch ex As Exception
            found_wmxla = False
        End Try
        Try
            Dim wbCheck As Object = xlApp.workbooks(WM_ADDIN_XLAM)
            found_wmxlam = True
        Catch ex As Exception
            found_wmxlam = False
        End Try

        ' When both files are open, wm.xla wins because it is tested first.
        If found_wmxla Or found_wmxlam Then
            If found_wmxla Then
                p_XLAMAddin = False
            ElseIf found_wmxlam Then
                p_XLAMAddin = True
            End If
        Else 'info: wm_zusammenfuehren.xlam kann also nicht wieder starten - wmrun fehlschlag!
            ' When neither file is open, WMRun.exe is started with wm.xlam as its argument, and
            ' p_XLAMAddin keeps its previous value.
            WMMain.Basics.shellExecute("WMRun.exe", WM_ADDIN_XLAM, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Tries each prefix in list order and stops at the first match, so only that prefix is cut
    ''' from myString.
    ''' </summary>
    Private Function startsWith(ByRef myString As String, ByVal doesContainList As List(Of String), Optional truncateMyString As Boolean = True, Optional caseSensitive As Boolean = False) As Boolean
        For Each doesContain In doesContainList
            If Me.startsWith(myString, doesContain, truncateMyString, caseSensitive) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' InStr returns a 1-based position, so pos = 1 means a match at the very start. When
    ''' caseSensitive is False, both sides are upper-cased first. Example: "run  calc" with "RUN"
    ''' gives pos 1; Mid from 4 gives "  calc", and LTrim leaves "calc". Because myString is ByRef,
    ''' the caller's variable is changed. An empty prefix matches any non-empty string, since InStr
    ''' returns 1 for it.
    ''' </summary>
    Private Function startsWith(ByRef myString As String, ByVal doesContain As String, Optional truncateMyString As Boolean = True, Optional caseSensitive As Boolean = False) As Boolean
        Dim found As Boolean = False
        Dim pos As Integer
        If caseSensitive Then
            pos = InStr(myString, doesContain)
        Else
            pos = InStr(UCase(myString), UCase(doesContain))
        End If
        If pos = 1 Then
            found = True
            If truncateMyString Then
                myString = LTrim(Mid(myString, pos + Len(doesContain)))
            End If
        End If
        Return found
    End Function


    Public Sub ButtonProjectSettings(ByVal control As IRibbonControl)
        Dim oProjects As New WMMain.wm_Projects

        ' The settings dialog runs on a fresh wm_Projects. Afterwards the shared project list is
        ' reset and the project dropdown is invalidated, so its item count and labels are fetched
        ' again.
        oProjects.showProjectBasicSettings()
        Globals.ThisAddIn.oProjects.reset()
        Globals.ThisAddIn.myRibbon.InvalidateControl("Prj_PrjDrop")
    End Sub

    Public Sub ButtonOnActionVBASettings(ByVal control As IRibbonControl)
        Try
            ' True lets runExcelMacro start WMRun.exe when no core add-in is open. If wm.xlam is
            ' absent but wm.xla is open, the call is redirected to wm.xla.
            runExcelMacro("wm.xlam!showSettings", True)
            Globals.ThisAddIn.utilities.CodeButtonSet(Nothing)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Splits "book!macro", works out which file of the .xla/.xlam pair is open, points the call at
    ''' the open one and invokes Application.Run with up to five arguments. It returns Nothing when
    ''' the book is missing and OpenMacroFileIfMissing is False, or when more than five arguments
    ''' remain. After a failure it returns False and reports the error in a message box that names
    ''' callerIdForErrorMessage. A name without "!" skips the lookup and goes straight to Run.
    ''' </summary>
    Private Function runExcelMacro(ByVal procedurename As String, Optional ByVal OpenMacroFileIfMissing As Boolean = False, Optional ByVal argvalues As List(Of Object) = Nothing, Optional ByVal callerIdForErrorMessage As String = "") As Object
        Dim result As Object
        Dim pos As Integer
        Dim wbName As String = ""
        Dim wb4macroName As String = ""
        Dim wbLoaded As Boolean = False
        Dim wb4macroLoaded As Boolean = False
        'Zuerst Dateinamen in Datei und Makroname aufteilen:
        Try
            ' For example, "wm.xla!showSettings" gives wbName "wm.xla".
            pos = InStr(procedurename, "!")
            If pos > 0 Then
                wbName = Left(procedurename, pos - 1)
                wb4macroName = ""

                Try
                    Dim xlActive As Boolean = False
                    'Erster Versuch, das Makro aus der ausdrücklich angegebenen Datei auszuführen
                    Select Case Path.GetExtension(LCase(wbName))
                        Case ".xla"
                            wb4macroName = Path.GetFileNameWithoutExtension(LCase(wbName)) & ".xlam"
                            Try
                                Dim wbCheck As Excel.Workbook = Globals.ThisAddIn.Application.Workbooks(wb4macroName)
                                wb4macroLoaded = True
                                xlActive = True
                            Catch ex As Exception
                                xlActive = False
                            End Try
                    End Select


                    ' If the twin was found, the named book is not looked up at all; otherwise a
                    ' missing named book throws into the catch below.
                    If Not xlActive Then
                        Dim wbCheck As Excel.Workbook = Globals.ThisAddIn.Application.Workbooks(wbName)
                        wbLoaded = True
                    End If

                Catch ex As Exception
                    wbLoaded = False
                    ' The catch computes the twin in both directions: ".xla" becomes ".xlam" and
                    ' ".xlam" becomes ".xla". Other extensions have no twin, so only the named
                    ' book can count.
                    Select Case Path.GetExtension(LCase(wbName))
                        Case ".xla" : wb4macroName = Path.GetFileNameWithoutExtension(LCase(wbName)) & ".xlam"
                        Case ".xlam" : wb4macroName = Path.GetFileNameWithoutExtension(LCase(wbName)) & ".xla"
                    End Select
                    Try

                        Dim wbCheck As Excel.Workbook = Globals.ThisAddIn.Application.Workbooks(wb4macroName)
                        wb4macroLoaded = True
                    Catch ex2 As Exception
                        wb4macroLoaded = False
                    End Try


                End Try

                ' When neither book is open and OpenMacroFileIfMissing is set, WMRun.exe is
                ' started with the book name plus " -s", and the Run below is still attempted.
                ' Without the flag the function leaves here and returns Nothing.
                If Not (wbLoaded Or wb4macroLoaded) Then
                    Try
                        If OpenMacroFileIfMissing Then
                            WMMain.Basics.shellExecute("wmrun.exe", wbName & " -s", Nothing)
                        Else
                            ' delegiere an standardverfahren
                            Exit Function
                        End If

                    Catch ex As Exception

                    End Try
                End If
            End If
        Catch ex As Exception

        End Try


        ' Nothing is replaced by an empty list, so the Count dispatch below always has a list.
        If argvalues Is Nothing Then
            argvalues = New List(Of Object)
        ElseIf argvalues.Count > 0 Then 'clean list from nothing

            For Each argval In argvalues
                If argval Is Nothing Then
                    argvalues.Remove(argval)
                End If
            Next
        End If

        Try
            ' The call is redirected only when the twin is open and the named book is not. For
            ' example, "wm.xla!showSettings" becomes "wm.xlam!showsettings"; the whole name is
            ' lower-cased by this step.
            If wb4macroLoaded = True And wbLoaded = False Then procedurename = Replace(LCase(procedurename), LCase(wbName), LCase(wb4macroName))

            ' Application.Run takes its arguments positionally, so each count needs its own call.
            ' With six or more arguments no case matches, result stays Nothing, and Nothing is
            ' returned.
            Select Case argvalues.Count
                Case 0
                    result = Globals.ThisAddIn.Application.Run(procedurename)
                Case 1
                    result = Globals.ThisAddIn.Application.Run(procedurename, argvalues.Item(0))
                Case 2
                    result = Globals.ThisAddIn.Application.Run(procedurename, argvalues.Item(0), argvalues.Item(1))
                Case 3
                    result = Globals.ThisAddIn.Application.Run(procedurename, argvalues.Item(0), argvalues.Item(1), argvalues.Item(2))
                Case 4
                    result = Globals.ThisAddIn.Application.Run(procedurename, argvalues.Item(0), argvalues.Item(1), argvalues.Item(2), argvalues.Item(3))
                Case 5
                    result = Globals.ThisAddIn.Application.Run(procedurename, argvalues.Item(0), argvalues.Item(1), argvalues.Item(2), argvalues.Item(3), argvalues.Item(4))
            End Select
            Return result

        Catch ex As Exception
            ' Builds the argument text for the message. Strings appear in double quotes, and other
            ' values appear as the value followed by the type name in parentheses, so the
            ' arguments "a" and 5 give ("a", 5(Integer)).
            Dim strArguList As String
            Try
                strArguList = String.Empty
                For Each arg As Object In argvalues
                    If strArguList <> String.Empty Then strArguList = strArguList & ", "
                    If TypeName(arg) = "String" Then
                        strArguList = strArguList & String.Format("""{0}""", arg.ToString)
                    Else
                        strArguList = strArguList & String.Format("{1}({0})", TypeName(arg), arg.ToString)
                    End If
                Next
            Catch ex2 As Exception
                strArguList = String.Empty
            End Try
            Dim errorTitle As String = String.Empty
            Try

                strArguList = "(" & strArguList & ")"
                ' GetCurrentMethod.Name yields this method's own name, so the title reads "Fehler
                ' in runExcelMacro (.NET)". The Finally block builds the title even if reading the
                ' name throws.
                errorTitle = System.Reflection.MethodBase.GetCurrentMethod.Name
            Catch ex2 As Exception
            Finally
                errorTitle = "Fehler in " & errorTitle & " (.NET)"
            End Try

            MsgBox(String.Format("Die folgende Prozedur konnte nicht ausgeführt werden:" & vbCrLf & "{1}" & vbCrLf & vbCrLf & "Aufruf durch das Ribbon-Control '{0}'" & vbCrLf _
                                 & vbCrLf & "Fehlerbeschreibung:" & vbCrLf & "{2}", callerIdForErrorMessage, procedurename & strArguList, ex.Message), MsgBoxStyle.Critical, errorTitle)

            ' False marks a failure. codeShort ignores Boolean results, so a failed macro call
            ' leaves its default in place.
            Return False
        End Try

    End Function

    Public Sub ButtonOnActionExecute(ByVal control As IRibbonControl)
        ' The tag is handed as-is to shellExecute as the file or command, with no arguments.
        WMMain.Basics.shellExecute(control.Tag, Nothing, Nothing)
    End Sub

    Public Sub ButtonMatDB(ByVal control As IRibbonControl)
        Dim matData As New WMMain.c_Materials
        matData.showMaterialData()
    End Sub

    ''' <summary>
    ''' dispatch Prozedur auswählen und Ausführen
    ''' </summary>
    Public Sub ButtonOnActionVBA(ByVal control As IRibbonControl)
        ' The tag has the form "procedure" or "procedure(arg,arg)". The text in parentheses
        ' becomes a typed argument list via argSplit.
        Dim procedureName As String = String.Empty
        Dim argList As New List(Of Object)
        Try
            Dim openPos As Integer
            Dim closePos As Integer
            Dim arg As String
            ' The first "(" and the first ")" delimit the argument text. For example,
            ' wm.xlam!foo(1,"a,b",2.5) gives procedure "wm.xlam!foo" and the arguments 1, "a,b"
            ' and 2.5. If either parenthesis is missing, the whole tag is the procedure name.
            openPos = InStr(control.Tag, "(")
            closePos = InStr(control.Tag, ")")
            If openPos > 0 And closePos > 0 Then

                procedureName = Left(control.Tag, openPos - 1)
                arg = Mid(control.Tag, openPos + 1, closePos - openPos - 1)
                argList = argSplit(arg)
            Else
                procedureName = control.Tag
            End If

            Dim ActionTaken As Boolean = False
            'Sondeverfahren: Standardmenüvorgaben und weitere ini Dateien wiederherstellen
            If argList.Count > 0 AndAlso procedureName = "menuAction" Then
                Select Case argList.Item(0)
                    Case "<home>" 'Defaultvorgaben wiederherstellen -> Kopie von "BenHome" Arbeitsmappe laden
                        Try
                            Dim utilities As New AddInUtilities
                            Dim strAppId As String = "bEN"
                            Try
                                ' appId is read late bound through CObj. A workbook without that
                                ' member throws, keeps the default "bEN", and so gets
                                ' ben_start.xlsm.
                                strAppId = CObj(Globals.ThisAddIn.Application.ActiveWorkbook).appId
                            Catch ex As Exception
                            End Try

                            Select Case strAppId
                                Case ".benbsp", ".benbbs"
                                    utilities.openWorkbook("ben_bsp.xlsm")
                                Case ".benklh"
                                    utilities.openWorkbook("tornerex_start.xlsm")
                                Case Else
                                    utilities.openWorkbook("ben_start.xlsm")
                            End Select

                            ActionTaken = True
                        Catch ex As Exception
                            ActionTaken = False
                        End Try
                        ' If opening the start workbook fails, the same argument list is sent to
                        ' wm.xlam!menuactionrun instead.
                        If Not ActionTaken Then procedureName = "wm.xlam!menuactionrun"
                    Case "<wbhome>"
                        Try
                            Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets(1).activate
                        Catch ex As Exception
                        End Try
                        ' ActionTaken is set even when activating the first sheet fails, so
                        ' "<wbhome>" never reaches a macro.
                        ActionTaken = True
                End Select
            End If
            If ActionTaken = False Then
                ' control.Id names the button in runExcelMacro's error message, and True lets it
                ' start the core add-in when it is missing.
                runExcelMacro(procedureName, True, argList, control.Id)
            End If
        Catch ex As Exception
        End Try
        Return

    End Sub


    ''' <summary>
    ''' parses argstr into nested list
    ''' </summary>
    Public Function argSplit(ByVal argStr As String) As List(Of Object)
        Dim args As New List(Of Object)
        ' The pattern matches runs of characters that are either a whole quoted segment or any
        ' single non-comma character, so commas inside quotes stay within the item. An empty item
        ' between two commas matches nothing and is dropped. Example: 1,"a,b",2.5 gives the three
        ' items 1, "a,b" and 2.5, with the quotes still on the middle one.
        Dim itemMatches As MatchCollection = Regex.Matches(argStr, "(""[^""]*""|[^,])+")
        Dim itemMatch As Match
        Dim items As New List(Of String)
        For Each itemMatch In itemMatches
            items.Add(itemMatch.Value)
        Next

        For Each item As String In items
            ' Quotes are removed only when they are the item's first and last characters, so
            ' spaces around a quoted item keep its quotes.
            If Left(item, 1) = """" And Right(item, 1) = """" Then
                item = Mid(item, 2, Len(item) - 2)
            End If

            ' Numeric text without "." becomes an Integer and numeric text with "." becomes a
            ' Single, both parsed with the invariant format: "12" gives 12 and "2.5" gives 2.5. A
            ' quoted "42" also becomes the Integer 42, because its quotes are already gone. Text
            ' that passes IsNumeric but fails the parse, such as "1e3" or "99999999999", is kept
            ' as a string.
            If IsNumeric(item) Then
                Try
                    If InStr(item, ".") = 0 Then
                        args.Add(Int32.Parse(item, System.Globalization.CultureInfo.InvariantCulture.NumberFormat))
                    Else
                        args.Add(Single.Parse(item, System.Globalization.CultureInfo.InvariantCulture.NumberFormat))
                    End If
                    Continue For
                Catch ex As Exception

                End Try
            End If
            args.Add(item)
        Next
        Return args

    End Function

    ''' <summary>
    ''' Tags come from getFileSectionMenuContent: either "Range:" followed by an external address,
    ''' or "Worksheet:" followed by a sheet name.
    ''' </summary>
    Public Sub Button_SelectRangeFromTag(ByVal control As IRibbonControl)
        Dim tag As String = String.Empty
        Try
            tag = control.Tag
        Catch ex As Exception

        End Try
        If InStr(tag, "Range:") = 1 Then
            ' Mid from 7 removes the six characters of "Range:".
            tag = Mid(tag, 7)
            Try
                Dim xlApp As Excel.Application = Globals.ThisAddIn.Application
                Try
                    ' The address includes the workbook, so the workbook (the range's
                    ' Parent.Parent) is activated first, then the sheet, then the range, because
                    ' Range.Activate requires its sheet to be active. A failure to activate the
                    ' workbook is ignored; a failure on the sheet or the range shows the message.
                    xlApp.Range(tag).Parent.parent.Activate()
                Catch ex As Exception

                End Try
                xlApp.Range(tag).Parent.Activate()
                xlApp.Range(tag).Activate()
                xlApp = Nothing
            Catch ex As Exception
                MsgBox("Gewünschter Abschnitt kann nicht angesprungen werden." & vbCrLf & control.Tag)
            End Try
        ElseIf InStr(tag, "Worksheet:") = 1 Then
            ' Mid from 11 removes the ten characters of "Worksheet:". The sheet is looked up in
            ' the active workbook only.
            tag = Mid(tag, 11)
            Try
                Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets(tag).activate
            Catch ex As Exception
                MsgBox("Gewünschtes Blatt kann nicht ausgewählt werden." & vbCrLf & control.Tag)
            End Try
        End If
    End Sub

    Public Sub Ext_Reg_Click(ByVal control As IRibbonControl)
        Dim oReg As New c_WMReg
        Dim tmpAppId As String = ".ben"
        Try
            ' appId is read late bound. Any failure, including a workbook without that member,
            ' leaves ".ben".
            tmpAppId = CObj(Globals.ThisAddIn.Application.ActiveWorkbook).appId
        Catch ex As Exception
            tmpAppId = ".ben"
        End Try
        oReg.appId = tmpAppId
        oReg.userInterface(True)
    End Sub


    Public Function Ext_CodeButton_getLabel(ByVal control As IRibbonControl) As String
        ' Passing reset True makes every label request discard the cached code and ask the macro
        ' again. Ext_CodeButton_getImage reads the cached value without resetting it.
        Return codeShort("AT", True)
    End Function

    ''' <summary>
    ''' Cached in Globals.ThisAddIn.codeShort, and reset clears it so the macro is asked again.
    ''' The macro gets (True, True) and is not allowed to start the core add-in. If the core is
    ''' not open, runExcelMacro returns Nothing, which compares equal to "" and leaves the
    ''' default; if the macro fails, it returns False, which leaves the default too.
    ''' </summary>
    Public ReadOnly Property codeShort(Optional ByVal codeShortDefault As String = "AT", Optional ByVal reset As Boolean = False) As String
        Get
            If reset Then
                Globals.ThisAddIn.codeShort = Nothing
            End If
            If Globals.ThisAddIn.codeShort Is Nothing Then
                Globals.ThisAddIn.codeShort = codeShortDefault
                Try
                    Dim args As New List(Of Object)
                    args.Add(True)
                    '' == button erzwungen
                    args.Add(True)
                    Dim code As Object = runExcelMacro("wm.xlam!codeName", False, args)
                    ' A non-Boolean result, normally a string, replaces the default. An empty
                    ' result falls back to the default on the next line.
                    If Not TypeOf code Is Boolean Then Globals.ThisAddIn.codeShort = code
                    If Globals.ThisAddIn.codeShort = "" Then
                        Globals.ThisAddIn.codeShort = codeShortDefault
                    End If
                Catch ex As Exception
                    Globals.ThisAddIn.codeShort = codeShortDefault
                End Try
            End If
            Return Globals.ThisAddIn.codeShort
        End Get
    End Property
#End Region

#Region "Update, Versionen prüfen"

    Public Function Ext_VersionLabel_getLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Return ""
    End Function

    Public Function Ext_VcheckBtn_getLabel(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Try
            ' Any exception while reading the version fields gives the "nicht online abgeglichen"
            ' label instead.
            If Globals.ThisAddIn.foundNewer Then
                Return String.Format("Neue Version {0} verfügbar", Globals.ThisAddIn.newerVersion)
            Else
                Return String.Format("Version {0} aktuell", Globals.ThisAddIn.currentVersion)
            End If

        Catch ex As Exception
            Return "Version nicht online abgeglichen"
        End Try

    End Function

    Public Function Ext_VcheckBtn_getVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function

    Public Sub Ext_VcheckBtn_OnAction(ByVal control As Microsoft.Office.Core.IRibbonControl)
        If Globals.ThisAddIn.foundNewer Then
            Try
                ' Process.Start with a URL opens it in the system's default handler. If that
                ' throws, the URL is shown in a message box so it can still be copied.
                Process.Start(Globals.ThisAddIn.downloadURL)
            Catch ex As Exception
                MsgBox(Globals.ThisAddIn.downloadURL, MsgBoxStyle.OkOnly, "URL Öffnen")
            End Try
        Else
            ' A True result invalidates the ribbon, so the label switches to the newer version and
            ' the next click opens the download; a False result reports that the version is
            ' current.
            If Globals.ThisAddIn.checkVersion(True) Then
                Globals.ThisAddIn.myRibbon.Invalidate()
            Else
                MsgBox("Ihre Version ist auf dem letzten Stand.", MsgBoxStyle.Information, "Version geprüft")
            End If
        End If
    End Sub

#End Region

    Public Function Ext_CodeButton_getImage(ByVal control As IRibbonControl) As System.Drawing.Bitmap
        Try
            ' The resource name is the lower-cased code followed by "32", so "AT" gives "at32".
            ' codeShort is called here with default arguments, so it uses the cached value or
            ' fills the cache with "AT". The olympics32 image is used only when the lookup throws.
            Return My.Resources.ResourceManager.GetObject(LCase(codeShort) & "32")
        Catch ex As Exception
            Return My.Resources.olympics32
        End Try
    End Function

    Public Function getContextMenuLoadVisible(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Return True
    End Function

    Public Function getContextMenuLoadContent(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        Dim menuString As String = String.Empty
        menuString = menuString & Me.XMLMenuStartTag()
        ' A fixed menu with a single placeholder button. Its tag "Command" reaches ButtonModules'
        ' final branch, where it is opened as a workbook name.
        menuString = menuString & Me.XMLButtonTag("Button", "Command", "Beschreibung", "id_xxxx", "ButtonModules")
        menuString = menuString & "</menu>"
        Return menuString

    End Function

    ''' <summary>
    ''' Builds a dynamic menu from the package text returned by menustring. Lines in a [Module]
    ''' section become separators, submenus or buttons, and each button's command becomes its tag
    ''' for ButtonModules.
    ''' </summary>
    Public Function getMenModulesContent(ByVal control As IRibbonControl) As String

        Dim menuString As String = String.Empty

        'wm-paket.bas laden
        Dim oPkg As New WMMain.c_WMPackage
        Dim menuModule As Boolean = False
        Dim strModuleInfoSource As String = oPkg.menustring()
        Dim modLevel As Integer = 0
        Dim ModCaption As String = String.Empty
        Dim ModCommand As String = String.Empty
        Dim ModIconType As Integer = 0
        Dim ModIconSource As String = String.Empty
        Dim NewSubmenuOpen As Boolean
        Dim subMenuCounter As Integer = 1
        Dim sepCounter As Integer = 1
        Dim btnCounter As Integer = 1
        Dim hashCounter As Integer = 1

        menuString = menuString & Me.XMLMenuStartTag
        'Parse menuString
        For Each ln As String In Split(strModuleInfoSource, vbNewLine)
            ' Lines starting with an apostrophe after trimming are comments and are skipped in
            ' every section.
            If Trim(ln).StartsWith("'") Then Continue For
            ' Section headers are tested at column one and case-insensitively. [Module] starts the
            ' menu section, [pkg:...] leaves the state unchanged, and any other "[" ends the
            ' section. A menu line with "[" in column one is therefore read as a header, so
            ' entries in the section need a leading tab.
            If LCase(Left(ln, Len("[Module]"))) = LCase("[Module]") Then
                menuModule = True
            ElseIf LCase(Left(ln, Len("[pkg:"))) = LCase("[pkg:") Then
            ElseIf LCase(Left(ln, Len("["))) = LCase("[") Then
                menuModule = False
            ElseIf menuModule Then
                Select Case True
                    ' parseMenuLine fills caption and command by reference and returns True for
                    ' lines without a bracketed caption, which become separators. Select Case True
                    ' takes the first case that is true, so the later cases see the values this
                    ' call just set.
                    Case Me.parseMenuLine(ln, modLevel, ModCaption, ModCommand, ModIconType, ModIconSource)
                        menuString = menuString & String.Format("<menuSeparator id=""mensep_{0}"" />", sepCounter)
                        sepCounter = sepCounter + 1
                    ' A caption without a command opens a submenu, and any open submenu is closed
                    ' first, so submenus are never nested inside each other.
                    Case ModCommand = String.Empty
                        If NewSubmenuOpen Then
                            'Conditional statement if true submenu is automatically closed before new one begins
                            menuString = menuString & "</menu>"
                            NewSubmenuOpen = False
                        End If
                        ModCaption = Me.replaceHashByCounter(ModCaption, hashCounter)
                        ' The first submenu gets id mod_1, and the counter moves to 2, so its
                        ' buttons become mod_2_1, mod_2_2 and so on. Buttons before any submenu
                        ' get mod_1_1 and onward. Each group of buttons therefore uses a counter
                        ' value that no other group uses.
                        menuString = menuString & Me.XMLSubMenuStartTag(ModCaption, "Beschreibung", String.Format("mod_{0}", subMenuCounter))
                        NewSubmenuOpen = True
                        subMenuCounter = subMenuCounter + 1
                        btnCounter = 1
                    Case Else
                        ModCaption = Me.replaceHashByCounter(ModCaption, hashCounter)
                        ' For example, a line made of a tab, "[Rechner]" and "RUN wm_execute
                        ' calc.exe" becomes a button labelled Rechner with the tag "RUN wm_execute
                        ' calc.exe".
                        menuString = menuString & Me.XMLButtonTag(ModCaption, ModCommand, "Beschreibung", String.Format("mod_{0}_{1}", subMenuCounter, btnCounter), "ButtonModules")
                        btnCounter = btnCounter + 1
                End Select
            End If
        Next

        If NewSubmenuOpen Then
            'Conditional statement if true submenu is automatically closed before new one begins
            menuString = menuString & "</menu>"
            NewSubmenuOpen = False
        End If

        menuString = menuString & "</menu>"
        Return menuString
    End Function

    ''' <summary>
    ''' Replaces only the first "#". The counter is ByRef and shared across the whole menu: "Modul
    ''' #" with counter 3 becomes "Modul 3", and the next caption containing "#" gets 4.
    ''' </summary>
    Private Function replaceHashByCounter(ByVal caption As String, ByRef counter As Integer) As String
        Dim rval As String
        Dim hashpos As Integer
        hashpos = InStr(caption, "#")
        If hashpos > 0 Then
            rval = Left(caption, hashpos - 1) & counter.ToString & Mid(caption, hashpos + 1)
            counter = counter + 1
        Else
            rval = caption
        End If
        Return rval
    End Function

    ''' <summary>
    ''' The prefix test is case-insensitive, and the text is split at the first comma, so the
    ''' default may itself contain commas. With ml as shown returning its default, "ML:x,Hallo"
    ''' gives "Hallo", while "ML:x" gets an empty lookup and stays "ML:x".
    ''' </summary>
    Private Function MLTag(ByVal mlText As String) As String
        If UCase(Left(mlText, 3)) <> "ML:" Then
            Return mlText
        Else
            Dim pos As Integer
            Dim result As String
            Dim restString As String = Mid(mlText, 4)

            pos = InStr(restString, ",")
            If pos > 0 Then
                result = ml(Left(restString, pos - 1), Mid(restString, pos + 1))
            Else
                restString = ml(restString)
                result = IIf(restString = "", mlText, restString)
            End If
            Return result
        End If
    End Function

    ''' <summary>
    ''' ml mockup
    ''' </summary>
    Private Function ml(ByVal key As String, Optional ByVal defaultString As String = "") As Object
        Return defaultString
    End Function


    ''' <summary>
    ''' Returns True only for lines without a bracketed caption, which the caller turns into
    ''' separators. Otherwise it fills level, caption, command and the icon fields by reference and
    ''' returns False; it also returns False after an exception.
    ''' </summary>
    Private Function parseMenuLine(ByVal rline As String, ByRef level As Integer, ByRef Caption As String, ByRef command As String, ByRef iconType As Integer, ByRef iconSource As String) As Boolean
        Try
            iconType = 0
            iconSource = ""
            Dim posStart As Integer 'Zeichen "["
            Dim posend As Integer 'Zeichen "]"

            posStart = InStr(1, rline, "[")
            posend = InStr((posStart + 1), rline, "]")

            If posStart > 0 And posend > posStart Then
                Dim pos As Integer
                Dim tabParts() As String
                Dim strIconSourcePath As String
                tabParts = Split(Left(rline, posStart), vbTab) 'Leerzeichen ersetzen durch Tab!!
                ' The level is the number of tabs before the first "[". For example, two tabs
                ' followed by "[X]" give Left = two tabs plus "[", which splits into 3 parts, so
                ' the level is 2. Spaces do not count.
                level = UBound(tabParts) - LBound(tabParts) 'level = 0 if no tab (1 if 1 tab)
                If level = -1 Then level = 0 'tolerant für fälle wo zB. der lvl mit leerzeichen

                ' The caption is the text between the first "[" and the next "]", and it is then
                ' passed through MLTag.
                Caption = Mid(rline, posStart + 1, posend - posStart - 1)
                Caption = Me.MLTag(Caption)
                command = Trim(Mid(rline, posend + 1))

                posStart = InStr(1, command, "[")
                posend = InStr((posStart + 1), command, "]")
                ' ".BMP" is searched in the upper-cased command from just after the icon's "[".
                pos = InStr((posStart + 1), UCase(command), ".BMP")
                If posStart > 0 And posend > posStart Then
                    strIconSourcePath = UCase(Mid(command, posStart + 1, posend - posStart - 1))
                    'verschiedene Möglichkeiten: 
                    '1) [BMP]:C:\laufwerk....
                    '2) [BMP]:Win\11.bmp
                    '3) [BMP]:Win\Command.bmp
                    '4) [BMP]:Win\Doks\workd.bmp
                    '5) [DOC]:Win\myFile.doc
                    '6) [WM]:Win\wm.bmp
                    If pos > 0 Then
                        ' Any ".BMP" gives type 3, with the upper-cased bracket text as the
                        ' source. Otherwise an "XL" prefix gives type 1 and a "WM" prefix gives
                        ' type 2, with those two characters dropped: "[XLSave] doSave" gives type
                        ' 1 and source "SAVE". Any other prefix keeps type 0.
                        iconType = 3
                        iconSource = strIconSourcePath
                    Else
                        Select Case Left(strIconSourcePath, 2)
                            Case "XL"
                                iconType = 1
                                iconSource = Mid(strIconSourcePath, 3)
                            Case "WM"
                                iconType = 2
                                iconSource = Mid(strIconSourcePath, 3)
                        End Select
                    End If


                    ' The command keeps only the text after the icon bracket, untrimmed, so the
                    ' example above leaves " doSave".
                    command = Mid(command, posend + 1)
                End If
                Return False
            Else
                ' Clears the ByRef outputs so the caller does not keep the previous line's caption
                ' and command.
                Caption = ""
                command = ""
                'kein menüeintrag - mglw eine Leerzeile
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function


    Private Function XMLMenuStartTag() As String
        ' Dynamic menu content is a <menu> element in the customUI namespace: 2006 for version
        ' 12 and 2009 otherwise, including when the version cannot be read (xlVersion 0). Version
        ' 11 gets no start tag.
        Dim xlVersion As Long = 0
        ' Read by getMenModulesContent, getContextMenuLoadContent and getFileSectionMenuContent,
        ' which close the returned element with their own "</menu>".
        Dim rString As String = String.Empty
        Try
            'Version abhängig machen
            xlVersion = Val(Globals.ThisAddIn.Application.Version)
        Catch ex As Exception

        End Try

        Select Case xlVersion
            Case 11
                rString = rString & ""
            Case 12
                rString = rString & "<menu xmlns=""http://schemas.microsoft.com/office/2006/01/customui"" >"
            Case Else
                rString = rString & "<menu xmlns=""http://schemas.microsoft.com/office/2009/07/customui"" >"
        End Select
        Return rString
    End Function

    Private Function XMLSubMenuStartTag(ByVal caption As String, ByVal description As String, ByVal id As String) As String

        ' Caption and description go through SecurityElement.Escape, which escapes &, <, >, quotes
        ' and apostrophes. The id is inserted unescaped, so it must already be XML-safe.
        Return String.Format("<menu label =""{0}"" description =""{1}"" " & _
                            " id =""{2}"" >", _
                            SecurityElement.Escape(caption), _
                            SecurityElement.Escape(description), _
                            id)
    End Function

    Private Function XMLButtonTag(ByVal caption As String, ByVal tag As String, ByVal description As String, ByVal id As String, ByVal onAction As String) As String
        ' Caption, tag and description are escaped; onAction and id are inserted as given.
        Return String.Format("<button label =""{0}"" tag =""{1}"" description =""{2}"" onAction =""{3}"" enabled =""true"" id =""{4}"" showLabel =""true"" visible =""true""/>", _
                             SecurityElement.Escape(caption), _
                             SecurityElement.Escape(tag), _
                             SecurityElement.Escape(description), onAction, id)
    End Function


    Public Function getLabelById(ByVal control As IRibbonControl) As String
        Try
            Dim ribbonController As System.Resources.ResourceManager = My.Resources.WMRibbon.ResourceManager
            ' The resource key is the control id plus "_label", so "Prj_Load" gives
            ' "Prj_Load_label". A missing key makes GetString return Nothing, which VB compares
            ' equal to "", so an empty label is returned. "???" appears only when an exception is
            ' thrown.
            Dim resName As String = control.Id & "_label"
            Dim result As String = ribbonController.GetString(resName)
            If result <> "" Then
                Return result
            End If
            Return ""
        Catch ex As Exception
            Return "???"
        End Try
    End Function


    ''' <summary>
    ''' Lists the sheets of the active sheet's workbook that share its ws_group. A sheet becomes a
    ''' jump button, or, when names starting with "_a_" point into it, a submenu of jump buttons to
    ''' those ranges. The tags feed Button_SelectRangeFromTag.
    ''' </summary>
    Public Function getFileSectionMenuContent(ByVal control As IRibbonControl) As String
        Dim menuString As String = String.Empty
        Dim sectFound As Integer = 0
        Dim lastShown As Object = Nothing
        Dim ws_group As String = String.Empty
        Dim SectNames As New List(Of String)
        menuString = XMLMenuStartTag()
        Try
            lastShown = Globals.ThisAddIn.Application.ActiveSheet
            ' ws_group is read late bound. A sheet without it throws, ws_group stays empty, and
            ' the menu holds only the placeholder button.
            ws_group = lastShown.ws_group
        Catch ex As Exception

        End Try


        If ws_group <> "" Then
            For Each ws As Object In lastShown.Parent.Sheets
                SectNames.Clear()
                Dim sheet_group As String = String.Empty
                Try
                    sheet_group = ""
                    sheet_group = ws.ws_group

                Catch ex As Exception
                End Try
                Try

                    ' Only visible sheets in the same group are listed. An error on one sheet
                    ' skips that sheet, and the loop goes on.
                    If ws.visible = Excel.XlSheetVisibility.xlSheetVisible AndAlso sheet_group = ws_group Then
                        ' Pass 0 reads the sheet's names and pass 1 the workbook's names. A name
                        ' is kept only when its range lies on this sheet; a name whose
                        ' RefersToRange throws, for example one holding a constant, is skipped.
                        For loopCount As Integer = 0 To 1
                            Dim baseObject As Object
                            If loopCount = 0 Then
                                baseObject = ws
                            Else
                                baseObject = ws.Parent
                            End If

                            For Each nm As Object In baseObject.names
                                If Left(LCase(nm.name), 3) = "_a_" Then
                                    Try
                                        If (nm.RefersToRange.Parent) Is ws Then SectNames.Add(nm.name)

                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                        Next
                        Dim ptype As Integer
                        Try
                            ptype = ws.ws_ptype
                        Catch ex As Exception
                        End Try
                        Dim tmpCaption As String = ""
                        Try
                            ' The caption comes from ws_caption, falls back to the sheet name, and
                            ' is then passed through MLTag.
                            tmpCaption = ws.ws_caption
                        Catch ex As Exception
                            tmpCaption = ws.name
                        End Try

                        ' ws.index keeps the ids distinct across sheets, for example WS_3.
                        Dim SubMenuName As String = "WS_" & ws.index

                        tmpCaption = MLTag(tmpCaption)
                        If SectNames.Count = 0 Then
                            Dim tag As String = ""
                            Try
                                tag = "Worksheet:" & ws.name
                            Catch ex As Exception

                            End Try
                            menuString = menuString & Me.XMLButtonTag(tmpCaption, tag, "Beschreibung", "subButton_" & SubMenuName & "_" & Format(0, "00"), "Button_SelectRangeFromTag")
                            sectFound = sectFound + 1
                        Else
                            menuString = menuString & XMLSubMenuStartTag(tmpCaption, "sub_" & SubMenuName, "SubMen" & SubMenuName)
                            For i As Integer = 0 To SectNames.Count - 1
                                Dim tmpNameObj As Object
                                Try
                                    ' The name object is looked up on the sheet, then on the
                                    ' workbook, then on the Excel application. If all three
                                    ' lookups fail, the caption falls back below.
                                    tmpNameObj = ws.names(SectNames(i))
                                Catch ex As Exception
                                    Try
                                        tmpNameObj = ws.Parent.names(SectNames(i))
                                    Catch ex2 As Exception
                                        Try
                                            tmpNameObj = ws.Parent.Parent.names(SectNames(i))

                                        Catch ex3 As Exception

                                        End Try

                                    End Try
                                End Try

                                Dim Caption As String = ""
                                Try
                                    ' The caption is the range's displayed text, else the text of
                                    ' the cell to its right. If reading throws, the caption is
                                    ' "Abschnitt" with the name from its fifth character and
                                    ' underscores turned into dots, so "_a_S1_2" gives "Abschnitt
                                    ' 1.2".
                                    Caption = tmpNameObj.RefersToRange.text
                                    If Caption = "" Then
                                        Caption = tmpNameObj.RefersToRange.offset(0, 1).text
                                    End If
                                Catch ex As Exception
                                    Caption = "Abschnitt " & Replace(SectNames(i).Substring(4), "_", ".")
                                End Try


                                Dim tag As String
                                Try
                                    ' Address with its fourth argument True yields an external
                                    ' reference that includes the workbook and sheet, which
                                    ' Button_SelectRangeFromTag activates in turn.
                                    tag = "Range:" & tmpNameObj.RefersToRange.Address(, , , True)
                                Catch ex As Exception
                                End Try

                                ' Format(i, "00") gives the id suffixes 00, 01 and so on.
                                menuString = menuString & Me.XMLButtonTag(Caption, tag, "Beschreibung", "subButton_" & SubMenuName & "_" & Format(i, "00"), "Button_SelectRangeFromTag")
                                sectFound = sectFound + 1
                            Next
                            menuString = menuString & "</menu>"
                        End If

                    End If
                Catch ex As Exception

                End Try
            Next
        End If

        ' If no section found, create a non-working button object
        If sectFound = 0 Then
            menuString = menuString & String.Format("<button label =""{0}"" description =""{1}"" enabled =""true"" id =""subButton_{2}"" showLabel =""true"" visible =""true""/>", "Kein Abschnitt definiert", "Beschreibung", "NoSectionDefined")
        End If
        ' Close MenuTag
        menuString = menuString & "</menu>"
        Return menuString

    End Function


    ''' <summary>
    ''' Projektbasis Steuerung - Get Item Count
    ''' </summary>
    Public Function PrjDrop_GetItemCount(ByVal control As IRibbonControl) As Integer
        Try
            If Globals.ThisAddIn.projectList Is Nothing Then
                Return 0
            Else
                Try
                    ' GetLength(0) is the length of the first dimension. A failure there gives 0;
                    ' a failure in the outer test shows a message, after which the function
                    ' returns the Integer default 0.
                    Return Globals.ThisAddIn.projectList.GetLength(0)
                Catch ex As Exception
                    Return 0
                End Try
            End If
        Catch ex As Exception
            MsgBox(String.Format("Fehler: {0}", ex.Message), MsgBoxStyle.Critical, "Fehler beim Einlesen der Projekte")
        End Try
    End Function

    Public Sub Prj_Brose_Click(ByVal control As IRibbonControl)
        ' The project directory is opened through shellExecute.
        WMMain.Basics.shellExecute(Globals.ThisAddIn.oProjects.projectDirectory(Nothing), Nothing, Nothing)
    End Sub


    Public Sub Prj_ButtonNew(ByVal control As IRibbonControl)
        Dim result As DialogResult = Globals.ThisAddIn.oProjects.showProjectNewForm()
        ' Only OK refreshes: the whole ribbon is invalidated and the macro rebuilds the context
        ' menu, receiving False.
        If result = DialogResult.OK Then
            Globals.ThisAddIn.myRibbon.Invalidate()
            Try
                Dim args As New List(Of Object)
                args.Add(False)
                runExcelMacro("wm.xlam!wmst_UpdateContextMenu", True, args)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Projektbasis-Steuerung - Daten laden
    ''' </summary>
    Public Sub Prj_Load_Click(ByVal control As IRibbonControl)
        Const retval As Boolean = True
        Dim oProjects As New WMMain.wm_Projects
        Dim PID As String = String.Empty

        'Legacy WM Addin verfügbar machen.
        Try
            ' Looks up wm.xlam, then wm.xla. If neither is open, WMRun.exe is started with
            ' wm.xlam; the message appears only if starting it throws.
            Dim wbCheck As Excel.Workbook = Globals.ThisAddIn.Application.Workbooks(WM_ADDIN_XLAM)
        Catch ex As Exception
            Try
                Dim wbCheck As Excel.Workbook = Globals.ThisAddIn.Application.Workbooks(WM_ADDIN)
            Catch ex2 As Exception

                Try
                    WMMain.Basics.shellExecute("WMRun.exe", WM_ADDIN_XLAM, Nothing)
                Catch ex3 As Exception
                    MsgBox("Der Programmkern von AlveNo kann nicht geladen werden.", MsgBoxStyle.Exclamation, "Nichts geladen")
                End Try

            End Try

        End Try
        ' PID starts empty, and its value after the dialog is what the load macro receives.
        Dim v_result As Boolean = oProjects.showProjectLoad(PID)
        If v_result = retval Then
            Try
                ' COM errors from Application.Run are told apart by ErrorCode. Other exception
                ' types are not caught here.
                Globals.ThisAddIn.Application.Run("wmprojectLoadFromDOTNET", PID)
            Catch exComH As System.Runtime.InteropServices.COMException
                Select Case exComH.ErrorCode
                    Case -2146827284 'Module nicht geladen
                        MsgBox("Der Programmkern von AlveNo ist noch nicht geladen", MsgBoxStyle.Exclamation, "Nichts geladen")
                    Case -2146788248 'Fehler in Macroablauf
                        MsgBox("Es trat ein Fehler beim Laden auf." & vbCrLf & vbCrLf & exComH.ToString, MsgBoxStyle.Information, "Fehler beim Laden")
                    Case Else
                        MsgBox(exComH.ToString, MsgBoxStyle.Exclamation, "Unbekannter Fehler beim Laden")
                        ' An unknown code is copied to the clipboard in hex. Hex of a negative
                        ' Integer gives eight digits, so -2147352567 becomes "&H80020009".
                        Clipboard.SetText("&H" & Hex(exComH.ErrorCode))
                End Select

            End Try
            ' The ribbon is invalidated after every load attempt that followed a confirmed dialog,
            ' whether Run succeeded or not.
            Globals.ThisAddIn.myRibbon.Invalidate()
        End If
    End Sub

    Public Sub Prj_Save_Click(ByVal control As IRibbonControl)
        Const retval As Boolean = True
        Dim oProjects As New WMMain.wm_Projects
        Dim Pdesc As String
        Dim ExtList As New Dictionary(Of String, String)
        Dim wb As Excel.Workbook = Globals.ThisAddIn.Application.ActiveWorkbook
        Dim ws_lastActive As Object
        Dim PDir As String = String.Empty
        Dim suppressDialog As Boolean

        Try
            suppressDialog = False
            ' The workbook, then its active sheet, may take over the save through a late-bound
            ' wmp_save. VB late binding copies a ByRef argument back, so if either sets it True
            ' the dialog is skipped. If the workbook's call throws, the sheet's call is skipped
            ' too and the dialog follows.
            CObj(wb).wmp_save(suppressDialog)
            If suppressDialog Then Exit Sub
            wb.ActiveSheet.wmp_save(suppressDialog)
            If suppressDialog Then Exit Sub

        Catch ex As Exception

        End Try

        'Aktive Arbeitsmappe aus ws_lastActive an stelle von tbl_wmopt ermitteln
        If (Not isAlveNoWorkbook(wb)) Then
            MsgBox("Aktuell ist keine AlveNo Berechnung aktiv." & vbCrLf & "Bitte wählen Sie eine entsprechende Arbeitsmappe und wiederholen den Vorgang", MsgBoxStyle.Information, "Keine AlveNo Berechnung")
            Exit Sub
        Else
            Try
                Dim PDIR_sub As String = String.Empty
                ws_lastActive = Globals.ThisAddIn.Application.ActiveSheet
                ' The active sheet's ws_group, passed through MLTag, is the default project
                ' folder.
                PDir = MLTag(ws_lastActive.ws_group) 'siehe Excelcallback/context - für Arbeitsmappen die noch nicht initialisiert wurden, müssen die Daten eigenmächtig aus ws_group geholt werden

                Try
                    ' A non-empty "vba_member" value overrides that folder. It is taken from the
                    ' sheet's range, else from the workbook name if that name points to this
                    ' sheet, else from Application.Range; each fallback runs only when the
                    ' previous lookup throws.
                    PDIR_sub = ws_lastActive.range("vba_member").Value
                Catch ex As Exception
                    Try
                        Dim vba_member As Object
                        vba_member = ws_lastActive.parent.names("vba_member")
                        If vba_member.referstorange.parent.name = ws_lastActive.name Then
                            PDIR_sub = vba_member.referstorange.value
                        End If
                    Catch ex2 As Exception
                        Try
                            PDIR_sub = Globals.ThisAddIn.Application.Range("vba_member").Value
                        Catch ex3 As Exception
                            PDIR_sub = ""
                        End Try
                    End Try
                End Try
                If PDIR_sub <> "" Then PDir = PDIR_sub
            Catch ex As Exception

            End Try

        End If

        ' PDir, Pdesc and ExtList go to the save dialog, and Pdesc and ExtList are then passed on
        ' to the save macro.
        Dim v_result As Boolean = oProjects.showProjectSave(PDir, Pdesc, ExtList)
        If v_result = retval Then
            Dim dvals As New List(Of String)
            Dim dkeys As New List(Of String)

            ' Keys and values are copied in the same loop, so index i in both arrays belongs to
            ' the same entry.
            For Each d As String In ExtList.Keys
                dkeys.Add(d)
                dvals.Add(ExtList.Item(d))
            Next

            Try
                Globals.ThisAddIn.Application.Run("wmprojectSaveFromDOTNET", Pdesc, dkeys.ToArray, dvals.ToArray)
                ' The success message appears only after Run returns without an exception.
                MsgBox("Die Daten wurden erfolgreich gespeichert." & vbCrLf & vbCrLf & Pdesc, MsgBoxStyle.Information, "Daten gespeichert")
                Exit Sub
            Catch exComH As System.Runtime.InteropServices.COMException
                Select Case exComH.ErrorCode
                    Case -2146827284 'Module nicht geladen
                        MsgBox("Es ist noch keine AlveNo Arbeitsmappe geladen", MsgBoxStyle.Exclamation, "Nichts gespeichert")
                    Case -2146788248 'Fehler in Macroablauf
                        MsgBox("Es trat ein Fehler beim Speichern auf." & vbCrLf & vbCrLf & exComH.ToString, MsgBoxStyle.Information, "Fehler beim Speichern")
                    Case Else
                        MsgBox(exComH.ToString, MsgBoxStyle.Exclamation, "Unbekannter Fehler beim Speichern")
                        Clipboard.SetText("&H" & Hex(exComH.ErrorCode))
                End Select
            End Try
        End If
    End Sub

    Public Function PrjDrop_GetItemLabel(ByVal control As IRibbonControl, ByVal itemIndex As Integer) As String
        Try
            ' Any failure, such as a missing list or an index out of range, yields the label
            ' "###".
            Return Globals.ThisAddIn.projectList(itemIndex)
        Catch ex As Exception
            Return "###"
        End Try
    End Function

    Public Function PrjDrop_GetSelectedItemIndex(ByVal control As IRibbonControl) As Integer
        Dim result As Integer = 0
        Try
            result = Globals.ThisAddIn.projectIndex
        Catch ex As Exception
            result = 0
        End Try
        Return result
    End Function

    Public Sub PrjDrop_onAction(ByVal control As IRibbonControl, ByVal selectedId As String, ByVal itemIndex As Integer)
        Try
            ' Sets the active project with True and copies its name to the context-menu button
            ' caption. Errors are ignored, and the context-menu macro below runs in every case.
            Globals.ThisAddIn.oProjects.activeProject(True) = Globals.ThisAddIn.projectList(itemIndex)
            Try
                Globals.ThisAddIn.ctxMenu_Button1.Caption = Globals.ThisAddIn.projectList(itemIndex)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
        Try

            Dim args As New List(Of Object)
            args.Add(False)
            runExcelMacro("wm.xlam!wmst_UpdateContextMenu", True, args)
        Catch ex As Exception

        End Try
    End Sub


    Public Function Prj_PDFJoin_GetVisible(ByVal control As IRibbonControl) As Boolean
        Dim pdfapp As Object = Nothing
        ' The control's visibility is the Boolean returned by the existence check.
        Return PDFforge_Exists(pdfapp)
    End Function
#Region "Helper Funktionen"


    ''' <remarks>"ExcelAddIn1.Ribbon2010.xml"</remarks>
    Private Shared Function getResourceText(ByVal resourceName As String) As String
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNames As String() = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            ' The name is compared case-insensitively with each manifest resource name. The first
            ' match is read completely; if nothing matches, Nothing is returned and GetCustomUI
            ' then supplies no ribbon.
            If [String].Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function


#End Region

End Class
