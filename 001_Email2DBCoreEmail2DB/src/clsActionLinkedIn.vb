''' <summary>
''' Holds the settings of an action that posts a share to LinkedIn: user ID and screen name, the
''' share's title, message, link and image, where the returned result is assigned, and a clsOAUTH2
''' object. The XML property saves and restores these settings with the OAuth2 object's own XML
''' nested inside. ActionDescription shows the share title, and the constructor sets a fresh ID and
''' gives the OAuth2 object this action's class name.
''' </summary>
Public Class clsActionLinkedIn
    Public ID As String
    Public ClassName As String = "LinkedIn"
    Public ClassDesc As String = "Post To LinkedIn"
    Public Enabled As Boolean = True

    Public HasError As Boolean
    Public Condition As String
    Public Result As String

    Public Callback As String
    ''' <summary>
    ''' Created with the instance, so it exists before the constructor sets its ActionName and
    ''' before any XML is loaded into it.
    ''' </summary>
    Public OAuth2 As New clsOAUTH2

    Public UserID As String = ""
    Public ScreenName As String

    Public UserProfileUrl As String
    Public UserProfileImgUrl As String

    Public SharesQuery As String
    Public SharesQueryType As String
    Public ShareMessage As String
    Public ShareTitle As String
    Public ShareUrl As String
    Public ShareImageUrl As String
    Public ShareType As String
    Public ShareReturnAssignTo As String

    Public MailUserId As String
    Public MailSubject As String
    Public MailBody As String


    Public ReturnXml As String
    Public ExtraReturnXml As String


    ''' <summary>
    ''' Only the fields appended below are saved. The mail fields and the query fields are not
    ''' written.
    ''' </summary>
    Private XmlField As String

    Public Property XML() As String
        Get
            'Return the xml
            Try
                Dim oXML As New clsXML

                oXML.Append(ClassName, "Class")
                oXML.Append(ID, "ID")
                oXML.Append(Enabled, "Enabled")

                oXML.Append(UserID, "UserID")
                oXML.Append(ScreenName, "ScreenName")


                oXML.Append(ShareTitle, "ShareTitle")
                oXML.Append(ShareMessage, "ShareMessage")
                oXML.Append(ShareUrl, "ShareUrl")
                oXML.Append(ShareImageUrl, "ShareImageUrl")
                oXML.Append(ShareReturnAssignTo, "ShareReturnAssignTo")

                ' The OAuth2 object's own XML is nested under the OAuth2 tag, so its state is
                ' saved along with this action.
                oXML.AppendXML((OAuth2.XML), "OAuth2")
                oXML.AppendXML(Condition, "Condition")

                Return oXML.GetXML


            Catch ex As Exception
                SystemError(ClassName & ".getXML", "")
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            'Set the xml
            Try
                Dim oXML As New clsXML, s As String = ""
                oXML.XML = Value

                oXML.Extract(ID, "ID")
                oXML.Extract(Enabled, "Enabled")

                oXML.Extract(UserID, "UserID")
                oXML.Extract(ScreenName, "ScreenName")


                oXML.Extract(ShareTitle, "ShareTitle")
                oXML.Extract(ShareMessage, "ShareMessage")
                oXML.Extract(ShareUrl, "ShareUrl")
                oXML.Extract(ShareImageUrl, "ShareImageUrl")
                oXML.Extract(ShareReturnAssignTo, "ShareReturnAssignTo")


                ' The OAuth2 block is read into a local string and handed to OAuth2.XML only when
                ' non-empty; a document without it leaves the existing OAuth2 object, with the
                ' ActionName set in the constructor, unchanged.
                oXML.Extract(s, "OAuth2", True)
                If s.Length > 0 Then OAuth2.XML = s
                ' Condition is read with Extract's third argument True, matching the AppendXML
                ' used when writing it.
                oXML.Extract(Condition, "Condition", True)

            Catch ex As Exception
                SystemError(ClassName & ".getXML", "")
            End Try
        End Set
    End Property

    Public ReadOnly Property ActionDescription() As String
        Get
            ' No separator is added between the description and the title, and an empty title
            ' leaves just the description followed by the closing tag.
            Return Core.MarkupClassDesc(ClassDesc, Condition) & Core.MarkUp(ShareTitle, Core.SyntaxColor.Param1) & "</TextBlock>"
        End Get
    End Property

    Public Sub New()
        Me.ID = Core.UniqueKey()

        ' Field initialisers run before this body, so ClassName already holds "LinkedIn" and
        ' OAuth2 already exists when it is named.
        OAuth2.ActionName = ClassName
    End Sub
End Class
