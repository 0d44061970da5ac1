' Keeps clsMessageAttachment objects in a VB Collection keyed by attachment name, renaming a
' newcomer whose base name and extension already occur so that keys stay distinct. The lookups
' return 1-based positions, and List builds a one-line summary of names and formatted sizes.
Option Explicit On 

Imports System.Windows.Forms

Public Class colMSGAttachments
    Implements IEnumerable

    Private Collection As New Collection

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Collection.GetEnumerator
    End Function

    Public Function Add(ByRef ThisItem As clsMessageAttachment) As clsMessageAttachment
        Try
            Dim intSame As Short = NameCount(ThisItem.Name)
            ' The new name is built from the item's own FileNameWithoutExtension, then _(count+1),
            ' then its FileExtension. So with one matching attachment already stored, the suffix
            ' is _(2). The caller's object is renamed too.
            If intSame > 0 Then ThisItem.Name = ThisItem.FileNameWithoutExtension & "_(" & CStr(intSame + 1) & ")." & ThisItem.FileExtension
            Collection.Add(ThisItem, ThisItem.Name)
            Add = ThisItem

        Catch
            Call SystemError("colNSGAttachments.Add", "")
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

    Default Public ReadOnly Property Item(ByVal Index As Integer) As clsMessageAttachment
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As String) As clsMessageAttachment
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    Public Function AttachmentNoFromName(ByVal Name As String) As Integer
        Dim Attachment As clsMessageAttachment
        Dim AttachmentNo As Integer
        Try
            Name = Trim(Name)
            For Each Attachment In Collection
                AttachmentNo = AttachmentNo + 1
                ' The comparison is exact and case-sensitive against the trimmed argument, and 0
                ' means no attachment has that name.
                If Attachment.Name = Name Then
                    AttachmentNoFromName = AttachmentNo
                    Exit Function
                End If
            Next

        Catch
            Call SystemError("colMSGAttachments.AttachmentNoFromName", "")
        End Try
    End Function

    Public ReadOnly Property List() As String
        Get
            Try
                Dim strList As String = ""
                Dim Attachment As clsMessageAttachment

                For Each Attachment In Collection
                    strList = strList & Attachment.Name & " (" & FormatFileSize(Attachment.Size) & "),"
                Next
                ' Each entry ends with a comma, so the last character is dropped; with no
                ' attachments the result is empty.
                If strList.Length > 0 Then List = Mid(strList, 1, Len(strList) - 1) Else List = ""

            Catch
                Call SystemError("colMSGAttachments.List", "")
                List = ""
            End Try
        End Get
    End Property

    Private Function NameCount(ByVal Name As String) As Integer
        Try
            'Returns number of attachments with that name
            Dim Ext As String = ""
            Dim Attachment As clsMessageAttachment
            Dim Count As Integer = 0
            ' The name is split at the first dot, so for a.b.pdf the base is a and the extension
            ' is b.pdf. A name without a dot gets an empty extension, which matches only
            ' attachments whose FileExtension is blank.
            Dim ExtLen As Short = InStr(1, Name, ".")

            If ExtLen > 0 Then
                Ext = LCase(Trim(Mid(Name, ExtLen + 1)))
                Name = LCase(Trim(Mid(Name, 1, ExtLen - 1)))
            Else
                Name = LCase(Trim(Name))
            End If
            For Each Attachment In Collection
                If Attachment.FileNameWithoutExtension.ToLower.Trim = Name And Attachment.FileExtension.ToLower.Trim = Ext Then Count = Count + 1
            Next
            NameCount = Count

        Catch
            Call SystemError("colMSGAttachments.NameCount", "")
            NameCount = 0
        End Try
    End Function
End Class
