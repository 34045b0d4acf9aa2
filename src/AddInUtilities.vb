''' <summary>
''' Exposes add-in actions to COM callers and keeps their state in Globals.ThisAddIn, where the
''' ribbon reads it. Setters store a value and then invalidate the ribbon so its callbacks read the
''' new value. openWorkbook builds an ordered list of search directories. It first reuses a workbook
''' that is already open under the requested name; otherwise it opens the file from the first
''' directory that has it, first closing workbooks that pass isAlveNoWorkbook. It then tiles the
''' windows through arrangeWindows. Most failures are reported with MsgBox; some are silently
''' ignored.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AddInUtilities
    Implements IAddInUtilities

    Public Sub ImportData() Implements IAddInUtilities.ImportData
        Try
            ' ActiveSheet is Nothing when no workbook is open, so the check skips the write
            ' instead of failing.
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Globals.ThisAddIn.application.ActiveSheet
            If ws IsNot Nothing Then
                ws.Range("A1").Value2 = "Written at " + Format(Now, "hh:mm:ss")
            End If
        Catch e As Exception
            MsgBox(e.ToString)
        End Try
    End Sub

    Sub changeRibbon() Implements IAddInUtilities.changeRibbon
        ' The label is stored before Invalidate so that the refreshed ribbon callbacks read the
        ' new time.
        Globals.ThisAddIn.buttonLabel = Format(Now, "hh:mm:ss")
        Try
            Globals.ThisAddIn.myRibbon.Invalidate()
        Catch e As Exception
            MsgBox(e.ToString)
        End Try
    End Sub

    Sub CodeButtonSet(codeShort As String) Implements IAddInUtilities.CodeButtonSet
        Try
            Globals.ThisAddIn.codeShort = codeShort
            ' Only the Ext_CodeButton control is refreshed, and any error is ignored without a
            ' message, unlike the other members.
            Globals.ThisAddIn.myRibbon.InvalidateControl("Ext_CodeButton")
        Catch e As Exception

        End Try

    End Sub

    ''' <summary>
    ''' This property is not bound to the interface, so COM callers reach it only through the class
    ''' interface, which is disabled here.
    ''' </summary>
    Public Property buttonLabel() As String

        Get
            Return Globals.ThisAddIn.buttonLabel
        End Get
        Set(value As String)
            Globals.ThisAddIn.buttonLabel = value
            Try
                Globals.ThisAddIn.myRibbon.Invalidate()
            Catch e As Exception
                MsgBox(e.ToString)
            End Try


        End Set
    End Property

    Public Property tabVisible As Boolean

        Get
            Return Globals.ThisAddIn.tabVisible
        End Get
        Set(value As Boolean)
            Globals.ThisAddIn.tabVisible = value
            Try
                Globals.ThisAddIn.myRibbon.Invalidate()
            Catch e As Exception
                MsgBox(e.ToString)
            End Try
        End Set
    End Property

    Public ReadOnly Property projectNames() As String() Implements IAddInUtilities.projectNames
        Get
            ' Returns Globals.ThisAddIn.projectList as it is held there.
            projectNames = Globals.ThisAddIn.projectList
        End Get

    End Property

    Public Property projectIndex() As Integer Implements IAddInUtilities.projectIndex

        Get

            projectIndex = Globals.ThisAddIn.projectIndex
        End Get
        Set(value As Integer)
            ' Invalidate follows the store so ribbon controls that depend on the selected project
            ' are queried again.
            Globals.ThisAddIn.projectIndex = value
            Try
                Globals.ThisAddIn.myRibbon.Invalidate()
            Catch e As Exception
                MsgBox(e.ToString)
            End Try
        End Set
    End Property

    Sub openWorkbook(excelSheetFullName As String) Implements IAddInUtilities.openWorkbook

        Dim doingRefreshProjects As Boolean = False
        Dim active_filePth As String = String.Empty
        Dim addIn_Dir As String = String.Empty
        Dim xlsm_dir As String = String.Empty
        Dim isAddIn As Boolean = False
        Dim excel_file_dir As String = String.Empty
        Dim excel_file_name As String = String.Empty
        Dim excel_file_ext As String = String.Empty
        Dim worksheet_name As String = String.Empty
        Dim excelApplication As Microsoft.Office.Interop.Excel.Application
        Dim wb As Microsoft.Office.Interop.Excel.Workbook

        Dim excelDir As List(Of String) = New List(Of String)


        excel_file_dir = System.IO.Path.GetDirectoryName(excelSheetFullName)
        excel_file_name = System.IO.Path.GetFileName(excelSheetFullName)
        excel_file_ext = System.IO.Path.GetExtension(excelSheetFullName)

        ' An optional "!sheet" suffix selects a worksheet. For example, "C:\x\Book.xlsm!Data"
        ' gives "Book.xlsm!Data", ipos 9, worksheet "Data" and file "Book.xlsm". A "!" in first
        ' position is not treated as a separator.
        Dim ipos As Integer = excel_file_name.IndexOf("!")
        If ipos > 0 Then
            worksheet_name = excel_file_name.Substring(ipos + 1)
            excel_file_name = excel_file_name.Substring(0, ipos)
        End If

        ' The extension was taken before the suffix was split off, so it can be ".xlam!Data". The
        ' pattern ".xla*" still matches it, as it matches ".xla" and ".xlam".
        If LCase(excel_file_ext) Like ".xla*" Then
            isAddIn = True
        End If

        ' Search order is the given directory, the installation directory, the active workbook's
        ' folder, the add-in folder, then the current directory. The first hit wins, and entries
        ' may repeat.
        If excel_file_dir <> "" Then
            excelDir.Add(excel_file_dir)
        End If

        excelDir.Add(WMMain.Basics.Paths.AlveNoInstallationDirectory)

        excelApplication = Globals.ThisAddIn.Application

        ' This fails when no workbook is active, and then that directory is simply not searched.
        Try
            active_filePth = excelApplication.ActiveWorkbook.Path
            excelDir.Add(active_filePth)
        Catch

        End Try


        addIn_Dir = My.Application.Info.DirectoryPath
        excelDir.Add(addIn_Dir)
        excelDir.Add(System.IO.Directory.GetCurrentDirectory)


        '----------------------------------------------
        'here we look for currently open workbooks
        '----------------------------------------------
        Try
            ' Indexing by a name that is not open throws, and the Catch sets wb to Nothing so the
            ' disk search runs. Any other exception inside this block, such as one from
            ' arrangeWindows, also falls through to the disk search.
            wb = excelApplication.Workbooks(excel_file_name)

            ' An add-in that is already loaded is left as it is, with no prompt.
            If isAddIn Then
                Exit Sub
            End If

            ' Appending a separator and taking the directory gives wb.Path without a trailing
            ' separator.
            xlsm_dir = System.IO.Path.GetDirectoryName(wb.Path & System.IO.Path.DirectorySeparatorChar)
            ' Names containing "_start" skip the question and act as OK. Otherwise the user
            ' confirms in German whether to keep the open copy.
            Select Case (If(LCase(excel_file_name).Contains("_start"),
                            MsgBoxResult.Ok,
                            (MsgBox("Die Datei '" & excel_file_name & "' ist bereits geöffnet." &
                                    vbCrLf &
                                    "Bestätigen Sie mit OK um zu dies Datei zu behalten." &
                                    vbCrLf &
                                    vbCrLf & "Die Datei wurde aus dem Verzeichnis" & vbCrLf &
                                    " '" & xlsm_dir & "' geladen.",
                                    vbOKCancel Or vbQuestion)
                             )))

                Case MsgBoxResult.Ok

                    wb.Activate()
                    If worksheet_name <> "" Then
                        Try
                            wb.Worksheets(worksheet_name).activate
                        Catch exps As Exception
                        End Try
                    End If
                    arrangeWindows()
                    Exit Sub
                ' Cancel closes the open copy and returns without opening it again from disk.
                Case MsgBoxResult.Cancel
                    wb.Close()
                    Exit Sub
            End Select
        Catch ex1 As Exception
            wb = Nothing
        End Try

        '----------------------------------------------
        'here we try to open the necessary workbook stored in one of the directories
        '----------------------------------------------
        Dim workbookfound As Boolean = False
        Dim workbookOpened As Boolean = False
        ' This starts as a non-Nothing value so the later ToString cannot fail on Nothing.
        Dim workbookOpenException As Exception = New Exception

        workbookfound = False
        ' Screen updating is off while workbooks are closed and opened, and it is turned back on
        ' after the loop.
        excelApplication.ScreenUpdating = False

        For Each curDirectory As String In excelDir
            If System.IO.File.Exists(curDirectory & System.IO.Path.DirectorySeparatorChar & excel_file_name) Then
                Try
                    workbookfound = True
                    If Not isAddIn Then
                        ' This runs before each open attempt on a found file, so workbooks that
                        ' match isAlveNoWorkbook are closed before the requested one opens.
                        Call closeAllAlveNoWorkbooks()
                    End If

                    wb = excelApplication.Workbooks.Open(curDirectory & System.IO.Path.DirectorySeparatorChar & excel_file_name)

                    If worksheet_name <> "" Then
                        Try
                            wb.Worksheets(worksheet_name).activate
                        Catch exps As Exception
                        End Try
                    End If
                    If Not isAddIn Then
                        arrangeWindows()
                    End If
                    workbookOpened = True
                    Exit For

                Catch e As Exception
                    workbookOpened = workbookOpened Or
                                     doingRefreshProjects
                    workbookOpenException = e
                    ' The last failure is kept for the error message, and the next directory is
                    ' tried.
                    Continue For
                End Try
            Else
                workbookfound = workbookfound Or
                                doingRefreshProjects

            End If
        Next

        ' Not found anywhere: the message lists every search path joined by the platform path
        ' separator. Found but every open failed: it shows the last exception.
        If Not workbookfound Then
            MsgBox("Datei kann nicht gefunden werden:" &
                   vbCrLf &
                   excel_file_name &
                   vbCrLf &
                   vbCrLf &
                   vbCrLf &
                   "Suchpfade: " &
                   Join(excelDir.ToArray, System.IO.Path.PathSeparator))

        ElseIf Not workbookOpened Then
            MsgBox("Fehler beim öffnen von " & vbCrLf & excel_file_name &
                   vbCrLf &
                   vbCrLf &
                   vbCrLf & workbookOpenException.ToString)
        End If

        excelApplication.ScreenUpdating = True


    End Sub

    Public Sub closeAllAlveNoWorkbooks()
        Dim excelApplication As Microsoft.Office.Interop.Excel.Application
        Dim wb As Microsoft.Office.Interop.Excel.Workbook
        ' When IsShiftKeyDown(0L) returns True, nothing is closed.
        If mod_Helpers.IsShiftKeyDown(0L) Then
        Else
            excelApplication = Globals.ThisAddIn.Application
            For Each wb In excelApplication.Workbooks
                If (isAlveNoWorkbook(wb)) Then
                    ' Close(False) discards unsaved changes in each matching workbook.
                    wb.Close(False)
                End If
            Next
        End If

    End Sub
    Public Sub arrangeWindows() Implements IAddInUtilities.arrangeWindows
        Dim excelApplication As Microsoft.Office.Interop.Excel.Application
        Dim excelWindows As Microsoft.Office.Interop.Excel.Windows
        Dim wind As Microsoft.Office.Interop.Excel.Window
        Dim iwnd As Integer = 0
        Dim winWidth As Double
        Dim winHeight As Double
        Dim winList As List(Of Microsoft.Office.Interop.Excel.Window) = New List(Of Microsoft.Office.Interop.Excel.Window)

        excelApplication = Globals.ThisAddIn.Application
        excelWindows = excelApplication.Windows

        ' Collects windows whose parent workbook passes isAlveNoWorkbook, each window only once.
        For Each wind In excelWindows
            If isAlveNoWorkbook(wind.Parent) Then
                If Not winList.Contains(wind) Then
                    winList.Add(wind)
                End If
            End If
        Next

        ' For Version 15 and later, the screen's working area in pixels is converted to points as
        ' pixels × 72 / dpi; 1920 px at 144 dpi gives 960 points. A throwaway form supplies the
        ' averaged DPI, with 96 as the fallback for zero.
        If Val(excelApplication.Version) >= 15 Then
            Dim thisScreen As System.Windows.Forms.Screen = System.Windows.Forms.Screen.FromPoint(New System.Drawing.Point(excelApplication.Left, excelApplication.Top))
            Dim f As New frm_Empty
            Dim g As System.Drawing.Graphics = f.CreateGraphics
            Dim dpi As Integer
            dpi = CInt((g.DpiX + g.DpiY) / 2)
            If dpi = 0 Then dpi = 96
            winWidth = thisScreen.WorkingArea.Width * 72 / dpi
            winHeight = thisScreen.WorkingArea.Height * 72 / dpi
            g.Dispose()
            f.Dispose()
        Else
            ' Older versions use Excel's own usable area, which is already in points.
            winWidth = excelApplication.UsableWidth
            winHeight = excelApplication.UsableHeight
        End If
        Try
            ' A single window is maximized. Otherwise windows are placed in two half-width,
            ' full-height columns. With a width of 960, window 1 gets Left 480 and Width 480, and
            ' windows 0, 2 and 4 all sit at Left 0 on top of each other. With no windows the loop
            ' does nothing, and errors are ignored.
            If winList.Count = 1 Then
                winList(0).WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            Else
                For iwnd = 0 To winList.Count - 1
                    winList(iwnd).WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
                    winList(iwnd).Top = 0
                    winList(iwnd).Left = (iwnd Mod 2) * (winWidth / 2)
                    winList(iwnd).Width = winWidth / 2
                    winList(iwnd).Height = winHeight
                Next
            End If
        Catch ex As Exception
        End Try

    End Sub
    Public Function loadProjectData() As Boolean Implements IAddInUtilities.loadProjectData
        Dim projects As WMMain.wm_Projects = New WMMain.wm_Projects
        Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = app.ActiveWorkbook
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = app.ActiveSheet
        Dim start_file_name As String = String.Empty
        ' The start file name passed is empty, and showProjectLoad's Boolean is returned as it is.
        Return projects.showProjectLoad(start_file_name)

    End Function

End Class
