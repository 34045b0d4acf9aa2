' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): workbooks read from the host's own XML file format,
' no spreadsheet engine and no formulas; only what the add-in calls.
Imports System.Dynamic
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlWindowState
        xlMaximized = -4137
        xlMinimized = -4140
        xlNormal = -4143
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
        xlSheetVeryHidden = 2
    End Enum

    ''' <summary>A workbook or sheet: the members its VBA gives it (attributes in the file) answer late-bound calls; other names throw MissingMemberException.</summary>
    Public Class DocumentObject
        Inherits DynamicObject
        Friend ReadOnly Members As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
            Return Members.TryGetValue(binder.Name, result)
        End Function

        Friend Sub ReadMembers(ByVal e As XElement)
            For Each a In e.Attributes()
                If a.Name.LocalName <> "name" AndAlso a.Name.LocalName <> "visible" Then Members(a.Name.LocalName) = a.Value
            Next
        End Sub
    End Class

    Public Class Application
        Public Event WorkbookActivate(ByVal Wb As Workbook)
        Public Event WorkbookBeforeClose(ByVal Wb As Workbook, ByRef Cancel As Boolean)

        ''' <summary>
        ''' Fixed values here; real Excel reports those of the installed program.
        ''' </summary>
        Public Property Version As String = "16.0"
        Public Property Build As Integer = 4266
        Public ReadOnly Property ProductCode As String = "{90160000-000F-0000-1000-0000000FF1CE}"
        Public ReadOnly Property HinstancePtr As IntPtr = New IntPtr(&H400000)
        Public ReadOnly Property CommandBars As New CommandBars
        Public ReadOnly Property LanguageSettings As New LanguageSettings
        Public ReadOnly Property Workbooks As Workbooks
        Public Property ScreenUpdating As Boolean = True
        ''' <summary>
        ''' Fixed here, unlike Excel, where these follow the size of the application window.
        ''' </summary>
        Public Property UsableWidth As Double = 1400
        Public Property UsableHeight As Double = 800
        Public Property Left As Double
        Public Property Top As Double
        Friend Active As Workbook

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return If(Active Is Nothing, Nothing, Active.ActiveSheet)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(Active Is Nothing, Nothing, Active.Window)
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(Workbooks.List.Select(Function(w) w.Window))
            End Get
        End Property

        Friend Sub Activated(ByVal wb As Workbook)
            Active = wb
            RaiseEvent WorkbookActivate(wb)
        End Sub

        Friend Function BeforeClose(ByVal wb As Workbook) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent WorkbookBeforeClose(wb, cancel)
            Return cancel
        End Function

        ''' <summary>An address on the active sheet, "Sheet!A1", "[Book.xlsm]Sheet!$A$1", or a defined name.</summary>
        Public Function Range(ByVal Cell1 As Object) As Range
            ' Only single-cell addresses and names work here; Excel also accepts areas such as
            ' "A1:B2".
            Dim m = Regex.Match(CStr(Cell1), "^(?:\[(?<wb>[^\]]+)\])?(?:'?(?<ws>[^'!]+)'?!)?(?<a>.+)$")
            Dim wb As Workbook = If(m.Groups("wb").Success, Workbooks(m.Groups("wb").Value), Active)
            If wb Is Nothing Then Throw New COMException("Kein Arbeitsblatt aktiv", -2146827284)
            If m.Groups("ws").Success Then Return wb.Worksheets(m.Groups("ws").Value).Range(m.Groups("a").Value)
            Dim n As Name = If(Worksheet.IsAddress(m.Groups("a").Value), Nothing, wb.Names.Find(m.Groups("a").Value))
            Return If(n Is Nothing, wb.ActiveSheet.Range(m.Groups("a").Value), n.RefersToRange)
        End Function

        ''' <summary>Runs a macro declared in an open workbook: prints the call and returns the declared value.</summary>
        Public Function Run(ByVal Macro As Object, Optional ByVal Arg1 As Object = Nothing, Optional ByVal Arg2 As Object = Nothing, Optional ByVal Arg3 As Object = Nothing,
                            Optional ByVal Arg4 As Object = Nothing, Optional ByVal Arg5 As Object = Nothing, Optional ByVal Arg6 As Object = Nothing) As Object
            ' Unlike Excel, which runs the VBA macro and takes up to 30 arguments, this stub takes
            ' six, drops trailing Nothing ones, prints the call and returns the declared "returns"
            ' text.
            Dim args = New Object() {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6}.Reverse().SkipWhile(Function(a) a Is Nothing).Reverse().ToList()
            Dim name As String = CStr(Macro)
            Dim pos As Integer = name.IndexOf("!"c)
            Dim candidates As IEnumerable(Of Workbook) = Workbooks.List
            If pos >= 0 Then candidates = Workbooks.List.Where(Function(w) String.Equals(w.Name, name.Substring(0, pos), StringComparison.OrdinalIgnoreCase))
            Dim macroName As String = name.Substring(pos + 1)
            Dim decl As XElement = candidates.Select(Function(w) w.Macro(macroName)).FirstOrDefault(Function(x) x IsNot Nothing)
            If decl Is Nothing Then
                Throw New COMException(String.Format("Das Makro '{0}' kann nicht ausgeführt werden.", name), -2146827284)
            End If
            Dim argText = String.Join(", ", args.Select(Function(a) If(TypeOf a Is Array, "{" & String.Join(";", CType(a, Array).Cast(Of Object)) & "}", CStr(a))))
            Console.WriteLine("RUN {0}({1})", name, argText)
            If decl.Attribute("fails") IsNot Nothing Then Throw New COMException(decl.Attribute("fails").Value, -2146788248)
            Return If(decl.Attribute("returns") Is Nothing, Nothing, decl.Attribute("returns").Value)
        End Function

        ''' <summary>Ctrl+F1 shows or hides the ribbon, as in Excel.</summary>
        Public Sub SendKeys(ByVal Keys As Object, Optional ByVal Wait As Object = Nothing)
            Console.WriteLine("SendKeys {0}", Keys)
            If CStr(Keys) = "^{F1}" Then
                ' Excel sends any keystrokes to the active window; this stub only toggles the
                ' ribbon height between 150 and 0 for Ctrl+F1 and prints the rest.
                CommandBars("Ribbon").Height = If(CommandBars("Ribbon").Height = 0, 150, 0)
            End If
        End Sub
    End Class

    Public Class Workbooks
        Inherits NamedCollection(Of Workbook)
        Private ReadOnly app As Application

        Friend Sub New(ByVal app As Application)
            Me.app = app
        End Sub

        Public Function Open(ByVal Filename As String) As Workbook
            Dim full As String = IO.Path.GetFullPath(Filename)
            ' The match is by file name alone, so a same-named file from another folder returns
            ' the open workbook, where Excel refuses to open it.
            Dim wb As Workbook = Find(IO.Path.GetFileName(full))
            If wb Is Nothing Then
                wb = New Workbook(app, full, XDocument.Load(full).Root)
                List.Add(wb)
                Console.WriteLine("opened {0}", wb.Name)
            End If
            wb.Activate()
            Return wb
        End Function

    End Class

    Public Class Workbook
        Inherits DocumentObject
        Private ReadOnly app As Application
        Private ReadOnly file As XElement
        Public ReadOnly Property Name As String
        Public ReadOnly Property Path As String
        Public Property Saved As Boolean = True
        Public ReadOnly Property Worksheets As New Sheets
        Public ReadOnly Property Names As New Names
        Friend ReadOnly Property Window As Window
        Friend ActiveSheetObject As Worksheet

        Friend Sub New(ByVal app As Application, ByVal fullName As String, ByVal file As XElement)
            Me.app = app
            Me.file = file
            Name = IO.Path.GetFileName(fullName)
            Path = IO.Path.GetDirectoryName(fullName)
            Window = New Window(Me)
            ReadMembers(file)
            For Each s In file.Elements("sheet")
                Dim ws As New Worksheet(Me, s)
                Worksheets.List.Add(ws)
            Next
            For Each n In file.Elements("name")
                Names.List.Add(New Name(Me, n))
            Next
            ActiveSheetObject = Worksheets.List.FirstOrDefault()
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveSheetObject
            End Get
        End Property
        Public ReadOnly Property Parent As Application
            Get
                Return app
            End Get
        End Property

        Friend Function Macro(ByVal macroName As String) As XElement
            Return file.Elements("macro").FirstOrDefault(Function(m) String.Equals(m.Attribute("name").Value, macroName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub Activate()
            app.Activated(Me)
        End Sub

        ''' <summary>Raises WorkbookBeforeClose; an unsaved workbook asks to be saved unless SaveChanges is given.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            If app.BeforeClose(Me) Then
                Console.WriteLine("close of {0} cancelled", Name)
                Return
            End If
            ' Excel prompts and saves when asked or when SaveChanges is True; this stub only
            ' prints the prompt and never saves.
            If Not Saved AndAlso SaveChanges Is Nothing Then Console.WriteLine("{0}: Möchten Sie die Änderungen speichern?", Name)
            app.Workbooks.List.Remove(Me)
            Console.WriteLine("closed {0}", Name)
            If app.Active Is Me Then
                app.Active = Nothing
                If app.Workbooks.Count > 0 Then app.Workbooks.List.Last().Activate()
            End If
        End Sub
    End Class

    Public Class Sheets
        Inherits NamedCollection(Of Worksheet)
    End Class

    Public Class Worksheet
        Inherits DocumentObject
        Public ReadOnly Property Parent As Workbook
        Public Property Name As String
        Public Property Visible As XlSheetVisibility = XlSheetVisibility.xlSheetVisible
        Public ReadOnly Property Names As New Names
        Friend ReadOnly Cells As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ActiveCell As String = "A1"

        Friend Sub New(ByVal wb As Workbook, ByVal e As XElement)
            Parent = wb
            Name = e.Attribute("name").Value
            If e.Attribute("visible") IsNot Nothing Then Visible = CInt(e.Attribute("visible").Value)
            ReadMembers(e)
            For Each c In e.Elements("cell")
                Cells(c.Attribute("ref").Value) = c.Value
            Next
            For Each n In e.Elements("name")
                Names.List.Add(New Name(Me, n))
            Next
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return Parent.Worksheets.List.IndexOf(Me) + 1
            End Get
        End Property

        Friend Shared Function IsAddress(ByVal a As String) As Boolean
            Return Regex.IsMatch(a, "^\$?[A-Za-z]{1,3}\$?[0-9]+$")
        End Function

        ''' <summary>A cell address, or a name defined on this sheet.</summary>
        Public Function Range(ByVal Cell1 As Object) As Range
            Dim a As String = CStr(Cell1)
            If IsAddress(a) Then Return New Range(Me, a.Replace("$", "").ToUpperInvariant())
            Return Names(a).RefersToRange
        End Function

        Public Sub Activate()
            Parent.ActiveSheetObject = Me
            Console.WriteLine("active sheet {0}!{1}", Parent.Name, Name)
        End Sub
    End Class

    Public Class Range
        Public ReadOnly Property Parent As Worksheet
        Friend ReadOnly Row As Integer
        Friend ReadOnly Column As Integer

        Friend Sub New(ByVal ws As Worksheet, ByVal address As String)
            Parent = ws
            Dim m = Regex.Match(address, "^([A-Z]+)([0-9]+)$")
            Row = CInt(m.Groups(2).Value)
            For Each ch In m.Groups(1).Value
                Column = Column * 26 + (AscW(ch) - 64)
            Next
        End Sub

        Friend Sub New(ByVal ws As Worksheet, ByVal row As Integer, ByVal column As Integer)
            Parent = ws
            Me.Row = row
            Me.Column = column
        End Sub

        Private ReadOnly Property ColumnLetters As String
            Get
                Dim letters As String = ""
                Dim c As Integer = Column
                Do While c > 0
                    letters = ChrW(65 + (c - 1) Mod 26) & letters
                    c = (c - 1) \ 26
                Loop
                Return letters
            End Get
        End Property

        Private ReadOnly Property Key As String
            Get
                Return ColumnLetters & Row
            End Get
        End Property

        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                Parent.Cells.TryGetValue(Key, v)
                Return v
            End Get
            Set(ByVal v As Object)
                Parent.Cells(Key) = v
                Parent.Parent.Saved = False
            End Set
        End Property

        ''' <summary>
        ''' Value2 equals Value here, unlike Excel, where Value2 gives dates and currency as plain
        ''' numbers.
        ''' </summary>
        Public Property Value2 As Object
            Get
                Return Value
            End Get
            Set(ByVal v As Object)
                Value = v
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                ' Excel returns the formatted display text; this stub returns the raw value as a
                ' string.
                Return If(Value Is Nothing, "", CStr(Value))
            End Get
        End Property

        Public Function Address(Optional ByVal RowAbsolute As Object = True, Optional ByVal ColumnAbsolute As Object = True,
                                Optional ByVal ReferenceStyle As Object = Nothing, Optional ByVal External As Object = False) As String
            ' ReferenceStyle is ignored, so no R1C1 form, unlike Excel.
            Dim a As String = If(CBool(If(ColumnAbsolute, True)), "$", "") & ColumnLetters & If(CBool(If(RowAbsolute, True)), "$", "") & Row
            If CBool(If(External, False)) Then a = String.Format("[{0}]{1}!{2}", Parent.Parent.Name, Parent.Name, a)
            Return a
        End Function

        Public Function Offset(Optional ByVal RowOffset As Object = 0, Optional ByVal ColumnOffset As Object = 0) As Range
            ' The stub has no bounds check, whereas Excel fails when the offset leaves the sheet.
            Return New Range(Parent, Row + CInt(RowOffset), Column + CInt(ColumnOffset))
        End Function

        Public Sub Activate()
            Parent.ActiveCell = Key
            Console.WriteLine("active cell [{0}]{1}!{2}", Parent.Parent.Name, Parent.Name, Key)
        End Sub
    End Class

    Public Class Name
        Private ReadOnly owner As Object
        Private ReadOnly refersTo As String
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal owner As Object, ByVal e As XElement)
            Me.owner = owner
            Name = e.Attribute("name").Value
            refersTo = e.Attribute("refersTo").Value
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return owner
            End Get
        End Property

        ''' <summary>"Sheet!B4", or "B4" on the sheet the name belongs to.</summary>
        Public ReadOnly Property RefersToRange As Range
            Get
                Dim pos As Integer = refersTo.IndexOf("!"c)
                If pos < 0 Then Return CType(owner, Worksheet).Range(refersTo)
                Dim wb As Workbook = If(TypeOf owner Is Workbook, owner, CType(owner, Worksheet).Parent)
                Return wb.Worksheets(refersTo.Substring(0, pos).Trim("'"c)).Range(refersTo.Substring(pos + 1))
            End Get
        End Property
    End Class

    Public Class Names
        Inherits NamedCollection(Of Name)
    End Class

    ''' <summary>A collection of the object model: by 1-based index or by name, ignoring case, and For Each over a snapshot.</summary>
    Public Class NamedCollection(Of T As Class)
        Implements IEnumerable
        Friend ReadOnly List As New List(Of T)

        ''' <summary>Nothing when nothing fits.</summary>
        Friend Function Find(ByVal Index As Object) As T
            ' Only Integer counts as an index here; Excel also takes Long or Double, which this
            ' stub compares as names.
            Return If(TypeOf Index Is Integer, List.ElementAtOrDefault(CInt(Index) - 1),
                      List.FirstOrDefault(Function(x) String.Equals(CStr(CObj(x).Name), CStr(Index), StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>Throws as Excel does when nothing fits.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As T
            Get
                Dim found As T = Find(Index)
                If found Is Nothing Then Throw New COMException("Index außerhalb des gültigen Bereichs", -2147352565)
                Return found
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Window
        Public ReadOnly Property Parent As Workbook
        Public Property WindowState As XlWindowState = XlWindowState.xlNormal
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double = 700
        Public Property Height As Double = 500

        Friend Sub New(ByVal wb As Workbook)
            Parent = wb
        End Sub
    End Class

    Public Class Windows
        Implements IEnumerable
        Private ReadOnly list As List(Of Window)

        Friend Sub New(ByVal windows As IEnumerable(Of Window))
            list = windows.ToList()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class
End Namespace
