' Stand-in for the host's VB6 helper library (Mellaria.SAF.VB6Helper), which cannot be had here:
' Vb6Format for the VB6 date format strings that the plug-in passes.
Imports System.Text

Namespace Mellaria.SAF.VB6Helper

    Public Module VB6Helper

        ''' <summary>
        ''' Formats a date with a VB6 format string: yyyy, mm (minutes after h, else month), nn,
        ''' dd, hh, ss; a backslash takes the next character literally.
        ''' </summary>
        Public Function Vb6Format(Value As Object, Format As String) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
            Dim d As Date = CDate(Value)
            Dim sb As New StringBuilder()
            Dim lastWasHour As Boolean = False
            Dim i As Integer = 0
            While i < Format.Length
                Dim c As Char = Char.ToLowerInvariant(Format(i))
                Dim n As Integer = 1
                While i + n < Format.Length AndAlso Char.ToLowerInvariant(Format(i + n)) = c
                    n += 1
                End While
                Select Case c
                    Case "\"c
                        If i + 1 < Format.Length Then sb.Append(Format(i + 1))
                        i += 2
                        Continue While
                    Case "y"c : sb.Append(If(n >= 4, d.Year.ToString("0000"), (d.Year Mod 100).ToString("00")))
                    Case "m"c : sb.Append(If(lastWasHour, d.Minute, d.Month).ToString("00"))
                    Case "n"c : sb.Append(d.Minute.ToString("00"))
                    Case "d"c : sb.Append(d.Day.ToString("00"))
                    Case "h"c : sb.Append(d.Hour.ToString("00"))
                    Case "s"c : sb.Append(d.Second.ToString("00"))
                    Case Else : sb.Append(Format, i, n)
                End Select
                If c <> ":"c AndAlso c <> " "c Then lastWasHour = (c = "h"c)
                i += n
            End While
            Return sb.ToString()
        End Function

    End Module

End Namespace
