' Checks a setting value against its declared type: "int" with optional inclusive bounds, "bool",
' or "list" with comma-separated choices. Blank values pass when the setting is optional and fail
' when it is required. Type names match case-insensitively, and any other type accepts every
' value.
Option Strict On
Option Explicit On

Imports System.Linq

Namespace Administration
    Public NotInheritable Class SettingValueValidator
        Private Sub New()
        End Sub

        Public Shared Sub Validate(type As String, value As String, required As Boolean, minValue As String, maxValue As String, Optional choices As String = "")
            If required AndAlso String.IsNullOrWhiteSpace(value) Then
                Throw New ArgumentException("Value is required")
            End If

            ' An optional blank value skips all type checks, so "" is accepted even for an int or
            ' list setting.
            If String.IsNullOrWhiteSpace(value) AndAlso Not required Then
                Return
            End If

            If String.Equals(type, "int", StringComparison.OrdinalIgnoreCase) Then
                ValidateInteger(value, minValue, maxValue)
            ElseIf String.Equals(type, "bool", StringComparison.OrdinalIgnoreCase) Then
                Dim parsed As Boolean
                ' Boolean.TryParse accepts "true" or "false" in any casing; values like "1" or
                ' "yes" are rejected.
                If Not Boolean.TryParse(value, parsed) Then
                    Throw New ArgumentException("Invalid boolean value. Expected 'true' or 'false'")
                End If
            ElseIf String.Equals(type, "list", StringComparison.OrdinalIgnoreCase) Then
                ValidateChoice(value, choices)
            End If
        End Sub

        Private Shared Sub ValidateInteger(value As String, minValue As String, maxValue As String)
            Dim parsed As Integer
            If Not Integer.TryParse(value, parsed) Then
                Throw New ArgumentException("Invalid integer value: " & value)
            End If

            Dim parsedMin As Integer
            ' A blank or unparseable bound is ignored, and both bounds are inclusive. For example,
            ' with min "1" and max "10", "0" fails the minimum, while "1" and "10" pass.
            If Not String.IsNullOrWhiteSpace(minValue) AndAlso Integer.TryParse(minValue, parsedMin) AndAlso parsed < parsedMin Then
                Throw New ArgumentOutOfRangeException(NameOf(value), $"Value {parsed} is below minimum {parsedMin}")
            End If

            Dim parsedMax As Integer
            If Not String.IsNullOrWhiteSpace(maxValue) AndAlso Integer.TryParse(maxValue, parsedMax) AndAlso parsed > parsedMax Then
                Throw New ArgumentOutOfRangeException(NameOf(value), $"Value {parsed} is above maximum {parsedMax}")
            End If
        End Sub

        Private Shared Sub ValidateChoice(value As String, choices As String)
            ' Choices are trimmed and empty entries dropped, so "a, b,,c" gives [a, b, c].
            Dim values = If(choices, String.Empty).
                Split(","c).
                Select(Function(item) item.Trim()).
                Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
                ToList()

            If values.Count = 0 Then
                ' An empty choice list means the setting definition itself is incomplete, so every
                ' value is rejected.
                Throw New ArgumentException("List type requires a non-empty 'choices' attribute.")
            End If

            ' Matching ignores case but not surrounding spaces in the value, so " b" does not
            ' match choice "b".
            If Not values.Any(Function(item) String.Equals(item, value, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ArgumentException("Invalid list value: " & value & ". Allowed values: " & String.Join(", ", values))
            End If
        End Sub
    End Class
End Namespace
