' Wraps one lazily created Crystal Reports runtime application and the SQL Server logon details
' used to point reports at a database. A caller stores the server type, server, database, user and
' password with SetLogonInfo. Logon then opens the server session once, and PrepareReport rewrites
' the table connections and locations of each report and subreport while picking out picture
' objects. Most errors are caught and kept as text in LastError, and ConnectionFailed flags
' connection-level failures. Logoff, CanUnload and Dispose close the session and release the
' runtime, while server type, integrated security and the dialog parent window are shared through
' globals in CryGlobals.
Option Compare Text
Option Strict Off
Option Explicit On
Imports SAFVB6Helper
Public Class CryEngine
Implements IDisposable

    Private Const DoVerify As Boolean = False
    ''' <summary>
    ''' With ecstNone, Logon returns False without connecting. Only ecstMSSQL makes PrepareReport
    ''' rewrite each table's connection properties.
    ''' </summary>
    Public Enum CryServerTypes
        ecstNone = 0
        ecstMSJET = 1
        ecstMSSQL = 2
        ecstMSJET40 = 3
    End Enum

    ''' <summary>
    ''' These hold the logon details from SetLogonInfo; mInfo is passed as the password to
    ''' LogOnServerEx, to LogOffServer and to each table's connection properties.
    ''' </summary>
    Private mServerType As CryServerTypes
    Private mServerName As String = ""
    Private mBaseName As String = ""
    Private mUserID As String = ""
    Private mInfo As String = ""
    ''' <summary>
    ''' Set after a successful Logon, so later calls skip the server; any changed field in
    ''' SetLogonInfo clears it, and so does Logoff.
    ''' </summary>
    Private mLogged As Boolean
    ''' <summary>
    ''' Set when LogOffServer raises; from then on CanUnload returns True without asking the
    ''' runtime.
    ''' </summary>
    Private GPFOccured As Boolean
    Private mLastError As String = ""

    Private bFirstLogon As Boolean
    Private mConnectionFailed As Boolean
    Private m_Application As CRAXDRT.Application

    ''' <summary>
    ''' Creates the runtime on first use, calling SAFPSetup.InitPSetup just before, and returns the
    ''' same instance until CryApp_Destroy clears it.
    ''' </summary>
    Public Function CryApp() As CRAXDRT.Application
        If (m_Application Is Nothing) Then

            SAFPSetup.InitPSetup()

            m_Application = New CRAXDRT.Application

        End If

        CryApp = m_Application

    End Function

    ''' <summary>
    ''' Releases the runtime and sets the field to Nothing, so the next CryApp call builds a fresh
    ''' one; the result is never assigned, so it returns False.
    ''' </summary>
    Public Function CryApp_Destroy() As Boolean

        If Not (m_Application Is Nothing) Then
            ReleaseComObject(m_Application)
            m_Application = Nothing
        End If

    End Function

    Public ReadOnly Property LastError() As String
        Get
            LastError = mLastError
        End Get
    End Property

    Friend ReadOnly Property ServerName() As String
        Get
            ServerName = mServerName
        End Get
    End Property

    Friend ReadOnly Property Info() As String
        Get
            Info = mInfo
        End Get
    End Property

    Friend ReadOnly Property UserID() As String
        Get
            UserID = mUserID
        End Get
    End Property

    Friend ReadOnly Property ServerType() As CryServerTypes
        Get
            ServerType = mServerType
        End Get
    End Property

    Friend ReadOnly Property BaseName() As String
        Get
            BaseName = mBaseName
        End Get
    End Property

    ''' <summary>
    ''' Logon and PrepareReport reset this at their start and set it only on a
    ''' failed-open-connection or table-not-found error, so it describes the most recent of those
    ''' calls.
    ''' </summary>
    Public Property ConnectionFailed() As Boolean
        Get
            ConnectionFailed = mConnectionFailed
        End Get
        Set(ByVal Value As Boolean)
            mConnectionFailed = Value
        End Set
    End Property

    ''' <summary>
    ''' Any changed field clears mLogged, forcing the next Logon to reconnect. Under Option Compare
    ''' Text, a value that differs only in case counts as unchanged and keeps its old casing.
    ''' Returns True in every case.
    ''' </summary>
    Public Function SetLogonInfo(ByVal ServerType As CryServerTypes, ByVal ServerName As String, ByVal BaseName As String, ByVal UserID As String, ByVal Info As String) As Boolean
        If mServerType <> ServerType Then
            mServerType = ServerType
            gServerType = mServerType
            mLogged = False
        End If

        If mServerName <> ServerName Then
            mServerName = ServerName
            mLogged = False
        End If

        If mBaseName <> BaseName Then
            mBaseName = BaseName
            mLogged = False
        End If

        If mUserID <> UserID Then
            mUserID = UserID
            mLogged = False
        End If

        If mInfo <> Info Then
            mInfo = Info
            mLogged = False
        End If

        If mUserID = "" Or InStr(mUserID, "\") > 0 Then
            gIntegratedSecurity = True
        Else
            gIntegratedSecurity = False
        End If

        SetLogonInfo = True

    End Function

    ''' <summary>
    ''' Returns a CryReports bound to this engine; if that fails, the handler falls through and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function GetReports() As CryReports
        On Error GoTo ErrorHandler

        Dim oReports As CryReports

        oReports = New CryReports

        oReports.CryEngine = Me

        Return oReports

ErrorHandler:

    End Function

    Public Function PrinterSetup(Optional ByVal hWndParent As Integer = 0, Optional ByVal NumPages As Integer = 0, Optional ByVal Copies As Integer = 0) As Boolean

        PrinterSetup = SAFPSetup.ShowPSetupDlg(hWndParent, NumPages, Copies)

    End Function

    ''' <summary>
    ''' Option Compare Text makes the keys case-insensitive. An unknown key, "PTPRINTDLG_PTR" or an
    ''' error returns Nothing.
    ''' </summary>
    Public Function Properties(ByVal PropName As String) As Object
        Dim MyVal As Object = Nothing

        On Error GoTo ErrorHandler

        Select Case PropName
            Case "Printer.DriverName"
                MyVal = SAFPSetup.PDriverName
            Case "Printer.DeviceName"
                MyVal = SAFPSetup.PDeviceName
            Case "Printer.Port"
                MyVal = SAFPSetup.PPortName
            Case "PDEVMODE_PTR"
                MyVal = SAFPSetup.PDEVMODE
            Case "PTPRINTDLG_PTR"
            Case "PrinterSettings"
                MyVal = SAFPSetup.PSettings
        End Select

        Return MyVal

ErrorHandler:

    End Function

    ''' <summary>
    ''' Stored globally; PrepareReport hands it to every report it prepares when it is nonzero.
    ''' </summary>
    Public Sub SetDialogParentWindow(ByVal hWnd As Integer)

        g_DlgParentHWnd = hWnd

    End Sub

    ''' <summary>
    ''' Returns True at once if already logged on and False for ecstNone. Otherwise it logs on
    ''' through the OLE DB driver with the stored details. On failure it returns False, keeps
    ''' "number, source, description" in LastError and sets ConnectionFailed only for
    ''' ERR_FAILED_OPEN_CONNECTION.
    ''' </summary>
    Friend Function Logon(Optional ByVal ReConnect As Boolean = False) As Boolean

        Dim lErrNum As Integer
        Dim sErrDesc As String

        On Error GoTo ErrorHandler

        mLastError = ""
        mConnectionFailed = False

        If mLogged Then
            Logon = True
            Exit Function
        Else
            If mServerType = CryServerTypes.ecstNone Then
                Exit Function
            Else

                If mLogged And ReConnect Then
                    Logon = True
                    Exit Function
                End If

                CryApp.SetMatchLogOnInfo(True)

                ' The two connection strings differ only in the Integrated Security=True clause.
                If gIntegratedSecurity Then
                    CryApp.LogOnServerEx("PDSOLEDB.DLL", mServerName, mBaseName, mUserID, mInfo, "SQLOLEDB", "Provider=SQLOLEDB;Server=" _
                     & mServerName & ";Database=" & mBaseName & ";UID=" & mUserID & ";PWD=" & mInfo & ";Integrated Security=True;Persist Security Info=False;")
                Else
                    CryApp.LogOnServerEx("PDSOLEDB.DLL", mServerName, mBaseName, mUserID, mInfo, "SQLOLEDB", "Provider=SQLOLEDB;Server=" _
                     & mServerName & ";Database=" & mBaseName & ";UID=" & mUserID & ";PWD=" & mInfo & ";Persist Security Info=False;")
                End If


                mLogged = True
                Logon = True
            End If
        End If

        Exit Function

ErrorHandler:

        lErrNum = Err.Number
        sErrDesc = Err.Description

        mLastError = lErrNum & ", " & Err.Source & ", " & sErrDesc

        If lErrNum = ERR_FAILED_OPEN_CONNECTION Then _
            mConnectionFailed = True

        Err.Clear()
    End Function

    Friend Function PrepareReport(ByRef Report As CRAXDRT.Report, Optional ByRef OleObj As CRAXDRT.OleObject = Nothing, Optional ByRef OlePictureObject As CRAXDRT.OleObject = Nothing, Optional ByRef BlobPictureObject As CRAXDRT.BlobFieldObject = Nothing) As Boolean

        On Error GoTo ErrorHandler

        Dim bWait As Boolean, bWait1 As Boolean
        Dim oConnProps As CRAXDRT.ConnectionProperties
        Dim bHasLocalTables As Boolean
        Dim oSection As CRAXDRT.Section
        Dim oReportObject As Object
        Dim oParamDef As CRAXDRT.ParameterFieldDefinition
        Dim oSubreport As CRAXDRT.Report
        Dim oSubSection As CRAXDRT.Section
        Dim oSubReportObject As Object

        Dim oTable As CRAXDRT.DatabaseTable
        Dim bOlePic As Boolean

        mLastError = ""
        mConnectionFailed = False

        ' A zero handle leaves the report's own dialog parent unchanged.
        If g_DlgParentHWnd Then
            Report.SetDialogParentWindow(g_DlgParentHWnd)
        End If

        'Set All Local tabels Location
        For Each oTable In Report.Database.Tables
            ' DeleteAll first, so no property stored in the report survives; the Integrated
            ' Security property is added only when gIntegratedSecurity is set.
            If mServerType = CryServerTypes.ecstMSSQL Then
                oConnProps = oTable.ConnectionProperties
                oConnProps.DeleteAll()
                oConnProps.Add("Provider", "SQLOLEDB")
                oConnProps.Add("Data Source", mServerName)
                oConnProps.Add("Initial Catalog", mBaseName)
                If gIntegratedSecurity Then oConnProps.Add("Integrated Security", True)
                oConnProps.Add("User ID", mUserID)
                oConnProps.Add("Password", mInfo)
                oConnProps.Add("Server Name", mServerName)
                oConnProps.Add("Server Type", "OLEDB")
                oConnProps.Add("DataBase", mBaseName)
                ReleaseComObject(oConnProps)
                oConnProps = Nothing
            End If

            ' Tables based on a command keep their location. Every other table is relocated and
            ' marks the report as having local tables, which the error handler checks.
            If oTable.Location = "Command" Then
            Else
                SetLocation(oTable)
                bHasLocalTables = True
            End If
        Next
        For Each oSection In Report.Sections

            'MainReport SubReports
            For Each oReportObject In oSection.ReportObjects
                ' Each subreport is opened and its tables and objects are handled before the scan
                ' moves to the next object of the main report.
                If TypeName(oReportObject) = "ISubreportObject" Then
                    oSubreport = CType(oReportObject, CRAXDRT.SubreportObject).OpenSubreport
                    bWait = False
                    bWait1 = False

                    'Set tParSubRep.tblReports and SubReport objects Location.
                    'for UnMatch database and UnMatch fields to occur
                    For Each oTable In oSubreport.Database.Tables
                        If mServerType = CryServerTypes.ecstMSSQL Then
                            oConnProps = oTable.ConnectionProperties
                            oConnProps.DeleteAll()
                            oConnProps.Add("Provider", "SQLOLEDB")
                            oConnProps.Add("Data Source", mServerName)
                            oConnProps.Add("Initial Catalog", mBaseName)
                            If gIntegratedSecurity Then oConnProps.Add("Integrated Security", True)
                            oConnProps.Add("User ID", mUserID)
                            oConnProps.Add("Password", mInfo)
                            oConnProps.Add("Server Name", mServerName)
                            oConnProps.Add("Server Type", "OLEDB")
                            oConnProps.Add("DataBase", mBaseName)
                            ReleaseComObject(oConnProps)
                            oConnProps = Nothing
                        End If

                        ' In subreports, command tables keep their location as well.
                        If oTable.Location = "Command" Then
                            If mServerType = CryServerTypes.ecstMSJET40 Or mServerType = CryServerTypes.ecstMSJET Then
                                bWait1 = True
                            End If
                        ElseIf oTable.Location Like "*;1" Then
                            'for subreportnev Error
                            SetLocation(oTable)
                            ' Tables whose location ends in ";1" are handled as stored procedures.
                            ' Each procedure parameter that needs a value and has only defaults
                            ' gets its first default as the current value. Prompting is then
                            ' turned off so the report runs without asking.
                            For Each oParamDef In oSubreport.ParameterFields
                                'set default values (CRAXDRT.CRParameterFieldType.crStoreProcedureParameter)
                                'to current values if they are not set
                                'so that the report flows
                                If _
                                    oParamDef.ParameterType = CRAXDRT.CRParameterFieldType.crStoreProcedureParameter And _
                                   oParamDef.IsCurrentValueSet = False And oParamDef.IsDefaultValueSet = True And oParamDef.NeedsCurrentValue _
                                       = True Then
                                    oParamDef.AddCurrentValue(oParamDef.GetNthDefaultValue(1))
                                End If
                            Next

                            oSubreport.EnableParameterPrompting = False
                        Else
                            'Set tParSubRep.tblReports and SubReport objects Location.
                            'for UnMatch database and UnMatch fields to occur
                            SetLocation(oTable)

                            bHasLocalTables = True
                        End If
                    Next

                    For Each oSubSection In oSubreport.Sections
                        For Each oSubReportObject In oSubSection.ReportObjects
                            ' bOlePic is shared by the main report and all subreports, so OleObj
                            ' is the first OLE object in scan order whose name lacks "SAFPICTURE".
                            If TypeName(oSubReportObject) = "ICROleObject" And Not bOlePic Then

                                If InStr(CType(oSubReportObject, CRAXDRT.OleObject).Name, "SAFPICTURE", CompareMethod.Text) > 0 Then
                                Else
                                    OleObj = oSubReportObject
                                    bOlePic = True
                                End If
                            End If
                            ' OLE objects whose name contains "SAFPICTURE" (case-insensitive) go
                            ' to OlePictureObject; the last one found wins, as it does for blob
                            ' fields below.
                            If TypeName(oSubReportObject) = "ICROleObject" Then

                                If InStr(CType(oSubReportObject, CRAXDRT.OleObject).Name, "SAFPICTURE", CompareMethod.Text) > 0 Then
                                    OlePictureObject = oSubReportObject
                                End If
                            End If
                            If TypeName(oSubReportObject) = "IBlobFieldObject" Then
                                BlobPictureObject = CType(oSubReportObject, CRAXDRT.BlobFieldObject)
                            End If
                        Next
                    Next

                End If
                ' These are the same selection rules, applied to objects placed directly on the
                ' main report.
                If (TypeName(oReportObject) = "ICROleObject") And Not bOlePic Then

                    If InStr(CType(oReportObject, CRAXDRT.OleObject).Name, "SAFPICTURE", CompareMethod.Text) > 0 Then
                    Else
                        OleObj = oReportObject
                        bOlePic = True
                    End If
                End If
                If TypeName(oReportObject) = "ICROleObject" Then

                    If InStr(CType(oReportObject, CRAXDRT.OleObject).Name, "SAFPICTURE", CompareMethod.Text) > 0 Then
                        OlePictureObject = oReportObject
                    End If
                End If
                If TypeName(oReportObject) = "IBlobFieldObject" Then
                    BlobPictureObject = CType(oReportObject, CRAXDRT.BlobFieldObject)
                End If

            Next oReportObject


        Next

        PrepareReport = True
        Exit Function

ErrorHandler:

        ' A table-not-found error before any local table was relocated is treated as a connection
        ' failure and raised to the caller. Any other error is kept in LastError, and the function
        ' returns False.
        If (Err.Number = ERR_TABLE_NOT_FOUND) And Not bHasLocalTables Then
            mConnectionFailed = True
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End If

        mLastError = Err.Number & ", " & Err.Source & ", " & Err.Description

        Err.Clear()

    End Function

    ''' <summary>
    ''' Keeps only the text after the last dot and clears the server and database arguments. For
    ''' example, "dbo.Orders" has its last dot at 4 of 10 characters, so Right takes 6 and gives
    ''' "Orders". A location without a dot is passed unchanged.
    ''' </summary>
    Private Sub SetLocation(ByRef Tbl As CRAXDRT.DatabaseTable)

        Dim lErrNum As Integer
        Dim sErrDesc As String
        Dim sLocation As String

        On Error GoTo ErrorHandler

        sLocation = Tbl.Location

        If InStrRev(sLocation, ".", , CompareMethod.Text) > 0 Then
            sLocation = Right(sLocation, Len(sLocation) - InStrRev(sLocation, ".", , CompareMethod.Text))
            Tbl.SetTableLocation(sLocation, "", "")
        Else
            Tbl.SetTableLocation(sLocation, "", "")
        End If

        Exit Sub

ErrorHandler:

        lErrNum = Err.Number
        sErrDesc = Err.Description

        ' Table-not-found is raised again with its own number, so PrepareReport's handler can
        ' recognise it.
        If lErrNum = ERR_TABLE_NOT_FOUND Then
            Err.Raise(lErrNum, Err.Source, sErrDesc)
        Else
            ' Any other error is raised as FatalErrorComponent, without the vbObjectError offset
            ' that FatalError carries.
            Err.Raise(FatalErrorComponent, "CryEngine.SetLocation", "Setting Table Location for " & sLocation)
        End If
    End Sub

    ''' <summary>
    ''' Only logs creation; WriteLog does nothing while logging is switched off.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        WriteLog("+" & vbCrLf & "CryEngine_Initialize")
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Releases the runtime before logging termination.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        CryApp_Destroy()

        WriteLog("CryEngine_Terminate")
    End Sub

    ''' <summary>
    ''' mLogged is cleared before LogOffServer, so the engine counts as logged off even if that call
    ''' fails.
    ''' </summary>
    Public Sub Logoff()

        On Error GoTo Logged

        If mLogged Then
            mLogged = False
            CryApp.LogOffServer("PDSOLEDB.DLL", mServerName, mBaseName, mUserID, mInfo)
        End If

        Exit Sub

Logged:

        ' Resume Next continues after the failed logoff call, and the recorded fault makes
        ' CanUnload skip the runtime.
        GPFOccured = True
        Resume Next

    End Sub

    ''' <summary>
    ''' Calling CryApp here creates a runtime if none exists.
    ''' </summary>
    Public Function CanUnload() As Boolean
        If Not GPFOccured Then
            CanUnload = CryApp.CanClose
        Else
            CanUnload = True
        End If
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Releases the runtime only on the first call; the disposing flag is not consulted.
        If Not Me.disposedValue Then
            CryApp_Destroy()

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
