' Wraps a Crystal ActiveX report viewer control, CRView, in a COM-visible .NET user control,
' relays its events to the host as .NET events, and adjusts some of them on the way. A CryReport
' set through Report supplies the report: ShowReport logs on, applies parameters and hands the
' report to the viewer, and it sets a one-shot zoom flag that the next DownloadFinished consumes.
' Drill events turn on the view tabs, closing a view turns them off once two or fewer views
' remain, and a subreport drill arms a flag that remaps the next report source error. Report must
' be set before the viewer raises download, print or refresh events, because those handlers use
' mReport without a Nothing check. The navigation methods and properties forward directly to the
' viewer.
Option Compare Text

Imports AxCrystalActiveXReportViewerLib105
Imports Mellaria.SAF.Crystal.CryGlobals


''' <summary>
''' The ProgId attribute gives COM clients a fixed name for this control, and each nested EventArgs
''' class below has its own.
''' </summary>
<System.Runtime.InteropServices.ProgId("CryViewer_NET.CryViewer")> _
Public Class CryViewerAX
    ''' <summary>
    ''' The report being shown. ShowReport and several viewer event handlers read it, so it must be
    ''' assigned through Report first.
    ''' </summary>
    Private mReport As CryReport
    Public Event PrintButtonClicked(ByVal Sender As Object, ByVal e As PrintButtonClickedEventArgs)
    Public Event DownloadStarted(ByVal Sender As Object, ByVal e As DownloadStartedEventArgs)
    Public Event ViewChanged(ByVal Sender As Object, ByVal e As ViewChangedEventArgs)
    Public Event SearchButtonClicked(ByVal Sender As Object, ByVal e As SearchButtonClickedEventArgs)
    Public Event DownloadFinished(ByVal Sender As Object, ByVal e As DownloadFinishedEventArgs)
    Public Event LastPageButtonClicked(ByVal Sender As Object, ByVal e As LastPageButtonClickedEventArgs)
    Public Event GoToPageNClicked(ByVal Sender As Object, ByVal e As GoToPageNClickedEventArgs)
    Public Event FirstPageButtonClicked(ByVal Sender As Object, ByVal e As FirstPageButtonClickedEventArgs)
    Public Event NextPageButtonClicked(ByVal Sender As Object, ByVal e As NextPageButtonClickedEventArgs)
    Public Event PrevPageButtonClicked(ByVal Sender As Object, ByVal e As PrevPageButtonClickedEventArgs)
    Public Event OnReportSourceError(ByVal Sender As Object, ByVal e As OnReportSourceErrorEventArgs)
    ''' <summary>
    ''' Set by ShowReport from its argument and exposed through Copies. No code in this class reads
    ''' it for printing.
    ''' </summary>
    Private mCopies As Integer
    Private mExporting As Boolean
    ''' <summary>
    ''' Armed by a subreport drill and cleared by the first report source error that follows, so at
    ''' most one error per drill is remapped.
    ''' </summary>
    Private mCheckForTableError As Boolean
    ''' <summary>
    ''' One-shot request set just before ViewReport and cleared by the next DownloadFinished, which
    ''' then zooms the viewer to 100 once.
    ''' </summary>
    Private bNeedToZoom As Boolean

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Only writes a log entry; it runs after InitializeComponent, so the viewer control
        ' already exists.
        UserControl_Initialize()
    End Sub


''' <summary>
''' UseDefault is taken ByRef but only copied into a field. A host's change to the field reaches the
''' viewer only in a handler that reads it back, as the print handler does.
''' </summary>
<System.Runtime.InteropServices.ProgId("OnReportSourceErrorEventArgs_NET.OnReportSourceErrorEventArgs")> _
    Public NotInheritable Class OnReportSourceErrorEventArgs
        Inherits System.EventArgs

        Public errorMsg As String
        Public errorCode As Integer
        Public UseDefault As Boolean

        Public Sub New(ByVal errorMsg As String, ByVal errorCode As Integer, ByRef UseDefault As Boolean)
            MyBase.New()

            Me.errorMsg = errorMsg
            Me.errorCode = errorCode
            Me.UseDefault = UseDefault
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("PrevPageButtonClickedEventArgs_NET.PrevPageButtonClickedEventArgs")> _
    Public NotInheritable Class PrevPageButtonClickedEventArgs
        Inherits System.EventArgs
        Public UseDefault As Boolean

        Public Sub New(ByRef UseDefault As Boolean)
            MyBase.New()
            Me.UseDefault = UseDefault
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("NextPageButtonClickedEventArgs_NET.NextPageButtonClickedEventArgs")> _
    Public NotInheritable Class NextPageButtonClickedEventArgs
        Inherits System.EventArgs
        Public UseDefault As Boolean

        Public Sub New(ByRef UseDefault As Boolean)
            MyBase.New()
            Me.UseDefault = UseDefault
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("FirstPageButtonClickedEventArgs_NET.FirstPageButtonClickedEventArgs")> _
        Public NotInheritable Class FirstPageButtonClickedEventArgs
        Inherits System.EventArgs

        Public UseDefault As Boolean

        Public Sub New(ByRef UseDefault As Boolean)
            MyBase.New()
            Me.UseDefault = UseDefault
        End Sub
    End Class

<System.Runtime.InteropServices.ProgId("GoToPageNClickedEventArgs_NET.GoToPageNClickedEventArgs")> _
    Public NotInheritable Class GoToPageNClickedEventArgs
        Inherits System.EventArgs

        Public UseDefault As Boolean
        Public PageNumber As Integer

        ''' <summary>
        ''' PageNumber is the page the viewer was asked to jump to, passed on unchanged.
        ''' </summary>
        Public Sub New(ByRef UseDefault As Boolean, ByVal PageNumber As Integer)
            MyBase.New()
            Me.UseDefault = UseDefault
            Me.PageNumber = PageNumber
        End Sub
    End Class

<System.Runtime.InteropServices.ProgId("LastPageButtonClickedEventArgs_NET.LastPageButtonClickedEventArgs")> _
    Public NotInheritable Class LastPageButtonClickedEventArgs
        Inherits System.EventArgs
        Public UseDefault As Boolean

        Public Sub New(ByRef UseDefault As Boolean)
            MyBase.New()
            Me.UseDefault = UseDefault
        End Sub
    End Class

<System.Runtime.InteropServices.ProgId("DownloadFinishedEventArgs_NET.DownloadFinishedEventArgs")> _
    Public NotInheritable Class DownloadFinishedEventArgs
        Inherits System.EventArgs
        ''' <summary>
        ''' The viewer's loading type, passed through unchanged.
        ''' </summary>
        Public loadingType As Integer

        Public Sub New(ByVal loadingType As Integer)
            MyBase.New()
            Me.loadingType = loadingType
        End Sub
    End Class

<System.Runtime.InteropServices.ProgId("SearchButtonClickedEventArgs_NET.SearchButtonClickedEventArgs")> _
    Public NotInheritable Class SearchButtonClickedEventArgs
        Inherits System.EventArgs
        Public searchText As String
        Public UseDefault As Boolean

        Public Sub New(ByVal searchText As String, ByRef UseDefault As Boolean)
            MyBase.New()
            Me.searchText = searchText
            Me.UseDefault = UseDefault
        End Sub
    End Class

<System.Runtime.InteropServices.ProgId("ViewChangedEventArgs_NET.ViewChangedEventArgs")> _
    Public NotInheritable Class ViewChangedEventArgs
        Inherits System.EventArgs
        Public oldViewIndex As Integer
        Public newViewIndex As Integer

        Public Sub New(ByVal oldViewIndex As Integer, ByVal newViewIndex As Integer)
            MyBase.New()
            Me.oldViewIndex = oldViewIndex
            Me.newViewIndex = newViewIndex
        End Sub
    End Class

<System.Runtime.InteropServices.ProgId("DownloadStartedEventArgs_NET.DownloadStartedEventArgs")> _
    Public NotInheritable Class DownloadStartedEventArgs
        Inherits System.EventArgs
        Public loadingType As Integer

        Public Sub New(ByVal loadingType As Integer)
            MyBase.New()
            Me.loadingType = loadingType
        End Sub
    End Class

<System.Runtime.InteropServices.ProgId("PrintButtonClickedEventArgs_NET.PrintButtonClickedEventArgs")> _
    Public NotInheritable Class PrintButtonClickedEventArgs
        Inherits System.EventArgs
        Public UseDefault As Boolean

        Public Sub New(ByRef UseDefault As Boolean)
            MyBase.New()
            Me.UseDefault = UseDefault
        End Sub
    End Class

    Private Sub CRView_CloseButtonClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_CloseButtonClickedEvent) Handles CRView.CloseButtonClicked
        ' Drill events turn the tabs on. Closing a view while two or fewer remain hides them
        ' again, which the last-page handler relies on to decide whether to refresh.
        If CRView.ViewCount <= 2 Then CRView.DisplayTabs = False
    End Sub

    Private Sub CRView_DownloadFinished(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_DownloadFinishedEvent) Handles CRView.DownloadFinished
        'CrashFix 5.2.2
        RaiseEvent DownloadFinished(Me, New DownloadFinishedEventArgs(eventArgs.loadingType))
        ' The host is notified before this check. If an unload was requested, the zoom and
        ' navigation steps are skipped, and the zoom flag stays set for a later download.
        If mReport.UnloadRequest Then
            Exit Sub
        End If

        ' Zooms only after the first download that follows ShowReport. Downloads caused by paging
        ' or drilling leave the zoom alone.
        If bNeedToZoom = True Then
            bNeedToZoom = False
            CRView.Zoom(100)
        End If
        ' Pumps pending window messages so the zoom is painted before the navigation controls are
        ' switched on.
        System.Windows.Forms.Application.DoEvents()

        ' Navigation is enabled only while the control sits on a parent.
        If Not Me.Parent Is Nothing Then
            CRView.EnableNavigationControls = True
        End If
    End Sub

    Private Sub CRView_DownloadStarted(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_DownloadStartedEvent) Handles CRView.DownloadStarted
        RaiseEvent DownloadStarted(Me, New DownloadStartedEventArgs(eventArgs.loadingType))
    End Sub

    Private Sub CRView_DrillOnGraph(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_DrillOnGraphEvent) Handles CRView.DrillOnGraph
        CRView.DisplayTabs = True
    End Sub

    Private Sub CRView_DrillOnGroup(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_DrillOnGroupEvent) Handles CRView.DrillOnGroup
        CRView.DisplayTabs = True
    End Sub

    Private Sub CRView_DrillOnSubreport(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_DrillOnSubreportEvent) Handles CRView.DrillOnSubreport
        ' Makes the next report source error go through the subreport mapping in
        ' CRView_OnReportSourceError.
        mCheckForTableError = True
        CRView.DisplayTabs = True
    End Sub

    Private Sub CRView_FirstPageButtonClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_FirstPageButtonClickedEvent) Handles CRView.FirstPageButtonClicked
        RaiseEvent FirstPageButtonClicked(Me, New FirstPageButtonClickedEventArgs(eventArgs.useDefault))
    End Sub

    Private Sub CRView_LastPageButtonClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_LastPageButtonClickedEvent) Handles CRView.LastPageButtonClicked
        RaiseEvent LastPageButtonClicked(Me, New LastPageButtonClickedEventArgs(eventArgs.useDefault))
        ' Whatever the host did, the viewer's own last-page handling always runs.
        eventArgs.useDefault = True

        ' Tabs are off only when no drill view is open, so the refresh applies to the main report
        ' view alone.
        If Not CRView.DisplayTabs Then
            'CrashFix Error 5.2.2
            CRView.RefreshEx(False)
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub CRView_NextPageButtonClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_NextPageButtonClickedEvent) Handles CRView.NextPageButtonClicked
        RaiseEvent NextPageButtonClicked(Me, New NextPageButtonClickedEventArgs(eventArgs.useDefault))

    End Sub

    Private Sub CRView_GoToPageNClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_GoToPageNClickedEvent) Handles CRView.GoToPageNClicked
        RaiseEvent GoToPageNClicked(Me, New GoToPageNClickedEventArgs(eventArgs.useDefault, eventArgs.pageNumber))
    End Sub

    Private Sub CRView_PrevPageButtonClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_PrevPageButtonClickedEvent) Handles CRView.PrevPageButtonClicked
        RaiseEvent PrevPageButtonClicked(Me, New PrevPageButtonClickedEventArgs(eventArgs.useDefault))
    End Sub

    Private Sub CRView_OnReportSourceError(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_OnReportSourceErrorEvent) Handles CRView.OnReportSourceError
        ' Option Compare Text makes this Like match case-insensitively. For example, a connection
        ' failure whose message contains "0X80004005" keeps its code, and any other connection
        ' failure is recoded as ERR_FAILED_TO_RETRIEVE_DATA before the next test.
        If eventArgs.errorCode = ERR_CONNECTION_FAILURE And Not eventArgs.errorMsg Like "*0x80004005*" Then
            eventArgs.errorCode = ERR_FAILED_TO_RETRIEVE_DATA
        End If

        ' This test sees the code after the remapping above. A connection failure without the
        ' HRESULT text is therefore checked here as ERR_FAILED_TO_RETRIEVE_DATA, not as
        ' ERR_CONNECTION_FAILURE.
        If eventArgs.errorCode = ERR_NOMOREFILES Or eventArgs.errorCode = ERR_NOTVERSION _
        Or eventArgs.errorCode = ERR_TSLV_RECORD_NOT_FOUND Or eventArgs.errorCode = ERR_ERROR_STARTING_PRINT_JOB _
        Or eventArgs.errorCode = ERR_CANCELED_BY_USER Or eventArgs.errorCode = ERR_CONNECTION_FAILURE Then
            eventArgs.useDefault = False
        End If

        ' Only the first source error after a subreport drill takes this path, because the flag is
        ' cleared here. ERR_TABLE_NOT_FOUND is then reported as ERR_CONNECTION_FAILURE, the same
        ' mapping ShowReport uses, and default handling is always turned off.
        If mCheckForTableError Then
            If eventArgs.errorCode = ERR_TABLE_NOT_FOUND Then eventArgs.errorCode = ERR_CONNECTION_FAILURE
            eventArgs.useDefault = False
            mCheckForTableError = False
        End If

        ' The host receives the final code and useDefault. A change the host makes to UseDefault
        ' is not copied back to the viewer's arguments.
        RaiseEvent OnReportSourceError(Me, New OnReportSourceErrorEventArgs(eventArgs.errorMsg, eventArgs.errorCode, eventArgs.useDefault))
    End Sub

    Private Sub CRView_PrintButtonClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_PrintButtonClickedEvent) Handles CRView.PrintButtonClicked
        Dim bUseDefault As Boolean = eventArgs.useDefault

        ' When the active view index is above 1, the host is not asked. The report prints through
        ' mReport.PrintReport, and the viewer's default print handling stays on.
        If CRView.ActiveViewIndex > 1 Then
            mReport.PrintReport(False, 1, True, 0, 0, False, True)
            eventArgs.useDefault = True
        Else
            ' For views 0 and 1, the host decides, and its UseDefault value is written back so the
            ' viewer honours it.
            Dim ev As New PrintButtonClickedEventArgs(bUseDefault)
            RaiseEvent PrintButtonClicked(Me, ev)
            bUseDefault = ev.UseDefault
            eventArgs.useDefault = bUseDefault
        End If
    End Sub

    Private Sub CRView_RefreshButtonClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_RefreshButtonClickedEvent) Handles CRView.RefreshButtonClicked
        'Just in case a custom refresh button was made that was enabled...disable the parameter prompting and set params
        On Error Resume Next
        mReport.Report.EnableParameterPrompting = False
        mReport.SetParameters(False, False)
        If Err.Number <> 0 Then
            Err.Clear()
        End If

        'drill then refresh error fix
        If mReport.Status.Progress = CryStatus.enuPrintProgress.eppPrintingInProgress Then
            eventArgs.useDefault = False
            Exit Sub
        End If

        On Error Resume Next
        ' The viewer's own refresh is suppressed and replaced by RefreshEx(False). Errors from
        ' that call are ignored.
        eventArgs.useDefault = False
        CRView.RefreshEx(False)
    End Sub

    Private Sub CRView_StopButtonClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_StopButtonClickedEvent) Handles CRView.StopButtonClicked
        ' Turns the search box off when the user stops loading.
        CRView.EnableSearchControl = False
    End Sub

    Private Sub CRView_ZoomLevelChanged(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_ZoomLevelChangedEvent) Handles CRView.ZoomLevelChanged
        ' Returns keyboard focus to the viewer after a zoom change.
        CRView.Focus()
    End Sub

    Private Sub UserControl_Initialize()
        WriteLog ("CryViewer_Initialize")
    End Sub


    ''' <summary>
    ''' Host KeyDown handlers also see the Ctrl-chorded keys that CRView_PreviewKeyDown relays from
    ''' the viewer.
    ''' </summary>
    Private Sub CryViewer_KeyDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
    End Sub


    Private Sub CryViewer_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        ' Keeps the viewer filling the whole control at every size.
        CRView.SetBounds(0, 0, Me.Width, Me.Height)
    End Sub

    Private Sub UserControl_Terminate()
        WriteLog ("CryViewer_Terminate")
    End Sub

    Public ReadOnly Property ActiveViewIndex() As Integer
        Get
            ActiveViewIndex = CRView.ActiveViewIndex
        End Get
    End Property

    Public Function GetCurrentPageNumber() As Integer
        GetCurrentPageNumber = CRView.GetCurrentPageNumber()
    End Function

    Public ReadOnly Property IsBusy() As Boolean
        Get
            IsBusy = CRView.IsBusy()
        End Get
    End Property

    Public Sub ShowFirstPage()
        CRView.ShowFirstPage()
    End Sub

    Public Sub ShowLastPage()
        CRView.ShowLastPage()
    End Sub

    Public Sub ShowNextPage()
        CRView.ShowNextPage()
    End Sub

    Public Sub ShowNthPage(ByVal PageNumber As Integer)
        CRView.ShowNthPage(PageNumber)
    End Sub

    Public Sub ShowPreviousPage()
        CRView.ShowPreviousPage()
    End Sub

    Private Sub CRView_SearchButtonClicked(ByVal eventSender As System.Object, ByVal eventArgs As AxCrystalActiveXReportViewerLib105._ICRViewerEvents_SearchButtonClickedEvent) Handles CRView.SearchButtonClicked
        RaiseEvent SearchButtonClicked(Me, New SearchButtonClickedEventArgs(eventArgs.searchText, eventArgs.useDefault))
    End Sub

    Public Property Report() As CryReport
        Get
            Report = mReport
        End Get
        Set(ByVal Value As CryReport)
            mReport = Value
        End Set
    End Property

    Public Property Copies() As Integer
        Get
            Copies = mCopies
        End Get
        Set(ByVal Value As Integer)
            mCopies = Value
        End Set
    End Property

    Public ReadOnly Property Exporting() As Boolean
        Get
            Exporting = mExporting
        End Get
    End Property

    ''' <summary>
    ''' Nothing is shown or raised when no report is set or logon fails. Copies is only stored, and
    ''' the caller's variable is not changed. True once the report is handed to the viewer.
    ''' </summary>
    Public Function ShowReport(Optional ByRef Copies As Integer = 1) As Boolean
        On Error GoTo ErrHandler

        ' Without a report, or when logon fails, the function returns the default False.
        If mReport Is Nothing Then Exit Function

        If Not mReport.Logon(True, False) Then
            Exit Function
        End If

        ' Stored only after a successful logon, so a failed call leaves the previous Copies value
        ' in place.
        mCopies = Copies

        ' UnloadRequest is checked only after logon and parameters. When it is set, the request is
        ' cleared and the host receives ERR_NOMOREFILES instead of the report being shown.
        mReport.SetParameters(False, False)

        If mReport.UnloadRequest Then
            mReport.UnloadRequest = False
            RaiseEvent OnReportSourceError(Me, New OnReportSourceErrorEventArgs("", ERR_NOMOREFILES, False))
        Else
            ' The zoom flag is set before ViewReport so that the DownloadFinished raised by this
            ' load sees it.
            CRView.ReportSource = mReport.Report
            bNeedToZoom = True
            CRView.ViewReport()
            ' This line is reached only when no error occurred, so the function returns True only
            ' after ViewReport succeeds.
            ShowReport = True
        End If

        Exit Function

ErrHandler:
        ' The error number is captured first, because the property reads that follow could replace
        ' Err.
        Dim lErrNum As Integer = Err.Number

        ' When no unload was requested, the error is dropped without an event and the function
        ' returns False.
        If mReport.UnloadRequest Then
            mReport.UnloadRequest = False

            ' Both table-related codes are reported as ERR_CONNECTION_FAILURE, the same as the
            ' subreport mapping in the source error handler. Every other error becomes ERR_NEEDUNLOAD.
            If lErrNum = ERR_CONNECTION_FAILURE Or lErrNum = ERR_TABLE_NOT_FOUND Then
                RaiseEvent OnReportSourceError(Me, New OnReportSourceErrorEventArgs("", ERR_CONNECTION_FAILURE, False))
            Else
                RaiseEvent OnReportSourceError(Me, New OnReportSourceErrorEventArgs("", ERR_NEEDUNLOAD, False))
            End If
        End If

    End Function

    Private Sub CRView_PreviewKeyDown(ByVal Sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles CRView.PreviewKeyDown
        If e.Control Then
            ' Ctrl-chorded keys pressed inside the viewer are raised as this control's own
            ' KeyDown, so hosts can handle shortcuts. Other keys stay with the viewer.
            MyBase.OnKeyDown(New KeyEventArgs(e.KeyData))
        End If
    End Sub

    Public Sub PrintReport()
        ' Calls the viewer's print method directly, not mReport.PrintReport, and does not pass
        ' mCopies.
        CRView.PrintReport()
    End Sub
End Class
