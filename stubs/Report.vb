' Stand-in for the Crystal Reports run time (CRAXDRT): the report. It reads its records from
' PostgreSQL, lays them out in pages, exports them to PDF or Excel files, mails them (a .eml file in
' an outbox folder stands in for MAPI) and prints them (a text file for each job in a printer folder
' stands in for the printer). STANDIN_OUTBOX_DIR and STANDIN_PRINTER_DIR name the two folders.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Xml.Linq
Imports Npgsql

Namespace CRAXDRT

    Public Class Report
        Implements IReport

        Friend ReadOnly App As Application
        Public Property ReportTitle As String
        Public Property ReportComments As String
        Public Property SQLQueryString As String
        Public Property RecordSelectionFormula As String
        ''' <summary>
        ''' EnableParameterPrompting and DisplayProgressDialog are stored only: this stub never
        ''' prompts for a parameter value or shows a progress window. The Crystal engine prompts for
        ''' missing parameter values and shows progress when these are True.
        ''' </summary>
        Public Property EnableParameterPrompting As Boolean
        Public Property DisplayProgressDialog As Boolean
        Public Property PaperOrientation As CRPaperOrientation
        Public Property PaperSize As CRPaperSize
        Public Property PaperSource As Integer
        Public Property PrinterDuplex As Integer
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property ParameterFields As New ParameterFieldDefinitions
        Public ReadOnly Property Areas As New Items(Of Area)
        Public ReadOnly Property Sections As New Items(Of Section)
        Public ReadOnly Property ExportOptions As New ExportOptions
        Public ReadOnly Property PrintingStatus As New PrintingStatus
        Public Event NoData(ByRef pCancel As Boolean)
        Friend DriverName, PrinterName, PortName As String
        Friend DialogParentWindow As Integer
        ''' <summary>The records read, Nothing when there are none saved.</summary>
        Private mRows As List(Of Dictionary(Of String, Object))
        ''' <summary>The records of the last layout, in the order they were printed.</summary>
        Friend PrintedRows As List(Of Dictionary(Of String, Object))

        Friend Sub New(ByVal App As Application, ByVal x As XElement)
            Me.App = App
            ReportTitle = x.@Title
            ReportComments = x.@Comments
            PaperOrientation = Val(x.@PaperOrientation)
            PaperSize = Val(x.@PaperSize)
            PaperSource = Val(x.@PaperSource)
            PrinterDuplex = Val(x.@PrinterDuplex)
            DriverName = x.@DriverName
            PrinterName = x.@PrinterName
            PortName = x.@PortName
            SQLQueryString = Lines(x.<SQL>.Value)
            RecordSelectionFormula = Lines(x.<Selection>.Value)
            For Each t As XElement In x.<Table>
                Database.Tables.List.Add(New DatabaseTable(Me, t))
            Next
            For Each p As XElement In x.<Parameter>
                ParameterFields.List.Add(New ParameterFieldDefinition(p))
            Next
            For Each a As XElement In x.<Area>
                Dim ar As New Area(Me, a)
                Areas.List.Add(ar)
                Sections.List.AddRange(ar.Sections)
            Next
        End Sub

        ''' <summary>XML reads line ends as LF; the engine's formulas and SQL use CRLF.</summary>
        Private Shared Function Lines(ByVal Text As String) As String
            If Text Is Nothing Then Return ""
            Return Text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        End Function

        Friend Function ToXml() As XElement
            Return <Report Title=<%= ReportTitle %> Comments=<%= ReportComments %> PaperOrientation=<%= CInt(PaperOrientation) %>
                       PaperSize=<%= CInt(PaperSize) %> PaperSource=<%= PaperSource %> PrinterDuplex=<%= PrinterDuplex %>
                       DriverName=<%= DriverName %> PrinterName=<%= PrinterName %> PortName=<%= PortName %>>
                       <%= Database.Tables.Select(Function(t) t.ToXml()) %>
                       <SQL><%= SQLQueryString %></SQL>
                       <Selection><%= RecordSelectionFormula %></Selection>
                       <%= ParameterFields.Select(Function(p) p.ToXml()) %>
                       <%= Areas.Select(Function(a) a.ToXml()) %>
                   </Report>
        End Function

        ''' <summary>
        ''' FileFormat is ignored: the report is always written as this stub's XML, which the
        ''' constructor reads back. The Crystal SaveAs writes a report file in the format it is
        ''' given.
        ''' </summary>
        Public Sub SaveAs(ByVal FilePath As String, ByVal FileFormat As CRReportFileFormat)
            ToXml().Save(FilePath)
        End Sub

        Public Sub SetDialogParentWindow(ByVal hWnd As Integer)
            ' The handle is only stored; neither PrintOut's dialog nor PrinterSetup's is parented
            ' to it, unlike the Crystal engine, which owns its dialogs by this window.
            DialogParentWindow = hWnd
        End Sub

        Public Sub SelectPrinter(ByVal DriverName As String, ByVal PrinterName As String, ByVal PortName As String)
            Me.DriverName = DriverName
            Me.PrinterName = PrinterName
            Me.PortName = PortName
        End Sub

        Public ReadOnly Property HasSavedData As Boolean
            Get
                Return mRows IsNot Nothing
            End Get
        End Property

        ''' <summary>Drops the records read, the subreports' with them.</summary>
        Public Sub DiscardSavedData()
            mRows = Nothing
            For Each s As Section In Sections
                For Each o As Object In s.ReportObjects
                    If TypeOf o Is SubreportObject Then CType(o, SubreportObject).OpenSubreport().DiscardSavedData()
                Next
            Next
        End Sub

        ''' <summary>The logon that PrepareReport wrote into the first table when it holds a
        ''' password, else the application's.</summary>
        Friend Function Connect() As NpgsqlConnection
            Dim cs As String = App.LogonString
            If Database.Tables.Count > 0 Then
                Dim p = Database.Tables(1).ConnectionProperties.Values
                If p.ContainsKey("Data Source") And p.ContainsKey("Password") Then
                    cs = ConnectionString(p("Data Source"), p("Initial Catalog"), p("User ID"), p("Password"))
                End If
            End If
            If cs Is Nothing Then Err.Raise(ERR_CONNECTION_FAILURE, Source, "Failed to open the connection: not logged on. Error code 0x80004005")
            Dim c As New NpgsqlConnection(cs)
            Try
                c.Open()
            Catch ex As Exception
                c.Dispose()
                Err.Raise(ERR_CONNECTION_FAILURE, Source, "Failed to open the connection." & vbCrLf & "Details: Error code 0x80004005: " & ex.Message)
            End Try
            Return c
        End Function

        ''' <summary>Runs SQLQueryString and keeps the records that RecordSelectionFormula selects,
        ''' as the server would with the formula turned into its WHERE clause: records read and
        ''' selected are the same count.</summary>
        Public Sub ReadRecords()
            Dim rows As New List(Of Dictionary(Of String, Object))
            App.Busy += 1
            PrintingStatus.Progress = CRPrintingProgress.crPrintingInProgress
            Try
                Using c As NpgsqlConnection = Connect(), cmd As New NpgsqlCommand(SQLQueryString, c)
                    Using r As NpgsqlDataReader = cmd.ExecuteReader()
                        Dim cols = r.GetColumnSchema()
                        Do While r.Read()
                            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            For i As Integer = 0 To r.FieldCount - 1
                                row(cols(i).ColumnName) = r.GetValue(i)
                                If cols(i).BaseTableName <> "" Then row(cols(i).BaseTableName & "." & cols(i).ColumnName) = r.GetValue(i)
                            Next
                            If Formula.Evaluate(RecordSelectionFormula, Function(f) FieldValue(row, f), AddressOf ParameterValue) Then rows.Add(row)
                        Loop
                    End Using
                End Using
            Catch ex As PostgresException
                PrintingStatus.Progress = CRPrintingProgress.crPrintingFailed
                If ex.SqlState = "42P01" Then Err.Raise(ERR_TABLE_NOT_FOUND, Source, "Table not found." & vbCrLf & "Details: " & ex.MessageText)
                Err.Raise(ERR_CONNECTION_FAILURE, Source, "Failed to retrieve data from the database." & vbCrLf & "Details: " & ex.SqlState & ": " & ex.MessageText)
            Catch ex As NpgsqlException
                PrintingStatus.Progress = CRPrintingProgress.crPrintingFailed
                Err.Raise(ERR_CONNECTION_FAILURE, Source, "Failed to retrieve data from the database." & vbCrLf & "Details: Error code 0x80004005: " & ex.Message)
            Catch ex As Exception
                PrintingStatus.Progress = CRPrintingProgress.crPrintingFailed
                Throw
            Finally
                App.Busy -= 1
            End Try
            mRows = rows
            PrintingStatus.NumberOfRecordRead = rows.Count
            PrintingStatus.NumberOfRecordSelected = rows.Count
            PrintingStatus.NumberOfRecordPrinted = 0
            PrintingStatus.NumberOfPages = 0
            PrintingStatus.Progress = CRPrintingProgress.crPrintingCompleted
            ' The handler's pCancel goes to a literal, so cancelling has no effect here and
            ' formatting still runs on zero records. In Crystal, setting pCancel stops processing
            ' of the empty report.
            If rows.Count = 0 Then RaiseEvent NoData(False)
        End Sub

        ''' <summary>A parameter's current value, Nothing while it has none.</summary>
        Private Function ParameterValue(ByVal Name As String) As Object
            For Each p As ParameterFieldDefinition In ParameterFields
                If p.ParameterFieldName = Name Then Return p.CurrentValue
            Next
            Err.Raise(ERR_FAILED_TO_RETRIEVE_DATA, Source, "The parameter is not known: " & Name)
        End Function

        ''' <summary>The value of "{table.field}" or "{?parameter}" for a record.</summary>
        Friend Function FieldValue(ByVal Row As Dictionary(Of String, Object), ByVal Field As String) As Object
            Field = Field.Trim("{"c, "}"c)
            If Field.StartsWith("?") Then Return ParameterValue(Field.Substring(1))
            If Row Is Nothing Then Return Nothing
            If Row.ContainsKey(Field) Then Return Row(Field)
            Field = Mid(Field, InStrRev(Field, ".") + 1)
            If Row.ContainsKey(Field) Then Return Row(Field)
            Err.Raise(ERR_FAILED_TO_RETRIEVE_DATA, Source, "The field is not known: " & Field)
        End Function

        Private Function AreasNamed(ByVal Prefix As String) As IEnumerable(Of Area)
            Return From a As Area In Areas Where a.Name Like Prefix & "*"
        End Function

        ''' <summary>Lays the records out in pages, raising each section's Format per record. With
        ''' Group, only the records of that group (the GH1 field's value). Top N on GH1 keeps the N
        ''' groups with the largest sum of its summary field, or the first N without one.</summary>
        Friend Function FormatPages(Optional ByVal Group As Object = Nothing) As List(Of Output.Page)
            If Not HasSavedData Then ReadRecords()
            App.Busy += 1
            Try
                Dim l As New Output.Layout(Me, PageSize())
                Dim gh As Area = AreasNamed("GH").FirstOrDefault()
                Dim groups = If(gh Is Nothing, {mRows}.ToList(),
                    mRows.GroupBy(Function(r) Output.Text(FieldValue(r, gh.GroupField))).Select(Function(g) g.ToList()).ToList())
                If gh IsNot Nothing AndAlso gh.NumberOfTopOrBottomNGroups > 0 Then
                    If gh.SummaryField <> "" Then
                        groups = groups.OrderByDescending(Function(g) g.Sum(Function(r) CDec(Val(FieldValue(r, gh.SummaryField))))).ToList()
                    End If
                    groups = groups.Take(gh.NumberOfTopOrBottomNGroups).ToList()
                End If
                If Group IsNot Nothing Then groups = groups.Where(Function(g) Output.Text(FieldValue(g(0), gh.GroupField)) = Group).ToList()

                PrintedRows = New List(Of Dictionary(Of String, Object))
                l.Place(AreasNamed("RH"), mRows.FirstOrDefault(), Nothing)
                For Each g In groups
                    If g.Count = 0 Then Continue For
                    l.Place(AreasNamed("GH"), g(0), If(gh Is Nothing, Nothing, Output.Text(FieldValue(g(0), gh.GroupField))))
                    For Each r In g
                        l.Place(AreasNamed("D"), r, Nothing)
                        PrintedRows.Add(r)
                    Next
                    l.Place(AreasNamed("GF"), g(g.Count - 1), Nothing)
                Next
                l.Place(AreasNamed("RF"), mRows.LastOrDefault(), Nothing)
                PrintingStatus.NumberOfRecordPrinted = PrintedRows.Count
                PrintingStatus.NumberOfPages = l.Pages.Count
                Return l.Pages
            Finally
                App.Busy -= 1
            End Try
        End Function

        ''' <summary>The page in twips, from the paper size and orientation (Letter by default).</summary>
        Friend Function PageSize() As Size
            Dim s As Size
            Select Case PaperSize
                Case CRPaperSize.crPaperA4 : s = New Size(11906, 16838)
                Case CRPaperSize.crPaperLegal : s = New Size(12240, 20160)
                ' Any paper size other than A4 and Legal is laid out as Letter here, while Crystal
                ' lays pages out on the paper size chosen.
                Case Else : s = New Size(12240, 15840)
            End Select
            If PaperOrientation = CRPaperOrientation.crLandscape Then s = New Size(s.Height, s.Width)
            Return s
        End Function

        ''' <summary>Exports to ExportOptions.DiskFileName, or by mail (MAPI): the report exported in
        ''' FormatType is attached to a message written as a .eml file into the outbox folder.</summary>
        Public Sub Export(Optional ByVal promptUser As Object = Nothing) Implements IReport.Export
            ' promptUser is ignored and no export dialog is ever shown, whereas the Crystal Export
            ' asks the user for format and destination when it is True.
            Select Case ExportOptions.DestinationType
                Case CRExportDestinationType.crEDTDiskFile
                    ExportTo(ExportOptions.DiskFileName)
                Case CRExportDestinationType.crEDTEMailMAPI
                    Dim attachment As String = Path.Combine(Path.GetTempPath(), String.Join("_", ReportTitle.Split(Path.GetInvalidFileNameChars())) &
                        If(ExportOptions.FormatType = CRExportFormatType.crEFTExcelDataOnly, ".xls", ".pdf"))
                    ExportTo(attachment)
                    Using m As New Net.Mail.MailMessage()
                        m.From = New Net.Mail.MailAddress("reports@localhost")
                        For Each a As String In Split(ExportOptions.MailToList, ";")
                            If a.Trim() <> "" Then m.To.Add(a.Trim())
                        Next
                        For Each a As String In Split(ExportOptions.MailCcList, ";")
                            If a.Trim() <> "" Then m.CC.Add(a.Trim())
                        Next
                        For Each a As String In Split(ExportOptions.MailBccList, ";")
                            If a.Trim() <> "" Then m.Bcc.Add(a.Trim())
                        Next
                        m.Subject = ExportOptions.MailSubject
                        m.Body = ExportOptions.MailMessage
                        m.Attachments.Add(New Net.Mail.Attachment(attachment))
                        Dim smtp As New Net.Mail.SmtpClient()
                        smtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                        smtp.PickupDirectoryLocation = Folder("STANDIN_OUTBOX_DIR", "outbox")
                        smtp.Send(m)
                    End Using
                    File.Delete(attachment)
                Case Else
                    Err.Raise(5, Source, "No export destination.")
            End Select
        End Sub

        Private Sub ExportTo(ByVal FileName As String)
            Select Case ExportOptions.FormatType
                Case CRExportFormatType.crEFTPortableDocFormat
                    Output.WritePdf(FileName, FormatPages(), PageSize())
                Case CRExportFormatType.crEFTExcelDataOnly
                    FormatPages()
                    Output.WriteXls(FileName, Me)
                ' Only PDF and Excel data-only are produced; any other format raises error 5 here,
                ' while the Crystal engine exports many more formats.
                Case Else
                    Err.Raise(5, Source, "No export format.")
            End Select
        End Sub

        Friend Shared Function Folder(ByVal Setting As String, ByVal Name As String) As String
            Dim d As String = Environment.GetEnvironmentVariable(Setting)
            If d = "" Then d = Path.Combine(Path.GetTempPath(), "standin-" & Name)
            Directory.CreateDirectory(d)
            Return d
        End Function

        ''' <summary>Prints the pages (startPageN to stopPageN when both are given) as one job: a
        ''' text file in the printer folder with the printer, the paper and every printed page,
        ''' copies collated or not.</summary>
        Public Sub PrintOut(Optional ByVal promptUser As Object = Nothing, Optional ByVal numberOfCopy As Object = Nothing, Optional ByVal collated As Object = Nothing, Optional ByVal startPageN As Object = Nothing, Optional ByVal stopPageN As Object = Nothing) Implements IReport.PrintOut
            Dim pages = FormatPages()
            Dim copies As Integer = If(numberOfCopy Is Nothing, 1, CInt(numberOfCopy))
            Dim collate As Boolean = If(collated Is Nothing, True, CBool(collated))
            Dim first As Integer = 1, last As Integer = pages.Count
            If startPageN IsNot Nothing And stopPageN IsNot Nothing Then
                first = CInt(startPageN)
                last = Math.Min(CInt(stopPageN), pages.Count)
            End If
            If promptUser IsNot Nothing AndAlso CBool(promptUser) Then
                Using d As New PrintDialog()
                    d.AllowSomePages = True
                    d.PrinterSettings.Copies = copies
                    d.PrinterSettings.Collate = collate
                    d.PrinterSettings.FromPage = first
                    d.PrinterSettings.ToPage = last
                    If d.ShowDialog() <> DialogResult.OK Then Exit Sub
                    copies = d.PrinterSettings.Copies
                    collate = d.PrinterSettings.Collate
                    If d.PrinterSettings.PrintRange = Drawing.Printing.PrintRange.SomePages Then
                        first = d.PrinterSettings.FromPage
                        last = Math.Min(d.PrinterSettings.ToPage, pages.Count)
                    End If
                    PrinterName = d.PrinterSettings.PrinterName
                End Using
            End If

            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("Report: " & ReportTitle)
            sb.AppendLine("Printer: " & PrinterName & " (driver " & DriverName & ", port " & PortName & ")")
            sb.AppendLine("Paper size: " & CInt(PaperSize) & ", orientation: " & CInt(PaperOrientation) & ", source: " & PaperSource & ", duplex: " & PrinterDuplex)
            sb.AppendLine("Copies: " & copies & ", collated: " & collate & ", pages " & first & " to " & last & " of " & pages.Count)
            Dim order As New List(Of Integer())
            For c As Integer = 1 To If(collate, copies, 1)
                For p As Integer = first To last
                    For k As Integer = 1 To If(collate, 1, copies)
                        order.Add({p, If(collate, c, k)})
                    Next
                Next
            Next
            For Each o In order
                sb.AppendLine("--- Page " & o(0) & ", copy " & o(1) & " ---")
                sb.Append(pages(o(0) - 1).Text())
            Next
            File.WriteAllText(Path.Combine(Folder("STANDIN_PRINTER_DIR", "printer"), Now.ToString("yyyyMMdd-HHmmss-fffffff") & ".txt"), sb.ToString())
        End Sub

        ''' <summary>A print dialog over the report's printer, paper size and orientation.</summary>
        Public Sub PrinterSetup(ByVal hWnd As Integer)
            ' hWnd is ignored and the dialog opens with no owner window. A printer whose page
            ' settings cannot be read leaves the report's paper unchanged.
            Using d As New PrintDialog()
                If PrinterName <> "" Then d.PrinterSettings.PrinterName = PrinterName
                d.PrinterSettings.DefaultPageSettings.Landscape = (PaperOrientation = CRPaperOrientation.crLandscape)
                If d.ShowDialog() = DialogResult.OK Then
                    PrinterName = d.PrinterSettings.PrinterName
                    Try
                        PaperOrientation = If(d.PrinterSettings.DefaultPageSettings.Landscape, CRPaperOrientation.crLandscape, CRPaperOrientation.crPortrait)
                        PaperSize = d.PrinterSettings.DefaultPageSettings.PaperSize.RawKind
                    Catch ex As Drawing.Printing.InvalidPrinterException
                        ' With no printer installed there are no page settings: the report keeps its paper.
                    End Try
                End If
            End Using
        End Sub

        ''' <summary>The detail lines of a subreport, as laid out inside the main report.</summary>
        Friend Function DetailLines() As List(Of String)
            Dim result As New List(Of String)
            For Each p In FormatPages()
                result.AddRange(p.Text().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
            Next
            Return result
        End Function
    End Class

End Namespace
