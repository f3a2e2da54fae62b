' Case-insensitive regular expression validation rule for WPF bindings. Setting Pattern compiles
' the regex that Validate uses, so Pattern must be set before the first validation. Nothing fails,
' and any other value passes when its ToString text contains a match.
Imports System.Text.RegularExpressions
Imports System.Windows.Controls

Public Class RegexValidationRule
    Inherits ValidationRule

    Private _pattern As String = ""
    Private _regex As Regex

    Public Sub New(ByVal validationStep As ValidationStep, ByVal validatesOnTargetUpdated As Boolean)
        MyBase.New(validationStep, validatesOnTargetUpdated)
    End Sub

    Public Sub New()

    End Sub

    Public Property Pattern As String
        Get
            Return _pattern
        End Get
        Set(ByVal value As String)
            _pattern = value
            _regex = New Regex(value, RegexOptions.IgnoreCase)
        End Set
    End Property

    Public Overloads Overrides Function Validate(ByVal value As Object, ByVal cultureInfo As Globalization.CultureInfo) As ValidationResult
        If value Is Nothing Then Return New ValidationResult(False, "Invalid value!")

        ' Match searches anywhere in the text, so the pattern "[0-9]" accepts "ab1". Anchoring the
        ' pattern with ^ and $ makes the whole value have to match.
        Dim match As Match = _regex.Match(value.ToString)
        If match.Success Then
            Return New ValidationResult(True, Nothing)
        Else
            Return New ValidationResult(False, "Invalid value!")
        End If
    End Function
End Class
