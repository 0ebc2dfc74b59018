Option Compare Text
Option Strict Off
Option Explicit On


Partial Public Class CryReport
	
	''' <summary>
	''' Full path of the report file. Every OpenReport call here uses it, and ReplaceEdited saves
	''' the edited copy over it.
	''' </summary>
	Dim mReportName As String
	''' <summary>
	''' File name shown as the report title. It is written to ReportTitle each time the report is
	''' opened or logged on.
	''' </summary>
	Dim mReportTitle As String
	Friend WriteOnly Property ReportName() As String
		Set(ByVal Value As String)
			mReportName = Value
			' The title is the text after the last backslash, with a ".rpt" ending removed; Option
			' Compare Text makes that ending test ignore case. Example: "C:\Rep\Sales.RPT" gives
			' "Sales.RPT" and then "Sales". When there is no backslash, InStrRev returns 0, Mid
			' starts at 1 and the whole name is kept.
			mReportTitle = Mid(mReportName, InStrRev(mReportName, "\") + 1)
			If Right(mReportTitle, 4) = ".rpt" Then
				mReportTitle = Left(mReportTitle, Len(mReportTitle) - 4)
			End If
		End Set
	End Property
	
	''' <summary>
	''' Declared WithEvents so that mReport_NoData receives the report's NoData event.
	''' </summary>
	Dim WithEvents mReport As CRAXDRT.Report
    ReadOnly Property C_Report As Object
        Get

            ' Reading this property logs on first, so it opens and prepares the report if needed;
            ' errors raised by Logon reach the caller.
            Logon()
            C_Report = mReport
        End Get
    End Property

    Friend ReadOnly Property Report() As CRAXDRT.Report
        Get
            ' Returns the report as it stands without logging on, so it is Nothing before the
            ' first open and after CloseReport.
            Report = mReport
        End Get
    End Property
	
	''' <summary>
	''' Set at the end of a successful Logon and cleared by CloseReport. SetSelection, SetParams and
	''' TopNGroups apply their values at once only while it is set.
	''' </summary>
	Dim mLogged As Boolean
	''' <summary>
	''' Set by ReplaceEdited and by the reopen steps of SendReport. The next Logon then runs the
	''' full prepare path again and restores parameter values from pCol.
	''' </summary>
	Dim mNeedReloadLogonData As Boolean
	''' <summary>
	''' Set when the first table of the report does not use crdb_ado.dll; the report is released,
	''' and the output methods raise their OLE DB error instead of running.
	''' </summary>
	Dim mBadDLL As Boolean
	''' <summary>
	''' Set by PrinterSetup and by a print with a dialog. Later prints then keep the printer
	''' settings already on the report instead of applying the SAFPSetup printer, paper source and
	''' duplex.
	''' </summary>
	Dim mLocalSetup As Boolean
	Dim mReports As CryReports
	''' <summary>
	''' SQL the report generates for its designed formula, captured before any splice; an empty
	''' value means it must be read again.
	''' </summary>
	Dim mReportQuery As String
	''' <summary>
	''' Designed record selection formula. "*" (set by the constructor) means it has not yet been
	''' read from the report.
	''' </summary>
	Dim mReportSelection As String
	''' <summary>
	''' SQL condition built by SetSelection from arrays, collections or plain strings;
	''' SetSQLSelection splices it into the WHERE clause.
	''' </summary>
	Dim mSAFSelection As String
	''' <summary>
	''' Guards SetSQLSelection so that a selection is applied once; SetSelection, SaveReport,
	''' CloseReport and the reopen steps clear it.
	''' </summary>
	Dim mSQLProcessed As Boolean
	''' <summary>
	''' True when the selection is given as a report formula (a number, or a string starting with
	''' "{"), so the engine evaluates it instead of the SQL splice.
	''' </summary>
	Dim mUseCrySelection As Boolean
	Dim mSAFCrySelection As String
	''' <summary>
	''' Set when SetSelection gets Nothing; the selection steps then leave the report's formula and
	''' query untouched.
	''' </summary>
	Dim mNoSelection As Boolean
	''' <summary>
	''' Raw special selection: semicolon-separated SQL conditions. SetSQLSelection turns it into
	''' mParsedSpecial, one AND-joined condition.
	''' </summary>
	Dim mSpecialSelection As String
    Dim mParsedSpecial As String

    Friend Property Reports() As CryReports
        Get
            Reports = mReports
        End Get
        Set(ByVal Value As CryReports)
            mReports = Value
        End Set
    End Property

    Dim mTopNGroups As Integer
    ''' <summary>
    ''' -1 means no top-N grouping applies. While logged on, the setter stores what SetTopNGrouping
    ''' reports back, so reading the property gives the value actually in the report.
    ''' </summary>
    Property TopNGroups() As Integer
        Get
            TopNGroups = mTopNGroups
        End Get
        Set(ByVal Value As Integer)
            mTopNGroups = Value
            If mLogged Then
                mTopNGroups = SetTopNGrouping(Value)
            End If
        End Set
    End Property

    Dim mTableName As String
    ''' <summary>
    ''' Parameter values from SetParams. GetParam looks here first and then in mUserParams.
    ''' </summary>
    Dim mParams As Dictionary(Of String, Object)
    Dim mParamsSet As Boolean
    ''' <summary>
    ''' Case-insensitive store for further parameter values; each SetParams call empties it.
    ''' </summary>
    Dim mUserParams As Dictionary(Of String, Object)
    ''' <summary>
    ''' Selection formula as it stood when SaveReport ran; CheckEditedSelection returns it as
    ''' SavedSel.
    ''' </summary>
    Dim mSavedSelection As String
    ''' <summary>
    ''' Set by SetSelection when a numeric selection gives the same formula and special selection as
    ''' the previous call; Logon then logs on to the engine again while already logged on.
    ''' </summary>
    Dim mReConnect As Boolean
    ''' <summary>
    ''' The three sections are held WithEvents so their Format handlers can resize or fill the
    ''' picture objects that PrepareReport reports for this report.
    ''' </summary>
    Dim WithEvents mSection As CRAXDRT.Section
    Dim WithEvents mPictureSection As CRAXDRT.Section
    Dim WithEvents mBlobPictureSection As CRAXDRT.Section
    Dim mOleObj As CRAXDRT.OleObject
    Dim mOlePictureObject As CRAXDRT.OleObject
    Dim mBlobPictureObject As CRAXDRT.BlobFieldObject
    ''' <summary>
    ''' Image file loaded into mOleObj each time its section is formatted.
    ''' </summary>
    Dim mPath As String
    Dim mComments As String
    ''' <summary>
    ''' Marker lines written into the selection formula. BuildSelection writes them and
    ''' SplitSelection and CheckIntegrity read them back by splitting on CRLF and comparing whole
    ''' lines, so each marker must stay on a line of its own.
    ''' </summary>
    Const CSAF1 As String = "(//SAF#1"
	Const CSAF2 As String = ")//SAF#2"
	Const CSEL As String = "//SAFSELECTION"
	Const CSELONLY As String = "(//SAFSELECTIONONLY"
	Const USERSELECTION As String = "//USERSELECTION"
	''' <summary>
	''' Set when logon fails or the SQL selection cannot be built; PrintReport, SendReport and the
	''' exports then read records but skip output, and clear the flag at their end.
	''' </summary>
	Dim mUnloadRequest As Boolean
	Dim bSendMailError As Boolean
	Dim bSavePDFError As Boolean
	Dim bSaveXLSError As Boolean
	''' <summary>
	''' True from construction until the first print, mail or export, and cleared by
	''' Logon(DiscardData:=True); while set, the first output skips discarding saved data.
	''' </summary>
	Dim FirstLogon As Boolean
	''' <summary>
	''' Also makes print and export skip discarding saved data; CloseReport clears it.
	''' </summary>
	Dim mPreviewActive As Boolean

    Property OlePath() As String
        Get
            OlePath = mPath
        End Get
        Set(ByVal Value As String)
            mPath = Value
        End Set
    End Property

    Property UnloadRequest() As Boolean
        Get
            UnloadRequest = mUnloadRequest
        End Get
        Set(ByVal Value As Boolean)
            mUnloadRequest = Value
        End Set
    End Property

    Property PreviewActive() As Boolean
        Get
            PreviewActive = mPreviewActive
        End Get
        Set(ByVal Value As Boolean)
            mPreviewActive = Value
        End Set
    End Property
	
	Dim mCryEvents As CryEvents
    ''' <summary>
    ''' Created on first use. CloseReport drops it, so the next access makes a new instance.
    ''' </summary>
    ReadOnly Property CryEvents() As CryEvents
        Get
            If mCryEvents Is Nothing Then
                mCryEvents = New CryEvents
            End If
            CryEvents = mCryEvents
        End Get
    End Property

    Dim mDefaultParamsProccessed As Boolean
    Dim mDefaultPrinter As String
    Dim msgshowed As Boolean
    ''' <summary>
    ''' Printer device name used by PrintReport when UseDefaultPrinter is passed. When it is empty,
    ''' a report whose comments contain "usereportprinter" keeps its own printer.
    ''' </summary>
    Property DefaultPrinter() As String
        Get
            DefaultPrinter = mDefaultPrinter
        End Get
        Set(ByVal Value As String)
            mDefaultPrinter = Value
        End Set
    End Property

    Dim mDefaultPaperSize As CRAXDRT.CRPaperSize
    ''' <summary>
    ''' Stored as CRAXDRT.CRPaperSize; crDefaultPaperSize means no override. Otherwise PrintReport
    ''' and both exports use it as the paper size.
    ''' </summary>
    Property DefaultPaperSize() As Short
        Get
            DefaultPaperSize = mDefaultPaperSize
        End Get
        Set(ByVal Value As Short)
            mDefaultPaperSize = Value
        End Set
    End Property

#Disable Warning BC42301 ' XML comment block is not well-formed.
    ' <summary>
    ''' This property has maintained for backward compatibility
    ''' the new crystalplugin for Crystal 2008 DOES NOT support
    ''' the old crystal library.
    ''' </summary>
    Dim mSelection As Object
    Dim mUseOldCrystal As Boolean


    ''' <summary>
    ''' The getter returns False whatever was assigned, so SaveReport, ReplaceEdited and
    ''' CheckEditedSelection go on past their UseOldCrystal checks.
    ''' </summary>
    Property UseOldCrystal() As Boolean
        Get
            UseOldCrystal = False
            Exit Property
        End Get
        Set(ByVal Value As Boolean)
            mUseOldCrystal = Value
        End Set
    End Property
#Enable Warning BC42301 ' XML comment block is not well-formed.

    ''' <summary>
    ''' Reads the report's current SQL, which after SetSQLSelection holds the spliced WHERE clause;
    ''' assigning a value changes nothing.
    ''' </summary>
    Property SQLQueryString() As String
        Get
            SQLQueryString = mReport.SQLQueryString
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Reads the report's current formula, which may contain the SAF marker lines; assigning a
    ''' value changes nothing.
    ''' </summary>
    Property RecordSelectionFormula() As String
        Get
            RecordSelectionFormula = mReport.RecordSelectionFormula
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Passes the value straight to the report, so the report must already be open.
    ''' </summary>
    WriteOnly Property EnableParameterPrompting() As Boolean
        Set(ByVal Value As Boolean)
            mReport.EnableParameterPrompting = Value
        End Set
    End Property

    ''' <summary>
    ''' The checks run in order and the first match wins. An array or collection becomes an SQL IN
    ''' list, e.g. {3,7} with TableName "Orders" gives "Orders.ID IN (3,7)". A number becomes the
    ''' formula "{Orders.ID}=5", a string starting with "{" is used as a formula, and any other
    ''' string is used as an SQL condition. Errors are raised again with the original number and
    ''' description.
    ''' </summary>
    Function SetSelection(ByVal TableName As String, ByVal Selection As Object, Optional ByVal SpecialSelection As String = "") As Boolean
        Dim tSel As String = ""
        Dim mCrySel As String = ""
        Dim tNum As Double
        On Error GoTo ErrCrySetSelection
        mTableName = TableName
        mSelection = Selection
        mUseCrySelection = False
        mNoSelection = False
        ' DBNull leaves both selections empty. Nothing sets mNoSelection, so SetSQLSelection leaves
        ' the report's selection as it is until the next SetSelection.
        If IsDBNull(Selection) Then
        ElseIf IsNothing(Selection) Then
            mNoSelection = True
        ElseIf IsArray(Selection) Then
            ' IIf puts a comma before each item except the first, so three items give "a,b,c".
            For Each V As Object In CType(Selection, Array)
                tSel = tSel & IIf(tSel = "", "", ",") & V
            Next
            tSel = TableName & ".ID IN (" & tSel & ")"
        ElseIf IsObject(Selection) Then
            For Each V As Object In CType(Selection, Collection)
                tSel = tSel & IIf(tSel = "", "", ",") & V
            Next
            tSel = TableName & ".ID IN (" & tSel & ")"
        ElseIf Double.TryParse(Convert.ToString(Selection), Globalization.NumberStyles.Any, Nothing, tNum) Then
            mUseCrySelection = True
            mCrySel = "{" & mTableName & ".ID}=" & Selection
            ' A repeat of the same numeric selection and special selection asks Logon to reconnect
            ' the engine instead of only setting the same formula again.
            If mCrySel = mSAFCrySelection And mSpecialSelection = SpecialSelection Then
                mReConnect = True
            End If
        ElseIf TypeName(Selection) = "String" Then
            If Left(Selection, 1) = "{" Then
                mUseCrySelection = True
                mCrySel = Selection
            Else
                tSel = Selection
            End If
        End If
        mSAFSelection = tSel
        mSAFCrySelection = mCrySel
        mSpecialSelection = SpecialSelection
        ' Clearing the flag makes the next SetSQLSelection rebuild the formula or the query from
        ' the new values.
        mSQLProcessed = False
        ' While logged on, the selection applies at once. Otherwise it waits for the next Logon,
        ' which calls SetSQLSelection on its first or full pass.
        If mLogged And Not mNeedReloadLogonData Then
            SetSQLSelection()
        End If
        SetSelection = True
        Exit Function
ErrCrySetSelection:
        Err.Raise(Err.Number, , Err.Description)
    End Function

    ''' <summary>
    ''' Keeps the caller's dictionary object itself, so the caller's later changes to it are seen by
    ''' GetParam. While logged on, saved data is discarded and the parameters are applied at once.
    ''' Any error returns False instead of raising.
    ''' </summary>
    Function SetParams(ByVal Parameters As Dictionary(Of String, Object)) As Boolean
        On Error GoTo ErrCrySetParams
        'v12.3.46.3
        mParams = Parameters
        If mUserParams Is Nothing Then
            mUserParams = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Else
            mUserParams.Clear()
        End If
        mParamsSet = False
        If mLogged Then

            mReport.DiscardSavedData()
            SetParameters(False, False)
        End If
        SetParams = True
        Exit Function
ErrCrySetParams:
        SetParams = False
    End Function


    ''' <summary>
    ''' Opens the report if needed and accepts it only when its first table uses crdb_ado.dll. A
    ''' rejected report is released and mBadDLL is set. Returns False without raising when the DLL
    ''' was already rejected or no report name is set, and True after setting the title.
    ''' </summary>
    Function CheckOLEDB() As Boolean
        'v12.3.51.44
        On Error GoTo ErrCryCheckOLEDB

        If mBadDLL Then Exit Function
        If mReport Is Nothing Then
            If mReportName = "" Then Exit Function
            mReport = Reports.CryEngine.CryApp.OpenReport(mReportName, 1)
        End If
        ' Tables is 1-based, so this checks the first table only.
        If mReport.Database.Tables(1).DllName <> "crdb_ado.dll" Then
            ReleaseComObject(mReport)
            mReport = Nothing
            mBadDLL = True
            Exit Function
        Else
            mBadDLL = False
        End If

        mReport.ReportTitle = mReportTitle
        CheckOLEDB = True
        Exit Function

ErrCryCheckOLEDB:
        Err.Raise(Err.Number, , Err.Description)
    End Function

    ''' <summary>
    ''' Maps each parameter name to its prompt text, ignoring case. Returns Nothing when the DLL was
    ''' rejected or no name is set. A second parameter with the same name makes Add fail, and that
    ''' error is raised to the caller.
    ''' </summary>
    Function GetParamsCollection() As Dictionary(Of String, String)
        'v12.3.51.44
        Dim pCol As CRAXDRT.ParameterFieldDefinitions
        Dim pDef As CRAXDRT.ParameterFieldDefinition
        On Error GoTo ErrCryGetParamsCollection

        If mBadDLL Then Exit Function
        If mReport Is Nothing Then
            If mReportName = "" Then Exit Function
            mReport = Reports.CryEngine.CryApp.OpenReport(mReportName, 1)
            mReport.ReportTitle = mReportTitle
        End If

        Dim prompts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        pCol = mReport.ParameterFields
        For Each pDef In pCol

            prompts.Add(pDef.ParameterFieldName, pDef.Prompt)

        Next

        Return prompts


ErrCryGetParamsCollection:
        Err.Raise(Err.Number, , Err.Description)
    End Function


	''' <summary>
	''' Logon errors reach the caller because the handler is set after Logon; later errors return
	''' False. On the first setup the SAFPSetup printer is chosen and the report's orientation is
	''' written back unless it is the default. The dialog then opens with hWndParent as owner, and
	''' mLocalSetup keeps the result for later prints.
	''' </summary>
	Function PrinterSetup(Optional ByVal hWndParent As Integer = 0) As Boolean
        Dim lOrientation As CRAXDRT.CRPaperOrientation

        If Not Logon() Then
            If mBadDLL Then
                Err.Raise(-2147221351, "SAF Crystal Engine", "Not an OLE DB report - please convert with Crystal Reports.")
            End If
            Exit Function
        End If
		On Error GoTo ErrCryPrinterSetup
        If Not mLocalSetup Then
            lOrientation = mReport.PaperOrientation
            mReport.SelectPrinter(SAFPSetup.PDriverName, SAFPSetup.PDeviceName, SAFPSetup.PPortName)
            If lOrientation <> CRAXDRT.CRPaperOrientation.crDefaultPaperOrientation Then
                mReport.PaperOrientation = lOrientation
            End If
        End If
        mReport.PrinterSetup(hWndParent)
        mLocalSetup = True
        PrinterSetup = True
        Exit Function
ErrCryPrinterSetup:
	End Function

    ''' <summary>
    ''' Picks the printer, discards saved data when allowed, applies parameters and selection, reads
    ''' records and prints. Errors raised after the handler are reported through the error exit with
    ''' their number, source and description, and connection errors are mapped first.
    ''' </summary>
    Function PrintReport(ByVal ShowDialog As Boolean, Optional ByVal Copies As Integer = 1, Optional ByVal Collate As Boolean = True, Optional ByVal StartPage As Integer = 0, Optional ByVal StopPage As Integer = 0, Optional ByVal UseDefaultPrinter As Boolean = False, Optional ByVal DrillDownPrint As Boolean = False) As Boolean
        '+v9.3.15.1 - add useDefaultPrinter parameter, to prevent the system to set the default printer to "After setup" section of action. Rename, if defined.
        'v8.3.0.30 - added the DrillDownPrint parameter
        'v8.3.4.7 - changed rows -    mReport.PrinterDuplex = SAFPSetup.PDEVMODE.dmDuplex
        'v8.5.1.0 - DiscardSavedData is performed only if UnloadRequest is false, FirstLogon is false and PreviewActive is false.
        'v8.5.3.6 - mReport.PrintOut, StartPage and StopPage considered only if different from 0
        'v9.0.30.1 - new error message if error number is -2147220838
        'v13.1.0.9 - default paper size has priority on custom paper size
        Dim DEBUGMODE As Integer

        On Error GoTo ErrCryPrintReport
        If Not Logon() Then
            If mBadDLL Then
                Err.Raise(-2147221351, "SAF Crystal Engine", "Not an OLE DB report - please convert with Crystal Reports.")
            End If
            Exit Function
        End If
        Dim mOrientation As CRAXDRT.CRPaperOrientation
        Dim mDefaultSize As CRAXDRT.CRPaperSize
        Dim UseReportPrinter As Boolean
        Dim dName, dPap, dPort As String
        ' The report's own printer is kept only when no DefaultPrinter is set and the report
        ' comments contain "usereportprinter", compared without case.
        If mDefaultPrinter = "" Then
            If InStr(1, mReport.ReportComments, "usereportprinter", CompareMethod.Text) > 0 Then
                UseReportPrinter = True

            End If
        End If

        ' This branch is the first automatic print without a dialog. Orientation and paper size
        ' are read before SelectPrinter and written back after it unless they are defaults.
        If Not mLocalSetup And UseReportPrinter = False And ShowDialog = False Then
            mOrientation = mReport.PaperOrientation
            mDefaultSize = mReport.PaperSize
            ' DefaultPrinter is searched among installed printers by name. Option Compare Text
            ' makes the match ignore case. If no printer matches, nothing is selected and the
            ' report keeps its printer.
            If mDefaultPrinter <> "" And UseDefaultPrinter <> False Then

                For Each prt As String In Drawing.Printing.PrinterSettings.InstalledPrinters
                    If prt = mDefaultPrinter Then

                        SAFPSetup.GetDEVNames(prt, dName, dPap, dPort)
                        mReport.SelectPrinter(dPap, dName, dPort)
                        If mDefaultPaperSize <> CRAXDRT.CRPaperSize.crDefaultPaperSize Then
                            mDefaultSize = mDefaultPaperSize
                        End If
                        Exit For
                    End If
                Next
            Else
                ' Without a usable DefaultPrinter request, the SAFPSetup printer is selected.
                ' DefaultPaperSize then applies when DefaultPrinter is empty or names that same
                ' device. Example: DefaultPrinter "A" with SAFPSetup device "B" jumps to
                ' DefaultLabel and keeps the report's paper size.
                CryGlobals.WriteLog("CryReport.PrintReport_BeforeSelectPrinter," & SAFPSetup.PDeviceName)
                mReport.SelectPrinter(SAFPSetup.PDriverName, SAFPSetup.PDeviceName, SAFPSetup.PPortName)
                If mDefaultPrinter <> "" Then

                    If mDefaultPrinter = SAFPSetup.PDeviceName Then
                        If mDefaultPaperSize <> CRAXDRT.CRPaperSize.crDefaultPaperSize Then
                            mDefaultSize = mDefaultPaperSize
                        End If
                    End If
                    GoTo DefaultLabel
                End If
                If mDefaultPaperSize <> CRAXDRT.CRPaperSize.crDefaultPaperSize Then
                    mDefaultSize = mDefaultPaperSize
                End If
DefaultLabel:

            End If
            If mOrientation <> CRAXDRT.CRPaperOrientation.crDefaultPaperOrientation Then
                mReport.PaperOrientation = mOrientation

            End If
            If mDefaultSize <> CRAXDRT.CRPaperSize.crDefaultPaperSize Then
                ' Errors from this assignment are ignored, so a size the selected printer rejects
                ' leaves the size unchanged and printing goes on.
                On Error Resume Next
                mReport.PaperSize = mDefaultSize
                On Error GoTo ErrCryPrintReport
            End If

        ElseIf UseReportPrinter = False Then
            ' After a local setup, or when a dialog is shown, the SAFPSetup printer is still
            ' selected unless the report keeps its own printer.
            mReport.SelectPrinter(SAFPSetup.PDriverName, SAFPSetup.PDeviceName, SAFPSetup.PPortName)
        End If
        If ShowDialog Then
            mLocalSetup = True
        Else
            If Not mLocalSetup And UseReportPrinter = False Then

                ' Paper size from SAFPSetup is used only when no size was taken from the report or
                ' from DefaultPaperSize; paper source and duplex are always copied in this branch.
                If mDefaultSize = CRAXDRT.CRPaperSize.crDefaultPaperSize Then
                    mReport.PaperSize = SAFPSetup.PDEVMODE.dmPaperSize

                End If


                mReport.PaperSource = SAFPSetup.PDEVMODE.dmDefaultSource
                mReport.PrinterDuplex = SAFPSetup.PDEVMODE.dmDuplex
            End If
        End If

        ' Saved data is kept on the first output after construction, while a preview is active,
        ' and after a failed logon. In every other case the report reads fresh data.
        If Not mUnloadRequest And Not FirstLogon And Not mPreviewActive Then
            mReport.DiscardSavedData()
        End If


        FirstLogon = False


        CryGlobals.WriteLog("CryReport.PrintReport_BeforeSetParameters")
        ' Parameters come before the selection, and both come before ReadRecords, so the records
        ' read match the current values.
        SetParameters(False, False)

        CryGlobals.WriteLog("CryReport.PrintReport_BeforeSetSQLSelection")
        SetSQLSelection()

        CryGlobals.WriteLog("CryReport.PrintReport_BeforeReadRecords")
        ' DEBUGMODE is only a local counter. If ReadRecords raises, the decrement is skipped.
        DEBUGMODE += 1
        mReport.ReadRecords()
        DEBUGMODE -= 1
        CryGlobals.WriteLog("CryReport.PrintReport_RecordsRead")
        ' Example: Copies 0 or -3 prints one copy.
        If Copies < 1 Then Copies = 1
        ' Records are still read when UnloadRequest is set or DrillDownPrint is passed; only the
        ' print-out is skipped.
        If Not mUnloadRequest Then
            If Not DrillDownPrint Then
                ' A page range is used only when both ends are nonzero. Example: StartPage 3 with
                ' StopPage 0 prints every page.
                If StartPage = 0 Or StopPage = 0 Then

                    CryGlobals.WriteLog("CryReport.PrintReport_BeforePrintOut00")
                    CType(mReport, CRAXDRT.IReport).PrintOut(ShowDialog, Copies, Collate)
                    CryGlobals.WriteLog("CryReport.PrintReport_AfterPrintOut00")
                Else

                    CryGlobals.WriteLog("CryReport.PrintReport_BeforePrintOut")
                    CType(mReport, CRAXDRT.IReport).PrintOut(ShowDialog, Copies, Collate, StartPage, StopPage)
                End If
            End If
        End If

        CryGlobals.WriteLog("CryReport.PrintReport_DoExit")
        mUnloadRequest = False
        PrintReport = True
        Exit Function
ErrCryPrintReport:
        GoTo CryPrintReport_Hell
        Resume

CryPrintReport_Hell:
        Dim errnum As Integer = Err.Number
        Dim errdesc As String = Err.Description
        Dim errsource As String = Err.Source
        ' WriteLog clears Err, so the saved number, source and description are raised below.
        CryGlobals.WriteLog("CryReport.PrintReport_Hell")
        ' Every branch raises again. The connection and table branch changes the number only for a
        ' connection failure whose description lacks 0x80004005.
        If errnum = FatalError Then
            Err.Raise(FatalError, errsource, errdesc)
        ElseIf errnum = ERR_CONNECTION_FAILURE Or errnum = ERR_TABLE_NOT_FOUND Then
            ' ERR_CONNECTION_FAILURE is reported as ERR_FAILED_TO_RETRIEVE_DATA unless the
            ' description contains 0x80004005.
            If errnum = ERR_CONNECTION_FAILURE And Not errdesc Like "*0x80004005*" Then
                errnum = ERR_FAILED_TO_RETRIEVE_DATA
            End If

            Err.Raise(errnum, errsource, errdesc)
        Else
            Err.Raise(errnum, errsource, errdesc)
        End If
    End Function

    ''' <summary>
    ''' Errors are ignored throughout. The flags are reset so the next Logon does the full open,
    ''' parameter and selection pass, and the section and picture references are released.
    ''' mReportName, mReportQuery and mReportSelection stay as they are. Passing DontResetParameters
    ''' keeps mParams for the next logon.
    ''' </summary>
    Function CloseReport(Optional ByRef DontResetParameters As Boolean = False) As Boolean
        On Error Resume Next

        mLogged = False
        mSQLProcessed = False
        mParamsSet = False
        CloseReport = True
        If Not mSection Is Nothing Then
            ReleaseComObject(mSection)
            mSection = Nothing
        End If
        If Not mPictureSection Is Nothing Then
            ReleaseComObject(mPictureSection)
            mPictureSection = Nothing
        End If
        If Not mOlePictureObject Is Nothing Then
            ReleaseComObject(mOlePictureObject)
            mOlePictureObject = Nothing
        End If
        If Not mOleObj Is Nothing Then
            ReleaseComObject(mOleObj)
            mOleObj = Nothing
        End If

        If Not mBlobPictureSection Is Nothing Then
            ReleaseComObject(mBlobPictureSection)
            mBlobPictureSection = Nothing
        End If
        If Not mBlobPictureObject Is Nothing Then
            ReleaseComObject(mBlobPictureObject)
            mBlobPictureObject = Nothing
        End If

        If Not mReport Is Nothing Then

            mReport = Nothing
        End If

        mPreviewActive = False


        If Not DontResetParameters Then mParams = Nothing
        mCryEvents = Nothing
    End Function
    'v13.4.0.3 - new function
    Private Function SaveReportOld(ByRef FileName As String) As Boolean
        On Error Resume Next
       
    End Function
    'v13.4.0.3 - new function - save report to file updating the save data related to parameters
    Function SaveReport(ByRef FileName As String) As Boolean
        On Error GoTo SaveReportErr
        ' Returns False when no report is open or when any step fails.
        If mReport Is Nothing Then Exit Function

        If UseOldCrystal Then
            SaveReport = SaveReportOld(FileName)
            Exit Function
        End If
        If Not mNoSelection Then
            ' Saved so CheckEditedSelection can later compare the edited formula with what was
            ' written.
            mSavedSelection = mReport.RecordSelectionFormula
            ' Only when SAF SQL was spliced, the designed formula and query are restored before
            ' SaveAs, then the marked formula is put back. The file keeps the designed SQL with
            ' the marked selection that CheckEditedSelection reads, and the next run splices the
            ' SQL again.
            If Not mUseCrySelection Or Not mParsedSpecial = "" Then
                If mReportSelection <> "*" Then
                    mReport.RecordSelectionFormula = mReportSelection
                End If
                mReport.SQLQueryString = mReportQuery
                mReport.RecordSelectionFormula = mSavedSelection
                mSQLProcessed = False
            End If
        End If
        ' Saved in cr80FileFormat, the same format ReplaceEdited uses to write the report file.
        mReport.SaveAs(FileName, CRAXDRT.CRReportFileFormat.cr80FileFormat)
        SaveReport = True
        Exit Function
SaveReportErr:
    End Function

    ''' <summary>
    ''' Opens the edited file, prepares it and writes it over the report file with its saved data
    ''' discarded. When the selection is not disabled, the given selection, or the cached designed
    ''' formula if the helper reports Selection as missing, becomes both the file's formula and the
    ''' new designed formula. Errors return False after releasing the edited copy.
    ''' </summary>
    Function ReplaceEdited(ByRef FileName As String, Optional ByRef Selection As String = Nothing) As Boolean
        'v12.0.7.31
        On Error GoTo ErrCryReplaceEdited

        If UseOldCrystal Then Exit Function

        Dim mTReport As CRAXDRT.Report = Reports.CryEngine.CryApp.OpenReport(FileName, 1)
        Reports.CryEngine.PrepareReport(mTReport)

        If Not mNoSelection Then
            Dim mSel As String
            If VB6Helper.VB6Helper.IsMissing(Selection) Then
                mSel = mReportSelection
            Else
                mSel = Selection
            End If
            ' "*" means the designed formula was never read, so the edited file's formula is left
            ' as it is.
            If mSel <> "*" Then
                mTReport.RecordSelectionFormula = mSel
                mReportSelection = mSel
            End If

        End If

        ' When the edited file generates different SQL, the cached query is cleared so the next
        ' SetSQLSelection reads it again.
        If mReportQuery <> "" Then
            mTReport.EnableParameterPrompting = False
            If mTReport.SQLQueryString <> mReportQuery Then
                mReportQuery = ""
            End If
        End If

        mTReport.DiscardSavedData()
        mTReport.SaveAs(mReportName, CRAXDRT.CRReportFileFormat.cr80FileFormat)

        ' mReport itself stays open; the next Logon re-prepares it and restores parameter values
        ' from pCol.
        mNeedReloadLogonData = True

        If Not mTReport Is Nothing Then
            ReleaseComObject(mTReport)
            mTReport = Nothing
        End If


        ReplaceEdited = True
        Exit Function
ErrCryReplaceEdited:
        If Not mTReport Is Nothing Then ReleaseComObject(mTReport)
    End Function

    'v12.0.7.31 - improved code 
    Function CheckEditedSelection(ByRef FileName As String, ByRef OriginalSel As String, ByRef SavedSel As String, ByRef EditedSel As String) As Boolean
        'v9.3.9.2
        Dim tSaf, tRep As String
        ' Returns True at once when no selection was set, without filling the output arguments.
        ' Otherwise OriginalSel, SavedSel and EditedSel get the designed, saved and edited
        ' formulas. When the saved formula carried SAF markers, False means the edited formula
        ' lost them; on True, EditedSel keeps only the user's part.
        If mNoSelection Then
            CheckEditedSelection = True
            Exit Function
        End If
        If UseOldCrystal Then Exit Function

        ' The edited file is only read for its formula and then released; it is not prepared or
        ' logged on.
        Dim mTReport As CRAXDRT.Report = Reports.CryEngine.CryApp.OpenReport(FileName, 1)

        EditedSel = mTReport.RecordSelectionFormula
        SavedSel = mSavedSelection
        OriginalSel = mReportSelection

        If Not mTReport Is Nothing Then
            ReleaseComObject(mTReport)
            mTReport = Nothing
        End If

        If InStr(1, SavedSel, CSELONLY, CompareMethod.Text) > 0 Or InStr(1, SavedSel, CSEL, CompareMethod.Text) > 0 Then
            If Not CheckIntegrity(EditedSel) Then
                CheckEditedSelection = False

            Else
                tSaf = SplitSelection(SavedSel, ESelection.eSAFSelection)
                tRep = SplitSelection(EditedSel, ESelection.eReportSelection)
                EditedSel = tRep
                CheckEditedSelection = True
            End If
        Else
            CheckEditedSelection = True
        End If
    End Function

    Friend Function Logon(Optional ByVal DiscardData As Boolean = False, Optional ByVal NoParamsDialog As Boolean = False) As Boolean
        'v12.3.46.3
        'v13.0.7.3
        On Error GoTo LogonErr
        ' Static, so the flag is kept per instance between calls; a nested Logon during an active
        ' one returns False at once.
        Static LogonActive As Boolean


        If LogonActive Then Exit Function
        UnloadRequest = False
        LogonActive = True
        ' Already logged on with nothing to reload: go straight to the reconnect check and skip
        ' opening and preparing.
        If mLogged Then
            If Not mNeedReloadLogonData Then
                GoTo SetSelectionProcess
            End If
        End If


        mReConnect = False
        If mReport Is Nothing Then
            ' A missing name or a rejected DLL jumps to the failure exit with no error set, so
            ' Logon returns False instead of raising.
            If mReportName = "" Then GoTo LogonErr
            mReport = Reports.CryEngine.CryApp.OpenReport(mReportName, 1)
            If mReport.Database.Tables(1).DllName <> "crdb_ado.dll" Then
                ReleaseComObject(mReport)
                mReport = Nothing
                mBadDLL = True
                GoTo LogonErr
            Else
                mBadDLL = False

            End If
        End If

        ' The engine is reached through Reports, so a report with no Reports set cannot log on.
        If mReports Is Nothing Then GoTo LogonErr
        ' Engine errors are passed to CryEvents as text, and Logon returns False.
        If Not Reports.CryEngine.Logon(False) Then
            If Reports.CryEngine.LastError <> "" Then

                CryEvents.ErrorOccured(Reports.CryEngine.LastError)
            End If
            GoTo LogonErr
        End If
        mReport.ReportTitle = mReportTitle


        ' On a normal pass saved data is simply dropped. On a reload IntelligentDiscard first
        ' copies the current parameter values into pCol, then discards and puts them back.
        If Not mNeedReloadLogonData Then
            If mReport.HasSavedData Then
                mReport.DiscardSavedData()
            End If
        Else
            IntelligentDiscard(False)
        End If

        InitParamsDefaultValues()

        ' PrepareReport is given the three object fields. Whatever they hold afterwards decides
        ' which sections are hooked below for their Format events.
        If Not Reports.CryEngine.PrepareReport(mReport, mOleObj, mOlePictureObject, mBlobPictureObject) Then
            If Reports.CryEngine.LastError <> "" Then
                CryEvents.ErrorOccured(Reports.CryEngine.LastError)
            End If
            GoTo LogonErr
        End If
        ' Each old section reference is released before it is replaced, so a re-prepare does not
        ' keep the previous section alive.
        If Not mOleObj Is Nothing Then
            If Not mSection Is Nothing Then
                ReleaseComObject(mSection)
                mSection = Nothing
            End If
            mSection = mOleObj.Parent
        End If
        If Not mOlePictureObject Is Nothing Then
            If Not mPictureSection Is Nothing Then
                ReleaseComObject(mPictureSection)
                mPictureSection = Nothing
            End If
            mPictureSection = mOlePictureObject.Parent
        End If

        If Not mBlobPictureObject Is Nothing Then
            If Not mBlobPictureSection Is Nothing Then
                ReleaseComObject(mBlobPictureSection)
                mBlobPictureSection = Nothing
            End If

            mBlobPictureSection = mBlobPictureObject.Parent
        End If


        ' Parameter values held in pCol are written into the re-prepared report, and the reload
        ' request is then done.
        If mNeedReloadLogonData Then
            SetParamsValues()
            mNeedReloadLogonData = False
        End If
SetSelectionProcess:
        ' A reconnect asked for by SetSelection is done only when already logged on; a first logon
        ' has just connected.
        If mLogged And mReConnect Then
            mReConnect = False
            If Not Reports.CryEngine.Logon(True) Then
                If Reports.CryEngine.LastError <> "" Then
                    CryEvents.ErrorOccured(Reports.CryEngine.LastError)
                End If
                GoTo LogonErr
            End If
        End If

        ' Parameters, selection and top-N are applied on the first logon or when DiscardData is
        ' passed. DiscardData also clears FirstLogon so the next output discards as well.
        If Not mLogged Or DiscardData Then
            If DiscardData Then
                mReport.DiscardSavedData()
                FirstLogon = False
            End If
            SetParameters(False, NoParamsDialog)
            SetSQLSelection()
            mTopNGroups = SetTopNGrouping(mTopNGroups)
            InitParamsDefaultValues()
        End If
        mLogged = True
        Logon = True
        LogonActive = False
        Exit Function
LogonErr:
        ' The pending reload is dropped, so the next Logon does not try it again.
        mNeedReloadLogonData = False
        LogonActive = False
        ' On failure UnloadRequest is set, and print and export then skip output. A failure that
        ' carries no error (a refused report, a failed engine logon) returns False.
        UnloadRequest = True
        If Err.Number <> 0 Then Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function

    ''' <summary>
    ''' Applies the current selection once: either as a marked formula that the engine evaluates, or
    ''' as a condition spliced into the WHERE clause of the report's SQL, or both when a special
    ''' selection is present. The designed query is captured the first time it is needed so later
    ''' calls splice into it and not into an earlier result.
    ''' </summary>
    Private Sub SetSQLSelection()
        'v9.0.30.19
        Dim lLBound As Integer
        'v9.2.0.2
        Dim lUBound As Integer
        'v9.2.23.12
        Dim i As Integer
        Dim ii As Integer
        'v9.0.30.19
        Dim lTab As Integer
        'new argument v8.3.37.2
        Dim tblReport As CRAXDRT.DatabaseTable
        'v9.0.30.19
        Dim strTable As String
        'v9.3.9.2
        Dim mQuery As String = ""
        Dim mSel As String = ""
        Dim OrdBy As String = ""
        Dim Where As String = ""
        Dim BaseQuery As String = ""
        Dim GroupBy As String = ""
        'v12.0.7.68
        Dim wSAFSel As String
        On Error GoTo ErrCrySetSQLSelection
        ' SetSelection and the other reset points clear the flag, so repeated output calls do not
        ' splice the same condition twice.
        If mSQLProcessed Then Exit Sub

        ' With no selection, the report's formula and query stay as designed, and the method still
        ' counts as processed.
        If mNoSelection Then GoTo JustExit

        'v9.0.7.1
        mParsedSpecial = ""
        ' Items are split on ";". Items starting with "EXISTS" or "(" are kept as they are. Others
        ' are qualified with mTableName when they have no "." and kept only if their table is in
        ' the report. Example: table "Orders", "Status=1;EXISTS (x)" gives " AND (Orders.Status=1)
        ' AND (EXISTS (x))", which becomes "((Orders.Status=1) AND (EXISTS (x)))".
        If mSpecialSelection <> "" Then 'Prendo in considerazione la SpecialSelection solo se c' una selezione utente
            Dim mSpecSel() As String
            mSpecSel = Split(mSpecialSelection, ";")
            For ii = LBound(mSpecSel) To UBound(mSpecSel)
                If Left(Trim(mSpecSel(ii)), 6) = "EXISTS" Or Left(Trim(mSpecSel(ii)), 1) = "(" Then
                    'v5.10.2.2
                    'v6.0.1.9
                    'v6.0.2.5
                    mParsedSpecial = mParsedSpecial & " AND (" & Trim(mSpecSel(ii)) & ")"
                Else
                    i = InStr(1, mSpecSel(ii), ".", vbBinaryCompare)
                    If i > 0 Then
                        strTable = Trim(Left(mSpecSel(ii), i - 1))
                    Else
                        strTable = mTableName
                        mSpecSel(ii) = mTableName & "." & Trim(mSpecSel(ii))
                    End If
                    For Each tblReport In mReport.Database.Tables
                        If tblReport.Name = strTable Then
                            mParsedSpecial = mParsedSpecial & " AND (" & Trim(mSpecSel(ii)) & ")"
                            Exit For
                        End If
                    Next
                End If
            Next ii
            If mParsedSpecial <> "" Then
                mParsedSpecial = "(" & Right(mParsedSpecial, Len(mParsedSpecial) - 5) & ")"
            End If
        End If

        ' The designed formula is set before reading the SQL so that the cached query reflects it
        ' and not a formula an earlier call put in. If reading the SQL fails, InvSelection sets
        ' mUnloadRequest and returns with the selection left unprocessed.
        If (mParsedSpecial <> "" Or mUseCrySelection = False) And mReportQuery = "" Then
            'Prendo la query solo se necessario
            If mReportSelection = "*" Then
                mSel = mReport.RecordSelectionFormula
            Else
                mSel = mReportSelection
            End If

            mReport.RecordSelectionFormula = mSel
            On Error GoTo InvSelection
            mQuery = mReport.SQLQueryString
            On Error GoTo ErrCrySetSQLSelection
            mReportQuery = mQuery
        End If

        If mUseCrySelection Then
            'Se il nuovo metodo e' usato non utilizzo la funzione
            'Tanto sara' il Crystal Engine a valutare le selezioni
            If mReportSelection = "*" Then
                ' First use of a formula selection: the designed formula is read from the report
                ' and trimmed; the loops below strip CRLF pairs at both ends. Example: CRLF &
                ' "{A.X}=1" & CRLF becomes "{A.X}=1".
                mReportSelection = Trim(mReport.RecordSelectionFormula)
                CryGlobals.WriteLog("1. mReport.RecordSelectionFormula=" & mReport.RecordSelectionFormula)
                'v13.5.0.5 - try to remove useless line feed at the start
                Do While Len(mReportSelection) >= 2 And Left(mReportSelection, 2) = vbCrLf
                    mReportSelection = Trim(Right(mReportSelection, Len(mReportSelection) - 2))
                Loop
                'v13.5.14.4 - if the report selection has a \r\n charater at the end delete it
                Do While Len(mReportSelection) >= 2 And Right(mReportSelection, 2) = vbCrLf
                    mReportSelection = Trim(Left(mReportSelection, Len(mReportSelection) - 2))
                Loop
            End If
            CryGlobals.WriteLog("2. mReportSelection=" & mReportSelection)
            ' Putting back the designed formula and query before building drops any earlier SAF
            ' formula and splice from the report.
            If mReportQuery <> "" Then
                mReport.RecordSelectionFormula = mReportSelection
                mReport.SQLQueryString = mReportQuery 'flush buffer
            End If
            ' With no designed formula only the SAF block is written, with no SAF formula the
            ' designed formula stays alone, and with both BuildSelection joins them.
            If mReportSelection = "" Then
                mReport.RecordSelectionFormula = BuildSelection(ESelection.eSAFSelection)
            ElseIf mSAFCrySelection = "" Then
                mReport.RecordSelectionFormula = BuildSelection(ESelection.eReportSelection)
            Else
                mReport.RecordSelectionFormula = BuildSelection(ESelection.eReportSAFSelection)
            End If
            CryGlobals.WriteLog("3. mReport.RecordSelectionFormula=" & mReport.RecordSelectionFormula)
            ' With a special selection the SQL is read again after the new formula, so the splice
            ' below starts from SQL generated for that formula.
            If mParsedSpecial <> "" Then
                mQuery = mReport.SQLQueryString
            End If
        End If

        'v13.4.0.3
        If mParsedSpecial <> "" Or mUseCrySelection = False Then

            'v12.0.7.68
            If mSAFSelection = "" And mParsedSpecial = "" Then
                ' This branch handles a special selection or an SQL-form selection. With neither
                ' condition to add, the designed query is put back and the method ends.
                mReport.SQLQueryString = mReportQuery
                GoTo JustExit
            End If

            ' For an SQL-form selection the designed formula is put back, so the formula filters
            ' by design and the SQL carries the SAF condition.
            If mReportSelection <> "*" And mUseCrySelection = False Then
                mReport.RecordSelectionFormula = mReportSelection

            End If
            ' Without a query read for a formula, the splice starts from the cached designed
            ' query.
            If mQuery = "" Then mQuery = mReportQuery
            '+v6.0.2.10
            If mSAFSelection <> "" Then
                ' Both conditions together become "(SAF) AND ((special))".
                If mParsedSpecial = "" Then
                    mSel = mSAFSelection
                Else
                    mSel = "(" & mSAFSelection & ") AND (" & mParsedSpecial & ")"
                End If
            Else
                mSel = mParsedSpecial
            End If
            ' InStrRev with start -1 finds the last occurrence, ignoring case. A WHERE, ORDER BY
            ' or GROUP BY whose last occurrence comes before the last FROM counts as absent, so
            ' the splice works on the outer query's clauses.
            lLBound = InStrRev(mQuery, "WHERE", -1, CompareMethod.Text)
            lUBound = InStrRev(mQuery, "ORDER BY", -1, CompareMethod.Text)
            i = InStrRev(mQuery, "GROUP BY", -1, CompareMethod.Text)
            lTab = InStrRev(mQuery, "FROM", -1, CompareMethod.Text)
            If lLBound < lTab Then lLBound = 0
            If lUBound < lTab Then lUBound = 0
            If i < lTab Then i = 0
            '-v6.0.2.10
            BaseQuery = mQuery

            '+v9.12.4.4
            If i > 0 Then
                ' GROUP BY is cut off before ORDER BY, and each tail keeps the keyword plus the
                ' two characters before it. Example: length 100 with GROUP BY at 80 moves
                ' characters 78..100 into GroupBy and leaves 77 in BaseQuery. An ORDER BY that
                ' follows GROUP BY goes with it and is not cut again.
                GroupBy = Right(BaseQuery, Len(BaseQuery) - i + 3)
                ' Text from GROUP BY on is cut off first, so an ORDER BY after it goes with it and
                ' is not cut again.
                BaseQuery = Left(BaseQuery, i - 3)

            End If
            '-v9.12.4.4
            If lUBound > 0 And (i = 0 Or lUBound < i) Then
                ' An ORDER BY before GROUP BY, or with no GROUP BY, is cut the same way: the tail
                ' keeps the keyword and the two characters before it.
                OrdBy = Right(BaseQuery, Len(BaseQuery) - lUBound + 3)
                BaseQuery = Left(BaseQuery, lUBound - 3)
            End If
            ' The existing condition starts two characters after "WHERE". Example: WHERE at 50 in
            ' a 120-character query takes characters 57..120, and BaseQuery keeps characters
            ' 1..47.
            If lLBound > 0 Then
                Where = Right(BaseQuery, Len(BaseQuery) - lLBound + 1 - 7)
                Where = Trim(Where)
                BaseQuery = Left(BaseQuery, lLBound - 3)
                'v12.0.7.29
                If InStr(1, Where, " OR", CompareMethod.Text) > 0 Then
                    ' An existing condition containing " OR" is put in parentheses so the added
                    ' AND applies to all of it. When both a formula selection and a special
                    ' selection are set, the formula with braces removed is ANDed as well;
                    ' "{Orders.ID}=5" becomes "Orders.ID=5".
                    Where = vbCrLf & "WHERE" & vbCrLf & "    (" & Where & ") AND (" & mSel & ")" & _
                        IIf(mSAFCrySelection = "" Or mSpecialSelection = "", "", "AND (" & Replace(Replace(mSAFCrySelection, "{", ""), "}", "") & ")")
                Else
                    Where = vbCrLf & "WHERE" & vbCrLf & "    " & Where & " AND (" & mSel & ")" & _
                        IIf(mSAFCrySelection = "" Or mSpecialSelection = "", "", "AND (" & Replace(Replace(mSAFCrySelection, "{", ""), "}", "") & ")")
                End If
            Else
                Where = vbCrLf & "WHERE" & vbCrLf & "    " & mSel & _
                        IIf(mSAFCrySelection = "" Or mSpecialSelection = "", "", "AND (" & Replace(Replace(mSAFCrySelection, "{", ""), "}", "") & ")")

            End If

            ' The parts are joined back in their original order, with the new WHERE between the
            ' base query and the trailing ORDER BY or GROUP BY.
            mQuery = BaseQuery & Where & OrdBy & GroupBy

            'v12.5.14.31
            If CryGlobals.gServerType = CryEngine.CryServerTypes.ecstMSSQL Then
                ' Identifier quoting is changed for the server type: back quotes become double
                ' quotes for MSSQL, and double quotes become back quotes for Jet.
                mQuery = Replace(mQuery, "`", """")
            ElseIf CryGlobals.gServerType = CryEngine.CryServerTypes.ecstMSJET Or CryGlobals.gServerType = CryEngine.CryServerTypes.ecstMSJET40 Then
                mQuery = Replace(mQuery, """", "`")
            End If

            ' Assigning SQLQueryString can change the formula the report reports; the formula read
            ' just before is put back if so.
            wSAFSel = mReport.RecordSelectionFormula
            mReport.SQLQueryString = mQuery

            If mReport.RecordSelectionFormula <> wSAFSel Then
                mReport.RecordSelectionFormula = wSAFSel
            End If
        End If
        'v8.5.4.6
JustExit:

        mSQLProcessed = True
InvSelection:
        ' InvSelection is reached both by falling through, with no error set, and by a failed SQL
        ' read, which asks the output methods to skip output.
        If Err.Number <> 0 Then
            mUnloadRequest = True
        End If
        Exit Sub
ErrCrySetSQLSelection:
        Err.Raise(Err.Number, , Err.Description)
    End Sub

    Private Sub InitParamsDefaultValues()
        On Error GoTo ErrCryparamsDefaultValues
        Exit Sub

ErrCryparamsDefaultValues:
        Err.Raise(Err.Number, , Err.Description)
    End Sub

    ''' <summary>
    ''' Returns the value from mParams if the name is there, otherwise from mUserParams, and Nothing
    ''' when neither has it.
    ''' </summary>
    Private Function GetParam(ByVal PName As String) As Object
        If mParams.ContainsKey(PName) Then
            GetParam = mParams(PName)
        ElseIf mUserParams.ContainsKey(PName) Then
            GetParam = mUserParams(PName)
        End If
    End Function

    ''' <summary>
    ''' -1 means leave the report alone. Otherwise the first group header area "GH1" must already
    ''' use top or bottom N grouping. A value of zero or less sets 9999, any other value is set as
    ''' given, and the value read back is returned. Example: TopN 0 returns 9999. No top-N in the
    ''' report, or any error, returns -1.
    ''' </summary>
    Private Function SetTopNGrouping(ByVal TopN As Integer) As Integer
        On Error GoTo ErrCrySetTopNGrouping

        If TopN <> -1 Then
            Dim tar As CRAXDRT.Area
            tar = mReport.Areas("GH1")
            If tar.NumberOfTopOrBottomNGroups > 0 Then
                If TopN <= 0 Then
                    tar.NumberOfTopOrBottomNGroups = 9999
                Else
                    tar.NumberOfTopOrBottomNGroups = TopN
                End If
                SetTopNGrouping = tar.NumberOfTopOrBottomNGroups
            Else
                GoTo ErrCrySetTopNGrouping
            End If
            Exit Function
        End If

ErrCrySetTopNGrouping:
        SetTopNGrouping = -1
    End Function

    ''' <summary>
    ''' "*" makes SetSQLSelection read the designed formula on first use, -1 leaves top-N alone, and
    ''' FirstLogon lets the first output keep saved data.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        CryGlobals.WriteLog("CryReport_Initialize")
        mReportSelection = "*"
        mTopNGroups = -1
        FirstLogon = True
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        CryGlobals.WriteLog("CryReport_Terminate")

    End Sub

    ''' <summary>
    ''' Fits a blob picture whose field name contains "SAFFile.Filedata" into its box, keeping its
    ''' shape and centering it. Width and height in pixels come from "SAFFile.Width" and
    ''' "SAFFile.Height" fields in the same section and are converted to twips. Example: a 2000x1000
    ''' box and a 1500x1500 image give 1000x1000, moved 500 right. Errors are ignored, and a missing
    ''' size leaves the picture as it was.
    ''' </summary>
    Private Sub mBlobPictureSection_format(ByVal pFormattingInfo As Object) Handles mBlobPictureSection.Format
        CryGlobals.WriteLog("mPictureSection_format")

        Dim ReportObj As Object
        Dim tHei, tWid As Integer

        Dim lPicHei, lPicWid, lLeft, lTop As Integer

        On Error Resume Next
        With mBlobPictureObject
            If InStr(.Field.Name, "SAFFile.Filedata", CompareMethod.Text) > 0 Then
                For Each ReportObj In mBlobPictureSection.ReportObjects
                    If TypeName(ReportObj) = "IFieldObject" Then
                        If InStr(CType(CType(ReportObj, CRAXDRT.FieldObject).Field, CRAXDRT.IFieldDefinition).Name, "SAFFile.Width", CompareMethod.Text) > 0 Then
                            tWid = CType(ReportObj, CRAXDRT.FieldObject).Value
                        ElseIf InStr(CType(CType(ReportObj, CRAXDRT.FieldObject).Field, CRAXDRT.IFieldDefinition).Name, "SAFFile.Height", CompareMethod.Text) > 0 Then
                            tHei = CType(ReportObj, CRAXDRT.FieldObject).Value
                        End If
                        ' The loop stops once both sizes are found; a zero size means not yet
                        ' found.
                        If tHei <> 0 And tWid <> 0 Then
                            Exit For
                        End If
                    End If
                Next
                If tHei <> 0 And tWid <> 0 Then


                    tHei = tHei * VB6Helper.VB6Helper.VB6TwipsPerPixelY
                    tWid = tWid * VB6Helper.VB6Helper.VB6TwipsPerPixelX
                    ' A picture taller than the box is scaled to the box height first, then to the
                    ' width if it is still too wide. A shorter but wider picture is scaled to the
                    ' width only.
                    If tHei > .Height Then
                        lPicHei = .Height
                        lPicWid = tWid * (lPicHei / tHei)
                        If lPicWid > .Width Then
                            lPicWid = .Width
                            lPicHei = tHei * (lPicWid / tWid)
                        End If
                    Else
                        lPicHei = tHei
                        If tWid > .Width Then
                            lPicWid = .Width
                            lPicHei = tHei * (lPicWid / tWid)
                        Else
                            lPicWid = tWid
                        End If
                    End If
                    lLeft = (.Width / 2) - (lPicWid / 2)
                    lTop = (.Height / 2) - (lPicHei / 2)
                    .Left = .Left + lLeft
                    .Top = .Top + lTop
                    .Height = lPicHei
                    .Width = lPicWid
                End If
            End If
        End With

    End Sub


    ''' <summary>
    ''' For an OLE object named "SAFPICTURE_" plus a field name, the value of that field in the same
    ''' section is used as an image file path. Example: "SAFPICTURE_Photo" reads field "Photo". An
    ''' existing file is loaded, and the height is set from the image's shape at the current width;
    ''' a 400x300 image in a 2000-wide object gets height 1500.
    ''' </summary>
    Private Sub mPictureSection_format(ByVal pFormattingInfo As Object) Handles mPictureSection.Format
        CryGlobals.WriteLog("mPictureSection_format")
        Dim ReportObj As Object
        Dim strName As String
        Dim FName As String
        Dim tPicture As CRAXDRT.OleObject

        On Error Resume Next
        tPicture = mOlePictureObject
        With tPicture
            If InStr(.Name, "SAFPICTURE_", CompareMethod.Text) > 0 Then
                strName = Right(.Name, Len(.Name) - 11)
                For Each ReportObj In mPictureSection.ReportObjects
                    If TypeOf ReportObj Is CRAXDRT.FieldObject Then
                        If CType(ReportObj, CRAXDRT.FieldObject).Name = strName Then
                            FName = CType(ReportObj, CRAXDRT.FieldObject).Value
                            If FName <> "" Then
                                If IO.File.Exists(FName) Then
                                    .FormattedPicture = AxHostConverter.ImageToPictureDisp(System.Drawing.Image.FromFile(FName))
                                    ' Err is checked because On Error Resume Next is in force; a
                                    ' failed load leaves the stored object and its height
                                    ' unchanged.
                                    If Err.Number = 0 Then
                                        mOlePictureObject = tPicture

                                        mOlePictureObject.Height = (mOlePictureObject.FormattedPicture.Height * mOlePictureObject.Width) / mOlePictureObject.FormattedPicture.Width
                                    End If
                                End If
                            End If
                            Exit For
                        End If
                    End If
                Next
            End If
        End With

    End Sub


    ''' <summary>
    ''' Records the NoData event in bNoData unless IgnoreNoDataCheck is set; pCancel is not changed.
    ''' </summary>
    Private Sub mReport_NoData(ByRef pCancel As Boolean) Handles mReport.NoData
        'v6.0.1.5
        CryGlobals.WriteLog("mReport_NoData=true")
        If Not bIgnoreNoDataCheck Then
            bNoData = True
        Else
            bNoData = False
        End If
    End Sub

    ''' <summary>
    ''' Loads the file named by OlePath into the OLE object each time its section is formatted; an
    ''' empty path loads nothing, and errors are ignored.
    ''' </summary>
    Private Sub mSection_format(ByVal pFormattingInfo As Object) Handles mSection.Format
        On Error Resume Next
        Dim tOle As CRAXDRT.OleObject

        CryGlobals.WriteLog("mSection_format")
        tOle = mOleObj
        With tOle
            If mPath <> "" Then
                .FormattedPicture = AxHostConverter.ImageToPictureDisp(System.Drawing.Image.FromFile(mPath))
            End If
            If Err.Number = 0 Then
                mOleObj = tOle
            End If
        End With


    End Sub

    ''' <summary>
    ''' Builds the formula text that SplitSelection parses back. eSAFSelection writes CSELONLY, the
    ''' SAF formula with a closing parenthesis, then USERSELECTION. eReportSAFSelection wraps the
    ''' designed formula between CSAF1 and CSAF2, then CSEL and "AND (SAF formula)". Since "//"
    ''' starts a comment in the formula language, this evaluates as (designed) AND (SAF).
    ''' </summary>
    Private Function BuildSelection(ByRef SelectionType As ESelection) As String
        'v9.3.19.12
        Dim strr As String = ""

        Select Case SelectionType
            Case ESelection.eSAFSelection
                strr = CSELONLY & vbCrLf & mSAFCrySelection & ")" & vbCrLf & USERSELECTION

            Case ESelection.eReportSelection
                strr = mReportSelection

            Case ESelection.eReportSAFSelection
                ' A designed formula that is only comments would leave empty parentheses, so it is
                ' kept as it is, followed by CSEL and the bare SAF formula.
                If CommentsOnly(mReportSelection) Then

                    strr = mReportSelection & vbCrLf & CSEL & vbCrLf & mSAFCrySelection
                Else
                    strr = CSAF1 & vbCrLf & mReportSelection & vbCrLf & CSAF2 & vbCrLf & CSEL & vbCrLf & "AND (" & mSAFCrySelection & ")"
                End If
        End Select
        BuildSelection = strr
    End Function

    ''' <summary>
    ''' Takes apart a formula written by BuildSelection and returns its SAF part or its designed
    ''' part, depending on which marker opens the first line. Lines are compared whole and without
    ''' case. Errors are ignored, and text with no known marker gives an empty result.
    ''' </summary>
    Private Function SplitSelection(ByVal Selection As String, Optional ByRef SelectionType As ESelection = ESelection.eSAFSelection) As String
        Dim tSel As String = ""
        'v9.3.9.2
        Dim vSel() As String
        Dim i, j As Integer
        Dim str As String
        On Error Resume Next
        vSel = Split(Selection, vbCrLf)
        Select Case SelectionType
            Case ESelection.eSAFSelection

                ' SAF-only layout: the lines between the first line and USERSELECTION are joined
                ' and the last CRLF is removed.
                If vSel(0) = CSELONLY Then
                    For i = 1 To UBound(vSel)
                        If vSel(i) = USERSELECTION Then
                            Exit For
                        Else
                            tSel = tSel & vSel(i) & vbCrLf
                        End If
                    Next

                    If Len(tSel) > 2 Then

                        str = Left(tSel, Len(tSel) - 2)
                    Else
                        str = ""
                    End If
                    Return str

                ElseIf vSel(0) = CSAF1 Then
                    ' Combined layout: the lines after the CSAF2 and CSEL pair are taken, trailing
                    ' CRLFs are removed, and a leading "AND (" is stripped.
                    For i = 1 To UBound(vSel)
                        If vSel(i) = CSAF2 And vSel(i + 1) = CSEL Then
                            For j = i + 2 To UBound(vSel)
                                tSel = tSel & vSel(j) & vbCrLf
                            Next
                            If Len(tSel) > 2 Then

                                'v9.12.4.7
                                Do While Right(tSel, 2) = vbCrLf
                                    tSel = Left(tSel, Len(tSel) - 2)
                                Loop
                                '-v9.12.4.7
                                If Left(tSel, 5) = "AND (" Then
                                    tSel = Right(tSel, Len(tSel) - 5)
                                    ' The final ")" is dropped only when the text ends in "})".
                                    ' Example: "AND ({A.B}={C.D})" gives "{A.B}={C.D}".
                                    If Right(tSel, 2) = "})" Then tSel = Left(tSel, Len(tSel) - 1)
                                End If
                                str = tSel
                            Else
                                str = ""
                            End If
                            Exit For
                        End If
                    Next
                    Return str

                Else
                    ' Comments-only layout: the text starting two characters after the CSEL marker
                    ' is the SAF formula.
                    If InStr(1, Selection, CSEL, CompareMethod.Text) > 0 Then
                        str = Right(Selection, Len(Selection) - InStr(1, Selection, CSEL, CompareMethod.Text) - Len(CSEL) - 1)
                        Return str

                    Else
                        str = ""

                        Return str

                    End If
                End If

            Case ESelection.eReportSelection
                ' SAF-only layout: the user's part is whatever follows USERSELECTION, and it
                ' counts only if it starts with "AND ", which is removed.
                If vSel(0) = CSELONLY Then
                    For i = 1 To UBound(vSel)
                        If vSel(i) = USERSELECTION And UBound(vSel) > i Then
                            For j = i + 1 To UBound(vSel)
                                tSel = tSel & vSel(j) & vbCrLf
                            Next
                            Exit For
                        End If
                    Next
                    If Len(tSel) > 2 Then

                        Do While Right(tSel, 2) = vbCrLf
                            tSel = Left(tSel, Len(tSel) - 2)
                        Loop
                        If Left(tSel, 4) = "AND " Then
                            str = Right(tSel, Len(tSel) - 4)
                        Else
                            str = ""
                        End If
                    Else
                        str = ""
                    End If
                    Return str

                ElseIf vSel(0) = CSAF1 Then
                    ' Combined layout: every line before the CSAF2 and CSEL pair belongs to the
                    ' designed formula.
                    For i = 1 To UBound(vSel)
                        If Not (vSel(i) = CSAF2 And vSel(i + 1) = CSEL) Then
                            tSel = tSel & vSel(i) & vbCrLf
                        Else
                            Exit For
                        End If
                    Next
                    If Len(tSel) > 2 Then


                        Do While Right(tSel, 2) = vbCrLf
                            tSel = Left(tSel, Len(tSel) - 2)
                        Loop
                        str = tSel
                    Else
                        str = ""
                    End If
                    Return str

                Else
                    If InStr(1, Selection, CSEL, CompareMethod.Text) > 0 Then
                        ' Comments-only layout: the designed part is the text before CSEL, minus
                        ' the two characters just before it.
                        str = Left(Selection, InStr(1, Selection, CSEL, CompareMethod.Text) - 3)
                        Return str

                    Else
                        str = ""
                        Return str

                    End If
                End If

            Case ESelection.eReportSAFSelection


                ' The combined layout has no single part to return, so the result is empty.
                Exit Function
        End Select

    End Function

    ''' <summary>
    ''' True when the formula still has one of the three marker layouts: CSELONLY as the first line,
    ''' CSAF1 first with a CSAF2 line followed by a CSEL line, or a first line starting with "//"
    ''' with CSEL present and no CSAF2.
    ''' </summary>
    Private Function CheckIntegrity(ByVal Selection As String) As Boolean
        'v13.4.0.3
        Dim vSel() As String
        Dim i As Integer
        Dim bFound As Boolean
        On Error Resume Next
        vSel = Split(Selection, vbCrLf)
        If vSel(0) = CSELONLY Then
            CheckIntegrity = True
        ElseIf vSel(0) = CSAF1 Then
            For i = 1 To UBound(vSel)
                If vSel(i) = CSAF2 AndAlso vSel(i + 1) = CSEL Then
                    bFound = True
                    Exit For
                End If
            Next

            If bFound Then
                CheckIntegrity = True
            Else
                CheckIntegrity = False

            End If

        ElseIf InStr(1, Selection, CSAF2, CompareMethod.Text) = 0 And InStr(1, Selection, CSEL, CompareMethod.Text) > 0 And Left(vSel(0), 2) = "//" Then
            CheckIntegrity = True
        Else
            CheckIntegrity = False

        End If

    End Function

    ''' <summary>
    ''' True when every line, after trimming, starts with "//". An empty string, or an empty line
    ''' among others, gives False. Example: "// a" &amp; CRLF &amp; "// b" is True; "// a" &amp;
    ''' CRLF &amp; "{X}=1" is False.
    ''' </summary>
    Private Function CommentsOnly(ByVal Selection As String) As Boolean
        'v9.1.4.2
        Dim vSel() As String
        Dim i As Integer
        Dim bFound As Boolean
        On Error Resume Next
        If InStr(1, Selection, vbCrLf, CompareMethod.Text) > 0 Then
            vSel = Split(Selection, vbCrLf)
            For i = 0 To UBound(vSel)
                If Left(Trim(vSel(i)), 2) <> "//" Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound Then
                CommentsOnly = False
            Else

                CommentsOnly = True
            End If

        Else
            If Left(Trim(Selection), 2) <> "//" Then
                CommentsOnly = False
            Else
                'v9.12.4.2
                CommentsOnly = True
            End If
        End If

    End Function

    ''' <summary>
    ''' True only for prompts of "SAF#" followed by at least one character; "SAF#Date" passes,
    ''' "SAF#" alone does not.
    ''' </summary>
    Private Function CheckPrompt(ByRef Prompt As String) As Boolean
        If (Left(Prompt, 4) = "SAF#" And Len(Prompt) > 4) Then
            CheckPrompt = True
        End If
    End Function

    Public Sub CloseReport8()
    End Sub
    'v13.0.8.3
    Function SendReport(ByRef Address As String, Optional ByRef MailSubject As String = "", Optional ByRef MailMessage As String = "", _
	Optional ByVal AttachmentType As CRAXDRT.CRExportFormatType = CRAXDRT.CRExportFormatType.crEFTPortableDocFormat, _
	Optional ByRef ShowDialog As Boolean = False, Optional ByRef FirstMail As Boolean = False, _
	Optional ByRef CarbonCopy As String = "", _
	Optional ByRef BlindCarbonCopy As String = "", _
	Optional ByRef Attachment As String = "") As Boolean
        Dim mOldReportDefinition As CRAXDRT.Report
        Dim tErrNum As Integer
        Dim tErrMsg As String
        Dim tErrSource As String
        Dim ForceRealod As Boolean
        Dim tFName As String = ""
        Dim dispprev As Boolean
        Dim DEBUGMODE As Integer
        On Error GoTo SendReportErr
        ' Logs on, refreshes data, exports a PDF to a temp file to test for data, and when
        ' ValidMail is set and data exists, mails it through MAPI. Returns True on success and
        ' False when there is no data. Errors set SendMailError and are raised again.
        If Not Logon() Then
            If mBadDLL Then
                Err.Raise(-2147221351, "SAF Crystal Engine", "Not an OLE DB report - please convert with Crystal Reports.")
            End If
            Exit Function
        End If


        ' And binds tighter than Or, so FirstMail forces the discard. IntelligentDiscard(True)
        ' only discards, while False keeps the parameter values across the discard.
        If Not mUnloadRequest And Not FirstLogon And Not mPreviewActive Or FirstMail Then
            IntelligentDiscard(FirstMail)
        End If
        On Error GoTo SendReportErr

        bSendMailError = False
        FirstLogon = False

        SetParameters(False, False)
        SetSQLSelection()

        'v8.5.2.1
        DEBUGMODE += 1
        mReport.ReadRecords()
        DEBUGMODE -= 1

        ' With an Attachment name, the report is saved with its data as "<Attachment>.rpt" in the
        ' temp folder and reopened from there. The mail then comes from that copy, and ForceRealod
        ' makes every exit reopen the original file.
        If Attachment <> "" Then
            On Error Resume Next
            If tFName = "" Then
                Dim tPath As String
                tPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\"
                tFName = tPath & Attachment & ".rpt"
            End If
            If tFName = "" Then tFName = "c:\" & Attachment & ".rpt"

            ' Any earlier file of that name is deleted first; errors here are ignored because On
            ' Error Resume Next is in force.
            Kill(tFName)
            IntelligentDiscard(False)
            mReport.SaveAs(tFName, CRAXDRT.CRReportFileFormat.crDefaultFileFormat)
            mOldReportDefinition = mReport


            If Not mReport Is Nothing Then
                ReleaseComObject(mReport)
                mReport = Nothing
            End If

            ' If the copy cannot be opened, the previous report object is used again and no reopen
            ' is scheduled.
            mReport = Reports.CryEngine.CryApp.OpenReport(tFName, 1)
            If mReport Is Nothing Then
                mReport = mOldReportDefinition
                ForceRealod = False
            Else
                Reports.CryEngine.PrepareReport(mReport, mOleObj, mOlePictureObject, mBlobPictureObject)

                ForceRealod = True
            End If
            SetParamsValues()
            SetSQLSelection()
        End If

        mReport.ExportOptions.Reset()
        mReport.ExportOptions.MailToList = Address
        mReport.ExportOptions.MailSubject = MailSubject
        mReport.ExportOptions.FormatType = AttachmentType
        mReport.ExportOptions.MailMessage = MailMessage
        mReport.ExportOptions.MailCcList = CarbonCopy
        mReport.ExportOptions.MailBccList = BlindCarbonCopy
        mReport.ExportOptions.DestinationType = CRAXDRT.CRExportDestinationType.crEDTDiskFile

        On Error Resume Next
        ' mTempFile is shared with the exports. Only when it is empty does this set the fixed name
        ' SAFCryMassMailTemp.pdf in the temp folder.
        If mTempFile = "" Then
            Dim tPath As String
            tPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\"
            mTempFile = tPath & "SAFCryMassMailTemp.pdf"
        End If

        If mTempFile = "" Then
            mTempFile = "c:\SAFCryMassMailTemp.pdf"
        End If

        mReport.ExportOptions.DiskFileName = mTempFile
        bNoData = False
        'v8.3.5.8

        On Error GoTo SendReportErr
        If Not mUnloadRequest Then
            dispprev = mReport.DisplayProgressDialog
            mReport.DisplayProgressDialog = ShowDialog
            ' The disk export runs first so CheckNoData can read the record counts before any mail
            ' is sent.
            CType(mReport, CRAXDRT.IReport).Export(False)
            CheckNoData()

            ' Mail goes out only when records were read and ValidMail is set. An invalid mail goes
            ' through the error exit, and no data goes through NoDataExit.
            If Not bNoData Then
                If ValidMail Then
                    mReport.ExportOptions.DestinationType = CRAXDRT.CRExportDestinationType.crEDTEMailMAPI
                    CType(mReport, CRAXDRT.IReport).Export(False)
                    ' After mailing from the copy, the original file is reopened, re-prepared and
                    ' given the parameter values from pCol. The selection is rebuilt, and the copy
                    ' is deleted.
                    If ForceRealod Then
                        ReleaseComObject(mReport)
                        mReport = Nothing
                        On Error Resume Next
                        mNeedReloadLogonData = True
                        mReport = Reports.CryEngine.CryApp.OpenReport(mReportName)
                        Reports.CryEngine.PrepareReport(mReport, mOleObj, mOlePictureObject, mBlobPictureObject)
                        SetParamsValues()
                        mSQLProcessed = False
                        SetSQLSelection()
                        ForceRealod = False
                        Kill(tFName)
                    End If
                Else
                    mReport.DisplayProgressDialog = dispprev
                    GoTo SendReportErr
                End If
            Else

                mReport.DisplayProgressDialog = dispprev
                GoTo NoDataExit
            End If
            mReport.DisplayProgressDialog = dispprev
        End If
        ' The success path falls through NoDataExit too; a reopen already done there has
        ' ForceRealod cleared.
        mUnloadRequest = False
        SendReport = True


NoDataExit:
        On Error Resume Next
        'v13.4.0.3
        If ForceRealod Then
            ' On the no-data path the original report is reopened and rebuilt in the same way;
            ' SendReport stays False.
            If Not mReport Is Nothing Then
                ReleaseComObject(mReport)
                mReport = Nothing
            End If
            mNeedReloadLogonData = True
            mReport = Reports.CryEngine.CryApp.OpenReport(mReportName)
            Reports.CryEngine.PrepareReport(mReport, mOleObj, mOlePictureObject, mBlobPictureObject)
            SetParamsValues()
            mSQLProcessed = False
            SetSQLSelection()
            ForceRealod = False
            Kill(tFName)
        End If
        Exit Function

SendReportErr:
        ' The error is saved before On Error Resume Next clears it, so the reopen below cannot
        ' hide it.
        tErrMsg = Err.Description
        tErrNum = Err.Number
        tErrSource = Err.Source
        On Error Resume Next
        'v13.4.0.3
        If ForceRealod Then
            If Not mReport Is Nothing Then
                ReleaseComObject(mReport)
                mReport = Nothing

            End If
            mNeedReloadLogonData = True
            mReport = Reports.CryEngine.CryApp.OpenReport(mReportName)
            Reports.CryEngine.PrepareReport(mReport, mOleObj, mOlePictureObject, mBlobPictureObject)

            SetParamsValues()
            mSQLProcessed = False
            SetSQLSelection()
            ForceRealod = False
            Kill(tFName)

        End If

        ' FatalError is raised again without setting SendMailError.
        If tErrNum = FatalError Then
            Err.Raise(FatalError, tErrSource, tErrMsg)
        End If

        bSendMailError = True

        Err.Raise(tErrNum, tErrSource, tErrMsg)

    End Function

    ''' <summary>
    ''' With FirstMail it only discards saved data. Otherwise the current parameter values go into
    ''' pCol, the data is discarded, and the values are written back. Returns True only when values
    ''' were captured and written back. Errors are ignored.
    ''' </summary>
    Private Function IntelligentDiscard(ByRef FirstMail As Boolean) As Boolean
        On Error Resume Next

        If FirstMail Then
            mReport.DiscardSavedData()
            IntelligentDiscard = True
            Exit Function
        End If
        pCol = GetParamsValues()
        mReport.DiscardSavedData()
        If Not pCol Is Nothing Then
            If SetParamsValues() Then
                IntelligentDiscard = True
            Else
                IntelligentDiscard = False

            End If
        Else
            IntelligentDiscard = False

        End If

    End Function
    'v12.0.12.27 added collection of default params
    Private Function GetParamsValues() As Dictionary(Of String, Object)
        'v12.0.9.43
        Dim pCol As CRAXDRT.ParameterFieldDefinitions
        Dim pDef As CRAXDRT.ParameterFieldDefinition
        ' Collects the first current value of each parameter that has one, by name, ignoring case.
        ' Returns Nothing for a rejected DLL or on error.
        On Error GoTo ErrCryGetParamsValues
        If mBadDLL Then Exit Function

        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)


        pCol = mReport.ParameterFields
        For Each pDef In pCol
            If pDef.IsCurrentValueSet Then
                values.Add(pDef.ParameterFieldName, pDef.GetNthCurrentValue(1))
            End If
        Next

        Return values

ErrCryGetParamsValues:
    End Function
    ''' <summary>
    ''' Writes pCol values back as current values, converted to each parameter's value type.
    ''' Example: "12" for an Int16 parameter becomes the Short 12. Parameters missing from pCol or
    ''' holding Nothing are skipped, and errors are ignored. Returns True when the loop ends.
    ''' </summary>
    Private Function SetParamsValues() As Boolean
        Dim pDef As CRAXDRT.ParameterFieldDefinition
        Dim tParam As Object
        On Error Resume Next
        For Each pDef In mReport.ParameterFields

            On Error Resume Next
            If pCol.ContainsKey(pDef.ParameterFieldName) Then
                tParam = pCol(pDef.ParameterFieldName)
            Else
                GoTo NextTPar
            End If
            If Not IsNothing(tParam) Then
                On Error Resume Next
                Select Case pDef.ValueType
                    Case CRAXDRT.CRFieldValueType.crBooleanField
                        tParam = CBool(tParam)
                    Case CRAXDRT.CRFieldValueType.crCurrencyField
                        tParam = CDbl(tParam)
                    Case CRAXDRT.CRFieldValueType.crDateField, CRAXDRT.CRFieldValueType.crTimeField, CRAXDRT.CRFieldValueType.crDateTimeField
                        tParam = CDate(tParam)
                    Case CRAXDRT.CRFieldValueType.crInt16sField, CRAXDRT.CRFieldValueType.crInt16uField
                        tParam = CShort(tParam)
                    Case CRAXDRT.CRFieldValueType.crInt32sField, CRAXDRT.CRFieldValueType.crInt32uField
                        tParam = CInt(tParam)
                    Case CRAXDRT.CRFieldValueType.crInt8sField, CRAXDRT.CRFieldValueType.crInt8uField
                        tParam = CByte(tParam)
                    Case CRAXDRT.CRFieldValueType.crNumberField
                        tParam = CDbl(tParam)
                    Case CRAXDRT.CRFieldValueType.crStringField, CRAXDRT.CRFieldValueType.crTransientMemoField, CRAXDRT.CRFieldValueType.crPersistentMemoField
                        tParam = CStr(tParam)
                End Select

                pDef.AddCurrentValue(tParam)
                On Error GoTo ErrCrSetParamsValues
            End If
NextTPar:
        Next

        SetParamsValues = True

        Exit Function
ErrCrSetParamsValues:
    End Function
    'v15.0.4.3
    Function SaveAsPDF(ByRef FileName As String, _
    Optional ByRef FirstSave As Boolean = False, _
    Optional ByRef TempFileOnly As Boolean = False, _
    Optional ByRef ForceSave As Boolean = False) As Boolean

        Dim tErrNum As Integer
        Dim tErrMsg As String
        Dim DEBUGMODE As Integer
        On Error GoTo SaveAsPDFErr

        ' Logs on, refreshes data and exports a PDF to a temp file. With TempFileOnly, FileName is
        ' the temp file and the method stops there. Otherwise the temp file is deleted, and the
        ' PDF is exported to FileName when records were read and ValidMail is set, or when
        ' ForceSave is passed. Returns True on success and False when there is no data; errors set
        ' SaveAsPDFError.
        If Not Logon() Then
            If mBadDLL Then
                Err.Raise(-2147221351, "SAF Crystal Engine", "Not an OLE DB report - please convert with Crystal Reports.")
            End If
            Exit Function
        End If

        ' And binds tighter than Or, so FirstSave forces the discard. IntelligentDiscard(True)
        ' only discards, while False keeps the parameter values.
        If Not mUnloadRequest And Not FirstLogon And Not mPreviewActive Or FirstSave Then
            IntelligentDiscard(FirstSave)
        End If

        bSavePDFError = False

        FirstLogon = False

        SetParameters(False, False)
        SetSQLSelection()

        'v8.5.2.1
        DEBUGMODE += 1
        mReport.ReadRecords()
        DEBUGMODE -= 1

        mReport.ExportOptions.Reset()
        mReport.ExportOptions.FormatType = CRAXDRT.CRExportFormatType.crEFTPortableDocFormat
        mReport.ExportOptions.DestinationType = CRAXDRT.CRExportDestinationType.crEDTDiskFile

        On Error Resume Next
        ' With TempFileOnly, a FileName without a backslash is placed in the temp folder.
        ' Otherwise a temp name is built from the current time, and it is kept in mTempFile for
        ' later calls.
        If TempFileOnly Then
            If InStr(1, FileName, "\") > 0 Then
                mTempFile = FileName
            Else
                Dim tPath As String
                tPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\"
                mTempFile = tPath & FileName
            End If
        Else
            If mTempFile = "" Then
                Dim tPath As String
                tPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\"
                mTempFile = tPath & "SAFCryMassMailTemp" & VB6Helper.VB6Helper.Vb6Format(Now, "DDYYMMHHNNSS") & ".pdf"
            End If
            If mTempFile = "" Then
                mTempFile = "c:\SAFCryMassMailTemp" & VB6Helper.VB6Helper.Vb6Format(Now, "DDYYMMHHNNSS") & ".pdf"
            End If
        End If


        ' A leftover file of the same name is removed before exporting over it.
        If IO.File.Exists(mTempFile) Then IO.File.Delete(mTempFile)
        mReport.ExportOptions.DiskFileName = mTempFile
        bNoData = False
        'v8.3.5.8

        'v16.4.8.5
        If mDefaultPaperSize <> CRAXDRT.CRPaperSize.crDefaultPaperSize Then
            ' The DefaultPaperSize override applies to the PDF layout as well.
            mReport.PaperSize = mDefaultPaperSize
        End If

        Dim predisp As Boolean
        On Error GoTo SaveAsPDFErr
        If Not mUnloadRequest Then
            predisp = mReport.DisplayProgressDialog
            mReport.DisplayProgressDialog = False
            CType(mReport, CRAXDRT.IReport).Export(False)
            On Error Resume Next
            ' With TempFileOnly, the first export is the result and the no-data check is skipped.
            If Not TempFileOnly Then
                If IO.File.Exists(mTempFile) Then

                    'v15.0.4.3
                    IO.File.Delete(mTempFile)

                End If

                CheckNoData()

                ' ForceSave writes the file even with no data and no ValidMail.
                If Not bNoData Or ForceSave Then
                    If ValidMail Or ForceSave Then
                        If IO.File.Exists(FileName) Then IO.File.Delete(FileName)
                        On Error GoTo SaveAsPDFErr
                        mReport.ExportOptions.DiskFileName = FileName
                        CType(mReport, CRAXDRT.IReport).Export(False)
                    Else
                        mReport.DisplayProgressDialog = predisp
                        GoTo SaveAsPDFErr
                    End If
                Else
                    mReport.DisplayProgressDialog = predisp
                    GoTo NoDataExit
                End If

            End If
            mReport.DisplayProgressDialog = predisp
        End If
        ' The caller's file is not kept as the temp file of later calls, which delete it.
        If TempFileOnly Then mTempFile = ""
        mUnloadRequest = False
        SaveAsPDF = True
NoDataExit:
        Exit Function
SaveAsPDFErr:
        ' The error is saved first, and the temp file is removed on every error path.
        tErrNum = Err.Number
        tErrMsg = Err.Description
        If IO.File.Exists(mTempFile) Then
            IO.File.Delete(mTempFile)
        End If
        If Err.Number = FatalError Then
            Err.Raise(FatalError, Err.Source, Err.Description)
        End If
        bSavePDFError = True
        ' DEBUGMODE is above 0 only when ReadRecords raised. Those connection and table errors
        ' keep their plain description, while other errors get the temp and target file names
        ' added.
        If DEBUGMODE > 0 Then
            If tErrNum = ERR_CONNECTION_FAILURE And Not tErrMsg Like "*0x80004005*" Then
                tErrNum = ERR_FAILED_TO_RETRIEVE_DATA

            End If

            If tErrNum = ERR_CONNECTION_FAILURE Or tErrNum = ERR_TABLE_NOT_FOUND Then
                Err.Raise(tErrNum, Err.Source, tErrMsg)
            End If
        End If
        Err.Raise(tErrNum, Err.Source, tErrMsg & vbCrLf & "TempFile:" & mTempFile & vbCrLf & "FileName:" & FileName)
    End Function
    'v13.4.0.3
    Function SaveAsXLS(ByRef FileName As String, Optional ByRef TempFileOnly As Boolean = False, Optional ByRef ForceSave As Boolean = False) As Boolean
        'v15.0.4.3
        Dim tPath As String

        Dim DEBUGMODE As Integer
        On Error GoTo SaveAsXLSErr

        ' Works as SaveAsPDF does, but exports Excel data only and has no ValidMail check;
        ' ForceSave still writes a file with no data.
        If Not Logon() Then
            If mBadDLL Then
                Err.Raise(-2147221351, "SAF Crystal Engine", "Not an OLE DB report - please convert with Crystal Reports.")
            End If
            Exit Function
        End If

        ' Unlike the PDF export, there is no FirstSave argument, so the first export after
        ' construction keeps saved data.
        If Not mUnloadRequest And Not FirstLogon And Not mPreviewActive Then
            IntelligentDiscard(False)
        End If

        bSaveXLSError = False

        FirstLogon = False

        SetParameters(False, False)
        SetSQLSelection()

        'v8.5.2.1
        DEBUGMODE += 1
        mReport.ReadRecords()
        DEBUGMODE -= 1

        mReport.ExportOptions.Reset()
        ' Data-only Excel of the detail area over all pages, with column headings, tabular layout,
        ' worksheet functions and column widths that follow the data.
        mReport.ExportOptions.FormatType = CRAXDRT.CRExportFormatType.crEFTExcelDataOnly
        mReport.ExportOptions.ExcelAreaType = CRAXDRT.CRAreaKind.crDetail
        mReport.ExportOptions.ExcelExportAllPages = True
        mReport.ExportOptions.ExcelTabHasColumnHeadings = True
        mReport.ExportOptions.ExcelUseConstantColumnWidth = False
        mReport.ExportOptions.ExcelUseTabularFormat = True
        mReport.ExportOptions.ExcelUseWorksheetFunctions = True
        mReport.ExportOptions.DestinationType = CRAXDRT.CRExportDestinationType.crEDTDiskFile

        On Error Resume Next
        ' With TempFileOnly, a FileName without a backslash is placed in the temp folder.
        ' Otherwise a time-based temp name is made once and kept in mTempFile.
        If TempFileOnly Then
            If InStr(1, FileName, "\") > 0 Then
                mTempFile = FileName
            Else
                tPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\"
                mTempFile = tPath & FileName
            End If
        Else
            If mTempFile = "" Then
                tPath = My.Computer.FileSystem.SpecialDirectories.Temp & "\"
                mTempFile = tPath & "SAFCryExportXLSTemp" & VB6Helper.VB6Helper.Vb6Format(Now, "DDYYMMHHNNSS") & ".xls"
            End If
            If mTempFile = "" Then
                mTempFile = "c:\SAFCryExportXLSTemp" & VB6Helper.VB6Helper.Vb6Format(Now, "DDYYMMHHNNSS") & ".xls"
            End If
        End If


        If IO.File.Exists(mTempFile) Then IO.File.Delete(mTempFile)
        mReport.ExportOptions.DiskFileName = mTempFile
        bNoData = False
        'v8.3.5.8
        'v16.4.8.5
        If mDefaultPaperSize <> CRAXDRT.CRPaperSize.crDefaultPaperSize Then
            mReport.PaperSize = mDefaultPaperSize
        End If

        Dim predisp As Boolean
        On Error GoTo SaveAsXLSErr
        If Not mUnloadRequest Then
            predisp = mReport.DisplayProgressDialog
            mReport.DisplayProgressDialog = False
            CType(mReport, CRAXDRT.IReport).Export(False)
            On Error Resume Next
            If Not TempFileOnly Then
                If IO.File.Exists(mTempFile) Then

                    'v15.0.4.3
                    IO.File.Delete(mTempFile)

                End If

                CheckNoData()

                If Not bNoData Or ForceSave Then
                    If IO.File.Exists(FileName) Then IO.File.Delete(FileName)
                    On Error GoTo SaveAsXLSErr
                    mReport.ExportOptions.DiskFileName = FileName
                    CType(mReport, CRAXDRT.IReport).Export(False)
                Else
                    mReport.DisplayProgressDialog = predisp
                    GoTo NoDataExit
                End If

            End If
            mReport.DisplayProgressDialog = predisp
        End If
        ' The caller's file is not kept as the temp file of later calls, which delete it.
        If TempFileOnly Then mTempFile = ""
        mUnloadRequest = False
        SaveAsXLS = True

NoDataExit:
        On Error Resume Next
        Exit Function
SaveAsXLSErr:
        If IO.File.Exists(mTempFile) Then
            IO.File.Delete(mTempFile)
        End If
        If Err.Number = FatalError Then
            Err.Raise(FatalError, Err.Source, Err.Description)
        End If
        bSaveXLSError = True
        ' A ReadRecords failure is raised with its own description; other errors get the temp and
        ' target file names added.
        If DEBUGMODE > 0 Then
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End If
        Err.Raise(Err.Number, Err.Source, Err.Description & vbCrLf & "TempFile:" & mTempFile & vbCrLf & "FileName:" & FileName)
    End Function
    'v13.4.0.10
    Private Sub CheckNoData()
        ' Replaces any value the NoData event left in bNoData. No data means printing has
        ' completed with zero records read; any error leaves bNoData False.
        On Error GoTo KOCheckNoData
        bNoData = False
        If bIgnoreNoDataCheck Then
            bNoData = False
            Exit Sub

        End If

        If mReport.PrintingStatus.Progress = CRAXDRT.CRPrintingProgress.crPrintingCompleted Then

            If mReport.PrintingStatus.NumberOfRecordRead = 0 Then
                bNoData = True
            End If
        End If

        Exit Sub
KOCheckNoData:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Selects the formula layout for BuildSelection and SplitSelection: SAF only, designed formula
    ''' only, or both joined with markers.
    ''' </summary>
    Private Enum ESelection
        eSAFSelection
        eReportSelection
        eReportSAFSelection

    End Enum

    ''' <summary>
    ''' Parameter values snapshot: filled by IntelligentDiscard through GetParamsValues and read by
    ''' SetParamsValues, including after SendReport reopens the report.
    ''' </summary>
    Dim pCol As Dictionary(Of String, Object)
    ''' <summary>
    ''' Set by the NoData event and by CheckNoData, and read by SendReport and both exports to skip
    ''' output.
    ''' </summary>
    Dim bNoData As Boolean
    ''' <summary>
    ''' Set by the caller. SendReport requires it to mail, and SaveAsPDF requires it unless
    ''' ForceSave is passed.
    ''' </summary>
    Dim bValidMail As Boolean
    ''' <summary>
    ''' Export target for the test run. SendReport and the exports reuse a non-empty value, and
    ''' TempFileOnly exports clear it on success.
    ''' </summary>
    Dim mTempFile As String
    ''' <summary>
    ''' When set, CheckNoData and the NoData handler keep bNoData False, so empty reports are still
    ''' sent or saved.
    ''' </summary>
    Dim bIgnoreNoDataCheck As Boolean
    Property ValidMail() As Boolean
        Get
            ValidMail = bValidMail

        End Get
        Set(ByVal Value As Boolean)
            bValidMail = Value
        End Set
    End Property
    ReadOnly Property SendMailError() As Boolean
        Get
            SendMailError = bSendMailError


        End Get
    End Property

    ReadOnly Property SaveAsPDFError() As Boolean
        Get
            SaveAsPDFError = bSavePDFError


        End Get
    End Property
    ReadOnly Property SaveAsXLSError() As Boolean
        Get
            SaveAsXLSError = bSaveXLSError


        End Get
    End Property

    Property IgnoreNoDataCheck() As Boolean
        Get
            IgnoreNoDataCheck = bIgnoreNoDataCheck
        End Get
        Set(ByVal Value As Boolean)
            bIgnoreNoDataCheck = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns eppNoReport with no report open. Otherwise the counts and progress come from
    ''' PrintingStatus, and the page count is -1 until printing has completed with all read records
    ''' printed. Any error returns Nothing.
    ''' </summary>
    ReadOnly Property Status() As CryStatus
        Get
            On Error GoTo ErrCryStatus
            Dim mPS As CRAXDRT.PrintingStatus
            Dim mStat As CryStatus
            mStat = New CryStatus
            If mReport Is Nothing Then

                mStat.Progress = CryStatus.enuPrintProgress.eppNoReport
            Else

                mPS = mReport.PrintingStatus
                If mPS.Progress <> CRAXDRT.CRPrintingProgress.crPrintingCompleted Or (mPS.NumberOfRecordPrinted <> mPS.NumberOfRecordRead) Then
                    'The report is still working - attempt to get the pagecount can cause serious problems in Crystal10
                    mStat.NumberOfPages = -1

                Else
                    mStat.NumberOfPages = mPS.NumberOfPages

                End If

                mStat.NumberOfRecordPrinted = mPS.NumberOfRecordPrinted
                mStat.NumberOfRecordRead = mPS.NumberOfRecordRead
                mStat.NumberOfRecordSelected = mPS.NumberOfRecordSelected
                mStat.Progress = mPS.Progress
                mPS = Nothing

            End If

            Status = mStat

            Exit Property
ErrCryStatus:

        End Get
    End Property
End Class
