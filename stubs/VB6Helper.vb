' Stand-in for the host's helper library VB6Helper, which no registry serves: Vb6Format gives
' VB6's Format result for the formats the module passes, and hands on to Microsoft.VisualBasic's
' Format where that already agrees.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Mellaria.SAF.VB6Helper

    Public Module VB6Helper

        Public Function Vb6Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            ' "0", "00", "0 ", "0.00", "." ...: digit placeholders, rounded half away from zero; a
            ' numeric string is formatted as its number.
            Dim mMatch As Match = Regex.Match(Style, "^(0*)(\.(0*))?( *)$")
            If Style <> "" AndAlso mMatch.Success AndAlso Not TypeOf Expression Is Date AndAlso IsNumeric(Expression) Then
                Dim lDecimals As Integer = mMatch.Groups(3).Length
                Dim lValue As Decimal = Math.Round(CDec(Expression), lDecimals, MidpointRounding.AwayFromZero)
                Dim sDigits As String = Math.Abs(lValue).ToString("F" & lDecimals, CultureInfo.InvariantCulture)
                Dim sInt As String = sDigits.Split("."c)(0).PadLeft(mMatch.Groups(1).Length, "0"c)
                If mMatch.Groups(1).Length = 0 AndAlso sInt = "0" Then sInt = ""
                Dim sResult As String = sInt
                If mMatch.Groups(2).Success Then
                    sResult &= CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator & If(lDecimals > 0, sDigits.Split("."c)(1), "")
                End If
                Return If(lValue < 0, "-", "") & sResult & mMatch.Groups(4).Value
            End If
            ' In VB6 "mm" is the month unless it follows an hour.
            If TypeOf Expression Is Date AndAlso InStr(Style, "h", CompareMethod.Text) = 0 Then
                Style = Style.Replace("mm", "MM")
            End If
            Return Format(Expression, Style)
        End Function

    End Module

End Namespace
