' The example host: drives the library as a host application does. One run logs on, opens REPORT and
' runs one verb, or several joined by "then". See README.md for the command lines.
'   Example.exe [options] REPORT VERB [ARGS] [then VERB [ARGS]]...
' Options:
'   --logon TYPE SERVER DATABASE USER PASSWORD  TYPE mssql|jet|jet40|none (default: mssql localhost safdemo saf safpass)
'   --select TABLE SEL    SEL: ID | ID,ID,... (array) | coll:ID,ID,... (Collection) | "{formula}" | SQL | null | nothing
'   --special TERMS       the special selection (";"-separated terms)
'   --param NAME=VALUE    given to SetParams (repeatable)
'   --answer PROMPT=VALUE the answer to OnQueryParameters for a SAF# prompt ("SAF#" may be left out; repeatable)
'   --dialog NAME=VALUE   set in ShowParametersDialogEvent; a parameter without one cancels the dialog (repeatable)
'   --ole PATH | --printer NAME | --paper SIZE | --topn N | --validmail | --forcesave
'   --close-after SECONDS [--screenshot FILE]   view: close the form by itself (screenshot just before)
' Verbs: params | print [COPIES [COLLATE [START [STOP [USEDEFAULT]]]]] | pdf FILE [TEMPONLY] | xls FILE
'   | mail ADDRESS [SUBJECT [MESSAGE [CC [BCC [ATTACHMENT]]]]] | save FILE | check FILE | replace FILE [SELECTION]
'   | status | setup | view [PAGE] | close [keep]
Module Example

    ''' <summary>
    ''' Reassigned from Rep.CryEvents before each verb; assigning a WithEvents field moves the
    ''' Handles subs below onto the new object, so the report's events always reach this module.
    ''' </summary>
    Private WithEvents Events As CryEvents
    ''' <summary>
    ''' Set only while View runs and cleared after the form closes, so the viewer's events reach
    ''' Viewer_Event during that time only.
    ''' </summary>
    Private WithEvents Viewer As CryViewerAX
    ''' <summary>
    ''' Filled by --answer and read by Events_OnQueryParameters; a key may be the full prompt or the
    ''' prompt without "SAF#", compared without regard to case.
    ''' </summary>
    Private ReadOnly Answers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Parameter field names mapped to the text that Events_ShowParametersDialog converts and sets;
    ''' a field missing here cancels the dialog.
    ''' </summary>
    Private ReadOnly DialogValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Every option not handled by name, keyed without its leading "--"; most code only tests
    ''' whether a key is present, so the flags store "1".
    ''' </summary>
    Private ReadOnly Opts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Engine As CryEngine
    Private Reports As CryReports
    Private Rep As CryReport
    Private ReportPath As String

    ''' <summary>
    ''' The viewer control and the Windows Forms loop started in View need a single-threaded
    ''' apartment.
    ''' </summary>
    <STAThread>
    Function Main(ByVal Args() As String) As Integer
        ' Used when --logon is not given, in the order TYPE, SERVER, DATABASE, USER, PASSWORD.
        Dim logon() As String = {"mssql", "localhost", "safdemo", "saf", "safpass"}
        Dim params As Dictionary(Of String, Object) = Nothing
        Dim table As String = Nothing, selection As Object = Nothing, special As String = ""
        Dim rest As New List(Of String)
        For i As Integer = 0 To Args.Length - 1
            Dim a As String = Args(i)
            Select Case a
                ' Takes the next five arguments and skips them through i; if fewer are left, Take
                ' returns fewer and the length check below rejects the command line.
                Case "--logon" : logon = Args.Skip(i + 1).Take(5).ToArray() : i += 5
                ' Reads TABLE and SEL and skips both; ParseSelection decides the type of the
                ' selection, e.g. "coll:3,4" becomes a Collection and "3,4" an Integer array.
                Case "--select" : table = Args(i + 1) : selection = ParseSelection(Args(i + 2)) : i += 2
                Case "--special" : special = Args(i + 1) : i += 1
                Case "--param", "--answer", "--dialog"
                    i += 1
                    ' The split is limited to two parts so a value may itself contain "=": "A=b=c"
                    ' gives key "A" and value "b=c".
                    Dim kv() As String = Args(i).Split(New Char() {"="c}, 2)
                    If a = "--answer" Then Answers(kv(0)) = kv(1) : Continue For
                    If a = "--dialog" Then DialogValues(kv(0)) = kv(1) : Continue For
                    ' params stays Nothing unless some --param is given, so SetParams is called
                    ' only then.
                    If params Is Nothing Then params = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    params(kv(0)) = kv(1)
                Case "--validmail", "--forcesave" : Opts(a.Substring(2)) = "1"
                Case Else
                    ' Any other "--name" takes the next argument as its value; arguments without
                    ' "--" are positional: the report path first, then verbs and their arguments.
                    If a.StartsWith("--") Then Opts(a.Substring(2)) = Args(i + 1) : i += 1 Else rest.Add(a)
            End Select
        Next
        ' At least REPORT and one VERB are required; exit code 2 marks a usage error, unlike 1 for
        ' a library failure.
        If rest.Count < 2 Or logon.Length < 5 Then
            Console.Error.WriteLine("usage: Example.exe [options] REPORT VERB [ARGS] [then VERB [ARGS]]... (see Example.vb)")
            Return 2
        End If
        ReportPath = rest(0)

        Try
            Engine = New CryEngine
            ' The enum member name is built from TYPE: "jet40" becomes "ecstmsjet40" and "mssql"
            ' becomes "ecstmssql", parsed without regard to case; an unknown TYPE throws and ends
            ' the run with code 1.
            Dim type As CryEngine.CryServerTypes = [Enum].Parse(GetType(CryEngine.CryServerTypes), "ecst" & logon(0).Replace("jet", "msjet"), True)
            Console.WriteLine("SetLogonInfo: " & Engine.SetLogonInfo(type, logon(1), logon(2), logon(3), logon(4)))
            Reports = Engine.GetReports()
            ' The report is looked up by its path, the same key that the close verb later passes
            ' to Reports.Remove.
            Rep = Reports.Item(ReportPath)
            If Opts.ContainsKey("ole") Then Rep.OlePath = Opts("ole")
            If Opts.ContainsKey("printer") Then Rep.DefaultPrinter = Opts("printer")
            If Opts.ContainsKey("paper") Then Rep.DefaultPaperSize = CShort(Opts("paper"))
            If Opts.ContainsKey("topn") Then Rep.TopNGroups = CInt(Opts("topn"))
            ' Assigned on every run, so ValidMail is False unless --validmail was given.
            Rep.ValidMail = Opts.ContainsKey("validmail")
            If table IsNot Nothing Then Console.WriteLine("SetSelection: " & Rep.SetSelection(table, selection, special))
            If params IsNot Nothing Then Console.WriteLine("SetParams: " & Rep.SetParams(params))
        Catch ex As Exception
            Return Failed()
        End Try

        ' Splits the verbs at each "then": "R pdf a.pdf then close" gives [pdf, a.pdf] and
        ' [close]; rest(0), the report path, is skipped.
        Dim verbs As New List(Of List(Of String)) From {New List(Of String)}
        For Each a As String In rest.Skip(1)
            If a = "then" Then verbs.Add(New List(Of String)) Else verbs(verbs.Count - 1).Add(a)
        Next
        ' The first verb that fails stops the run with exit code 1, and later verbs do not run.
        For Each v As List(Of String) In verbs
            If Not RunVerb(v) Then Return 1
        Next
        Return 0
    End Function

    ''' <summary>Runs one verb and prints what the library returned and the files written.</summary>
    Private Function RunVerb(ByVal v As List(Of String)) As Boolean
        ' Files already in the printer and outbox folders are recorded here, so that the Finally
        ' block lists only the files this verb added.
        Dim outDirs() As String = {Folder("printer"), Folder("outbox")}
        Dim before = outDirs.SelectMany(Function(d) Directory.GetFiles(d)).ToList()
        Dim force As Boolean = Opts.ContainsKey("forcesave")
        Dim r As Object = Nothing
        Console.WriteLine("== " & String.Join(" ", v))
        Try
            If Rep IsNot Nothing Then Events = Rep.CryEvents ' CloseReport drops the report's CryEvents
            Select Case v(0)
                Case "params"
                    Console.WriteLine("  CheckOLEDB: " & Rep.CheckOLEDB())
                    Dim prompts As Dictionary(Of String, String) = Rep.GetParamsCollection()
                    ' Exit Select skips only the listing; the LastError and status lines after the
                    ' Select are still printed.
                    If prompts Is Nothing Then Console.WriteLine("  GetParamsCollection: Nothing") : Exit Select
                    For Each kv In prompts
                        Console.WriteLine("  parameter " & kv.Key & " -> prompt """ & kv.Value & """")
                    Next
                Case "print"
                    ' Missing arguments take their defaults from Arg: "print 2" gives 2 copies,
                    ' collated, pages 0 to 0, and False for the last flag.
                    r = Rep.PrintReport(False, CInt(Arg(v, 1, 1)), CBool(Arg(v, 2, True)), CInt(Arg(v, 3, 0)), CInt(Arg(v, 4, 0)), CBool(Arg(v, 5, False)))
                Case "pdf" : r = Rep.SaveAsPDF(v(1), False, CBool(Arg(v, 2, False)), force)
                Case "xls" : r = Rep.SaveAsXLS(v(1), False, force)
                ' The empty slot leaves that optional argument at its default; address, subject,
                ' message, CC, BCC and attachment come from positions 1 to 6.
                Case "mail" : r = Rep.SendReport(v(1), Arg(v, 2, ""), Arg(v, 3, ""), , False, False, Arg(v, 4, ""), Arg(v, 5, ""), Arg(v, 6, ""))
                Case "save" : r = Rep.SaveReport(v(1))
                Case "check"
                    Dim original As String = "", saved As String = "", edited As String = ""
                    ' The three strings are passed ByRef and printed after the call with whatever
                    ' the library wrote into them.
                    r = Rep.CheckEditedSelection(v(1), original, saved, edited)
                    Console.WriteLine("  OriginalSel: " & Shown(original) & vbLf & "  SavedSel: " & Shown(saved) & vbLf & "  EditedSel: " & Shown(edited))
                Case "replace" : r = If(v.Count > 2, Rep.ReplaceEdited(v(1), v(2)), Rep.ReplaceEdited(v(1)))
                Case "status"
                    PrintStatus("Status before reading")
                    ' C_Report is an Object, so ReadRecords is a late-bound call; the status is
                    ' printed once before reading and again after the Select.
                    Dim report As Object = Rep.C_Report
                    If report Is Nothing Then Console.WriteLine("  C_Report: Nothing") Else report.ReadRecords()
                Case "setup"
                    Console.WriteLine("  CryEngine.PrinterSetup: " & Engine.PrinterSetup())
                    For Each p As String In {"Printer.DeviceName", "Printer.DriverName", "Printer.Port"}
                        Console.WriteLine("  CryEngine.Properties(" & p & "): " & Shown(Engine.Properties(p)))
                    Next
                    r = Rep.PrinterSetup()
                Case "view" : r = View(CInt(Arg(v, 1, 0)))
                Case "close"
                    ' Only a second argument equal to "keep" passes True, but any second argument
                    ' leads to the Exit Select below, so "close x" calls CloseReport(False) and
                    ' skips the teardown.
                    r = Rep.CloseReport(v.Count > 1 AndAlso v(1) = "keep")
                    If v.Count > 1 Then Exit Select ' "close keep": CloseReport(True) only, the report stays in use
                    ' The teardown runs in this order: remove the report from the collection, log
                    ' off, print CanUnload, then dispose the engine. Rep is set to Nothing so the
                    ' per-report output below is skipped; a later verb that uses Rep throws and is
                    ' reported as a failure.
                    Reports.Remove(ReportPath)
                    Engine.Logoff()
                    Console.WriteLine("  CanUnload: " & Engine.CanUnload())
                    Engine.Dispose()
                    Rep = Nothing
                Case Else
                    Console.Error.WriteLine("unknown verb: " & v(0))
                    Return False
            End Select
            If r IsNot Nothing Then Console.WriteLine("  result: " & r)
            Console.WriteLine("  LastError: " & Shown(Engine.LastError) & ", ConnectionFailed: " & Engine.ConnectionFailed)
            If Rep IsNot Nothing Then
                Select Case v(0)
                    Case "pdf" : Console.WriteLine("  SaveAsPDFError: " & Rep.SaveAsPDFError)
                    Case "xls" : Console.WriteLine("  SaveAsXLSError: " & Rep.SaveAsXLSError)
                    Case "mail" : Console.WriteLine("  SendMailError: " & Rep.SendMailError)
                End Select
                PrintStatus("Status")
                If Opts.ContainsKey("topn") Then Console.WriteLine("  TopNGroups: " & Rep.TopNGroups)
                ' Safe is needed because these properties throw when no report is open, for
                ' example after "close keep".
                Console.WriteLine("  SQLQueryString: " & Shown(Safe(Function() Rep.SQLQueryString)))
                Console.WriteLine("  RecordSelectionFormula: " & Shown(Safe(Function() Rep.RecordSelectionFormula)))
            End If
        Catch ex As Exception
            Failed()
            Return False
        Finally
            ' Runs after a failure too, so the size of the output file, or "not written", is
            ' always shown for verbs that take a file argument.
            If v.Count > 1 AndAlso {"pdf", "xls", "save"}.Contains(v(0)) Then
                Console.WriteLine("  " & v(1) & ": " & If(File.Exists(v(1)), New FileInfo(v(1)).Length & " bytes", "not written"))
            End If
            ' Except keeps only names that were not there before; a file overwritten under the
            ' same name is not listed.
            For Each f In outDirs.SelectMany(Function(d) Directory.GetFiles(d)).Except(before)
                Console.WriteLine("  new file: " & f & " (" & New FileInfo(f).Length & " bytes)")
            Next
        End Try
        Return True
    End Function

    ''' <summary>A form hosting the viewer: Report set, ShowReport called once the form is shown.</summary>
    Private Function View(ByVal Page As Integer) As Object
        Dim form As New Form With {.Text = "Example - " & ReportPath, .Width = 900, .Height = 700}
        Dim result As Object = Nothing
        Viewer = New CryViewerAX With {.Dock = DockStyle.Fill}
        form.Controls.Add(Viewer)
        ' The result of ShowReport is caught by the closure in the Shown handler and returned
        ' after Application.Run returns.
        Viewer.Report = Rep
        AddHandler form.Shown, Sub()
                                   result = Viewer.ShowReport()
                                   ' Page 0, the default, keeps the page that ShowReport opens on.
                                   If Page > 0 Then Viewer.ShowNthPage(Page)
                                   Console.WriteLine("  page " & Viewer.GetCurrentPageNumber() & ", IsBusy " & Viewer.IsBusy & ", ActiveViewIndex " & Viewer.ActiveViewIndex)
                               End Sub
        If Opts.ContainsKey("close-after") Then
            ' Seconds are converted to milliseconds: "2.5" gives 2500. This is the Forms timer, so
            ' Tick runs on the form's thread.
            Dim timer As New Timer With {.Interval = CInt(CDbl(Opts("close-after")) * 1000), .Enabled = True}
            AddHandler timer.Tick, Sub()
                                       ' The timer is stopped first so that Tick closes the form
                                       ' only once.
                                       timer.Stop()
                                       If Opts.ContainsKey("screenshot") Then ' ImageMagick's import, the whole screen
                                           ' WaitForExit makes the screenshot finish before the
                                           ' form is closed.
                                           Diagnostics.Process.Start("import", "-window root """ & Opts("screenshot") & """").WaitForExit()
                                           Console.WriteLine("  screenshot: " & Opts("screenshot"))
                                       End If
                                       form.Close()
                                   End Sub
        End If
        ' Blocks until the form closes; the Shown, Tick and viewer handlers all run inside this
        ' loop.
        Application.Run(form)
        Viewer = Nothing
        Return result
    End Function

    Private Sub Viewer_Event(ByVal Sender As Object, ByVal e As EventArgs) Handles Viewer.PrintButtonClicked, Viewer.DownloadStarted,
        Viewer.ViewChanged, Viewer.SearchButtonClicked, Viewer.DownloadFinished, Viewer.LastPageButtonClicked, Viewer.GoToPageNClicked,
        Viewer.FirstPageButtonClicked, Viewer.NextPageButtonClicked, Viewer.PrevPageButtonClicked, Viewer.OnReportSourceError, Viewer.KeyDown
        ' GetFields lists only public fields, which is empty for many EventArgs types; KeyData is
        ' appended by hand because KeyEventArgs exposes it as a property.
        Console.WriteLine("  viewer event " & e.GetType().Name & " from " & TypeName(Sender) & ": " &
                          String.Join(", ", e.GetType().GetFields().Select(Function(f) f.Name & "=" & Shown(f.GetValue(e)))) &
                          If(TypeOf e Is KeyEventArgs, CType(e, KeyEventArgs).KeyData.ToString(), ""))
    End Sub

    Private Sub Events_OnErrorOccured(ByVal errorMsg As String) Handles Events.OnErrorOccured
        Console.WriteLine("  event OnErrorOccured: " & Shown(errorMsg))
    End Sub

    Private Sub Events_OnQueryParameters(ByVal Prompt As String, ByRef Parameters As Object) Handles Events.OnQueryParameters
        Dim answer As String = Nothing
        ' The full prompt is tried first, then the prompt from its fifth character on, so --answer
        ' Year=2020 also answers the prompt "SAF#Year". Parameters is left untouched when there is
        ' no answer.
        If Answers.TryGetValue(Prompt, answer) OrElse Answers.TryGetValue(Mid(Prompt, 5), answer) Then Parameters = answer
        Console.WriteLine("  event OnQueryParameters: " & Prompt & " -> " & If(answer, "(no answer)"))
    End Sub

    Private Sub Events_ShowParametersDialog(ByRef Parameters As CRAXDRT.ParameterFieldDefinitions, ByRef Cancelled As Boolean) Handles Events.ShowParametersDialogEvent
        For Each p As CRAXDRT.ParameterFieldDefinition In Parameters
            Dim value As String = Nothing
            ' Fields that already have a current value are skipped and are not printed.
            If p.IsCurrentValueSet Then Continue For
            If Not DialogValues.TryGetValue(p.ParameterFieldName, value) Then
                ' A missing value marks the dialog as cancelled, but the loop goes on, so the
                ' fields after it still get their values.
                Cancelled = True
            ElseIf p.ValueType = CRAXDRT.CRFieldValueType.crStringField Then
                p.AddCurrentValue(value)
            Else ' as a dialog gives it back: a date or a number
                ' Types from crDateField upward are converted with CDate; string fields are
                ' handled above, so this also catches time, date-time and memo fields. Types below
                ' crDateField (numbers, currency, boolean) are converted with CDbl, e.g. "12.5"
                ' gives 12.5.
                p.AddCurrentValue(If(p.ValueType >= CRAXDRT.CRFieldValueType.crDateField, CObj(CDate(value)), CDbl(value)))
            End If
            Console.WriteLine("  event ShowParametersDialogEvent: " & p.ParameterFieldName & " (""" & p.Prompt & """) -> " & If(value, "(no value: cancel)"))
        Next
    End Sub

    Private Sub PrintStatus(ByVal Title As String)
        Dim s As CryStatus = Rep.Status
        ' Status may be Nothing, for example when no report is open; the title is then printed
        ' with "Nothing".
        If s Is Nothing Then Console.WriteLine("  " & Title & ": Nothing") : Return
        Console.WriteLine("  {0}: {1}, pages {2}, records read {3}, selected {4}, printed {5}", Title, s.Progress,
                          s.NumberOfPages, s.NumberOfRecordRead, s.NumberOfRecordSelected, s.NumberOfRecordPrinted)
    End Sub

    ''' <summary>Prints the library's exception (Err.Number, source, description); exit code 1.</summary>
    Private Function Failed() As Integer
        ' A Visual Basic Catch block loads the caught exception into Err, so this shows the
        ' exception just caught by the caller.
        Console.WriteLine("  ERROR " & Err.Number & " (" & Err.Source & "): " & Err.Description)
        Return 1
    End Function

    Private Function ParseSelection(ByVal s As String) As Object
        ' The literal words are checked first, so "null" passes DBNull.Value and "nothing" passes
        ' no selection at all.
        If s = "null" Then Return DBNull.Value
        If s = "nothing" Then Return Nothing
        Dim c As New Collection
        If s.StartsWith("coll:") Then Array.ForEach(s.Substring(5).Split(","c), Sub(id) c.Add(CInt(id))) : Return c
        ' A comma list becomes an Integer array only when every part is numeric: "1,2,3" gives
        ' {1,2,3}, while "a,b" falls through and is passed on as the raw string.
        If s.Contains(",") AndAlso s.Split(","c).All(Function(id) IsNumeric(id)) Then Return s.Split(","c).Select(Function(id) CInt(id)).ToArray()
        If IsNumeric(s) Then Return CInt(s)
        ' Anything else is passed on unchanged, such as a "{formula}" or an SQL text.
        Return s
    End Function

    Private Function Arg(ByVal v As List(Of String), ByVal Index As Integer, ByVal DefaultValue As Object) As Object
        ' Returns the argument text when present, or the typed default, so callers convert the
        ' result with CInt or CBool.
        Return If(v.Count > Index, v(Index), DefaultValue)
    End Function

    ''' <summary>The stand-in's printer or outbox folder (STANDIN_PRINTER_DIR, STANDIN_OUTBOX_DIR).</summary>
    Private Function Folder(ByVal Name As String) As String
        Dim d As String = Environ("STANDIN_" & Name.ToUpper() & "_DIR")
        ' Environ returns "" for an unset variable, so the default is "standin-printer" or
        ' "standin-outbox" under the temp folder; CreateDirectory also returns a folder that
        ' already exists.
        Return Directory.CreateDirectory(If(d = "", Path.Combine(Path.GetTempPath(), "standin-" & Name), d)).FullName
    End Function

    ''' <summary>A property that throws when no report is open (after close, or a refused report).</summary>
    Private Function Safe(ByVal Getter As Func(Of Object)) As Object
        ' Any exception becomes its type name in parentheses, e.g. "(NullReferenceException)", so
        ' one failing property does not end the verb.
        Try : Return Getter() : Catch ex As Exception : Return "(" & ex.GetType().Name & ")" : End Try
    End Function

    ''' <summary>A value on one line: Nothing and "" shown as such, line ends as \r and \n.</summary>
    Private Function Shown(ByVal Value As Object) As String
        If Value Is Nothing Then Return "Nothing"
        ' Value = "" is compared only after the type test, so an empty string is shown as "" and
        ' other values are never compared as strings.
        If TypeOf Value Is String AndAlso Value = "" Then Return """"""
        ' Line ends are escaped so every value stays on one output line: "a" CR LF "b" is printed
        ' as a\r\nb.
        Return Convert.ToString(Value).Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

End Module
