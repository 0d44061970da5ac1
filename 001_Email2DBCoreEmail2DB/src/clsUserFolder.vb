' Represents a folder record with a fresh key, converted to and from XML through clsXML. Its Email
' field holds a list of addresses. Assigning XML loads the fields and clears a cached address
' count. EmailCount then normalises the separators, splits the list and caches the result, and
' EmailAddress and EmailList read from that cache.
Option Strict Off
Option Explicit On

Public Class clsUserFolder

    Public ID As String
    Public UserID As String
    Public Name As String
    Public Parent As String
    Public RecordNo As Integer
    Public Email As String
    Public AccountID As String
    Public OrganizationID As String

    Public ClassName As String = "Folder"

    ''' <summary>
    ''' Get writes the fields inside a section named by ClassName and returns "" after logging any
    ''' error. Set reads the same element names back from the given text.
    ''' </summary>
    Public Property XML() As String
        Get
            Try
                Dim Doc As New clsXML
                Doc.XMLSectionStart(ClassName)
                Doc.Append(ID, "ID")
                Doc.Append(UserID, "UserID")
                Doc.Append(Name, "Name")
                Doc.Append(Parent, "Parent")
                Doc.Append(Email, "Email")
                Doc.Append(OrganizationID, "OrganizationID")
                Doc.Append(RecordNo, "RecordNo")
                Doc.Append(AccountID, "AccountID")
                Doc.XMLSectionEnd(ClassName)
                XML = Doc.GetXML
            Catch
                SystemError("clsFolder.getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                Dim Doc As New clsXML
                ' Clearing the cached count makes the next EmailCount call split Email again,
                ' using the newly read value.
                emlCount = 0
                UpdateEmailList()
                Doc.XML = Value
                Doc.Extract(ID, "ID", False, False)
                Doc.Extract(UserID, "UserID", False, False)
                Doc.Extract(Name, "Name", False, False)
                Doc.Extract(Parent, "Parent", False, False)
                Doc.Extract(Email, "Email", False, False)
                Doc.Extract(OrganizationID, "OrganizationID", False, False)
                Doc.Extract(RecordNo, "RecordNo", False, False)
                Doc.Extract(AccountID, "AccountID", False, False)
            Catch
                SystemError("clsFolder.setXML", "")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Each new folder gets a key from UniqueKey, which an assigned XML document with an ID may
    ''' replace.
    ''' </summary>
    Public Sub New()
        ID = UniqueKey()
    End Sub

    Private Emails() As String
    Private emlCount As Short
    ''' <summary>
    ''' Turns ";" and line breaks into commas and removes one trailing comma, so "a@x;b@y" &amp;
    ''' vbCrLf becomes "a@x,b@y". An empty Email is left untouched.
    ''' </summary>
    Private Sub UpdateEmailList()
        Dim pos As Integer

        On Error Resume Next
        If Len(Email) = 0 Then Exit Sub
        Email = Replace(Email, ";", ",")
        ' CR-LF is replaced before a lone LF so that each Windows line break yields one comma, not
        ' two.
        Email = Replace(Email, vbCrLf, ",")
        Email = Replace(Email, vbLf, ",")
        pos = Len(Email)
        If Mid(Email, pos, 1) = "," Then Email = Mid(Email, 1, pos - 1)
    End Sub

    Public Function EmailCount() As Short
        On Error Resume Next
        ' A count of 0 means the list has not been split yet. Changing Email later does not
        ' refresh a non-zero count unless XML is assigned. An empty Email is rechecked on every
        ' call.
        If emlCount = 0 Then
            If Len(Email) > 0 Then
                UpdateEmailList()
                Emails = Split(Email, ",")
                emlCount = UBound(Emails) + 1
            End If
        End If
        EmailCount = emlCount
    End Function

    ''' <summary>
    ''' Index is 1-based: with Email "a,b", index 2 returns "b". Indexes outside 1 to the count
    ''' return Nothing.
    ''' </summary>
    Public Function EmailAddress(ByVal Index As Short) As String
        Dim eml As Short

        On Error Resume Next
        eml = EmailCount()
        If Index > 0 And Index <= eml Then
            EmailAddress = Emails(Index - 1)
        End If
    End Function

    ''' <summary>
    ''' Joins the cached addresses with line breaks and skips empty entries, so "a,,b" yields "a"
    ''' and "b" on two lines.
    ''' </summary>
    Public Function EmailList() As String
        Dim i As Short
        Dim Ret As String = ""

        On Error GoTo Crash
        If EmailCount() > 0 Then
            For i = 0 To UBound(Emails)
                If Len(Emails(i)) > 0 Then
                    If Len(Ret) > 0 Then Ret = Ret & vbNewLine
                    Ret = Ret & Emails(i)
                End If
            Next
        End If
        EmailList = Ret
        Exit Function
Crash:
        SystemError("clsUser.EmailList", "")
    End Function

End Class
