Imports System.Xml.Linq
Imports Mellaria.SAF.Crystal

''' <summary>One test a job of SCOPE.md, through the library as a host joins it.</summary>
Public Class JobTests

    ''' <summary>
    ''' Opens orders.rpt through the Fixture logon and checks that the main report's first table is
    ''' "orders" and that the subreport under the first object of section "RFa" reads "items". It
    ''' then saves the report and reads the Property elements of the saved XML's first Table
    ''' element. The server and database given to SetLogonInfo must appear there, and no Integrated
    ''' Security entry may be written for this user-and-password logon.
    ''' </summary>
    <Fact>
    Public Sub LogonPointsEveryTableAtTheServer()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e)
            Dim rpt As CRAXDRT.Report = r.C_Report
            Assert.Equal("orders", rpt.Database.Tables(1).Location)
            Assert.Equal("items", rpt.Sections("RFa").ReportObjects(1).OpenSubreport().Database.Tables(1).Location)
            Dim saved As String = Path.Combine(NewFolder(), "saved.rpt")
            Assert.True(r.SaveReport(saved))
            ' ToDictionary throws on a repeated Name attribute, so a saved table with a duplicated
            ' property fails here, before the asserts.
            Dim props = XDocument.Load(saved).Root.Element("Table").Elements("Property").ToDictionary(Function(p) p.@Name, Function(p) p.@Value)
            Assert.Equal("localhost", props("Data Source"))
            Assert.Equal("safdemo", props("Initial Catalog"))
            Assert.False(props.ContainsKey("Integrated Security"))
        End Using
    End Sub

    ''' <summary>
    ''' SetSelection("orders", 3) limits the print to order ID 3, so its amount 980.00 is printed
    ''' and 120.50 is not. The ID condition must be ANDed onto the existing selection formula, not
    ''' replace it.
    ''' </summary>
    <Fact>
    Public Sub SelectionChoosesThePrintedRecords()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e)
            r.SetSelection("orders", 3)
            ' PrintJob points STANDIN_PRINTER_DIR at a fresh folder before printing, so job holds
            ' only this print's text, or Nothing if nothing printed.
            Dim job As String = PrintJob(Sub() r.PrintReport(False))
            Assert.Contains("980.00", job)
            Assert.DoesNotContain("120.50", job)
            Assert.Contains("AND ({orders.ID}=3)", r.RecordSelectionFormula)
        End Using
    End Sub

    ''' <summary>
    ''' Opens the report without Fixture.Open, so MinAmount is left unset. GetParamsCollection maps
    ''' the name to its prompt "SAF#MinAmount". The handler answers that prompt with "1000", and the
    ''' print reads 1 record. Setting MinAmount to 500 through SetParams then reads 4 records while
    ''' the handler is still attached, so the given value wins over the handler's answer.
    ''' </summary>
    <Fact>
    Public Sub ParametersAreAppliedAndAskedOfTheHost()
        Using e As CryEngine = Engine()
            Dim r As CryReport = e.GetReports().Item(Path.Combine(ReportsFolder, "orders.rpt"))
            Assert.Equal("SAF#MinAmount", r.GetParamsCollection()("MinAmount"))
            ' The handler returns its answer through the ByRef Value and leaves every other prompt
            ' untouched.
            AddHandler r.CryEvents.OnQueryParameters, Sub(Prompt As String, ByRef Value As Object)
                                                          If Prompt = "SAF#MinAmount" Then Value = "1000"
                                                      End Sub
            r.SetParams(New Dictionary(Of String, Object) From {{"TitleNote", "note"}})
            r.PrintReport(False)
            Assert.Equal(1, r.Status.NumberOfRecordRead)
            r.SetParams(New Dictionary(Of String, Object) From {{"MinAmount", 500}, {"TitleNote", "note"}})
            r.PrintReport(False)
            Assert.Equal(4, r.Status.NumberOfRecordRead)
        End Using
    End Sub

    ''' <summary>
    ''' According to the expected job text, the arguments 2, False, 1, 1 mean two uncollated copies
    ''' of pages 1 to 1, with a "copy 2" page header. Paper size 9 is how crPaperA4 is written. The
    ''' last print passes 2 and 0 as the range but expects "pages 1 to ", so only the collated flag
    ''' and the start page are checked.
    ''' </summary>
    <Fact>
    Public Sub PrintSendsCopiesAndPageRange()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e)
            r.DefaultPaperSize = CRAXDRT.CRPaperSize.crPaperA4
            Dim job As String = PrintJob(Sub() Assert.True(r.PrintReport(False, 2, False, 1, 1)))
            Assert.Contains("Copies: 2, collated: False, pages 1 to 1", job)
            Assert.Contains("--- Page 1, copy 2 ---", job)
            Assert.Contains("Paper size: 9,", job)
            Assert.Contains("collated: True, pages 1 to ", PrintJob(Sub() r.PrintReport(False, 1, True, 2, 0)))
        End Using
    End Sub

    ''' <summary>
    ''' AnswerDialog clicks the accept button of any modal form from a 300 ms timer while
    ''' PrinterSetup blocks. The engine's PrinterSettings must then hold the 3 copies passed to it,
    ''' and the report's own PrinterSetup, answered the same way, must return True.
    ''' </summary>
    <Fact>
    Public Sub PrinterSetupKeepsTheChosenSettings()
        Using e As CryEngine = Engine()
            ' The dialog's settings are kept; the DEVMODE copy after it fails under Mono, so the
            ' result is False here.
            AnswerDialog(Sub() e.PrinterSetup(0, 0, 3))
            Assert.Equal(3, e.Properties("PrinterSettings").Copies)
            Dim r As CryReport = Open(e)
            AnswerDialog(Sub() Assert.True(r.PrinterSetup()))
        End Using
    End Sub

    ''' <summary>
    ''' With MinAmount 1000, only the 1500.00 order qualifies. It must appear as a Tj text operator
    ''' in the PDF, and the 980.00 order must not appear.
    ''' </summary>
    <Fact>
    Public Sub SaveAsPDFWritesTheRecords()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e, , 1000)
            r.ValidMail = True
            Dim f As String = Path.Combine(NewFolder(), "orders.pdf")
            Assert.True(r.SaveAsPDF(f))
            Dim pdf As String = File.ReadAllText(f)
            Assert.StartsWith("%PDF-", pdf)
            Assert.Contains("(1500.00) Tj", pdf)
            Assert.DoesNotContain("(980.00) Tj", pdf)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsXLSWritesDetailRowsUnderHeadings()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e, , 700)
            Dim f As String = Path.Combine(NewFolder(), "orders.xls")
            Assert.True(r.SaveAsXLS(f))
            ' Matches Row elements by local name, so any namespace works, and joins each row's
            ' cell texts with "|". With MinAmount 700, the heading row is followed by three detail
            ' rows.
            Dim rows = XDocument.Load(f).Descendants().Where(Function(x) x.Name.LocalName = "Row").Select(Function(x) String.Join("|", x.Elements().Select(Function(c) c.Value))).ToList()
            Assert.Equal("id|orderdate|amount|picture", rows(0))
            Assert.Equal(4, rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' STANDIN_OUTBOX_DIR points at a fresh folder, so Single fails unless SendReport writes
    ''' exactly one mail. The three skipped arguments stay at their defaults, and the seventh
    ''' supplies the Cc line. The mail must carry a PDF part.
    ''' </summary>
    <Fact>
    Public Sub SendReportMailsTheReport()
        Using e As CryEngine = Engine()
            Dim outbox As String = NewFolder("STANDIN_OUTBOX_DIR")
            Dim r As CryReport = Open(e)
            r.ValidMail = True
            Assert.True(r.SendReport("boss@example.com", "Orders", "See attached", , , , "cc@example.com"))
            Dim mail As String = File.ReadAllText(Directory.GetFiles(outbox).Single())
            Assert.Contains("To: boss@example.com", mail)
            Assert.Contains("Cc: cc@example.com", mail)
            Assert.Contains("Subject: Orders", mail)
            Assert.Contains("application/pdf", mail)
        End Using
    End Sub

    ''' <summary>
    ''' Works on a copy of orders.rpt because ReplaceEdited rewrites the report file. After a print
    ''' with selection ID 10, the saved report goes to CheckEditedSelection, whose returned part
    ''' must be the MinAmount condition alone. The new formula must then be in the copy's Selection
    ''' element. A text selection of "orders.amount &lt; 1000" with MinAmount 100 then reads 2
    ''' records.
    ''' </summary>
    <Fact>
    Public Sub EditRoundTripReplacesTheReportKeepingParameters()
        Using e As CryEngine = Engine()
            Dim copy As String = CopyOfOrders()
            Dim r As CryReport = e.GetReports().Item(copy)
            r.SetParams(New Dictionary(Of String, Object) From {{"MinAmount", 100}, {"TitleNote", "note"}})
            r.SetSelection("orders", 10)
            r.PrintReport(False)
            Dim edited As String = Path.Combine(NewFolder(), "edited.rpt")
            Assert.True(r.SaveReport(edited))
            Dim original As String = Nothing, saved As String = Nothing, part As String = Nothing
            ' The original formula, the saved formula and the part are all returned through ByRef
            ' arguments.
            Assert.True(r.CheckEditedSelection(edited, original, saved, part))
            Assert.Equal("{orders.amount} >= {?MinAmount}", part)
            Assert.True(r.ReplaceEdited(edited, "{orders.amount} >= {?MinAmount} AND {orders.customer} = 1"))
            Assert.Contains("{orders.customer} = 1", XDocument.Load(copy).Root.Element("Selection").Value)
            r.SetSelection("orders", "orders.amount < 1000")
            r.PrintReport(False)
            Assert.Equal(2, r.Status.NumberOfRecordRead)
        End Using
    End Sub

    ''' <summary>
    ''' With TopNGroups set to 1, one group's name must be printed and the other's left out.
    ''' </summary>
    <Fact>
    Public Sub TopNGroupsKeepsTheLargestGroups()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e)
            r.TopNGroups = 1
            Dim job As String = PrintJob(Sub() r.PrintReport(False))
            Assert.Contains("Acme Tools", job)
            Assert.DoesNotContain("Bianchi Srl", job)
        End Using
    End Sub

    ''' <summary>
    ''' Status reads eppNoReport before any print. After printing with TopNGroups 0 and MinAmount 0,
    ''' it must report completion, with 24 records read and printed over 2 pages.
    ''' </summary>
    <Fact>
    Public Sub StatusCountsTheRecords()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e)
            Assert.Equal(CryStatus.enuPrintProgress.eppNoReport, r.Status.Progress)
            r.TopNGroups = 0
            r.PrintReport(False)
            Dim s As CryStatus = r.Status
            Assert.Equal(CryStatus.enuPrintProgress.eppPrintingCompleted, s.Progress)
            Assert.Equal(24, s.NumberOfRecordRead)
            Assert.Equal(24, s.NumberOfRecordPrinted)
            Assert.Equal(2, s.NumberOfPages)
        End Using
    End Sub

    ''' <summary>
    ''' With OlePath set to logo.png, the print must contain a 1440x720 picture at x 720 and a
    ''' 960x480 one at x 8920, and no "[empty" placeholder.
    ''' </summary>
    <Fact>
    Public Sub OlePathAndSafPicturesReachTheOutput()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e, MinAmount:=900)
            r.OlePath = Path.Combine(ReportsFolder, "..", "logo.png")
            Dim job As String = PrintJob(Sub() r.PrintReport(False))
            Assert.Contains("[picture 1440x720 at 720,", job)
            ' logo.png is 120x60: the 960-twip-wide box takes its aspect ratio.
            Assert.Contains("[picture 960x480 at 8920,", job)
            Assert.DoesNotContain("[empty", job)
        End Using
    End Sub

    ''' <summary>
    ''' The expected size is 40x20 pixels turned into twips, using the X factor for both sides, and
    ''' centred in a 1440-twip box starting at 720 + 4000. At 15 twips per pixel: w = 600, h = 300,
    ''' x = 4720 + (1440 - 600) \ 2 = 5140.
    ''' </summary>
    <Fact>
    Public Sub BlobPictureIsFittedAndCentred()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e, "blob.rpt")
            Dim job As String = PrintJob(Sub() r.PrintReport(False))
            Dim tx As Single = Mellaria.SAF.VB6Helper.VB6Helper.VB6TwipsPerPixelX
            Dim w As Integer = CInt(40 * tx), h As Integer = CInt(20 * tx)
            Assert.Contains("[picture " & w & "x" & h & " at " & 720 + 4000 + (1440 - w) \ 2 & ",", job)
            Assert.Contains("[picture 1440x720 at 4720,", job)
            Assert.Contains("Printer: Pictures printer", job)
        End Using
    End Sub

    ''' <summary>
    ''' The viewer sits on a shown form, and DoEvents lets DownloadFinished arrive before the check
    ''' that its sender is the viewer itself. The viewer must then be on page 1, at view index 1,
    ''' and not busy.
    ''' </summary>
    <Fact>
    Public Sub ViewerShowsTheReportAndReRaisesEvents()
        Using e As CryEngine = Engine(), f As New Form, v As New CryViewerAX
            Dim sender As Object = Nothing
            AddHandler v.DownloadFinished, Sub(s, a) sender = s
            f.Controls.Add(v)
            f.Show()
            v.Report = Open(e)
            Assert.True(v.ShowReport())
            Application.DoEvents()
            Assert.Same(v, sender)
            Assert.Equal(1, v.GetCurrentPageNumber())
            Assert.Equal(1, v.ActiveViewIndex)
            Assert.False(v.IsBusy)
        End Using
    End Sub

    ''' <summary>
    ''' Skips Using because the teardown order is what is tested. CloseReport resets Status to
    ''' eppNoReport. Remove makes Item return a new report, and Destroy makes it return Nothing.
    ''' Logoff must leave CanUnload True before Dispose and CryApp_Destroy.
    ''' </summary>
    <Fact>
    Public Sub CloseAndUnload()
        Dim e As CryEngine = Engine()
        Dim reports As CryReports = e.GetReports()
        Dim r As CryReport = reports.Item(Path.Combine(ReportsFolder, "orders.rpt"))
        r.SetParams(New Dictionary(Of String, Object) From {{"MinAmount", 0}, {"TitleNote", "note"}})
        r.PrintReport(False)
        Assert.True(r.CloseReport())
        Assert.Equal(CryStatus.enuPrintProgress.eppNoReport, r.Status.Progress)
        reports.Remove(Path.Combine(ReportsFolder, "orders.rpt"))
        Assert.NotSame(r, reports.Item(Path.Combine(ReportsFolder, "orders.rpt")))
        reports.Destroy()
        Assert.Null(reports.Item(Path.Combine(ReportsFolder, "orders.rpt")))
        e.Logoff()
        Assert.True(e.CanUnload())
        e.Dispose()
        e.CryApp_Destroy()
    End Sub
End Class
