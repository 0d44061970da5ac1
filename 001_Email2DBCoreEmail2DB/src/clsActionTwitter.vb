' Holds the settings for a Twitter action, covering both posting a tweet and reading a feed, and
' converts them to and from XML through clsXML. The OAuth settings are stored as a nested XML
' block inside the action's XML. The setter extracts that block into a local string and hands it
' to the existing OAuth object only if it is non-empty. FeedTypeName and ActionDescription turn
' the stored codes and text into display strings. The constructor must run before either XML
' accessor, because both dereference OAuth.
Imports System.ServiceModel

Public Class clsActionTwitter
  Public ID As String
  Public ClassName As String
  Public ClassDesc As String
  Public Enabled As Boolean
  Public HasError As Boolean
  Public Condition As String
  Public Result As String

  Public OAuth As clsOAUTH
  Public ScreenName As String
  Public UserID As String
  Public Tweet As String
  Public TweetImage As String 'Filename to attach
  Public TweetReturnedAssignTo As String
  Public TweetGeoCode As String


  Public FeedType As Int16
  Public FeedIncludeRetweets As Boolean

  Public FeedQuery As String  'If produced by search
  Public FeedForUser As String
  Public FeedResultType As Int16
  Public FeedGeoCode As String
  Public FeedLastID As String
  Public FeedLastDate As Date
  Public FeedMaxCount As Int16
  Public FeedAddUserInfoToMessage As Boolean
  Public FeedCreateHTML As Boolean


  ''' <summary>
  ''' FeedType values outside 0 to 3 match no Case, so the property returns Nothing.
  ''' </summary>
  Public ReadOnly Property FeedTypeName As String
    Get
      On Error Resume Next
      Select Case FeedType
        Case 0
          FeedTypeName = "My Timeline"
        Case 1
          FeedTypeName = "Mentions " & ScreenName
        Case 2
          FeedTypeName = "Timeline For " & FeedForUser
        Case 3
          FeedTypeName = "Tweets Containing " & FeedQuery
      End Select
    End Get
  End Property


  Public ReadOnly Property ActionDescription As String
    Get
      Dim text As String
      text = MarkupClassDesc(ClassDesc, Condition) & " To " & MarkUp(ScreenName, SyntaxColor.Param1) & " " & MarkUp(Tweet, SyntaxColor.Param2)
      ' The assignment note is appended only when TweetReturnedAssignTo is non-empty.
      text = text & IIf(Len(TweetReturnedAssignTo) > 0, MarkUp(" (Assign Returned XML To " & TweetReturnedAssignTo & ")", SyntaxColor.AssignToColor), "")
      text = text & "</TextBlock>"
      Return text
    End Get
  End Property

  Public Property XML As String
    Get
      Try
        Dim oXML As New clsXML
        oXML.Append(ClassName, "Class")
        oXML.Append(ID, "ID")
        oXML.Append(Enabled, "Enabled")

        oXML.Append(ScreenName, "ScreenName")
        oXML.Append(UserID, "UserID")
        oXML.Append(Tweet, "Tweet")
        oXML.Append(TweetImage, "TweetImage")
        oXML.Append(TweetReturnedAssignTo, "TweetReturnedAssignTo")
        oXML.Append(FeedType, "FeedType")

        ' The tag is spelled "FeedIncludeReTweets" with a capital T in both the getter and the
        ' setter; keep the two spellings identical.
        oXML.Append(FeedIncludeRetweets, "FeedIncludeReTweets")
        oXML.Append(FeedQuery, "FeedQuery")
        oXML.Append(FeedForUser, "FeedForUser")
        oXML.Append(FeedResultType, "FeedResultType")
        oXML.Append(FeedGeoCode, "FeedGeoCode")
        oXML.Append(FeedLastID, "FeedLastID")
        ' FeedLastID and FeedLastDate are saved with the rest of the settings, so whatever values
        ' they hold survive a save and reload.
        oXML.Append(FeedLastDate, "FeedLastDate")
        oXML.Append(FeedMaxCount, "FeedMaxCount")
        oXML.Append(FeedAddUserInfoToMessage, "FeedAddUserInfoToMessage")
        oXML.Append(FeedCreateHTML, "FeedCreateHTML")

        ' OAuth is serialised as nested oXML. It must not be Nothing here, or the getter falls
        ' into the catch and returns an empty string.
        oXML.AppendXML(OAuth.XML, "OAuth")
        oXML.AppendXML(Condition, "Condition")

        Return oXML.GetXML
      Catch ex As Exception
        SystemError(ClassName & ".getXML", "")
        Return ""
      End Try
    End Get
    Set(ByVal Value As String)
      Try
        Dim xml As New clsXML
        ' Receives the raw nested OAuth XML, so the live OAuth object is not touched until the
        ' check below.
        Dim s As String = ""
        xml.XML = Value
        xml.Extract(ID, "ID")
        xml.Extract(Enabled, "Enabled")

        xml.Extract(ScreenName, "ScreenName")
        xml.Extract(UserID, "UserID")
        xml.Extract(Tweet, "Tweet")
        xml.Extract(TweetImage, "TweetImage")
        xml.Extract(TweetReturnedAssignTo, "TweetReturnedAssignTo")
        xml.Extract(FeedType, "FeedType")

        xml.Extract(FeedIncludeRetweets, "FeedIncludeReTweets")
        xml.Extract(FeedQuery, "FeedQuery")
        xml.Extract(FeedForUser, "FeedForUser")
        xml.Extract(FeedResultType, "FeedResultType")
        xml.Extract(FeedGeoCode, "FeedGeoCode")
        xml.Extract(FeedLastID, "FeedLastID")
        xml.Extract(FeedLastDate, "FeedLastDate")
        xml.Extract(FeedMaxCount, "FeedMaxCount")
        xml.Extract(FeedAddUserInfoToMessage, "FeedAddUserInfoToMessage")
        xml.Extract(FeedCreateHTML, "FeedCreateHTML")
        ' The True flag takes the OAuth block as nested XML, matching the AppendXML call in the
        ' getter.
        xml.Extract(s, "OAuth", True)

        xml.Extract(Condition, "Condition", True)
        ' If the OAuth tag is empty or absent, the OAuth object created in the constructor is kept
        ' as it is.
        If s.Length > 0 Then OAuth.XML = s
      Catch ex As Exception
        SystemError(ClassName & ".getXML", "")
      End Try
    End Set
  End Property

  Sub New()
    ClassName = "Twitter"
    ClassDesc = "Post To Twitter"
    ScreenName = ""
    ID = UniqueKey()
    Enabled = True
    ' These defaults give a new feed action up to 100 items, with user information added and HTML
    ' output turned on.
    FeedMaxCount = 100
    FeedCreateHTML = True
    FeedAddUserInfoToMessage = True
    ' Both XML accessors dereference OAuth, so it must exist from construction onward.
    OAuth = New clsOAUTH
  End Sub
End Class
