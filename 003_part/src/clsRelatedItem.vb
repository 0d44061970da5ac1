' Groups one item's name, content type and raw byte content.
Option Strict Off
Imports System.Data.SqlClient
Imports Chilkat

Public Structure clsRelatedItem
    Dim Name As String
    Dim ContentType As String
    ''' <summary>
    ''' Nothing until assigned, like any unset array field.
    ''' </summary>
    Dim Content As Byte()
End Structure
