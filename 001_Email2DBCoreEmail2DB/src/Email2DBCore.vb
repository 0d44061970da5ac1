' Two action settings classes each turn their public fields into an XML string through clsXML and
' read them back from one. The XML getter appends each field under a fixed tag, and the setter
' extracts the same tags, so a tag renamed on one side must be renamed on the other. On any
' exception, SystemError is called with the class name plus getXML or setXML, and the getter
' returns an empty string.
Option Explicit On

Imports System.Net.Mail

Public Class clsActionWebDav

    Public ID As String

    Public ClassName As String
    Public ClassDesc As String

    Public Enabled As Boolean

    Public Condition As String

    Public AuthScheme As Short
    Public AuthToken As String
    Public Username As String
    Public Password As String
    Public PostData As String
    Public PostFile As String
    Public ResourceURL As String
    Public PropertyNames As String
    Public PropertyValues As String

    Public ReadOnly Property ActionDescription As String
        Get

            Dim msg As String

            ' Joins the class description, marked up with the condition, to the resource URL,
            ' which is marked up as the first parameter colour.
            msg = MarkupClassDesc(ClassDesc, Condition) & " To " & MarkUp(ResourceURL, SyntaxColor.Param1, False)

            ' The closing TextBlock tag is appended here, after the markup built above.
            msg &= "</TextBlock>"

            Return msg

        End Get
    End Property

    Public Property XML As String
        Get
            Try

                Dim x As clsXML

                x = New clsXML

                ' The Class tag is written but the setter never extracts it, so ClassName always
                ' comes from the constructor.
                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")

                x.Append(AuthScheme, "AuthScheme")
                x.Append(AuthToken, "AuthToken")
                x.Append(Username, "UserName")
                ' Password is the only field written with AppendPassword and read back with the
                ' last Extract flag set to True, so these two calls must stay paired.
                x.AppendPassword(Password, "Password")
                x.Append(PostData, "PostData")
                x.Append(PostFile, "PostFile")
                x.Append(ResourceURL, "ResourceURL")
                x.Append(PropertyNames, "PropertyNames")
                x.Append(PropertyValues, "PropertyValues")

                ' Condition is appended as nested XML, and the setter reads it with the third
                ' Extract flag set to True to match.
                x.AppendXML(Condition, "Condition")

                Return x.GetXML


            Catch ex As Exception
                ' The caller gets an empty string instead of the exception.
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try


        End Get
        Set(value As String)
            Try

                Dim x As New clsXML

                ' If an extract fails part-way, the fields read before the failure keep their new
                ' values and the rest keep their old ones.
                x.XML = value

                x.Extract(ID, "ID", False, False)
                x.Extract(Enabled, "Enabled", False, False)

                x.Extract(AuthScheme, "AuthScheme", False, False)
                x.Extract(AuthToken, "AuthToken", False, False)

                x.Extract(Username, "UserName", False, False)
                x.Extract(Password, "Password", False, True)
                x.Extract(PostData, "PostData", False, False)
                x.Extract(PostFile, "PostFile", False, False)
                x.Extract(ResourceURL, "ResourceURL", False, False)
                x.Extract(PropertyNames, "PropertyNames", False, False)
                x.Extract(PropertyValues, "PropertyValues", False, False)

                x.Extract(Condition, "Condition", True, False)

            Catch ex As Exception
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property

    Public Sub New()
        ClassName = "WEBDAV"
        ClassDesc = "Update WebDav Resource"
        ' Each new WebDav action gets its own key from UniqueKey.
        ID = UniqueKey()
        Enabled = True
    End Sub

End Class

Public Class clsDropbox

    Public ID As String

    Public ClassName As String
    Public ClassDesc As String

    Public Enabled As Boolean

    Public HasError As Boolean
    Public Condition As String

    Public Result As String

    Public OAuth As clsOAUTH

    Public AccountName As String

    Public Property XML As String
        Get
            Try

                Dim x As clsXML

                x = New clsXML

                x.Append(ClassName, "Class")
                x.Append(ID, "ID")
                x.Append(Enabled, "Enabled")

                x.Append(AccountName, "AccountName")
                ' The nested OAuth object serialises itself, so OAuth must not be Nothing here.
                x.AppendXML((OAuth.XML), "OAuth")

                x.AppendXML(Condition, "Condition")


                Return x.GetXML


            Catch ex As Exception
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try


        End Get
        Set(value As String)
            Try

                Dim x As New clsXML

                Dim OAuthStr As String = ""

                x.XML = value

                x.Extract(ID, "ID", False, False)
                x.Extract(Enabled, "Enabled", False, False)

                x.Extract(AccountName, "AccountName", False, False)
                x.Extract(OAuthStr, "OAuth", True, False)
                x.Extract(Condition, "Condition", True, False)

                ' When the OAuth tag is missing or empty, the existing OAuth settings are left as
                ' they are.
                If (OAuthStr.Length > 0) Then OAuth.XML = OAuthStr


            Catch ex As Exception
                SystemError(ClassName & ".setXML", "")
            End Try
        End Set
    End Property


    Public Sub New()
        ClassName = "Dropbox"
        ClassDesc = "Upload to Dropbox"
        AccountName = ""
        ' Unlike the WebDav action, ID starts empty rather than with a UniqueKey value.
        ID = ""
        Enabled = True
        ' OAuth is created here so that the XML getter and setter can use it without a null check.
        OAuth = New clsOAUTH
    End Sub

End Class
