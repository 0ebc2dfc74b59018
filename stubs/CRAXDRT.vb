' Stand-in for the Crystal Reports ActiveX run time (CRAXDRT), which is a COM report engine that
' cannot run here. Only the types and members that src/ calls. Report files are a plain XML format
' of this stand-in's own, and the database server it logs on to is PostgreSQL, through Npgsql.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml.Linq
Imports Npgsql

Namespace CRAXDRT

    Public Enum CRAreaKind
        crDetail = 4
    End Enum

    Public Enum CRExportDestinationType
        crEDTDiskFile = 1
        crEDTEMailMAPI = 2
    End Enum

    Public Enum CRExportFormatType
        crEFTPortableDocFormat = 31
        crEFTExcelDataOnly = 38
    End Enum

    Public Enum CRFieldValueType
        crInt8sField = 1
        crInt8uField = 2
        crInt16sField = 3
        crInt16uField = 4
        crInt32sField = 5
        crInt32uField = 6
        crNumberField = 7
        crCurrencyField = 8
        crBooleanField = 9
        crDateField = 10
        crTimeField = 11
        crStringField = 12
        crTransientMemoField = 13
        crPersistentMemoField = 14
        crDateTimeField = 16
    End Enum

    Public Enum CRPaperOrientation
        crDefaultPaperOrientation = 0
        crPortrait = 1
        crLandscape = 2
    End Enum

    ''' <summary>The paper sizes follow the DEVMODE dmPaperSize numbers.</summary>
    Public Enum CRPaperSize
        crDefaultPaperSize = 0
        crPaperLetter = 1
        crPaperLegal = 5
        crPaperA4 = 9
    End Enum

    Public Enum CRParameterFieldType
        crReportParameter = 0
        crStoreProcedureParameter = 1
    End Enum

    Public Enum CRPrintingProgress
        crPrintingNotStarted = 1
        crPrintingInProgress = 2
        crPrintingCompleted = 3
        crPrintingFailed = 4
        crPrintingCancelled = 5
        crPrintingHalted = 6
    End Enum

    Public Enum CRReportFileFormat
        crDefaultFileFormat = 0
        cr80FileFormat = 1
    End Enum

    ''' <summary>The error numbers the engine raises, with the vbObjectError offset.</summary>
    Friend Module Errors
        Public Const ERR_TABLE_NOT_FOUND As Integer = vbObjectError + 32324
        Public Const ERR_CONNECTION_FAILURE As Integer = vbObjectError + 32338
        Public Const ERR_FAILED_TO_RETRIEVE_DATA As Integer = vbObjectError + 32339
        Public Const ERR_FAILED_OPEN_CONNECTION As Integer = vbObjectError + 32349
        Public Const Source As String = "CRAXDRT"

        ''' <summary>Host[:port], database, user and password as an Npgsql connection string. A
        ''' "DOMAIN\user" name logs on as user.</summary>
        Public Function ConnectionString(ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As String
            Dim b As New NpgsqlConnectionStringBuilder
            b.Host = Server
            b.Database = Database
            If User <> "" Then b.Username = Mid(User, InStrRev(User, "\") + 1)
            b.Password = Password
            Return b.ConnectionString
        End Function
    End Module

    ''' <summary>A 1-based collection, indexed by number or by name.</summary>
    Public Class Items(Of T)
        Implements IEnumerable(Of T)
        Friend ReadOnly List As New List(Of T)

        Default Public ReadOnly Property Item(ByVal Index As Object) As T
            Get
                If TypeOf Index Is String Then
                    For Each o As Object In List
                        If o.Name = Index Then Return o
                    Next
                    Err.Raise(9, Source, "Subscript out of range: " & Index)
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return List.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The engine. LogOnServerEx opens a PostgreSQL connection and keeps its connection string for
    ''' the reports that this application opens.
    ''' </summary>
    Public Class Application
        Friend LogonString As String
        Friend MatchLogOnInfo As Boolean
        Friend Busy As Integer

        ''' <summary>
        ''' OpenMethod is ignored in this stub.
        ''' </summary>
        Public Function OpenReport(ByVal FilePath As String, Optional ByVal OpenMethod As Object = Nothing) As Report
            Return New Report(Me, XDocument.Load(FilePath).Root)
        End Function

        Public Sub SetMatchLogOnInfo(ByVal Match As Boolean)
            MatchLogOnInfo = Match
        End Sub

        ''' <summary>
        ''' DllName, Dialect and ConnectionString are ignored here, and every logon goes to
        ''' PostgreSQL, whereas the real engine picks its database driver by DllName.
        ''' </summary>
        Public Sub LogOnServerEx(ByVal DllName As String, ByVal ServerName As String, Optional ByVal DatabaseName As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Dialect As String = "", Optional ByVal ConnectionString As String = "")
            Dim cs As String = Errors.ConnectionString(ServerName, DatabaseName, UserID, Password)
            Try
                Using c As New NpgsqlConnection(cs)
                    c.Open()
                End Using
            Catch ex As Exception
                Err.Raise(ERR_FAILED_OPEN_CONNECTION, Source, "Logon failed." & vbCrLf & "Details: " & ex.Message)
            End Try
            LogonString = cs
        End Sub

        Public Sub LogOffServer(ByVal DllName As String, ByVal ServerName As String, Optional ByVal DatabaseName As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "")
            If LogonString = Errors.ConnectionString(ServerName, DatabaseName, UserID, Password) Then
                NpgsqlConnection.ClearAllPools()
                LogonString = Nothing
            End If
        End Sub

        ''' <summary>False while a report of this application reads, prints or exports.</summary>
        Public ReadOnly Property CanClose() As Boolean
            Get
                Return Busy = 0
            End Get
        End Property
    End Class

    Public Class ConnectionProperties
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub DeleteAll()
            Values.Clear()
        End Sub

        Public Sub Add(ByVal Name As String, ByVal Value As Object)
            Values(Name) = Value
        End Sub
    End Class

    Public Class DatabaseTable
        Friend Report As Report
        Public ReadOnly Property Name As String
        Public ReadOnly Property DllName As String
        Public Property Location As String
        Public ReadOnly Property ConnectionProperties As New ConnectionProperties

        Friend Sub New(ByVal Report As Report, ByVal x As XElement)
            Me.Report = Report
            Name = x.@Name
            Location = x.@Location
            DllName = x.@DllName
            For Each p As XElement In x.<Property>
                ConnectionProperties.Add(p.@Name, p.@Value)
            Next
        End Sub

        ''' <summary>Raises ERR_TABLE_NOT_FOUND when the logged-on database has no such table.</summary>
        Public Sub SetTableLocation(ByVal Location As String, ByVal SubLocation As String, ByVal ConnectBufferString As String)
            Using c As NpgsqlConnection = Report.Connect(), cmd As New NpgsqlCommand("SELECT count(*) FROM information_schema.tables WHERE lower(table_name) = lower(@name)", c)
                cmd.Parameters.AddWithValue("name", Location)
                If CLng(cmd.ExecuteScalar()) = 0 Then
                    Err.Raise(ERR_TABLE_NOT_FOUND, Source, "Table not found: " & Location)
                End If
            End Using
            Me.Location = Location
        End Sub

        Friend Function ToXml() As XElement
            Dim x = <Table Name=<%= Name %> Location=<%= Location %> DllName=<%= DllName %>/>
            For Each p In ConnectionProperties.Values
                If p.Key <> "Password" Then x.Add(<Property Name=<%= p.Key %> Value=<%= p.Value %>/>)
            Next
            Return x
        End Function
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Items(Of DatabaseTable)
    End Class

    Public Class ParameterFieldDefinitions
        Inherits Items(Of ParameterFieldDefinition)
    End Class

    ''' <summary>A parameter field. It takes one current value: AddCurrentValue replaces it.</summary>
    Public Class ParameterFieldDefinition
        Public ReadOnly Property ParameterFieldName As String
        Public ReadOnly Property Prompt As String
        Public ReadOnly Property ValueType As CRFieldValueType
        Public ReadOnly Property ParameterType As CRParameterFieldType
        Friend CurrentValue As Object
        Friend DefaultValue As Object

        Friend Sub New(ByVal x As XElement)
            ParameterFieldName = x.@Name
            Prompt = x.@Prompt
            ValueType = [Enum].Parse(GetType(CRFieldValueType), x.@ValueType)
            ParameterType = If(x.@ParameterType Is Nothing, CRParameterFieldType.crReportParameter, [Enum].Parse(GetType(CRParameterFieldType), x.@ParameterType))
            DefaultValue = FromText(x.@Default)
            CurrentValue = FromText(x.@Current)
        End Sub

        Private Function FromText(ByVal Text As String) As Object
            If Text Is Nothing Then Return Nothing
            Select Case ValueType
                Case CRFieldValueType.crStringField, CRFieldValueType.crTransientMemoField, CRFieldValueType.crPersistentMemoField
                    Return Text
                Case CRFieldValueType.crBooleanField
                    Return CBool(Text)
                Case CRFieldValueType.crDateField, CRFieldValueType.crTimeField, CRFieldValueType.crDateTimeField
                    Return Date.Parse(Text, Globalization.CultureInfo.InvariantCulture)
                Case Else
                    Return Decimal.Parse(Text, Globalization.CultureInfo.InvariantCulture)
            End Select
        End Function

        Private Shared Function ToText(ByVal Value As Object) As String
            If Value Is Nothing Then Return Nothing
            If TypeOf Value Is Date Then Return CDate(Value).ToString("s")
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public ReadOnly Property IsCurrentValueSet As Boolean
            Get
                Return CurrentValue IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsDefaultValueSet As Boolean
            Get
                Return DefaultValue IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property NeedsCurrentValue As Boolean
            Get
                Return CurrentValue Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' This stub replaces the single current value, unlike the real AddCurrentValue, which
        ''' appends, so a multi-value parameter can hold several current values.
        ''' </summary>
        Public Sub AddCurrentValue(ByVal Value As Object)
            CurrentValue = Value
        End Sub

        Public Function GetNthCurrentValue(ByVal Index As Integer) As Object
            ' Only index 1 exists in this stub because the field holds at most one current value.
            If Index <> 1 Or CurrentValue Is Nothing Then Err.Raise(9, Source, "Subscript out of range")
            Return CurrentValue
        End Function

        Public Function GetNthDefaultValue(ByVal Index As Integer) As Object
            If Index <> 1 Or DefaultValue Is Nothing Then Err.Raise(9, Source, "Subscript out of range")
            Return DefaultValue
        End Function

        Friend Function ToXml() As XElement
            Return <Parameter Name=<%= ParameterFieldName %> Prompt=<%= Prompt %> ValueType=<%= ValueType.ToString() %>
                       ParameterType=<%= ParameterType.ToString() %> Default=<%= ToText(DefaultValue) %> Current=<%= ToText(CurrentValue) %>/>
        End Function
    End Class

    Public Class Area
        Public ReadOnly Property Name As String
        Public Property NumberOfTopOrBottomNGroups As Integer
        Friend ReadOnly Sections As New List(Of Section)
        ''' <summary>The field that groups the records (GH and GF areas) and the field whose sum
        ''' ranks the groups for top N.</summary>
        Friend GroupField, SummaryField As String

        Friend Sub New(ByVal Report As Report, ByVal x As XElement)
            Name = x.@Name
            NumberOfTopOrBottomNGroups = Val(x.@TopN)
            GroupField = x.@GroupField
            SummaryField = x.@SummaryField
            For Each s As XElement In x.<Section>
                Sections.Add(New Section(Report, s))
            Next
        End Sub

        Friend Function ToXml() As XElement
            Return <Area Name=<%= Name %> TopN=<%= If(NumberOfTopOrBottomNGroups = 0, Nothing, CStr(NumberOfTopOrBottomNGroups)) %>
                       GroupField=<%= GroupField %> SummaryField=<%= SummaryField %>><%= Sections.Select(Function(s) s.ToXml()) %></Area>
        End Function
    End Class

    ''' <summary>A section; Format is raised each time it is laid out for a record.</summary>
    Public Class Section
        Public ReadOnly Property Name As String
        Public ReadOnly Property ReportObjects As New Items(Of Object)
        Friend Height As Integer
        Public Event Format(ByVal pFormattingInfo As Object)

        Friend Sub New(ByVal Report As Report, ByVal x As XElement)
            Name = x.@Name
            Height = Val(x.@Height)
            For Each o As XElement In x.Elements
                Dim ro As ReportObject
                Select Case o.Name.LocalName
                    Case "Field" : ro = New IFieldObject(o)
                    Case "Ole" : ro = New ICROleObject(o)
                    Case "Blob" : ro = New IBlobFieldObject(o)
                    Case Else : ro = New ISubreportObject(o, New Report(Report.App, o.<Report>.Single()))
                End Select
                ro.Parent = Me
                ReportObjects.List.Add(ro)
            Next
        End Sub

        Friend Sub RaiseFormat()
            RaiseEvent Format(Nothing)
        End Sub

        Friend Function ToXml() As XElement
            Return <Section Name=<%= Name %> Height=<%= Height %>><%= ReportObjects.Select(Function(o) CType(o, ReportObject).ToXml()) %></Section>
        End Function
    End Class

    ''' <summary>An object placed in a section, in twips. Its design position is restored before
    ''' each Format so that handlers start from it.</summary>
    Public MustInherit Class ReportObject
        Public Property Name As String
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Parent As Section
        Private ReadOnly Design As XElement

        Protected Sub New(ByVal x As XElement)
            Design = x
            Name = x.@Name
            Reset()
        End Sub

        Friend Overridable Sub Reset()
            Left = Val(Design.@Left)
            Top = Val(Design.@Top)
            Width = Val(Design.@Width)
            Height = Val(Design.@Height)
        End Sub

        Friend Overridable Function ToXml() As XElement
            Return New XElement(Design)
        End Function
    End Class

    Public Interface IFieldDefinition
        ReadOnly Property Name As String
    End Interface

    Friend Class FieldDefinition
        Implements IFieldDefinition
        Public ReadOnly Property Name As String Implements IFieldDefinition.Name
        Friend Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub
    End Class

    ''' <summary>A database field "{table.field}" or a parameter "{?name}"; Value is the current
    ''' record's.</summary>
    Public Class FieldObject
        Inherits ReportObject
        Public ReadOnly Property Field As IFieldDefinition
        Public Property Value As Object

        Protected Sub New(ByVal x As XElement)
            MyBase.New(x)
            Field = New FieldDefinition(x.@Field)
        End Sub
    End Class

    Public NotInheritable Class IFieldObject
        Inherits FieldObject
        Friend Sub New(ByVal x As XElement)
            MyBase.New(x)
        End Sub
    End Class

    Public Class OleObject
        Inherits ReportObject
        Public Property FormattedPicture As Object

        Protected Sub New(ByVal x As XElement)
            MyBase.New(x)
        End Sub

        Friend Overrides Sub Reset()
            MyBase.Reset()
            FormattedPicture = Nothing
        End Sub
    End Class

    Public NotInheritable Class ICROleObject
        Inherits OleObject
        Friend Sub New(ByVal x As XElement)
            MyBase.New(x)
        End Sub
    End Class

    ''' <summary>A picture held in a database field.</summary>
    Public Class BlobFieldObject
        Inherits ReportObject
        Public ReadOnly Property Field As IFieldDefinition
        Friend Value As Object

        Protected Sub New(ByVal x As XElement)
            MyBase.New(x)
            Field = New FieldDefinition(x.@Field)
        End Sub
    End Class

    Public NotInheritable Class IBlobFieldObject
        Inherits BlobFieldObject
        Friend Sub New(ByVal x As XElement)
            MyBase.New(x)
        End Sub
    End Class

    Public Class SubreportObject
        Inherits ReportObject
        Private ReadOnly mSubreport As Report

        Protected Sub New(ByVal x As XElement, ByVal Subreport As Report)
            MyBase.New(x)
            mSubreport = Subreport
        End Sub

        Public Function OpenSubreport() As Report
            Return mSubreport
        End Function

        Friend Overrides Function ToXml() As XElement
            Return <Subreport Name=<%= Name %> Left=<%= Left %> Top=<%= Top %> Width=<%= Width %> Height=<%= Height %>><%= mSubreport.ToXml() %></Subreport>
        End Function
    End Class

    Public NotInheritable Class ISubreportObject
        Inherits SubreportObject
        Friend Sub New(ByVal x As XElement, ByVal Subreport As Report)
            MyBase.New(x, Subreport)
        End Sub
    End Class

    Public Class PrintingStatus
        Public Property Progress As CRPrintingProgress = CRPrintingProgress.crPrintingNotStarted
        Public Property NumberOfRecordRead As Integer
        Public Property NumberOfRecordSelected As Integer
        Public Property NumberOfRecordPrinted As Integer
        Public Property NumberOfPages As Integer
    End Class

    Public Class ExportOptions
        Public Property FormatType As CRExportFormatType
        Public Property DestinationType As CRExportDestinationType
        Public Property DiskFileName As String
        Public Property MailToList As String
        Public Property MailCcList As String
        Public Property MailBccList As String
        Public Property MailSubject As String
        Public Property MailMessage As String
        Public Property ExcelAreaType As CRAreaKind
        Public Property ExcelExportAllPages As Boolean
        Public Property ExcelTabHasColumnHeadings As Boolean
        Public Property ExcelUseConstantColumnWidth As Boolean
        Public Property ExcelUseTabularFormat As Boolean
        Public Property ExcelUseWorksheetFunctions As Boolean

        Public Sub Reset()
            FormatType = 0
            DestinationType = 0
            DiskFileName = ""
            MailToList = ""
            MailCcList = ""
            MailBccList = ""
            MailSubject = ""
            MailMessage = ""
            ExcelAreaType = 0
            ExcelExportAllPages = False
            ExcelTabHasColumnHeadings = False
            ExcelUseConstantColumnWidth = False
            ExcelUseTabularFormat = False
            ExcelUseWorksheetFunctions = False
        End Sub
    End Class

    Public Interface IReport
        Sub PrintOut(Optional ByVal promptUser As Object = Nothing, Optional ByVal numberOfCopy As Object = Nothing, Optional ByVal collated As Object = Nothing, Optional ByVal startPageN As Object = Nothing, Optional ByVal stopPageN As Object = Nothing)
        Sub Export(Optional ByVal promptUser As Object = Nothing)
    End Interface

End Namespace
