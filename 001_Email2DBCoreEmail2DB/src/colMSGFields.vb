' Holds clsMessageField objects in a VB Collection keyed by field name, so a duplicate name makes
' Add report an error and return Nothing. FieldNoFromName gives the 1-based position of a field.
Option Explicit On

Imports System.Windows.Forms

Public Class colMSGFields
    Implements IEnumerable

    Private Collection As New Collection

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Collection.GetEnumerator
    End Function

    Public Function Add(ByRef ThisItem As clsMessageField) As clsMessageField
        Try
            Collection.Add(ThisItem, ThisItem.Name)
            Add = ThisItem

        Catch
            Call SystemError("colMSGFields.Add", "")
            Add = Nothing
        End Try
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Count = Collection.Count
        End Get
    End Property

    Public Sub Remove(ByVal Index As Integer)
        Collection.Remove(Index)
    End Sub

    Public Sub Remove(ByVal Index As String)
        Collection.Remove(Index)
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As clsMessageField
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As String) As clsMessageField
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    Public Function FieldNoFromName(ByVal Name As String) As Integer
        Dim Field As clsMessageField
        Dim FieldNo As Integer
        Try
            Name = Name.ToLower.Trim
            ' A name wrapped in percent signs, as in the %Name% tokens of field lists, is
            ' unwrapped before matching, so %Subject% and subject find the same field. Matching
            ' ignores case and returns 0 when nothing matches.
            If Mid(Name, 1, 1) = "%" And Mid(Name, Len(Name), 1) = "%" Then
                Name = Mid(Name, 2)
                Name = Mid(Name, 1, Len(Name) - 1)
            End If
            For Each Field In Collection
                FieldNo = FieldNo + 1
                ' Stored names are lower-cased but not trimmed, while the argument is both.
                If Field.Name.ToLower = Name Then
                    FieldNoFromName = FieldNo
                    Exit Function
                End If
            Next

        Catch
            Call SystemError("colMSGFields", "")
        End Try
    End Function

End Class
