' Email2DB server stand-in. The Email2DB server program (the one that processes mail) is not in this
' repository; this small replacement answers the HTTPS pages that Core (clsServerConnection, clsAccount,
' clsAccountTrigger, clsMessageStoreView) and the web application call, on 127.0.0.1 at the port of
' Core's WebAccessPort setting. It is built on Core: requests are parsed by clsUserClient, users are
' checked by colUsers.UserFromCredentials, and organisations, users, folders, accounts, triggers, snippets
' and global settings are kept in Core's own collections and answered with their own XML. Messages given
' to process are kept in memory for the message-store pages. Its licence page answers as an unregistered
' (evaluation) installation; it makes no key.
' Start: MONO_REGISTRY_PATH=<registry laid out by make-registry.sh> mono Email2DBServer.exe DATADIR
' (DATADIR keeps the certificate it makes with openssl: DATADIR/cert/ca.pem is the CA a client may trust).
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Module Program
    Public DataDir As String
    Private ReadOnly Gate As New Object

    Sub Main(ByVal Args() As String)
        DataDir = Path.GetFullPath(If(Args.Length > 0, Args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")))
        Directory.CreateDirectory(DataDir)
        Dim Cert As X509Certificate2 = MakeCertificate(Path.Combine(DataDir, "cert"))
        Dim Port As Integer = StartCore()
        Pages.LoadSeed(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "seed.xml"))
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("Email2DB server stand-in listening on https://127.0.0.1:" & Port & "/ (data: " & DataDir & ")")
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Serve(Client, Cert))
        Loop
    End Sub

    ' Kept apart: Mono may run Core's type initializer when it compiles a method that touches Core.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function StartCore() As Integer
        Core.NoMessageBox = True
        Return GlobalSettings.WebAccessPort
    End Function

    ''' <summary>A test CA and a certificate for 127.0.0.1 signed by it, made once with openssl.</summary>
    Private Function MakeCertificate(ByVal Dir As String) As X509Certificate2
        Dim Pfx As String = Path.Combine(Dir, "server.pfx")
        If Not File.Exists(Pfx) Then
            Directory.CreateDirectory(Dir)
            File.WriteAllText(Path.Combine(Dir, "server.ext"), "subjectAltName=IP:127.0.0.1,DNS:127.0.0.1,DNS:localhost" & vbLf &
                              "basicConstraints=CA:FALSE" & vbLf & "extendedKeyUsage=serverAuth" & vbLf)
            For Each Cmd As String In {
                "req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.pem -days 3650 -subj /CN=Email2DB-stand-in-test-CA",
                "req -newkey rsa:2048 -nodes -keyout server.key -out server.csr -subj /CN=127.0.0.1",
                "x509 -req -in server.csr -CA ca.pem -CAkey ca.key -CAcreateserial -out server.pem -days 825 -extfile server.ext",
                "pkcs12 -export -out server.pfx -inkey server.key -in server.pem -certfile ca.pem -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass:stand-in"}
                Dim P As New Process
                P.StartInfo = New ProcessStartInfo("openssl", Cmd) With {.WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardError = True}
                P.Start()
                P.StandardError.ReadToEnd()
                P.WaitForExit()
                If P.ExitCode <> 0 Then Throw New Exception("openssl " & Cmd & " failed")
            Next
        End If
        Return New X509Certificate2(Pfx, "stand-in")
    End Function

    ''' <summary>One request per connection: TLS, a minimal HTTP/1.1 read, the page, the reply.</summary>
    Private Sub Serve(ByVal Tcp As TcpClient, ByVal Cert As X509Certificate2)
        Try
            Tcp.ReceiveTimeout = 30000
            Using Tcp
              Using Tls As New SslStream(Tcp.GetStream())
                Tls.AuthenticateAsServer(Cert, False, System.Security.Authentication.SslProtocols.Tls12, False)
                Dim Head As String = ReadHead(Tls)
                Dim Lines() As String = Head.Split({vbCrLf}, StringSplitOptions.None)
                Dim First() As String = Lines(0).Split(" "c)
                Dim C As New clsUserClient
                C.HTTPMethod = First(0).ToUpper
                C.HTTPVersion = If(First.Length > 2, First(2), "HTTP/1.0")
                C.Headers = Head
                C.UserAgent = ""
                C.PostData = ""
                Dim Target As String = First(1)
                Dim Q As Integer = Target.IndexOf("?"c)
                C.Path = If(Q < 0, Target, Target.Substring(0, Q))
                C.Query = If(Q < 0, "", Target.Substring(Q + 1))
                Dim Name As String = C.Path.Substring(C.Path.LastIndexOf("/"c) + 1).ToLower
                C.Page = If(Name.Contains("."), Name.Substring(0, Name.LastIndexOf("."c)), Name)
                C.EXT = If(Name.Contains("."), Name.Substring(Name.LastIndexOf("."c) + 1), "")
                Dim ExpectContinue As Boolean
                For Each L As String In Lines.Skip(1)
                    Dim Colon As Integer = L.IndexOf(":"c)
                    If Colon <= 0 Then Continue For
                    Dim Value As String = L.Substring(Colon + 1).Trim
                    Select Case L.Substring(0, Colon).Trim.ToLower
                        Case "user-agent" : C.UserAgent = Value
                        Case "host" : C.Host = Value
                        Case "content-length" : C.ContentLength = CInt(Value)
                        Case "expect" : ExpectContinue = Value.ToLower = "100-continue"
                    End Select
                Next
                C.RemoteHost = CType(Tcp.Client.RemoteEndPoint, IPEndPoint).Address.ToString
                If C.ContentLength > 0 Then
                    If ExpectContinue Then Write(Tls, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    Dim Body(C.ContentLength - 1) As Byte, Got As Integer
                    Do While Got < Body.Length
                        Dim N As Integer = Tls.Read(Body, Got, Body.Length - Got)
                        If N <= 0 Then Exit Do
                        Got += N
                    Loop
                    C.PostData = Encoding.UTF8.GetString(Body, 0, Got)
                End If
                Dim Status As Integer = 200, Reply As String
                SyncLock Gate
                    Reply = Pages.Answer(C, Status)
                End SyncLock
                Dim Bytes() As Byte = Encoding.UTF8.GetBytes(Reply)
                Write(Tls, "HTTP/1.1 " & Status & " " & If(Status = 200, "OK", If(Status = 404, "Not Found", "Forbidden")) & vbCrLf &
                      "Content-Type: " & If(C.EXT = "xml" AndAlso Reply.StartsWith("<"), "text/xml", "text/plain") & "; charset=utf-8" & vbCrLf &
                      "Content-Length: " & Bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Tls.Write(Bytes, 0, Bytes.Length)
                Tls.Flush()
              End Using
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("Request failed: " & ex.Message)
        End Try
    End Sub

    Private Function ReadHead(ByVal S As Stream) As String
        Dim Buf As New List(Of Byte)
        Do
            Dim B As Integer = S.ReadByte()
            If B < 0 Then Exit Do
            Buf.Add(CByte(B))
            Dim N As Integer = Buf.Count
            If N >= 4 AndAlso Buf(N - 4) = 13 AndAlso Buf(N - 3) = 10 AndAlso Buf(N - 2) = 13 AndAlso Buf(N - 1) = 10 Then Exit Do
        Loop
        Return Encoding.UTF8.GetString(Buf.ToArray).TrimEnd(vbCr, vbLf)
    End Function

    Private Sub Write(ByVal S As Stream, ByVal Text As String)
        Dim B() As Byte = Encoding.ASCII.GetBytes(Text)
        S.Write(B, 0, B.Length)
    End Sub
End Module
