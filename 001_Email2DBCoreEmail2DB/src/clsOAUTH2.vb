''' <summary>
''' OAuth 2 connection settings and token state. They are saved and loaded as XML under the field
''' names.
''' </summary>
Public Class clsOAUTH2

    Public ConsumerKey As String
    Public ConsumerSecret As String
    Public OAuthAccessToken As String
    Public OAuthAccessTokenSecret As String
    Public OAuthAuthenticationToken As String
    Public OAuthRefreshToken As String
    ''' <summary>
    ''' Held as an Integer, while OAuthTokenDate is held as a String, so the two are appended and
    ''' extracted with different value types.
    ''' </summary>
    Public OAuthTokenExpire As Integer
    Public OAuthTokenDate As String
    Public OAuthAuthorizationCode As String
    Public OAuthAuthorizationStateValue As String
    Public OAuthAuthorizationCookies As String
    Public OAuthScope As String
    Public Secure As Boolean
    Public HostLogin As String
    Public HostApi As String
    Public Version As String
    Public Method As String
    Public Algorithm As String
    Public callback As String
    Public ActionName As String
    ''' <summary>
    ''' Starts as OAUTH2.LOG and is written to and read from the XML like the other settings.
    ''' </summary>
    Public DebugLogfile As String = "OAUTH2.LOG"

    ''' <summary>
    ''' The getter and setter together round-trip the fields through XML by tag name, so any field
    ''' added or renamed must be appended in the getter and extracted in the setter under the same
    ''' tag. Secure and ActionName are neither written nor read here, so they do not survive a save
    ''' and load.
    ''' </summary>
    Public Property XML() As String

        Get
            ' A new clsXML is built on each read, so the result always reflects the fields'
            ' current values.
            Try
                Dim x As New clsXML
                ' Secret values use AppendPassword, and the setter reads them back with the
                ' password flag set.
                x.Append(ConsumerKey, NameOf(ConsumerKey)) : x.AppendPassword(ConsumerSecret, NameOf(ConsumerSecret))
                x.Append(OAuthAccessToken, NameOf(OAuthAccessToken)) : x.AppendPassword(OAuthAccessTokenSecret, NameOf(OAuthAccessTokenSecret))
                x.Append(OAuthAuthenticationToken, NameOf(OAuthAuthenticationToken)) : x.Append(OAuthRefreshToken, NameOf(OAuthRefreshToken))
                x.Append(OAuthAuthorizationCode, NameOf(OAuthAuthorizationCode)) : x.Append(OAuthAuthorizationCode, NameOf(OAuthAuthorizationCode))
                x.Append(OAuthScope, NameOf(OAuthScope)) : x.Append(OAuthTokenDate, NameOf(OAuthTokenDate)) : x.Append(OAuthTokenExpire, NameOf(OAuthTokenExpire))
                x.Append(OAuthAuthorizationStateValue, NameOf(OAuthAuthorizationStateValue)) : x.Append(OAuthAuthorizationCookies, NameOf(OAuthAuthorizationCookies))
                x.Append(HostLogin, NameOf(HostLogin)) : x.Append(HostApi, NameOf(HostApi))
                x.Append(Version, NameOf(Version)) : x.Append(Method, NameOf(Method)) : x.Append(Algorithm, NameOf(Algorithm))
                ' The literal "Callback" tag must match the one used in the setter.
                x.Append(callback, "Callback")
                x.Append(DebugLogfile, NameOf(DebugLogfile))
                ' The accumulated elements are returned as the property value.
                Return x.GetXML
            Catch
                ' Any exception is passed to SystemError instead of being rethrown, and the getter
                ' then returns an empty string rather than partial XML.
                SystemError("clsOAUTH2.getXML")
                Return ""
            End Try
        End Get

        Set(ByVal value As String)
            Try
                ' The incoming string is loaded into a fresh clsXML before any Extract call, and
                ' each Extract is given the field together with the tag it was written under.
                Dim x As New clsXML : x.XML = value
                ' The fourth argument True reads the value back as a password, matching
                ' AppendPassword in the getter.
                x.Extract(ConsumerKey, NameOf(ConsumerKey)) : x.Extract(ConsumerSecret, NameOf(ConsumerSecret), , True)
                x.Extract(OAuthAccessToken, NameOf(OAuthAccessToken)) : x.Extract(OAuthAccessTokenSecret, NameOf(OAuthAccessTokenSecret), , True)
                x.Extract(OAuthAuthenticationToken, NameOf(OAuthAuthenticationToken)) : x.Extract(OAuthRefreshToken, NameOf(OAuthRefreshToken))
                x.Extract(OAuthAuthorizationCode, "OauthAuthorizationCode")
                x.Extract(OAuthScope, "OauthScope") : x.Extract(OAuthTokenDate, NameOf(OAuthTokenDate)) : x.Extract(OAuthTokenExpire, NameOf(OAuthTokenExpire))
                x.Extract(OAuthAuthorizationStateValue, NameOf(OAuthAuthorizationStateValue)) : x.Extract(OAuthAuthorizationCookies, NameOf(OAuthAuthorizationCookies))
                x.Extract(HostLogin, NameOf(HostLogin)) : x.Extract(HostApi, NameOf(HostApi))
                x.Extract(Version, NameOf(Version)) : x.Extract(Method, NameOf(Method)) : x.Extract(Algorithm, NameOf(Algorithm))
                x.Extract(callback, "Callback")
                x.Extract(DebugLogfile, NameOf(DebugLogfile))
            Catch
                ' Extraction runs in order, so if a step throws, fields extracted before it keep
                ' their new values and later fields keep their previous ones. The error goes to
                ' SystemError and is not rethrown.
                SystemError("clsOAUTH2.getXML")
            End Try
        End Set
    End Property


End Class
