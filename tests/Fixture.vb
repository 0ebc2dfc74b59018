Imports System.Xml.Linq
Imports Mellaria.SAF.Crystal

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the library as a host does, on the sample database that examples/setup-db.sh loads.
''' </summary>
Friend Module Fixture
    Public ReadOnly ReportsFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "examples", "reports"))

    Public Function Engine(Optional ByVal Password As String = "safpass", Optional ByVal ServerType As CryEngine.CryServerTypes = CryEngine.CryServerTypes.ecstMSSQL, Optional ByVal User As String = "saf") As CryEngine
        Dim e As New CryEngine
        e.SetLogonInfo(ServerType, "localhost", "safdemo", User, Password)
        Return e
    End Function

    ''' <summary>A report of examples/reports (or any path), with both parameters of orders.rpt set.</summary>
    Public Function Open(ByVal e As CryEngine, Optional ByVal File As String = "orders.rpt", Optional ByVal MinAmount As Object = 0) As CryReport
        Dim r As CryReport = e.GetReports().Item(Path.Combine(ReportsFolder, File))
        r.SetParams(New Dictionary(Of String, Object) From {{"MinAmount", MinAmount}, {"TitleNote", "note"}})
        Return r
    End Function

    ''' <summary>A copy of orders.rpt in a new folder, its SQL replaced when one is given.</summary>
    Public Function CopyOfOrders(Optional ByVal Sql As String = Nothing) As String
        Dim x As XDocument = XDocument.Load(Path.Combine(ReportsFolder, "orders.rpt"))
        If Sql IsNot Nothing Then x.Root.Element("SQL").Value = Sql
        Dim f As String = Path.Combine(NewFolder(), "orders.rpt")
        x.Save(f)
        Return f
    End Function

    Public Function NewFolder(Optional ByVal Setting As String = Nothing) As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "saftests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        If Setting IsNot Nothing Then Environment.SetEnvironmentVariable(Setting, d)
        Return d
    End Function

    ''' <summary>The text of the print job that Action sends, Nothing when it prints nothing.</summary>
    Public Function PrintJob(ByVal Action As Action) As String
        Dim d As String = NewFolder("STANDIN_PRINTER_DIR")
        Action()
        Dim jobs As String() = Directory.GetFiles(d)
        Assert.True(jobs.Length <= 1)
        Return If(jobs.Length = 0, Nothing, File.ReadAllText(jobs(0)))
    End Function

    Public ErrorText As String

    ''' <summary>The error number that Action raises, 0 when it raises none; ErrorText holds its
    ''' description.</summary>
    Public Function ErrorNumber(ByVal Action As Action) As Integer
        ErrorText = Nothing
        Try
            Action()
        Catch ex As Exception
            ErrorText = ex.Message
            Return Err.Number
        End Try
        Return 0
    End Function

    ''' <summary>Presses OK on the modal dialog that Action opens.</summary>
    Public Sub AnswerDialog(ByVal Action As Action)
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   If f.Modal Then f.AcceptButton.PerformClick()
                               Next
                           End Sub
        t.Start()
        Action()
        t.Dispose()
    End Sub
End Module
