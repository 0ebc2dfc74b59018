Option Compare Text
Imports SAFVB6Helper
''' <summary>
''' State shared by every CryEngine instance in the process.
''' </summary>
Module CryGlobals

    '**************************************************************
    ' The following Crystal Reports Library is required:
    'Crystal Reports ActiveX Designer Run Time Lib.

    Public g_DlgParentHWnd As Integer

    Private Const me_Logfile As String = "c:\safcry.log"
    Private Const me_Log As Boolean = False

    Public gServerType As CryEngine.CryServerTypes

    Public Const FatalErrorComponent As Integer = 666
    ''' <summary>
    ''' These codes carry the vbObjectError offset, matching Err.Number as CryEngine compares it.
    ''' </summary>
    Public Const FatalError As Integer = vbObjectError + FatalErrorComponent
    Public Const ERR_NOMOREFILES As Integer = vbObjectError + 30345
    Public Const ERR_NOTVERSION As Integer = vbObjectError + 15074

    Public Const ERR_NEEDUNLOADComponent As Integer = 777
    Public Const ERR_NEEDUNLOAD As Integer = vbObjectError + ERR_NEEDUNLOADComponent

    ' Used when a report asociated with a formtype is not found
    Public Const ERR_TSLV_RECORD_NOT_FOUND As Integer = vbObjectError + 15077

    Public Const ERR_ERROR_STARTING_PRINT_JOB As Integer = vbObjectError + 32081
    Public Const ERR_CANCELED_BY_USER As Integer = vbObjectError + 15109

    Public Const ERR_CONNECTION_FAILURE As Integer = vbObjectError + 32338
    Public Const ERR_FAILED_OPEN_CONNECTION As Integer = vbObjectError + 32349

    Public Const ERR_TABLE_NOT_FOUND As Integer = vbObjectError + 32324
    Public Const ERR_FAILED_TO_RETRIEVE_DATA As Integer = vbObjectError + 32339

    ''' <summary>
    ''' Recomputed on every SetLogonInfo call, and read by Logon and PrepareReport when building
    ''' connections.
    ''' </summary>
    Public gIntegratedSecurity As Boolean

    Public Const bDoVerify As Boolean = True

    Public Const bSAFCrystal As Boolean = True

    ''' <summary>
    ''' True for any reference except a String. Boxed value types give False.
    ''' </summary>
    Public Function IsObject(ByVal Expression As Object) As Boolean
        If IsReference(Expression) AndAlso TypeName(Expression) <> "String" Then
            IsObject = True
        End If

    End Function

    ''' <summary>
    ''' Releases a COM object. Any other object, such as an engine that is not COM on this
    ''' platform, is left to the garbage collector.
    ''' </summary>
    Public Function ReleaseComObject(ByVal o As Object) As Integer
        If Runtime.InteropServices.Marshal.IsComObject(o) Then
            ReleaseComObject = Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End If
    End Function

    Public Sub WriteLog(ByRef Text As String)
        If Not me_Log Then Exit Sub
        On Error GoTo ErrorHandler
ErrorHandler:
    End Sub

End Module
