' Accepts a trimmed product code of 1 to 64 characters that starts with a letter or digit.
Imports System.Text.RegularExpressions

Public Module LicenseProductRules

    Public Function IsValidProductCode(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso
               Regex.IsMatch(value.Trim(), "^[A-Za-z0-9][A-Za-z0-9._-]{0,63}$")
    End Function

End Module
