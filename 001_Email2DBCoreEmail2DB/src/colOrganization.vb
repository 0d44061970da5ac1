' Holds clsUserOrganization objects in a VB Collection keyed by organization ID. Lookups return a
' 1-based position by ID, name or domain, and AcceptedDomain checks whether a domain belongs to
' any organization. The XML property turns the whole set into an Organizations section made of
' each organization's own XML and back again, and setting it replaces the contents. Errors go to
' SystemError, after which lookups give 0 or False.
Option Explicit On

Imports System.Windows.Forms

Public Class colOrganization
    Implements IEnumerable

    Private Collection As New Collection

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = Collection.GetEnumerator
    End Function

    Public Function Add(ByRef ThisItem As clsUserOrganization) As clsUserOrganization
        Try
            Collection.Add(ThisItem, ThisItem.ID)
            Add = ThisItem
        Catch
            SystemError("colOrganization.Add", "")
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

    Default Public ReadOnly Property Item(ByVal Index As Integer) As clsUserOrganization
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As String) As clsUserOrganization
        Get
            Item = Collection.Item(Index)
        End Get
    End Property

    Public Function OrganizationNoFromID(ByVal ID As String) As Integer
        Dim Organization As clsUserOrganization
        Dim OrganizationNo As Integer
        Try
            ID = ID.Trim
            For Each Organization In Collection
                OrganizationNo = OrganizationNo + 1
                ' The ID comparison is exact and case-sensitive, and only the argument is trimmed.
                If Organization.ID = ID Then
                    OrganizationNoFromID = OrganizationNo
                    Exit Function
                End If
            Next

        Catch
            Call SystemError("colOrganization.OrganizationNoFromID", "")
            OrganizationNoFromID = 0
        End Try
    End Function

    Public Function AcceptedDomain(ByVal Domain As String) As Boolean
        Dim Org As clsUserOrganization
        Try
            Domain = Domain.ToLower.Trim
            For Each Org In Collection
                ' A domain is accepted if it equals, ignoring case, either an organization's
                ' Domain or its GetMyDomainName value. Neither stored value is trimmed here,
                ' unlike in OrganizationNoFromDomain. With no match or an empty collection the
                ' result is False.
                If LCase(Org.Domain) = Domain Then
                    AcceptedDomain = True
                    Exit Function
                End If
                If LCase(Org.GetMyDomainName) = Domain Then
                    AcceptedDomain = True
                    Exit Function
                End If
            Next

        Catch
            Call SystemError("colOrganizations.AcceptedDomain", "")
        End Try
    End Function

    Public Function OrganizationNoFromName(ByVal Name As String) As Integer
        Dim Organization As clsUserOrganization
        Dim OrganizationNo As Integer
        Try
            Name = Name.ToLower.Trim
            For Each Organization In Collection
                OrganizationNo = OrganizationNo + 1
                ' Both sides are lower-cased and trimmed, so " Sales " and "sales" match, and 0
                ' means no organization has that name.
                If Organization.Name.ToLower.Trim = Name Then
                    OrganizationNoFromName = OrganizationNo
                    Exit Function
                End If
            Next

        Catch
            Call SystemError("colOrganizations.OrganizationNoFromName", "")
        End Try
    End Function

    Public Function OrganizationNoFromDomain(ByVal Domain As String) As Integer
        Dim Organization As clsUserOrganization
        Dim OrganizationNo As Integer
        Try
            Domain = Domain.ToLower.Trim
            For Each Organization In Collection
                OrganizationNo = OrganizationNo + 1
                If Trim(LCase(Organization.Domain)) = Domain Then
                    OrganizationNoFromDomain = OrganizationNo
                    Exit Function
                End If
            Next

        Catch
            Call SystemError("colOrganizations.OrganizationNoFromDomain", "")
        End Try
    End Function

    Public Property XML() As String
        Get
            Try
                Dim XMLo As New clsXML
                Dim Organization As clsUserOrganization

                XMLo.XMLSectionStart("Organizations")
                For Each Organization In Collection
                    ' Each organization supplies its own XML, placed between the start and end of
                    ' the Organizations section.
                    XMLo.AppendXML((Organization.XML), "")
                Next
                XMLo.XMLSectionEnd("Organizations")
                XML = XMLo.GetXML

            Catch
                Call SystemError("colOrganizations.getXML", "")
                XML = ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                Dim XMLo As New clsXML
                Dim strOrganizations As String = ""
                Dim Organization As clsUserOrganization

                ' Clearing first means the new XML replaces the contents rather than merging with
                ' them. If parsing fails midway, only the organizations read before the error
                ' remain.
                Collection.Clear()
                XMLo.XML = value
                ' The loop relies on each Extract call yielding the next Organization element and
                ' an empty string once none are left. Input with no such element leaves the
                ' collection empty.
                XMLo.Extract(strOrganizations, "Organization", True, False)
                If strOrganizations.Length > 0 Then
                    Do
                        Organization = New clsUserOrganization
                        Organization.XML = strOrganizations
                        ' Two organizations with the same ID make this Add throw, which ends the
                        ' load at that point.
                        Collection.Add(Organization, Organization.ID)

                        XMLo.Extract(strOrganizations, "Organization", True, False)
                    Loop Until strOrganizations.Length = 0
                End If

            Catch
                Call SystemError("colOrganizations.setXML", "")
            End Try
        End Set
    End Property

End Class
