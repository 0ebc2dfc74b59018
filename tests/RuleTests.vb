Imports System.Xml.Linq
Imports Mellaria.SAF.Crystal

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Runs PrintReport(False), ignores its result and returns the engine's NumberOfRecordRead, so
    ''' each test measures a selection by how many rows the report read.
    ''' </summary>
    Private Shared Function RecordsRead(ByVal r As CryReport) As Integer
        r.PrintReport(False)
        Return r.Status.NumberOfRecordRead
    End Function

    <Fact>
    Public Sub SelectionForms()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e)
            r.SetSelection("orders", New Object() {1, 3})
            Assert.Equal(2, RecordsRead(r))
            ' An array becomes an IN list spliced in after WHERE, with a CRLF and a four-space
            ' indent, ahead of the designed ORDER BY.
            Assert.Contains("WHERE" & vbCrLf & "    orders.ID IN (1,3)" & vbCrLf & "ORDER BY", r.SQLQueryString)
            Dim c As New Collection From {2, 4, 6}
            r.SetSelection("orders", c)
            Assert.Equal(3, RecordsRead(r))
            r.SetSelection("orders", "orders.amount > 500")
            Assert.Equal(4, RecordsRead(r))
            r.SetSelection("orders", "{orders.customer} = 2")
            Assert.Equal(5, RecordsRead(r))
            ' A brace-style formula goes into RecordSelectionFormula rather than the SQL, and it
            ' is wrapped so that it begins with the "(//SAF#1" marker.
            Assert.StartsWith("(//SAF#1", r.RecordSelectionFormula)
            ' With DBNull as the value, the third argument carries the condition; the unqualified
            ' "amount < 50" still reads 4 rows.
            r.SetSelection("orders", DBNull.Value, "amount < 50")
            Assert.Equal(4, RecordsRead(r))
            ' A semicolon-separated list with an unknown table name still reads rows instead of
            ' raising, and the expected result is 2.
            r.SetSelection("orders", DBNull.Value, "nosuch.amount < 50;(orders.id < 3)")
            Assert.Equal(2, RecordsRead(r))
            ' A fresh copy starts with no selection. Nothing gives all 24 rows, and a single
            ' integer is taken as one ID, giving 1 row.
            r = Open(e, CopyOfOrders())
            r.SetSelection("orders", Nothing)
            Assert.Equal(24, RecordsRead(r))
            r.SetSelection("orders", 3)
            Assert.Equal(1, RecordsRead(r))
        End Using
    End Sub

    <Fact>
    Public Sub SqlSplicingKeepsTheDesignedClauses()
        Using e As CryEngine = Engine()
            ' The .rpt is XML here, so the designed SQL is taken from its SQL element and edited
            ' to build variant reports.
            Dim sql As String = XDocument.Load(Path.Combine(ReportsFolder, "orders.rpt")).Root.Element("SQL").Value
            ' The designed filter is "id = 1 OR id = 2" and the selection is IN (2,3). The two are
            ' ANDed, each in parentheses, so only id 2 passes and 1 row is read. The LF breaks in
            ' the design come back as CRLF.
            Dim r As CryReport = Open(e, CopyOfOrders(sql.Replace("ORDER BY", "WHERE" & vbLf & "    ""orders"".""id"" = 1 OR ""orders"".""id"" = 2" & vbLf & "ORDER BY")))
            r.SetSelection("orders", New Object() {2, 3})
            Assert.Equal(1, RecordsRead(r))
            Assert.EndsWith("WHERE" & vbCrLf & "    (""orders"".""id"" = 1 OR ""orders"".""id"" = 2) AND (orders.ID IN (2,3))" & vbCrLf & "ORDER BY ""customers"".""name"", ""orders"".""id""", r.SQLQueryString)

            ' Backtick-quoted SQL with only GROUP BY: the condition is expected to go before GROUP
            ' BY, and the rebuilt clause uses double-quoted identifiers.
            r = Open(e, CopyOfOrders("SELECT `orders`.`customer`, sum(`orders`.`amount`) AS amount" & vbCrLf &
                "FROM `orders` `orders`" & vbCrLf & "GROUP BY `orders`.`customer`"))
            r.SetSelection("orders", "orders.amount > 500")
            Assert.NotNull(r.C_Report)
            Assert.EndsWith("WHERE" & vbCrLf & "    orders.amount > 500" & vbCrLf & "GROUP BY ""orders"".""customer""", r.SQLQueryString)

            ' With both GROUP BY and ORDER BY present, WHERE goes before GROUP BY and both later
            ' clauses keep their order; 4 rows are read.
            r = Open(e, CopyOfOrders(sql.Replace("ORDER BY", "GROUP BY ""orders"".""id"", ""customers"".""id""" & vbLf & "ORDER BY")))
            r.SetSelection("orders", "orders.amount > 500")
            Assert.Equal(4, RecordsRead(r))
            Assert.EndsWith("    orders.amount > 500" & vbCrLf & "GROUP BY ""orders"".""id"", ""customers"".""id""" & vbCrLf & "ORDER BY ""customers"".""name"", ""orders"".""id""", r.SQLQueryString)
        End Using
        ' Under the ecstMSJET server type the query text still starts with the backtick-quoted
        ' column list after a selection is set.
        Using e As CryEngine = Engine(, CryEngine.CryServerTypes.ecstMSJET)
            Dim r As CryReport = Open(e)
            r.SetSelection("orders", "orders.amount > 500")
            Assert.NotNull(r.C_Report)
            Assert.StartsWith("SELECT `orders`.`id`", r.SQLQueryString)
        End Using
    End Sub

    <Fact>
    Public Sub SqlSelectionIsSplicedAgainAfterMailCopyAndSave()
        Using e As CryEngine = Engine()
            ' Sent mail is expected in this folder, as NoDataWritesNothingUnlessForced checks by
            ' listing its files.
            NewFolder("STANDIN_OUTBOX_DIR")
            Dim r As CryReport = Open(e)
            r.ValidMail = True
            r.SetSelection("orders", "orders.amount > 500")
            Assert.True(r.SendReport("boss@example.com", Attachment:="orders"))
            Assert.Equal(4, RecordsRead(r))
            Assert.True(r.SaveReport(Path.Combine(NewFolder(), "saved.rpt")))
            Assert.Equal(4, RecordsRead(r))
        End Using
    End Sub

    <Fact>
    Public Sub TempFileOnlyOutputIsNotReusedAsTempFile()
        Using e As CryEngine = Engine()
            Dim d As String = NewFolder()
            Dim r As CryReport = Open(e)
            r.ValidMail = True
            Assert.True(r.SaveAsPDF(Path.Combine(d, "mine.pdf").Replace("/", "\"), , True))
            Assert.True(r.SaveAsPDF(Path.Combine(d, "next.pdf")))
            Assert.True(File.Exists(Path.Combine(d, "mine.pdf")))
            Assert.True(r.SaveAsXLS(Path.Combine(d, "mine.xls").Replace("/", "\"), True))
            Assert.True(r.SaveAsXLS(Path.Combine(d, "next.xls")))
            Assert.True(File.Exists(Path.Combine(d, "mine.xls")))
        End Using
    End Sub

    <Fact>
    Public Sub IntegratedSecurityForDomainOrNoUser()
        Using e As CryEngine = Engine(, , "LOCAL\saf")
            Dim r As CryReport = Open(e)
            Dim saved As String = Path.Combine(NewFolder(), "saved.rpt")
            Assert.NotNull(r.C_Report)
            r.SaveReport(saved)
            Assert.Contains(XDocument.Load(saved).Root.Element("Table").Elements("Property"), Function(p) p.@Name = "Integrated Security" And p.@Value = "true")
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsTheLogon()
        Using e As CryEngine = Engine("wrong")
            Dim r As CryReport = Open(e)
            Dim message As String = Nothing
            AddHandler r.CryEvents.OnErrorOccured, Sub(m As String) message = m
            Assert.False(r.PrintReport(False))
            Assert.True(e.ConnectionFailed)
            Assert.StartsWith(vbObjectError + 32349 & ", CRAXDRT, Logon failed.", e.LastError)
            Assert.Equal(e.LastError, message)
        End Using
    End Sub

    <Fact>
    Public Sub MissingTableAndNonOleDbReportsAreRefused()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e, "missing.rpt")
            Assert.Equal(vbObjectError + 32324, ErrorNumber(Sub() r.PrintReport(False)))
            Assert.True(e.ConnectionFailed)
            r = Open(e, "notoledb.rpt")
            Assert.False(r.CheckOLEDB())
            Assert.Equal(-2147221351, ErrorNumber(Sub() r.PrintReport(False)))
            Assert.Contains("Not an OLE DB report", ErrorText)
        End Using
    End Sub

    <Fact>
    Public Sub NoDataWritesNothingUnlessForced()
        Using e As CryEngine = Engine()
            Dim outbox As String = NewFolder("STANDIN_OUTBOX_DIR")
            Dim r As CryReport = Open(e)
            r.ValidMail = True
            r.SetSelection("orders", 999)
            Dim f As String = Path.Combine(NewFolder(), "empty.pdf")
            Assert.False(r.SaveAsPDF(f))
            Assert.False(File.Exists(f))
            Assert.False(r.SendReport("boss@example.com"))
            Assert.Empty(Directory.GetFiles(outbox))
            Assert.True(r.SaveAsPDF(f, , , True))
            Assert.True(File.Exists(f))
        End Using
    End Sub

    <Fact>
    Public Sub ValidMailGatesMailAndPdf()
        Using e As CryEngine = Engine()
            Dim outbox As String = NewFolder("STANDIN_OUTBOX_DIR")
            Dim r As CryReport = Open(e)
            Assert.False(r.SendReport("boss@example.com"))
            Assert.True(r.SendMailError)
            Assert.Empty(Directory.GetFiles(outbox))
            Dim f As String = Path.Combine(NewFolder(), "orders.pdf")
            Assert.False(r.SaveAsPDF(f))
            Assert.True(r.SaveAsPDFError)
            Assert.False(File.Exists(f))
        End Using
    End Sub

    <Fact>
    Public Sub ReadErrorsAreRemapped()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e)
            r.SetSelection("orders", "orders.nosuchcolumn = 1")
            Assert.Equal(-2147189165, ErrorNumber(Sub() r.PrintReport(False)))
            Dim f As String = Path.Combine(NewFolder(), "orders.pdf")
            Assert.Equal(-2147189165, ErrorNumber(Sub() r.SaveAsPDF(f)))
            Assert.True(r.SaveAsPDFError)
            Assert.Equal(-2147189166, ErrorNumber(Sub() r.SendReport("boss@example.com")))
            Assert.True(r.SendMailError)
            Assert.Equal(-2147189166, ErrorNumber(Sub() r.SaveAsXLS(f)))
            Assert.True(r.SaveAsXLSError)
        End Using
        ' On a viewer hosted in a shown form, the bad-column report and then missing.rpt raise
        ' OnReportSourceError with the two codes, in that order.
        Using e As CryEngine = Engine(), f As New Form, v As New CryViewerAX
            Dim codes As New List(Of Integer)
            AddHandler v.OnReportSourceError, Sub(s, a) codes.Add(a.errorCode)
            f.Controls.Add(v)
            f.Show()
            Dim r As CryReport = Open(e)
            r.SetSelection("orders", "orders.nosuchcolumn = 1")
            v.Report = r
            v.ShowReport()
            v.Report = Open(e, "missing.rpt")
            v.ShowReport()
            Assert.Equal({-2147189165, -2147189166}, codes)
        End Using
    End Sub

    <Fact>
    Public Sub EditedSelectionMustKeepItsMarkers()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e)
            r.SetSelection("orders", 10)
            r.PrintReport(False)
            Dim edited As String = Path.Combine(NewFolder(), "edited.rpt")
            r.SaveReport(edited)
            Dim x As XDocument = XDocument.Load(edited)
            x.Root.Element("Selection").Value = x.Root.Element("Selection").Value.Replace(")//SAF#2", ")")
            x.Save(edited)
            Assert.False(r.CheckEditedSelection(edited, Nothing, Nothing, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub TopNGroupsValues()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e)
            Assert.NotNull(r.C_Report)
            Assert.Equal(-1, r.TopNGroups)
            r.TopNGroups = 5
            Assert.Equal(5, r.TopNGroups)
            r.TopNGroups = 0
            Assert.Equal(9999, r.TopNGroups)
            r = Open(e, "blob.rpt")
            Assert.NotNull(r.C_Report)
            r.TopNGroups = 5
            Assert.Equal(-1, r.TopNGroups)
        End Using
    End Sub

    <Fact>
    Public Sub TitleComesFromTheFileName()
        Using e As CryEngine = Engine()
            Dim r As CryReport = Open(e, ReportsFolder.Replace("/", "\") & "\orders.RPT")
            Assert.Equal("orders", r.C_Report.ReportTitle)
        End Using
    End Sub

    <Fact>
    Public Sub CancelledParametersDialogUnloads()
        Using e As CryEngine = Engine(), f As New Form, v As New CryViewerAX
            Dim r As CryReport = e.GetReports().Item(Path.Combine(ReportsFolder, "orders.rpt"))
            AddHandler r.CryEvents.ShowParametersDialogEvent, Sub(ByRef p As CRAXDRT.ParameterFieldDefinitions, ByRef Cancelled As Boolean) Cancelled = True
            Assert.Null(PrintJob(Sub() Assert.True(r.PrintReport(False))))
            Dim codes As New List(Of Integer)
            AddHandler v.OnReportSourceError, Sub(s, a) codes.Add(a.errorCode)
            f.Controls.Add(v)
            r = e.GetReports().Item(CopyOfOrders())
            AddHandler r.CryEvents.ShowParametersDialogEvent, Sub(ByRef p As CRAXDRT.ParameterFieldDefinitions, ByRef Cancelled As Boolean) Cancelled = True
            v.Report = r
            v.ShowReport()
            Assert.Equal({-2147191159}, codes)
        End Using
    End Sub
End Class
