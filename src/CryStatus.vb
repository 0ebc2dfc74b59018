Option Compare Text
Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices

'
' COM object to keep the state between the thread sending the report to printer and other threads that are checking at regular
' intervals how much the report is completed
'
<ProgId("CryStatus_NET.CryStatus")> _
Public Class CryStatus
    '
    ' Printing progress status
    '
    Enum enuPrintProgress
        ''' <summary>
        ''' Values are explicit because COM clients polling Progress compare against these numbers;
        ''' keep existing ones unchanged.
        ''' </summary>
        eppNoReport = 0
        eppPrintingNotStarted = 1
        eppPrintingInProgress = 2
        eppPrintingCompleted = 3
        eppPrintingFailed = 4
        eppPrintingCancelled = 5
        eppPrintingHalted = 6
    End Enum

    '
    ' Attributes
    '
    Public NumberOfPages As Integer
    Public NumberOfRecordPrinted As Integer
    Public NumberOfRecordRead As Integer
    Public NumberOfRecordSelected As Integer
    Public Progress As enuPrintProgress

End Class
