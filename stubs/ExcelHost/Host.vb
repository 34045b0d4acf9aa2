' Stand-in for Excel as the program that loads the add-in: starts it as Excel with VSTO does, then takes commands on
' standard input (see README) and prints what Office would show. No ribbon is drawn; dialogs are answered by script.
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools
Imports Excel = Microsoft.Office.Interop.Excel

Namespace ExcelHost

    Friend Class RibbonControl
        Implements IRibbonControl
        Private ReadOnly e As XElement
        Friend Sub New(ByVal e As XElement)
            Me.e = e
        End Sub
        Public ReadOnly Property Id As String Implements IRibbonControl.Id
            Get
                Return If(e.Attribute("id"), e.Attribute("idMso"))?.Value
            End Get
        End Property
        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
            Get
                Return e.Attribute("tag")?.Value
            End Get
        End Property
        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
            Get
                Return Host.App.ActiveWindow
            End Get
        End Property
    End Class

    Friend Class RibbonUI
        Implements IRibbonUI
        Public Sub Invalidate() Implements IRibbonUI.Invalidate
            ' Only prints the call; Office would query the get-callbacks again on the next
            ' display, but here every ribbon command calls them afresh anyway.
            Console.WriteLine("ribbon: Invalidate")
        End Sub
        Public Sub InvalidateControl(ByVal ControlID As String) Implements IRibbonUI.InvalidateControl
            Console.WriteLine("ribbon: InvalidateControl {0}", ControlID)
        End Sub
        Public Sub ActivateTab(ByVal ControlID As String) Implements IRibbonUI.ActivateTab
            ' Only prints; Office would bring the named tab to the front.
            Console.WriteLine("ribbon: ActivateTab {0}", ControlID)
        End Sub
    End Class

    Public Module Host
        Public App As New Excel.Application
        Private addIn As AddInBase
        Private ribbon As IRibbonExtensibility
        Private automation As Object
        Private ribbonXml As XDocument
        Private lastMenu As XElement
        Private ReadOnly answers As New Queue(Of String)
        Private ReadOnly seen As New HashSet(Of Form)

        ''' <summary>ExcelHost.exe [--version 16.0] [--minimized]: loads ExcelAddIn1.dll from this folder.</summary>
        <STAThread>
        Public Sub Main(ByVal args As String())
            ' UTF-8 whatever the locale, flushed at once for the reader on the other end of the pipe.
            Console.SetOut(New IO.StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
            For i As Integer = 0 To args.Length - 1
                If args(i) = "--version" Then App.Version = args(i + 1)
                If args(i) = "--minimized" Then App.CommandBars("Ribbon").Height = 0
            Next
            Dim timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, AddressOf AnswerDialogs
            timer.Start()

            Dim asm = Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExcelAddIn1.dll"))
            Dim t = asm.GetTypes().First(Function(x) x.IsDefined(GetType(Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute), False))
            addIn = CType(Activator.CreateInstance(t, New Microsoft.Office.Tools.Excel.ApplicationFactory, Nothing), AddInBase)
            addIn.HostInitialize()
            ribbon = addIn.HostRibbon()
            Dim xml As String = If(ribbon Is Nothing, Nothing, ribbon.GetCustomUI("Microsoft.Excel.Workbook"))
            Console.WriteLine("Excel {0}: add-in {1} loaded, ribbon XML {2}", App.Version, t.Name, If(xml Is Nothing, "none", xml.Length & " characters"))
            addIn.HostStart()
            If xml IsNot Nothing Then
                ribbonXml = XDocument.Parse(xml)
                Callback(ribbonXml.Root.Attribute("onLoad")?.Value, New RibbonUI)
            End If
            automation = addIn.HostAutomation()
            Console.WriteLine("ready")

            Dim line As String = Console.In.ReadLine()
            Do While line IsNot Nothing AndAlso line.Trim() <> "quit"
                If line.Trim() <> "" AndAlso Not line.StartsWith("#") Then
                    Console.WriteLine("> " & line)
                    Try
                        Execute(line.Trim())
                    Catch ex As Exception
                        Console.WriteLine("error: {0}: {1}", ex.GetType().Name, If(ex.InnerException, ex).Message)
                    End Try
                End If
                line = Console.In.ReadLine()
            Loop
            addIn.HostShutdown()
            Console.WriteLine("Excel closed")
        End Sub

        Private Sub Execute(ByVal line As String)
            Dim sp As Integer = line.IndexOf(" "c)
            Dim cmd As String = If(sp < 0, line, line.Substring(0, sp))
            Dim rest As String = If(sp < 0, "", line.Substring(sp + 1).Trim())
            Select Case cmd
                Case "ribbon" : ShowRibbon()
                Case "click" : Click(rest)
                Case "pick"
                    Dim p = rest.Split(" "c)
                    Dim e = FindControl(p(0))
                    ' The selected item's id is built as "item" plus its index, while Office
                    ' passes the id the item has in the ribbon XML or from its getItemID callback.
                    Callback(e.Attribute("onAction").Value, New RibbonControl(e), "item" & p(1), CInt(p(1)))
                Case "menu" : ShowMenu(FindControl(rest))
                Case "backstage" : Callback(ribbonXml.Root.Element(ribbonXml.Root.Name.Namespace + "backstage").Attribute("onShow").Value, App.ActiveWindow)
                Case "open" : App.Workbooks.Open(rest)
                Case "activate" : App.Workbooks(rest).Activate()
                Case "close"
                    Dim p = rest.Split(" "c)
                    If p.Length > 1 Then App.Workbooks(p(0)).Close(CBool(p(1))) Else App.Workbooks(p(0)).Close()
                Case "sheet" : App.ActiveWorkbook.Worksheets(rest).Activate()
                Case "cell" : Console.WriteLine("{0} = {1}", rest, App.Range(rest).Text)
                Case "write"
                    Dim p = rest.Split({" "c}, 2)
                    App.Range(p(0)).Value = p(1)
                Case "workbooks"
                    For Each wb As Excel.Workbook In App.Workbooks
                        Console.WriteLine("workbook {0}{1} saved={2} sheet={3}", wb.Name, If(wb Is App.ActiveWorkbook, " (active)", ""), wb.Saved, wb.ActiveSheetObject?.Name)
                    Next
                Case "windows"
                    For Each w As Excel.Window In App.Windows
                        Console.WriteLine("window {0} {1} left={2} top={3} width={4} height={5}", w.Parent.Name, w.WindowState, w.Left, w.Top, w.Width, w.Height)
                    Next
                Case "cellmenu"
                    For Each c As CommandBarControl In App.CommandBars("Cell").Controls
                        Console.WriteLine("cell menu: {0}{1}", c.Caption, If(c.BeginGroup, " (group)", ""))
                    Next
                Case "cellclick"
                    CType(App.CommandBars("Cell").Controls.List.First(Function(c) c.Caption = rest), CommandBarButton).DoClick()
                Case "call" : CallAutomation(rest)
                Case "answer" : answers.Enqueue(rest)
                Case "wait"
                    Dim until = Now.AddMilliseconds(CInt(rest))
                    Do While Now < until
                        Application.DoEvents()
                        Threading.Thread.Sleep(20)
                    Loop
                Case Else : Console.WriteLine("unknown command {0}", cmd)
            End Select
        End Sub

        ''' <summary>Calls a ribbon callback by name, as Office does; an exception is printed and swallowed.</summary>
        Private Function Callback(ByVal name As String, ParamArray args As Object()) As Object
            If name Is Nothing OrElse ribbon Is Nothing Then Return Nothing
            Try
                Return ribbon.GetType().InvokeMember(name, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance, Nothing, ribbon, args)
            Catch ex As Exception
                Dim inner = If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex)
                Console.WriteLine("callback {0} failed: {1}: {2}", name, inner.GetType().Name, inner.Message)
                Return Nothing
            End Try
        End Function

        Private Function Attr(ByVal e As XElement, ByVal name As String) As String
            Return e.Attribute(name)?.Value
        End Function

        ''' <summary>A static value, or what its get-callback returns.</summary>
        Private Function State(ByVal e As XElement, ByVal name As String, ByVal fallback As Object) As Object
            Dim getter As String = Attr(e, "get" & Char.ToUpper(name(0)) & name.Substring(1))
            If getter IsNot Nothing Then Return Callback(getter, New RibbonControl(e))
            Return If(Attr(e, name), fallback)
        End Function

        Private Function FindControl(ByVal id As String) As XElement
            Dim all = ribbonXml.Descendants().Concat(If(lastMenu?.DescendantsAndSelf(), Enumerable.Empty(Of XElement)))
            Dim e = all.LastOrDefault(Function(x) Attr(x, "id") = id OrElse Attr(x, "idMso") = id)
            If e Is Nothing Then Throw New ArgumentException("no control " & id)
            Return e
        End Function

        Private Sub ShowRibbon()
            Console.WriteLine("ribbon minimized: {0}", App.CommandBars("Ribbon").Height = 0)
            If ribbonXml Is Nothing Then Return
            For Each e In ribbonXml.Descendants().Where(Function(x) x.Attribute("id") IsNot Nothing OrElse x.Attribute("idMso") IsNot Nothing)
                Dim text = String.Format("{0} {1} label=""{2}"" visible={3} enabled={4}", e.Name.LocalName, New RibbonControl(e).Id,
                                         State(e, "label", ""), State(e, "visible", True), State(e, "enabled", True))
                If Attr(e, "getImage") IsNot Nothing OrElse Attr(e, "imageMso") IsNot Nothing Then text &= " image=" & (State(e, "image", Attr(e, "imageMso")) IsNot Nothing)
                If Attr(e, "getItemCount") IsNot Nothing Then
                    Dim n As Integer = CInt(Callback(Attr(e, "getItemCount"), New RibbonControl(e)))
                    Dim items = Enumerable.Range(0, n).Select(Function(i) CStr(Callback(Attr(e, "getItemLabel"), New RibbonControl(e), i)))
                    text &= String.Format(" items=[{0}] selected={1}", String.Join("|", items), Callback(Attr(e, "getSelectedItemIndex"), New RibbonControl(e)))
                End If
                Console.WriteLine(text)
            Next
        End Sub

        Private Sub ShowMenu(ByVal e As XElement)
            Dim content As String = CStr(Callback(Attr(e, "getContent"), New RibbonControl(e)))
            If content Is Nothing Then Return
            lastMenu = XElement.Parse(content)
            For Each x In lastMenu.Descendants()
                Dim depth = x.Ancestors().Count()
                Console.WriteLine("{0}{1} {2} ""{3}""{4}", New String(" "c, depth * 2), x.Name.LocalName, Attr(x, "id"), Attr(x, "label"),
                                  If(Attr(x, "onAction") Is Nothing, "", String.Format(" tag=""{0}"" onAction={1}", Attr(x, "tag"), Attr(x, "onAction"))))
            Next
        End Sub

        Private Sub Click(ByVal id As String)
            Dim e = FindControl(id)
            If CStr(State(e, "enabled", True)).ToLower() = "false" Then
                Console.WriteLine("{0} is disabled", id)
                Return
            End If
            Callback(Attr(e, "onAction"), New RibbonControl(e))
        End Sub

        ''' <summary>call member [arg|arg...]: what VBA does with COMAddIns(...).Object.</summary>
        Private Sub CallAutomation(ByVal rest As String)
            Dim sp As Integer = rest.IndexOf(" "c)
            Dim member As String = If(sp < 0, rest, rest.Substring(0, sp))
            Dim args As Object() = If(sp < 0, New Object() {}, rest.Substring(sp + 1).Split("|"c).Cast(Of Object).ToArray())
            Dim prop = automation.GetType().GetProperty(member, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            Dim kind = If(prop Is Nothing, CallType.Method, If(args.Length > 0, CallType.Let, CallType.Get))
            Dim result = CallByName(automation, member, kind, args)
            If kind <> CallType.Let AndAlso (prop IsNot Nothing OrElse result IsNot Nothing) Then
                Console.WriteLine("= {0}", If(TypeOf result Is Array, String.Join("|", CType(result, Array).Cast(Of Object)), result))
            End If
        End Sub

        ''' <summary>Prints each modal dialog and answers it with the next queued answer: a button's text, then name=value for its
        ''' fields. A dialog that stays open after the click is answered again.</summary>
        Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If Not f.Visible OrElse Not f.Modal OrElse Not seen.Add(f) Then Continue For
                Dim msg = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                If msg IsNot Nothing Then
                    Console.WriteLine("MsgBox [{0}] {1}", f.Text, CStr(msg.GetValue(f)).Replace(vbCr, ""))
                Else
                    Console.WriteLine("Dialog [{0}]", f.Text)
                    Describe(f)
                End If
                Dim answer As String = If(answers.Count > 0, answers.Dequeue(), If(msg IsNot Nothing, "OK", "Abbrechen"))
                Dim parts = answer.Split({" "c}, 2)
                For Each field In If(parts.Length > 1, parts(1).Split(";"c), {})
                    Dim kv = field.Split({"="c}, 2)
                    Try
                        Dim c = f.Controls.Find(kv(0).Trim(), True).First()
                        If TypeOf c Is ListBox Then CType(c, ListBox).SelectedIndex = CInt(kv(1)) Else c.Text = kv(1)
                    Catch ex As Exception
                        Console.WriteLine("  cannot set {0}: {1}", field, ex.Message)
                    End Try
                Next
                Dim button = AllControls(f).OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = parts(0))
                Console.WriteLine("  answered {0}", parts(0))
                ' Posted, so that a message box the click shows gets answered too.
                If button Is Nothing Then f.Close()
                f.BeginInvoke(New MethodInvoker(Sub()
                                                    If button IsNot Nothing Then button.PerformClick()
                                                    seen.Remove(f)
                                                End Sub))
            Next
        End Sub

        Private Function AllControls(ByVal c As Control) As IEnumerable(Of Control)
            Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
        End Function

        Private Sub Describe(ByVal f As Form)
            For Each c In AllControls(f)
                If TypeOf c Is DataGridView Then
                    Dim g = CType(c, DataGridView)
                    Console.WriteLine("  {0}: {1}", c.Name, String.Join(" | ", g.Columns.Cast(Of DataGridViewColumn).Select(Function(col) col.HeaderText)))
                    For Each r As DataGridViewRow In g.Rows
                        If Not r.IsNewRow Then Console.WriteLine("  {0}: {1}", c.Name, String.Join(" | ", r.Cells.Cast(Of DataGridViewCell).Select(Function(x) x.Value)))
                    Next
                ElseIf TypeOf c Is ListBox Then
                    Dim l = CType(c, ListBox)
                    Console.WriteLine("  {0}: [{1}] selected={2}", c.Name, String.Join("|", l.Items.Cast(Of Object)), l.SelectedIndex)
                ElseIf Not TypeOf c Is Button AndAlso c.Text <> "" Then
                    Console.WriteLine("  {0}: {1}", c.Name, c.Text)
                End If
            Next
        End Sub
    End Module
End Namespace
