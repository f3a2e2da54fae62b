' Validation rule for bit vector text whose check is entirely the inherited regex test. Validate
' passes the value and culture straight to the base rule, so a value passes only when it matches
' the Pattern assigned to this rule.
Imports DortaTor.Common
Imports System.Text.RegularExpressions
Imports System.Windows.Controls

Public Class BitVectorStringValidationRule
    Inherits RegexValidationRule

    Private _HexValidatePattern As Regex = New Regex("^[a-f0-9]*$", RegexOptions.IgnoreCase)

    Public Property BitVector As BitVector
        Get
            Return Nothing
        End Get
        Set(value As BitVector)
        End Set
    End Property

    Public Overloads Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As ValidationResult
        Return MyBase.Validate(value, cultureInfo)
    End Function
End Class
