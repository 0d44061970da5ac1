''' <summary>
''' Holds OAuth consumer and access-token settings and converts them to and from XML through clsXML.
''' The getter appends each field under its own name, writing both secrets through AppendPassword.
''' The setter extracts the same names, passing an extra True flag for the two secrets to match.
''' NameOf makes each field name the XML element name, so renaming a field stops previously saved
''' XML from loading into it. On error, the getter returns an empty string, and the setter keeps
''' whatever fields it had already read.
''' </summary>
Public Class clsOAUTH

    Public ConsumerKey As String
    Public ConsumerSecret As String
    Public OAuthAccessToken As String
    Public OAuthAccessTokenSecret As String
    Public Secure As Boolean
    Public Host As String
    Public Version As String
    Public Method As String
    Public Algorithm As String
    Public DebugLogfile As String = "OAUTH.LOG"

    Public Property XML() As String

        Get
            Try
                Dim x As New clsXML
                x.Append(ConsumerKey, NameOf(ConsumerKey)) : x.AppendPassword(ConsumerSecret, NameOf(ConsumerSecret))
                x.Append(OAuthAccessToken, NameOf(OAuthAccessToken)) : x.AppendPassword(OAuthAccessTokenSecret, NameOf(OAuthAccessTokenSecret))
                x.Append(Host, NameOf(Host)) : x.Append(Version, NameOf(Version))
                x.Append(Method, NameOf(Method)) : x.Append(Algorithm, NameOf(Algorithm))
                x.Append(DebugLogfile, NameOf(DebugLogfile))
                Return x.GetXML
            Catch
                SystemError("clsOAuth.getXML")
                Return ""
            End Try
        End Get

        Set(ByVal value As String)
            Try
                Dim x As New clsXML : x.XML = value
                x.Extract(ConsumerKey, NameOf(ConsumerKey)) : x.Extract(ConsumerSecret, NameOf(ConsumerSecret), , True)
                x.Extract(OAuthAccessToken, NameOf(OAuthAccessToken)) : x.Extract(OAuthAccessTokenSecret, NameOf(OAuthAccessTokenSecret), , True)
                x.Extract(Host, NameOf(Host)) : x.Extract(Version, NameOf(Version))
                x.Extract(Method, NameOf(Method)) : x.Extract(Algorithm, NameOf(Algorithm))
                x.Extract(DebugLogfile, NameOf(DebugLogfile))
            Catch
                SystemError("clsOAuth.getXML")
            End Try
        End Set
    End Property

End Class
