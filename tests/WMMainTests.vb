Imports System.IO
Imports Xunit

''' <summary>Jobs that run through WMMain: module menu, opening workbooks, programs, material data, projects.</summary>
Public Class WMMainTests
    Private ReadOnly host As New HostRun

    ''' <summary>
    ''' Both sheets share ws_group ML:g1,Statik, and only Eingabe carries the name vba_member, on C2
    ''' holding Lager.
    ''' </summary>
    Private Const Calc As String = "<workbook appId="".benbsp"">
  <sheet name=""Eingabe"" ws_group=""ML:g1,Statik""><name name=""vba_member"" refersTo=""C2""/><cell ref=""C2"">Lager</cell></sheet>
  <sheet name=""Ausgabe"" ws_group=""ML:g1,Statik""/>
  <macro name=""wmprojectSaveFromDOTNET""/><macro name=""wmprojectLoadFromDOTNET""/>
</workbook>"
    Private Const Plain As String = "<workbook><sheet name=""Tabelle1""/></workbook>"
    Private Const Core As String = "<workbook><sheet name=""x""/><macro name=""wmst_UpdateContextMenu""/></workbook>"

    Private ReadOnly Property Projects As String
        Get
            Return Path.Combine(host.Home, "AlveNo Projekte")
        End Get
    End Property

    <Fact>
    Public Sub ModuleMenuStartsProgramsAndOpensWorkbooks()
        ' The fake scripts record each start as name and arguments in started.log. wm.xlam is
        ' written but not opened.
        host.Fake("notepad.exe")
        host.Fake("WMRun.exe")
        host.Book("wm.xlam", Core)
        Dim out = host.Run("menu Prj_Modules" & vbLf & "click mod_3_1" & vbLf & "click mod_2_1" & vbLf & "click mod_2_1" & vbLf & "workbooks" & vbLf & "click Nav_Run")
        ' Each RUN tag names a handler, a program and its argument after a comma. mod_2_3 has an
        ' empty argument, hence the trailing comma.
        Assert.Contains("  menu mod_1 ""Teil 1: Berechnung""" & vbLf &
                        "    button mod_2_1 ""Programmkern laden"" tag=""wm.xlam"" onAction=ButtonModules" & vbLf &
                        "    button mod_2_2 ""Programmkern über WMRun starten"" tag=""RUN wm_execute WMRun.exe, wm.xlam"" onAction=ButtonModules" & vbLf &
                        "    menuSeparator mensep_1 """"" & vbLf &
                        "    button mod_2_3 ""Materialdaten als Tabelle"" tag=""RUN wm_view wm-material.csv,"" onAction=ButtonModules" & vbLf &
                        "  menu mod_2 ""Teil 2: Werkzeuge""" & vbLf &
                        "    button mod_3_1 ""Paketdatei bearbeiten"" tag=""RUN wm_execute notepad.exe, wm-paket.bas"" onAction=ButtonModules", out)
        ' Started is compared exactly: each fake start adds one line, and the bare Nav_Run start
        ' leaves a trailing space because $* is empty.
        Assert.Contains("workbook wm.xlam (active)", out)
        ' WMRun.exe starts the core only while neither wm.xla nor wm.xlam is open; the ribbon button starts it bare.
        Assert.Equal("notepad.exe wm-paket.bas" & vbLf & "WMRun.exe wm.xlam" & vbLf & "WMRun.exe " & vbLf, host.Started)
    End Sub

    <Fact>
    Public Sub OpenWorkbookSearchesPromptsAndArranges()
        Directory.CreateDirectory(Path.Combine(host.Home, "sub"))
        host.Book("calc.xlsm", Calc)
        host.Book("sub/other.xlsm", "<workbook appId="".ben""><sheet name=""S""/></workbook>")
        host.Book("sub/plain.xlsx", "<workbook><sheet name=""Unten""/></workbook>")
        host.Book("plain.xlsx", Plain)
        host.Book("wm.xlam", Core)
        ' The test runs with host version 14.0. The commands, in order, are: a missing file, a
        ' sheet reference, a second open of calc.xlsm answered OK, files from other folders, the
        ' core, two direct opens, window arrangement, and a second open answered Cancel.
        Dim out = host.Run("call openWorkbook nope.xlsm" & vbLf & "call openWorkbook calc.xlsm!Ausgabe" & vbLf & "windows" & vbLf &
                           "answer OK" & vbLf & "call openWorkbook calc.xlsm" & vbLf & "call openWorkbook sub/other.xlsm" & vbLf &
                           "call openWorkbook plain.xlsx" & vbLf & "call openWorkbook wm.xlam" & vbLf & "open " & Path.Combine(host.Home, "sub", "other.xlsm") & vbLf &
                           "open " & Path.Combine(host.Home, "calc.xlsm") & vbLf &
                           "call arrangeWindows" & vbLf & "windows" & vbLf & "answer Cancel" & vbLf & "call openWorkbook calc.xlsm" & vbLf & "workbooks", "--version 14.0")
        ' The search path list is BinDir without its trailing slash, twice, then the home folder,
        ' joined by colons.
        Assert.Contains("Datei kann nicht gefunden werden:" & vbLf & "nope.xlsm" & vbLf & vbLf & vbLf & "Suchpfade: " &
                        String.Join(":", HostRun.BinDir.TrimEnd("/"c), HostRun.BinDir.TrimEnd("/"c), host.Home), out)
        Assert.Contains("opened calc.xlsm", out)
        ' The !Ausgabe suffix opens calc.xlsm at that sheet, and its window is maximized.
        Assert.Contains("active sheet calc.xlsm!Ausgabe" & vbLf & "> windows" & vbLf & "window calc.xlsm xlMaximized", out)
        Assert.Contains("Die Datei 'calc.xlsm' ist bereits geöffnet.", out)
        ' Opening closes the workbooks of this program first; the active workbook's folder comes before the current one.
        Assert.Contains("closed calc.xlsm" & vbLf & "opened other.xlsm", out)
        ' plain.xlsx exists in both home and sub. With other.xlsm from sub active, the sub copy is
        ' opened, which the sheet name Unten below confirms.
        Assert.Contains("> call openWorkbook plain.xlsx" & vbLf & "closed other.xlsm" & vbLf & "opened plain.xlsx", out)
        Assert.Contains("workbook plain.xlsx saved=True sheet=Unten", out)
        Assert.Contains("> call openWorkbook wm.xlam" & vbLf & "opened wm.xlam" & vbLf & "ribbon: Invalidate" & vbLf & "> open", out)
        ' The two program workbooks share the width, other.xlsm at left 0 and calc.xlsm at left
        ' 700, each 800 high, while plain.xlsx and wm.xlam get 700 by 500 at the origin.
        Assert.Contains("window plain.xlsx xlNormal left=0 top=0 width=700 height=500" & vbLf & "window wm.xlam xlNormal left=0 top=0 width=700 height=500" & vbLf &
                        "window other.xlsm xlNormal left=0 top=0 width=700 height=800" & vbLf & "window calc.xlsm xlNormal left=700 top=0 width=700 height=800", out)
        ' The Cancel answer to the already-open prompt closes calc.xlsm, so the last workbooks
        ' listing lacks it.
        Assert.Contains("answered Cancel" & vbLf & "closed calc.xlsm", out)
        Assert.DoesNotContain("workbook calc.xlsm", out.Substring(out.LastIndexOf("> workbooks")))
    End Sub

    <Fact>
    Public Sub StartWorkbooksSkipThePrompt()
        host.Book("ben_start.xlsm", "<workbook appId="".ben""><sheet name=""S""/></workbook>")
        ' The second open of ben_start.xlsm is expected to activate the tab without the
        ' already-open prompt.
        Dim out = host.Run("call openWorkbook ben_start.xlsm" & vbLf & "call openWorkbook ben_start.xlsm")
        Assert.DoesNotContain("bereits geöffnet", out)
        Assert.Contains("> call openWorkbook ben_start.xlsm" & vbLf & "ribbon: Invalidate" & vbLf & "ribbon: ActivateTab AlveNo2013", out)
    End Sub

    <Fact>
    Public Sub MaterialDataIsShownOrMissing()
        ' The first run reads wm-material.csv of the built program. The file is deleted only in
        ' the own copy, so BinDir stays whole for other tests.
        Assert.Contains("grdMaterials: Stahl S235 | 7850 | 210000 | 50 | 12", host.Run("click Ext_MatDB"))
        host.OwnInstallation()
        File.Delete(Path.Combine(host.AppDir, "wm-material.csv"))
        Assert.Contains("MsgBox [Materialdatenbank] Die Materialdaten konnten nicht gelesen werden.", host.Run("click Ext_MatDB"))
    End Sub

    <Fact>
    Public Sub ProjectDropDownPicksTheActiveProject()
        Directory.CreateDirectory(Path.Combine(Projects, "Beta"))
        Directory.CreateDirectory(Path.Combine(Projects, "alpha"))
        ' Beta and alpha are expected as alpha|Beta, so the order ignores case, whereas an ordinal
        ' sort would put Beta first. Picking index 1 selects Beta, which the cell menu, the folder
        ' opened through the fake xdg-open and projectNames then show.
        Dim out = host.Run("open " & host.Book("wm.xlam", Core) & vbLf & "ribbon" & vbLf & "pick Prj_PrjDrop 1" & vbLf & "cellmenu" & vbLf & "click Prj_Browse" & vbLf & "call projectNames")
        Assert.Contains("items=[alpha|Beta] selected=-1", out)
        Assert.Contains("> pick Prj_PrjDrop 1" & vbLf & "RUN wm.xlam!wmst_UpdateContextMenu(False)", out)
        Assert.Contains("cell menu: Beta (group)", out)
        Assert.Contains("= alpha|Beta", out)
        Assert.Equal("xdg-open " & Path.Combine(Projects, "Beta") & vbLf, host.Started)
        ' This second run shares the home folder, so selected=1 shows that the choice of Beta was
        ' kept between host starts.
        out = host.Run("ribbon" & vbLf & "call projectIndex 0" & vbLf & "call projectIndex")
        Assert.Contains("items=[alpha|Beta] selected=1", out)
        Assert.Contains("> call projectIndex 0" & vbLf & "ribbon: Invalidate" & vbLf & "> call projectIndex" & vbLf & "= 0", out)
    End Sub

    <Fact>
    Public Sub NewProjectIsCreatedOrRefused()
        Directory.CreateDirectory(Path.Combine(Projects, "Alt"))
        ' All answers are queued before the single Prj_New click. An empty name and alt, which
        ' matches Alt in another case, are refused with a message each, and Neu is created.
        Dim out = host.Run("answer OK txtName=" & vbLf & "answer OK" & vbLf & "answer OK txtName=alt" & vbLf & "answer OK" & vbLf & "answer OK txtName=Neu" & vbLf & "click Prj_New" & vbLf & "ribbon")
        Assert.Contains("MsgBox [Neues Projekt] Bitte geben Sie einen Projektnamen ein.", out)
        Assert.Contains("MsgBox [Neues Projekt] Das Projekt 'alt' existiert bereits.", out)
        Assert.Contains("answered OK" & vbLf & "ribbon: Invalidate", out)
        Assert.Contains("items=[Alt|Neu] selected=1", out)
        Assert.True(Directory.Exists(Path.Combine(Projects, "Neu")))
    End Sub

    <Fact>
    Public Sub SettingsChangeTheProjectsFolder()
        Dim other = Path.Combine(host.Home, "andere")
        Directory.CreateDirectory(Path.Combine(other, "X"))
        ' The settings dialog points the projects folder at andere, whose only project is X, and
        ' the drop-down is invalidated.
        Dim out = host.Run("answer OK txtFolder=" & other & vbLf & "click Prj_Settings" & vbLf & "ribbon")
        Assert.Contains("ribbon: InvalidateControl Prj_PrjDrop", out)
        Assert.Contains("items=[X] selected=-1", out)
    End Sub

    <Fact>
    Public Sub LoadHandsTheChosenDataSetToTheCore()
        Directory.CreateDirectory(Path.Combine(Projects, "P", "sub"))
        File.WriteAllText(Path.Combine(Projects, "P", "a.dat"), "")
        File.WriteAllText(Path.Combine(Projects, "P", "sub", "b.dat"), "")
        host.Fake("WMRun.exe")
        Dim failing = host.Book("fail.xlsm", "<workbook appId="".ben""><sheet name=""S""/><macro name=""wmprojectLoadFromDOTNET"" fails=""defekt""/></workbook>")
        ' Prj_Load runs three times: with no core open, with wm.xla and calc.xlsm open choosing
        ' a.dat, and with the failing workbook. loadProjectData at the end is expected to be
        ' cancelled and return False.
        Dim out = host.Run("call projectIndex 0" & vbLf & "answer OK lstData=1" & vbLf & "click Prj_Load" & vbLf & "open " & host.Book("wm.xla", "<workbook/>") & vbLf &
                           "open " & host.Book("calc.xlsm", Calc) & vbLf & "answer OK lstData=0" & vbLf & "click Prj_Load" & vbLf & "close calc.xlsm" & vbLf &
                           "open " & failing & vbLf & "answer OK lstData=0" & vbLf & "click Prj_Load" & vbLf & "call loadProjectData")
        ' Data files are listed relative to the project folder, including sub/b.dat from the
        ' subfolder.
        Assert.Contains("lstData: [a.dat|sub/b.dat] selected=-1", out)
        Assert.Contains("MsgBox [Nichts geladen] Der Programmkern von AlveNo ist noch nicht geladen", out)
        Assert.Contains("RUN wmprojectLoadFromDOTNET(" & Path.Combine(Projects, "P", "a.dat") & ")" & vbLf & "ribbon: Invalidate", out)
        Assert.Contains("MsgBox [Fehler beim Laden] Es trat ein Fehler beim Laden auf.", out)
        Assert.Contains("answered Abbrechen" & vbLf & "= False", out)
        ' WMRun.exe starts the core only while neither wm.xlam nor the legacy wm.xla is open.
        Assert.Equal("WMRun.exe wm.xlam" & vbLf, host.Started)
    End Sub

    <Fact>
    Public Sub SaveHandsDescriptionAndValuesToTheCore()
        Directory.CreateDirectory(Path.Combine(Projects, "P"))
        ' plain.xlsx is active at the first save, so that save is refused. calc.xlsm is then saved
        ' once from Eingabe and once from Ausgabe.
        Dim out = host.Run("call projectIndex 0" & vbLf & "open " & host.Book("plain.xlsx", Plain) & vbLf & "click Prj_Save" & vbLf &
                           "open " & host.Book("calc.xlsm", Calc) & vbLf & "answer OK txtDescription=" & vbLf & "answer OK" & vbLf & "answer OK txtDescription=Erster" & vbLf & "click Prj_Save" & vbLf &
                           "sheet Ausgabe" & vbLf & "answer OK txtDescription=Zweiter" & vbLf & "click Prj_Save")
        Assert.Contains("MsgBox [Keine AlveNo Berechnung] Aktuell ist keine AlveNo Berechnung aktiv.", out)
        Assert.Contains("Bitte geben Sie eine Beschreibung ein.", out)
        ' On Eingabe the group is Lager from vba_member, and the folder is the project folder plus
        ' that group.
        Assert.Contains("RUN wmprojectSaveFromDOTNET(Erster, {project;group;folder}, {P;Lager;" & Path.Combine(Projects, "P", "Lager") & "})" & vbLf &
                        "MsgBox [Daten gespeichert] Die Daten wurden erfolgreich gespeichert." & vbLf & vbLf & "Erster", out)
        ' Ausgabe has no vba_member, so the group is Statik, the part after the comma in ws_group,
        ' and that folder is created.
        Assert.Contains("RUN wmprojectSaveFromDOTNET(Zweiter, {project;group;folder}, {P;Statik;", out)
        Assert.True(Directory.Exists(Path.Combine(Projects, "P", "Statik")))
    End Sub
End Class
