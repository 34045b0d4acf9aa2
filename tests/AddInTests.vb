Imports System.IO
Imports Xunit

''' <summary>Jobs of the add-in itself (start, ribbon, workbook events, context menu, sections, macros, print, automation).</summary>
Public Class AddInTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for every Fact, so each test gets its own HostRun
    ''' and with it a fresh home folder named by a new Guid.
    ''' </summary>
    Private ReadOnly host As New HostRun

    ''' <summary>A workbook of this program: sheets of one ws_group with "_a_" names, a hidden one, one of another group.</summary>
    Private Const Calc As String = "<workbook appId="".benbsp"">
  <sheet name=""Eingabe"" ws_group=""G1"" ws_caption=""ML:k1,Eingabe"">
    <cell ref=""B4"">Geometrie</cell><cell ref=""C8"">Lasten</cell>
    <name name=""_a_1"" refersTo=""B4""/><name name=""_a_2"" refersTo=""B8""/><name name=""x_1"" refersTo=""B4""/>
  </sheet>
  <sheet name=""Ausgabe"" ws_group=""G1""/>
  <sheet name=""Versteckt"" ws_group=""G1"" visible=""0""/>
  <sheet name=""Andere"" ws_group=""G2""/>
  <name name=""_A_3"" refersTo=""Eingabe!A10""/>
</workbook>"
    ''' <summary>
    ''' It has no appId, so it stands for a foreign workbook, which the tests expect to get no tab
    ''' activation and a save prompt.
    ''' </summary>
    Private Const Plain As String = "<workbook><sheet name=""Tabelle1""/></workbook>"
    ''' <summary>
    ''' Saved as wm.xlam or wm.xla it acts as the core file, and pdfJoin fails with the text PDF
    ''' kaputt.
    ''' </summary>
    Private Const Core As String = "<workbook><sheet name=""x""/><macro name=""codeName"" returns=""XY""/><macro name=""showSettings""/><macro name=""pdfJoin"" fails=""PDF kaputt""/></workbook>"

    <Fact>
    Public Sub StartAddsRefreshAndRestoresMinimizedRibbon()
        ' One ribbon dump comes before the 1500 ms wait and one after, so the state shows on both
        ' sides of the restoring key press.
        Dim out = host.Run("ribbon" & vbLf & "wait 1500" & vbLf & "ribbon" & vbLf & "cellmenu" & vbLf & "cellclick Refresh" & vbLf & "menu Ctx_Load", "--minimized")
        Assert.Contains("add-in ThisAddIn loaded", out)
        ' The two IndexOf comparisons fix the order: minimized True is printed before SendKeys
        ' ^{F1}, and that key press comes before minimized False.
        Assert.True(out.IndexOf("ribbon minimized: True") < out.IndexOf("SendKeys ^{F1}"))
        Assert.True(out.IndexOf("SendKeys ^{F1}") < out.IndexOf("ribbon minimized: False"))
        Assert.Contains("cell menu: Refresh (group)", out)
        Assert.Contains("MsgBox [ExcelAddIn1] button Refresh pressed", out)
        Assert.Contains("button id_xxxx ""Button"" tag=""Command"" onAction=ButtonModules", out)
        Assert.DoesNotContain("SendKeys", host.Run("wait 1500"))
    End Sub

    <Fact>
    Public Sub RibbonXmlFollowsExcelVersion()
        Dim asm = Reflection.Assembly.LoadFrom(Path.Combine(HostRun.BinDir, "ExcelAddIn1.dll"))
        ' Each entry is host version, colon, resource suffix. For example, 15.0:2013 expects the
        ' length of ExcelAddIn1.Ribbon2013.xml, while an empty suffix, as for 11.0 and 13.0,
        ' expects no ribbon XML and no invalidation.
        For Each v In {"16.0:2013", "15.0:2013", "14.0:2010", "12.0:2007", "11.0:", "13.0:"}
            Dim p = v.Split(":"c)
            Dim out = host.Run("ribbon", "--version " & p(0))
            If p(1) = "" Then
                Assert.Contains("ribbon XML none", out)
                Assert.DoesNotContain("ribbon: Invalidate", out)
            Else
                Dim xml = New StreamReader(asm.GetManifestResourceStream("ExcelAddIn1.Ribbon" & p(1) & ".xml")).ReadToEnd()
                Assert.Contains("ribbon XML " & xml.Length & " characters", out)
                Assert.Contains("button Prj_New label=""Neues Projekt""", out)
                Assert.Contains("ribbon: Invalidate", out)
            End If
        Next
    End Sub

    <Fact>
    Public Sub ActivationAndCloseTellWorkbooksOfThisProgram()
        Dim out = host.Run("open " & host.Book("calc.xlsm", Calc) & vbLf & "write A1 neu" & vbLf & "open " & host.Book("plain.xlsx", Plain) & vbLf &
                           "write A1 neu" & vbLf & "close calc.xlsm" & vbLf & "close plain.xlsx")
        ' calcPart is the output from opened calc.xlsm up to opened plain.xlsx. Substring takes a
        ' start and a length, hence the difference of the two positions.
        Dim calcPart = out.Substring(out.IndexOf("opened calc.xlsm"), out.IndexOf("opened plain.xlsx") - out.IndexOf("opened calc.xlsm"))
        Assert.Contains("ribbon: Invalidate" & vbLf & "ribbon: ActivateTab AlveNo2013", calcPart)
        Dim plainPart = out.Substring(out.IndexOf("opened plain.xlsx"), out.IndexOf("> close calc") - out.IndexOf("opened plain.xlsx"))
        Assert.Contains("ribbon: Invalidate", plainPart)
        Assert.DoesNotContain("ActivateTab", plainPart)
        ' Both workbooks were changed by write A1, yet only plain.xlsx, not calc.xlsm of this
        ' program, is expected to ask about saving.
        Assert.DoesNotContain("calc.xlsm: Möchten", out)
        Assert.Contains("plain.xlsx: Möchten Sie die Änderungen speichern?", out)
    End Sub

    <Fact>
    Public Sub SectionMenuListsGroupSheetsAndJumps()
        ' The same ids are clicked again after calc.xlsm is closed to reach both error messages,
        ' and plain.xlsx, with no ws_group, then gets the empty section menu.
        Dim out = host.Run("open " & host.Book("calc.xlsm", Calc) & vbLf & "menu Prj_Sections" & vbLf & "click subButton_WS_1_01" & vbLf &
                           "click subButton_WS_2_00" & vbLf & "close calc.xlsm" & vbLf & "click subButton_WS_1_00" & vbLf & "click subButton_WS_2_00" & vbLf &
                           "open " & host.Book("plain.xlsx", Plain) & vbLf & "menu Prj_Sections")
        ' Only visible G1 sheets appear. Eingabe has range names, so it becomes a submenu with
        ' _a_1, _a_2 and the workbook-level _A_3 but not x_1, while Ausgabe becomes a single
        ' Worksheet button. B8 is empty and its label is Lasten from C8, and A10's row holds no
        ' text, so its label is empty.
        Assert.Contains("  menu SubMenWS_1 ""Eingabe""" & vbLf &
                        "    button subButton_WS_1_00 ""Geometrie"" tag=""Range:[calc.xlsm]Eingabe!$B$4"" onAction=Button_SelectRangeFromTag" & vbLf &
                        "    button subButton_WS_1_01 ""Lasten"" tag=""Range:[calc.xlsm]Eingabe!$B$8"" onAction=Button_SelectRangeFromTag" & vbLf &
                        "    button subButton_WS_1_02 """" tag=""Range:[calc.xlsm]Eingabe!$A$10"" onAction=Button_SelectRangeFromTag" & vbLf &
                        "  button subButton_WS_2_00 ""Ausgabe"" tag=""Worksheet:Ausgabe"" onAction=Button_SelectRangeFromTag" & vbLf, out)
        Assert.DoesNotContain("Versteckt", out)
        Assert.DoesNotContain("Andere", out)
        ' subButton_WS_1_01 is the second entry of the first sheet, so it selects B8 on Eingabe.
        Assert.Contains("active sheet calc.xlsm!Eingabe" & vbLf & "active cell [calc.xlsm]Eingabe!B8", out)
        Assert.Contains("active sheet calc.xlsm!Ausgabe", out)
        Assert.Contains("Gewünschter Abschnitt kann nicht angesprungen werden.", out)
        Assert.Contains("Gewünschtes Blatt kann nicht ausgewählt werden.", out)
        Assert.Contains("button subButton_NoSectionDefined ""Kein Abschnitt definiert""", out)
    End Sub

    <Fact>
    Public Sub MenuActionsAndMacroDispatch()
        ' ben_bsp.xlsm is only written to the home folder, not opened, and the test expects
        ' Nav_Home to close calc.xlsm and open it.
        host.Book("ben_bsp.xlsm", "<workbook appId="".benbsp""><sheet name=""Start""/></workbook>")
        Dim out = host.Run("open " & host.Book("calc.xlsm", Calc) & vbLf & "sheet Ausgabe" & vbLf & "click Nav_WbHome" & vbLf & "click Nav_Home" & vbLf &
                           "click Prj_PDFJoin" & vbLf & "open " & host.Book("wm.xlam", Core) & vbLf & "click Prj_PDFJoin")
        Assert.Contains("> click Nav_WbHome" & vbLf & "active sheet calc.xlsm!Eingabe", out)
        Assert.Contains("closed calc.xlsm" & vbLf & "opened ben_bsp.xlsm", out)
        Assert.Contains("Die folgende Prozedur konnte nicht ausgeführt werden:" & vbLf & "wm.xlam!pdfJoin()" & vbLf & vbLf & "Aufruf durch das Ribbon-Control 'Prj_PDFJoin'", out)
        Assert.Contains("Fehlerbeschreibung:" & vbLf & "PDF kaputt", out)
        Assert.Contains("MsgBox [Fehler in runExcelMacro (.NET)]", out)
    End Sub

    <Fact>
    Public Sub ArgumentsAreSplitIntoTypedValues()
        ' The input is "a,b",3,,1.5, x,"7" and the expected items show the rules: a quoted comma
        ' stays inside its item, the empty field between 3 and 1.5 is dropped, the leading space
        ' of x is kept, and the quoted 7 still becomes a number.
        Dim args = New ExcelAddIn1.Ribbon2().argSplit("""a,b"",3,,1.5, x,""7""")
        ' Assert.Equal compares the boxed items with Equals, so 3 and 7 must be Integer and 1.5
        ' must be Single, not Double.
        Assert.Equal(New Object() {"a,b", 3, 1.5F, " x", 7}, args.ToArray())
    End Sub

    <Fact>
    Public Sub MacroOfTheOtherCoreFileRunsThere()
        Dim out = host.Run("open " & host.Book("wm.xla", Core) & vbLf & "click Ext_CodeButton")
        Assert.Contains("RUN wm.xla!showsettings()", out)
    End Sub

    <Fact>
    Public Sub CodeButtonShowsTheCoreCode()
        ' The first ribbon dump comes before any core file is open and shows the label AT. After
        ' wm.xlam opens, the label is what codeName(True, True) returns, XY.
        Dim out = host.Run("ribbon" & vbLf & "open " & host.Book("wm.xlam", Core) & vbLf & "ribbon" & vbLf & "click Ext_CodeButton")
        Assert.Contains("button Ext_CodeButton label=""AT"" visible=True enabled=True image=True", out)
        Assert.Contains("RUN wm.xlam!codeName(True, True)" & vbLf & "button Ext_CodeButton label=""XY""", out)
        Assert.Contains("RUN wm.xlam!showSettings()" & vbLf & "ribbon: InvalidateControl Ext_CodeButton", out)
    End Sub

    <Fact>
    Public Sub BackstageOfAProgramWorkbookMovesPrinting()
        Dim out = host.Run("open " & host.Book("plain.xlsx", Plain) & vbLf & "backstage" & vbLf & "ribbon" & vbLf &
                           "open " & host.Book("calc.xlsm", Calc) & vbLf & "backstage" & vbLf & "ribbon" & vbLf & "click Prj_Print")
        Dim parts = out.Split({"> ribbon"}, StringSplitOptions.None)
        ' With a foreign workbook active, the built-in FilePrint stays enabled and Prj_Print is
        ' disabled. With calc.xlsm active it is the other way round, and the BS_Print tab is
        ' hidden.
        Assert.Contains("command FilePrint label="""" visible=True enabled=True", parts(1))
        Assert.Contains("button Prj_Print label=""Drucken"" visible=True enabled=False", parts(1))
        Assert.Contains("command FilePrint label="""" visible=True enabled=False", parts(2))
        Assert.Contains("button Prj_Print label=""Drucken"" visible=True enabled=True", parts(2))
        Assert.Contains("tab BS_Print label=""AlveNo Druck"" visible=False", parts(2))
        Assert.Contains("MsgBox [ExcelAddIn1] PRINT", out)
    End Sub

    <Fact>
    Public Sub PdfJoinShowsOnlyWithThePdfComponent()
        Assert.Contains("button Prj_PDFJoin label=""PDF zusammenführen"" visible=False", host.Run("ribbon"))
        ' An installation of its own with the PDF component: a class with its ProgId in an assembly beside the program.
        host.OwnInstallation()
        ' The fake assembly goes into the copied installation, not BinDir, so the other tests
        ' still run without it. AssemblyBuilderAccess.Save with AppDir as its folder lets ab.Save
        ' write FakePdf.dll there.
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New Reflection.AssemblyName("FakePdf"), Reflection.Emit.AssemblyBuilderAccess.Save, host.AppDir)
        Dim tb = ab.DefineDynamicModule("FakePdf", "FakePdf.dll").DefineType("FakePdf.JobQueue", Reflection.TypeAttributes.Public)
        tb.SetCustomAttribute(New Reflection.Emit.CustomAttributeBuilder(GetType(Runtime.InteropServices.ProgIdAttribute).GetConstructor({GetType(String)}), {"PDFCreator.JobQueue"}))
        tb.DefineDefaultConstructor(Reflection.MethodAttributes.Public)
        tb.CreateType()
        ab.Save("FakePdf.dll")
        Dim out = host.Run("ribbon")
        Assert.Contains("button Prj_PDFJoin label=""PDF zusammenführen"" visible=True", out)
    End Sub

    <Fact>
    Public Sub AutomationObjectChangesRibbonAndSheet()
        ' One session drives the automation object: ImportData writes A1, buttonLabel sets and
        ' then reads the label, tabVisible hides the tab, and CodeButtonSet changes the code
        ' button.
        Dim out = host.Run("open " & host.Book("plain.xlsx", Plain) & vbLf & "call ImportData" & vbLf & "cell A1" & vbLf & "call buttonLabel Hallo" & vbLf &
                           "call buttonLabel" & vbLf & "call tabVisible False" & vbLf & "ribbon" & vbLf & "call changeRibbon" & vbLf & "call CodeButtonSet QQ" & vbLf & "workbooks")
        Assert.Matches("A1 = Written at \d\d:\d\d:\d\d", out)
        Assert.Contains("= Hallo", out)
        Assert.Contains("tab AlveNo2013 label=""AlveNo"" visible=False", out)
        Assert.Contains("labelControl MyButton1 label=""Hallo""", out)
        Assert.Matches("> call changeRibbon\nribbon: Invalidate\n", out)
        Assert.Contains("> call CodeButtonSet QQ" & vbLf & "ribbon: InvalidateControl Ext_CodeButton", out)
        Assert.Contains("workbook plain.xlsx (active) saved=False", out)
    End Sub
End Class

