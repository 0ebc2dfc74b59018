' Keeps a case-insensitive dictionary of CryReport objects keyed by report name. The default Item
' property creates a report on first request and links it back to this collection. Item and Remove
' do nothing until the CryEngine property has been set. Destroy closes and unlinks every report
' and drops the engine reference; Class_Terminate_Renamed calls it.
Option Compare Text

Imports System.Collections.Generic


'
' VB6 compatibility
'
Public Class CryReports
    Implements System.Collections.IEnumerable

#Region "Constants and variables"

    Private mReports As Dictionary(Of String, CryReport)
    Private mCryEngine As CryEngine

#End Region

#Region "Properties"
    Friend Property CryEngine() As CryEngine
        Get
            CryEngine = mCryEngine
        End Get
        Set(ByVal Value As CryEngine)
            mCryEngine = Value
        End Set
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' The dictionary's enumerator yields KeyValuePair entries (name and report), not bare
        ' CryReport objects.
        GetEnumerator = mReports.GetEnumerator()
    End Function

    Default Public ReadOnly Property Item(ByVal ReportName As String) As CryReport
        Get
            Dim NewReport As CryReport

            If mCryEngine Is Nothing Then Exit Property

            On Error GoTo ItemProperty_Get_err
            If mReports.ContainsKey(ReportName) Then
                Item = mReports.Item(ReportName)
                Exit Property
            End If

' Reached both by falling through when the name is absent and by an error during lookup, so either
' path creates and registers a new report.
ItemProperty_Get_err:
            On Error GoTo ItemProperty_Get_Error
            NewReport = New CryReport
            mReports.Add(ReportName, NewReport)
            NewReport.ReportName = ReportName
            NewReport.Reports = Me
            Item = NewReport

' If adding fails, Item was never assigned and the caller gets Nothing.
ItemProperty_Get_Error:

        End Get
    End Property

#End Region

#Region "Public methods"

    Public Sub Remove(ByVal ReportName As String)
        Dim Report As CryReport

        If mCryEngine Is Nothing Then Exit Sub
        ' An unknown name makes the lookup throw and jump to remove_error, so removing a missing
        ' report is silently ignored.
        On Error GoTo remove_error
        Report = mReports.Item(ReportName)
        Report.Reports = Nothing
        mReports.Remove(ReportName)
remove_error:
    End Sub

    Public Sub Destroy()
        Dim Rep As CryReport

        If Not mReports Is Nothing Then

            For Each Rep In mReports.Values

                With Rep
                    Call .CloseReport(False)
                    .Reports = Nothing
                End With

            Next

            ' Cleared after the loop because changing the dictionary while enumerating its Values
            ' would throw.
            mReports.Clear()

        End If
        Rep = Nothing
        mReports = Nothing
        mCryEngine = Nothing
    End Sub
#End Region



#Region "Class initialization and termination"
    Private Sub Class_Initialize_Renamed()
        CryGlobals.WriteLog("CryReports_Initialize")
        ' OrdinalIgnoreCase makes "Sales" and "SALES" share one entry, since Option Compare Text
        ' does not affect dictionary keys.
        mReports = New Dictionary(Of String, CryReport)(StringComparer.OrdinalIgnoreCase)
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        CryGlobals.WriteLog("CryReports_Terminate 1")
        Call Destroy()
        mReports = Nothing
        CryGlobals.WriteLog("CryReports_Terminate 2")
    End Sub

#End Region

End Class
