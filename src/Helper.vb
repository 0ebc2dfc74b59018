' Captures and stores the program's printer configuration and provides a small store for per-user
' settings. InitPSetup reads the default printer's settings, copies its native DEVMODE into a
' shared field, and looks up the driver, device and port names with a WMI query. ShowPSetupDlg
' sets up the Windows Forms print dialog from a page count and a copy count. When the user
' accepts, it refreshes the shared PrinterSettings, the DEVMODE and the names from the native
' DEVNAMES block. SAFSettings wraps the registry-backed VB setting functions, keyed by an
' application name and a user section whose default comes from a "Users" section.
Option Compare Text
Option Explicit On 
Option Strict On

Imports Mellaria.SAF.VB6Helper
Imports System.Drawing.Printing
Imports System.Reflection

Friend Module SAFPSetup

    ''' <summary>
    ''' Header of the last DEVNAMES block read by FillDEVNAMES; its offsets locate the three name
    ''' strings inside that block.
    ''' </summary>
    Private mDevNames As Win32.DEVNAMES
    ''' <summary>
    ''' Driver, device and port names of the current printer, set by GetDEVNames during
    ''' initialisation and by FillDEVNAMES after the dialog is accepted.
    ''' </summary>
    Public PDriverName, PDeviceName, PPortName As String
    Public PDEVMODE As Win32.DEVMODE
    Public PSettings As PrinterSettings
    ''' <summary>
    ''' Returns True only if every step completes; any error jumps to done, which returns False and
    ''' may leave the shared fields partly updated. A new PrintDocument supplies the default
    ''' printer's settings.
    ''' </summary>
    Public Function InitPSetup() As Boolean
        On Error GoTo done
        Dim pd As New System.Drawing.Printing.PrintDocument
        PSettings = pd.PrinterSettings
        ' GetHdevmode allocates a new global copy of the DEVMODE, and FillDEVMODE frees it after
        ' reading.
        FillDEVMODE(PSettings.GetHdevmode)
        GetDEVNames(PSettings.PrinterName, PDeviceName, PDriverName, PPortName)
        InitPSetup = True
done:
    End Function
    ''//
    ''// Find the printer details using WMI
    ''//
    Public Function GetDEVNames(ByVal PrinterName As String, ByRef DeviceName As String, ByRef DriverName As String, ByRef PortName As String) As Boolean
        ' Backslashes are doubled and single quotes escaped so the name stays valid inside the WQL
        ' string literal; for example, \\srv\q becomes \\\\srv\\q.
        Dim sWMIQuery As String = _
                "SELECT * from Win32_Printer WHERE Name = '" & Replace(Replace(PrinterName, "\", "\\"), "'", "\'") & "'"
        Dim oSearcher As New System.Management.ManagementObjectSearcher(sWMIQuery)
        Dim oPrinters As System.Management.ManagementObjectCollection = oSearcher.Get
        ' Only the first matching printer is used; if nothing matches, the ByRef arguments keep
        ' the values they had before the call.
        For Each PrintQueue As System.Management.ManagementObject In oPrinters
            PortName = CType(PrintQueue.Properties("PortName").Value, String)
            DriverName = CType(PrintQueue.Properties("DriverName").Value, String)
            DeviceName = CType(PrintQueue.Properties("Name").Value, String)
            Exit For

        Next
        oPrinters.Dispose()
        oSearcher.Dispose()

    End Function

    ''' <summary>
    ''' Returns True only when the user accepts the dialog; Cancel or an error keeps the earlier
    ''' PSettings, DEVMODE and names. A Copies value of 0 leaves the existing copy count unchanged.
    ''' </summary>
    Public Function ShowPSetupDlg(Optional ByVal hWndParent As Integer = 0, Optional ByVal NumPages As Integer = 0, Optional ByVal Copies As Integer = 0) As Boolean
        On Error GoTo DoneShowPSetupDlg
        Dim pdlg As New System.Windows.Forms.PrintDialog
        If PSettings Is Nothing Then
            PSettings = New PrinterSettings
        End If
        '//
        '//Disable the selection button IF we do not know how many pages to expect and thus it cannot work.
        '//
        If NumPages = 0 Then
            pdlg.AllowSelection = False
            pdlg.AllowSomePages = False
            pdlg.AllowCurrentPage = False
        Else
            pdlg.AllowSomePages = True
            pdlg.AllowCurrentPage = True
        End If
        '//
        '//If there is only ONE page, DO NOT Allow selection at all
        '//
        If NumPages = 1 Then
            pdlg.AllowSelection = False
        End If
        pdlg.AllowPrintToFile = False
        ' Each call resets the print range to all pages and turns collation on, so choices made in
        ' an earlier dialog do not carry over.
        With PSettings
            '//
            '//Reset the values to their defaults
            '//
            .PrintRange = PrintRange.AllPages
            .Collate = True
            .MinimumPage = 1
            .MaximumPage = 9999
            .FromPage = .MinimumPage
            .ToPage = .MinimumPage
            .FromPage = 1
            .ToPage = 1
            If Copies > 0 Then .Copies = CType(Copies, Int16)
            '// If page range passed in, set them accordingly
            '// otherwise allow any value
            If NumPages <> 0 Then
                .MinimumPage = 1
                If NumPages >= 0 Then
                    .MaximumPage = NumPages
                    .ToPage = If(.MaximumPage > .MinimumPage, .MaximumPage, .MinimumPage)
                Else
                End If
                If .MaximumPage = 0 Then .MaximumPage = 1
                .FromPage = .MinimumPage

            Else
                .MinimumPage = 0
                .MaximumPage = 0
            End If
        End With
        pdlg.UseEXDialog = True
        pdlg.PrinterSettings = PSettings

        'Show the dialog
        Dim s As DialogResult = pdlg.ShowDialog
        ' Any result other than Cancel or None counts as acceptance.
        If (s <> DialogResult.Cancel) AndAlso (s <> DialogResult.None) Then
            '  Get the DevMode data from the PrinterSettings
            PSettings = pdlg.PrinterSettings
            ' The new DEVMODE is copied first, and then the names are read from the DEVNAMES block
            ' of the same settings.
            FillDEVMODE(PSettings.GetHdevmode)
            FillDEVNAMES(PSettings)
            SelectVBPrinter()
            ShowPSetupDlg = True
        End If
DoneShowPSetupDlg:
    End Function

    '*************************************************************************
    '**Method Name: FillDEVNAMES
    '**Purpose: Fills the DEVNAMES structure with values as obtained from
    '           the given PrinterSettings object
    '*************************************************************************
    Private Sub FillDEVNAMES(pSettings As PrinterSettings)
        On Error Resume Next
        Dim t As System.Type, fi As FieldInfo

        ' Each GetHdevnames call allocates a new global block, which this method frees after
        ' reading the names.
        Dim hGlobal As IntPtr = pSettings.GetHdevnames
        Dim p As IntPtr = Win32.GlobalLock(hGlobal)
        mDevNames = CType(Runtime.InteropServices.Marshal.PtrToStructure(p, GetType(Win32.DEVNAMES)), Win32.DEVNAMES)
        ' DEVNAMES offsets count characters, so they are multiplied by SystemDefaultCharSize; with
        ' 2-byte characters, offset 4 points 8 bytes past the start of the block.
        PDriverName = Runtime.InteropServices.Marshal.PtrToStringAuto(CType(p.ToInt64() + mDevNames.dnDriverOffset * Runtime.InteropServices.Marshal.SystemDefaultCharSize, IntPtr))
        PDeviceName = Runtime.InteropServices.Marshal.PtrToStringAuto(CType(p.ToInt64() + mDevNames.dnDeviceOffset * Runtime.InteropServices.Marshal.SystemDefaultCharSize, IntPtr))
        PPortName = Runtime.InteropServices.Marshal.PtrToStringAuto(CType(p.ToInt64() + mDevNames.dnOutputOffset * Runtime.InteropServices.Marshal.SystemDefaultCharSize, IntPtr))
        Win32.GlobalUnlock(hGlobal)
        Win32.GlobalFree(hGlobal)
        t = GetType(System.Drawing.Printing.PrinterSettings)
        ' Because of On Error Resume Next, a failed read leaves a name empty; the driver and port
        ' names then come from private PrinterSettings fields read through reflection.
        If PDriverName = "" Then
            fi = t.GetField("driverName", BindingFlags.Instance Or BindingFlags.NonPublic)
            PDriverName = CStr(fi.GetValue(pSettings))
        End If
        If PPortName = "" Then
            fi = t.GetField("outputPort", BindingFlags.Instance Or BindingFlags.NonPublic)
            PPortName = CStr(fi.GetValue(pSettings))
        End If

    End Sub

    '*************************************************************************
    '**Method Name: FillDEVMODE
    '**Purpose: Fills the DEVMODE structure with values that are obtained from
    '           the DevMode object as returned by the Common Print Dialog.
    '*************************************************************************
    Private Sub FillDEVMODE(hDevMode As IntPtr)

        '/Fill new devmode properties
        '/after print setup dialog
        '
        On Error Resume Next
        ' Only the part declared by Win32.DEVMODE is copied into PDEVMODE; any data after that
        ' structure in the block is lost when the block is freed.
        Dim p As IntPtr = Win32.GlobalLock(hDevMode)
        PDEVMODE = CType(Runtime.InteropServices.Marshal.PtrToStructure(p, GetType(Win32.DEVMODE)), Win32.DEVMODE)
        '  free the global memory associated with DevMode
        Win32.GlobalUnlock(hDevMode)
        Win32.GlobalFree(hDevMode)
    End Sub


    Private Function SelectVBPrinter() As Object
        On Error Resume Next
    End Function

End Module

''' <summary>
''' Stores string values in the VB settings store under the section named by User, inside the
''' application named by App.
''' </summary>
Friend Class SAFSettings


    'local copy
    Private varUser As String
    Private varApp As String


    Public Property App() As String
        Get
            App = varApp
        End Get
        Set(ByVal sApp As String)
            ' Setting App reloads User from the new application's Users/Default entry and
            ' overwrites any user set earlier, so App must be set before User.
            varApp = sApp

            ' Set the default User Id value
            varUser = GetSetting(varApp, "Users", "Default", "Default")
        End Set
    End Property

    Public Property User() As String
        Get
            User = varUser
        End Get
        Set(ByVal sUser As String)
            varUser = sUser
        End Set
    End Property


    ''' <summary>
    ''' A read returns vDefault when the key is missing; a write always goes to the current App and
    ''' User section.
    ''' </summary>
    Public Property Value(ByVal sKey As String, Optional ByVal vDefault As String = "") As String
        Get
            Value = GetSetting(varApp, varUser, sKey, vDefault)
        End Get
        Set(ByVal vNewValue As String)
            SaveSetting(varApp, varUser, sKey, vNewValue)
        End Set
    End Property

    ''' <summary>
    ''' Loads the default application name and user at construction, so Value works without setting
    ''' App or User first.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        varApp = "Mellaria SAF 6.0"
        varUser = GetSetting(varApp, "Users", "Default", "Default")
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
