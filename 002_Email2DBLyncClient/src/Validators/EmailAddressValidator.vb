' Checks WPF-bound input as an email address. Empty or Nothing input counts as valid. Anything
' else must pass both a case-insensitive regex and System.Net.Mail.MailAddress parsing, and a
' failure returns ErrMsg as the error content.
Imports System.Windows.Controls
Imports System.Text.RegularExpressions

Namespace Validators
    Public Class EmailAddressValidator
        Inherits ValidationRule

        Private m_ErrMsg As String

        Public Property ErrMsg() As String
            Get
                Return m_ErrMsg
            End Get
            Set(value As String)
                If m_ErrMsg <> value Then
                    m_ErrMsg = value
                End If
            End Set
        End Property

        Public Overloads Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As System.Windows.Controls.ValidationResult
            ' The result starts as valid, so only a non-empty string that fails IsEmail replaces
            ' it with a failure.
            Dim result As New ValidationResult(True, vbNull)
            ' Nothing becomes an empty string, so a cleared field skips validation.
            Dim email As String = If(value IsNot Nothing, value, String.Empty).ToString()

            If email.Length > 0 Then
                If Not IsEmail(email) Then
                    result = New ValidationResult(False, ErrMsg)
                End If
            End If

            Return result
        End Function

        Private Function IsEmail(ByVal stringToValidate As String) As Boolean
            ' Static keeps one compiled Regex per validator instance instead of rebuilding it on
            ' every call.
            Static reg As Regex = New Regex("\A(?:[a-z0-9!#$%&'*+/=?^_`{|}~-]+(?:\.[a-z0-9!#$%&'*+/=?^_`{|}~-]+)*@(?:[a-z0-9](?:[a-z0-9-]*[a-z0-9])?\.)+[a-z0-9](?:[a-z0-9-]*[a-z0-9])?)\Z", RegexOptions.IgnoreCase)
            Dim returnVal As Boolean = False
            returnVal = reg.IsMatch(stringToValidate)
            ' Only regex matches reach MailAddress, whose FormatException turns the result false.
            If returnVal Then
                Try
                    Dim validator As New System.Net.Mail.MailAddress(stringToValidate)
                Catch ex As FormatException
                    returnVal = False
                End Try
            End If
            Return returnVal
        End Function
    End Class
End Namespace
