Option Strict Off
Imports System.Runtime.InteropServices

Namespace Global.Mellaria.SAF.VB6Helper

    ''' <summary>
    ''' The VB6 run-time functions that the ported code still calls.
    ''' </summary>
    Public NotInheritable Class VB6Helper

        ''' <summary>
        ''' True for Nothing and for an optional argument left out (System.Reflection.Missing).
        ''' </summary>
        Public Shared Function IsMissing(ByVal Value As Object) As Boolean
            Return Value Is Nothing OrElse TypeOf Value Is System.Reflection.Missing
        End Function

        ''' <summary>
        ''' Twips per screen pixel, as VB6's Screen.TwipsPerPixelX: 1440 twips an inch over the
        ''' screen's dots per inch.
        ''' </summary>
        Public Shared ReadOnly Property VB6TwipsPerPixelX() As Single
            Get
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    Return 1440 / g.DpiX
                End Using
            End Get
        End Property

        Public Shared ReadOnly Property VB6TwipsPerPixelY() As Single
            Get
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    Return 1440 / g.DpiY
                End Using
            End Get
        End Property

        ''' <summary>
        ''' Formats a date with VB6 Format codes: d, dd, ddd, dddd, m, mm, mmm, mmmm (minutes
        ''' right after an hour), yy, yyyy, h, hh, n, nn (minutes), s, ss, in any case. Example:
        ''' "DDYYMMHHNNSS" on 5 March 2024 14:07:09 gives "052403140709". Any other value is
        ''' formatted by Format.
        ''' </summary>
        Public Shared Function Vb6Format(ByVal Expression As Object, ByVal Style As String) As String
            If Not TypeOf Expression Is Date Then Return Format(Expression, Style)
            Dim d As Date = CDate(Expression)
            Dim sb As New System.Text.StringBuilder
            Dim i As Integer = 0
            Dim afterHour As Boolean
            Do While i < Style.Length
                Dim c As Char = Char.ToLowerInvariant(Style(i))
                Dim n As Integer = 1
                Do While i + n < Style.Length AndAlso Char.ToLowerInvariant(Style(i + n)) = c
                    n += 1
                Loop
                Select Case c
                    Case "d"c
                        sb.Append(If(n <= 2, d.Day.ToString(New String("0"c, n)), d.ToString(If(n = 3, "ddd", "dddd"))))
                    Case "m"c
                        If afterHour And n <= 2 Then
                            sb.Append(d.Minute.ToString(New String("0"c, n)))
                        ElseIf n <= 2 Then
                            sb.Append(d.Month.ToString(New String("0"c, n)))
                        Else
                            sb.Append(d.ToString(If(n = 3, "MMM", "MMMM")))
                        End If
                    Case "y"c
                        sb.Append(If(n <= 2, d.ToString("yy"), d.Year.ToString()))
                    Case "h"c
                        sb.Append(d.Hour.ToString(New String("0"c, Math.Min(n, 2))))
                    Case "n"c
                        sb.Append(d.Minute.ToString(New String("0"c, Math.Min(n, 2))))
                    Case "s"c
                        sb.Append(d.Second.ToString(New String("0"c, Math.Min(n, 2))))
                    Case Else
                        sb.Append(Style, i, n)
                End Select
                If c <> " "c Then afterHour = (c = "h"c)
                i += n
            Loop
            Return sb.ToString()
        End Function

    End Class

    ''' <summary>
    ''' The Windows structures and kernel32 calls that read a printer's DEVMODE and DEVNAMES blocks.
    ''' </summary>
    Public NotInheritable Class Win32

        <StructLayout(LayoutKind.Sequential)>
        Public Structure DEVNAMES
            Public dnDriverOffset As Short
            Public dnDeviceOffset As Short
            Public dnOutputOffset As Short
            Public dnDefault As Short
        End Structure

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
        Public Structure DEVMODE
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmDeviceName As String
            Public dmSpecVersion As Short
            Public dmDriverVersion As Short
            Public dmSize As Short
            Public dmDriverExtra As Short
            Public dmFields As Integer
            Public dmOrientation As Short
            Public dmPaperSize As Short
            Public dmPaperLength As Short
            Public dmPaperWidth As Short
            Public dmScale As Short
            Public dmCopies As Short
            Public dmDefaultSource As Short
            Public dmPrintQuality As Short
            Public dmColor As Short
            Public dmDuplex As Short
        End Structure

        <DllImport("kernel32.dll")>
        Public Shared Function GlobalLock(ByVal hMem As IntPtr) As IntPtr
        End Function

        <DllImport("kernel32.dll")>
        Public Shared Function GlobalUnlock(ByVal hMem As IntPtr) As Boolean
        End Function

        <DllImport("kernel32.dll")>
        Public Shared Function GlobalFree(ByVal hMem As IntPtr) As IntPtr
        End Function

    End Class

End Namespace
