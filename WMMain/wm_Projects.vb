Imports System.IO
Imports System.Windows.Forms

''' <summary>Projects (folders under the projects folder), the active project and their dialogs; settings in ApplicationData/AlveNo/projects.ini.</summary>
Public Class wm_Projects
    Private loaded As Boolean
    Private folder As String
    Private active As String
    Private projects As String()

    Private Shared ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "AlveNo", "projects.ini")
        End Get
    End Property

    Private Shared Function readSettings() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If File.Exists(SettingsFile) Then
            For Each ln In File.ReadAllLines(SettingsFile)
                Dim i = ln.IndexOf("="c)
                If i > 0 Then d(ln.Substring(0, i).Trim()) = ln.Substring(i + 1).Trim()
            Next
        End If
        Return d
    End Function

    ''' <summary>Changes one key of the settings file, keeping the others.</summary>
    Private Shared Sub saveSetting(key As String, value As String)
        Dim d = readSettings()
        d(key) = value
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
        File.WriteAllLines(SettingsFile, d.Select(Function(kv) kv.Key & "=" & kv.Value))
    End Sub

    ''' <summary>Reads settings and the project list once, until reset().</summary>
    Private Sub load()
        If loaded Then Return
        Dim s = readSettings()
        folder = If(s.ContainsKey("ProjectsFolder") AndAlso s("ProjectsFolder") <> "", s("ProjectsFolder"),
                    Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "AlveNo Projekte"))
        active = If(s.ContainsKey("ActiveProject"), s("ActiveProject"), "")
        projects = getProjectArray(folder)
        loaded = True
    End Sub

    ''' <summary>The sorted names of the project folders in projectsFolder (Nothing: the projects folder) matching pattern (Nothing: all).</summary>
    Public Function getProjectArray(Optional projectsFolder As String = Nothing, Optional pattern As String = Nothing) As String()
        If projectsFolder Is Nothing Then
            load()
            Return projects
        End If
        If Not Directory.Exists(projectsFolder) Then Return New String() {}
        Dim names = Directory.GetDirectories(projectsFolder, If(pattern, "*")).Select(Function(d) Path.GetFileName(d)).ToArray()
        Array.Sort(names, StringComparer.CurrentCultureIgnoreCase)
        Return names
    End Function

    ''' <summary>The active project's index in getProjectArray (-1: none); setting it makes that project active and keeps it.</summary>
    Public Property activeProjectIndex As Integer
        Get
            load()
            Return Array.IndexOf(projects, active)
        End Get
        Set(value As Integer)
            load()
            activeProject(True) = projects(value)
        End Set
    End Property

    ''' <summary>Makes the named project active; persist keeps it in the settings.</summary>
    Public WriteOnly Property activeProject(Optional persist As Boolean = False) As String
        Set(value As String)
            load()
            active = If(value, "")
            If persist Then saveSetting("ActiveProject", active)
        End Set
    End Property

    ''' <summary>Forgets what was read; the next call reads settings and projects afresh.</summary>
    Public Sub reset()
        loaded = False
    End Sub

    ''' <summary>The folder of the named project (Nothing: the active one).</summary>
    Public Function projectDirectory(Optional name As String = Nothing) As String
        load()
        Return Path.Combine(folder, If(name, active))
    End Function

    ''' <summary>True when a project is active and its folder exists; otherwise says so under the dialog's title.</summary>
    Private Function hasActiveProject(title As String) As Boolean
        load()
        If active <> "" AndAlso Directory.Exists(projectDirectory()) Then Return True
        MsgBox("Es ist kein Projekt aktiv." & vbCrLf & "Bitte wählen oder erstellen Sie zuerst ein Projekt.", MsgBoxStyle.Exclamation, title)
        Return False
    End Function

    ''' <summary>Asks for a new project's name; OK creates its folder and makes it active.</summary>
    Public Function showProjectNewForm() As DialogResult
        Using d As New WMDialog("Neues Projekt")
            d.Add(New Label With {.Text = "Name des neuen Projekts:"}, "lblName")
            Dim txt = d.Add(New TextBox, "txtName")
            d.Check = Function()
                          Dim name = txt.Text.Trim()
                          If name = "" Then Return "Bitte geben Sie einen Projektnamen ein."
                          If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse name.IndexOfAny({"\"c, "/"c}) >= 0 OrElse name.StartsWith(".") Then
                              Return "Der Projektname '" & name & "' enthält unzulässige Zeichen."
                          End If
                          reset()
                          If getProjectArray().Any(Function(p) String.Equals(p, name, StringComparison.OrdinalIgnoreCase)) OrElse File.Exists(projectDirectory(name)) Then
                              Return "Das Projekt '" & name & "' existiert bereits."
                          End If
                          Directory.CreateDirectory(projectDirectory(name))
                          activeProject(True) = name
                          reset()
                          Return Nothing
                      End Function
            Return d.Run()
        End Using
    End Function

    ''' <summary>Asks for the projects folder; OK keeps it in the settings.</summary>
    Public Sub showProjectBasicSettings()
        load()
        Using d As New WMDialog("Projekteinstellungen")
            d.Add(New Label With {.Text = "Projektordner:"}, "lblFolder")
            Dim txt = d.Add(New TextBox With {.Text = folder}, "txtFolder")
            d.Check = Function()
                          Dim f = txt.Text.Trim()
                          If f = "" Then Return "Bitte geben Sie einen Projektordner an."
                          If Not Directory.Exists(f) Then Return "Der Ordner '" & f & "' existiert nicht."
                          saveSetting("ProjectsFolder", Path.GetFullPath(f))
                          reset()
                          Return Nothing
                      End Function
            d.Run()
        End Using
    End Sub

    ''' <summary>Lists the active project's data sets (files in its folder and below); OK puts the chosen one's path into PID.</summary>
    Public Function showProjectLoad(ByRef PID As String) As Boolean
        If Not hasActiveProject("Projektdaten laden") Then Return False
        Dim dir = projectDirectory()
        Dim files = Directory.GetFiles(dir, "*", SearchOption.AllDirectories)
        Array.Sort(files, StringComparer.CurrentCultureIgnoreCase)
        Using d As New WMDialog("Projektdaten laden")
            d.Add(New Label With {.Text = "Datensätze im Projekt '" & active & "':"}, "lblProject")
            Dim lst = d.Add(New ListBox, "lstData", 200)
            For Each f In files
                lst.Items.Add(f.Substring(dir.Length).TrimStart(Path.DirectorySeparatorChar))
            Next
            For i = 0 To files.Length - 1
                If PID <> "" AndAlso (files(i) = PID OrElse lst.Items(i) = PID) Then lst.SelectedIndex = i
            Next
            d.Check = Function() If(lst.SelectedIndex < 0, "Bitte wählen Sie einen Datensatz aus.", Nothing)
            If d.Run() <> DialogResult.OK Then Return False
            PID = files(lst.SelectedIndex)
            Return True
        End Using
    End Function

    ''' <summary>Asks for a data set's description; OK fills Pdesc and ExtList ("project", "group", "folder" = PDir's folder in the project, created).</summary>
    Public Function showProjectSave(PDir As String, ByRef Pdesc As String, ByRef ExtList As Dictionary(Of String, String)) As Boolean
        If Not hasActiveProject("Projektdaten speichern") Then Return False
        Dim group = If(PDir, "").Trim()
        For Each c In Path.GetInvalidFileNameChars().Concat({"\"c, "/"c})
            group = group.Replace(c, "_"c)
        Next
        Using d As New WMDialog("Projektdaten speichern")
            d.Add(New Label With {.Text = "Projekt: " & active & If(group <> "", "    Bereich: " & group, "")}, "lblProject")
            d.Add(New Label With {.Text = "Beschreibung des Datensatzes:"}, "lblDescription")
            Dim txt = d.Add(New TextBox With {.Text = If(Pdesc, "")}, "txtDescription")
            d.Check = Function() If(txt.Text.Trim() = "", "Bitte geben Sie eine Beschreibung ein.", Nothing)
            If d.Run() <> DialogResult.OK Then Return False
            Pdesc = txt.Text.Trim()
        End Using
        Dim target = Path.Combine(projectDirectory(), group)
        Directory.CreateDirectory(target)
        If ExtList Is Nothing Then ExtList = New Dictionary(Of String, String)
        ExtList("project") = active
        ExtList("group") = group
        ExtList("folder") = target
        Return True
    End Function
End Class
