Imports System.Globalization
Imports System.Windows.Controls

Namespace Validators
    ''' <summary>
    ''' Blank, non-numeric or out-of-range text fails, each time with the same ErrMsg. MinimumValue
    ''' and MaximumValue default to 0 when not set.
    ''' </summary>
    Public Class PollingIntervalRangeValidator
        Inherits ValidationRule

        ''' <summary>
        ''' Both bounds are inclusive. With MinimumValue 5 and MaximumValue 60, the text "5" and the
        ''' text "60" both pass.
        ''' </summary>
        Public Property MinimumValue() As Integer
            Get
                Return m_MinimumValue
            End Get
            Set(value As Integer)
                If m_MinimumValue <> value Then
                    m_MinimumValue = value
                End If
            End Set
        End Property
        Private m_MinimumValue As Integer

        Public Property MaximumValue() As Integer
            Get
                Return m_MaximumValue
            End Get
            Set(value As Integer)
                If m_MaximumValue <> value Then
                    m_MaximumValue = value
                End If
            End Set
        End Property
        Private m_MaximumValue As Integer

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
        Private m_ErrMsg As String

        Public Overloads Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult

            ' The result starts as valid, and the branches below only replace it when a check
            ' fails.
            Dim result As New ValidationResult(True, vbNull)
            ' A null value becomes an empty string, so it fails in the blank branch instead of
            ' throwing on ToString.
            Dim rangePropVal As String = If(value IsNot Nothing, value, String.Empty).ToString()

            ' Unlike the email rule, blank input is an error, so the interval is required.
            If rangePropVal.Length = 0 Then
                result = New ValidationResult(False, ErrMsg)
            Else
                ' IsNumeric is checked first so that CDbl below never receives text it cannot
                ' convert.
                If Not IsNumeric(rangePropVal) Then
                    result = New ValidationResult(False, ErrMsg)
                ElseIf CDbl(rangePropVal) < MinimumValue Or CDbl(rangePropVal) > MaximumValue Then
                    result = New ValidationResult(False, ErrMsg)
                End If
            End If

            Return result

        End Function
    End Class
End Namespace
