Imports System.IO

' Core's globals are shared: the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Fills Mono's registry folder (MONO_REGISTRY_PATH, set by test.runsettings) with Core's shipped settings before Core
''' is first touched, starts the server stand-in (.ci/services/server.sh) unless it answers already, and logs in once
''' as the stand-in's administrator.
''' </summary>
Public Module ServerSettings
    Private Ready As Boolean

    Public Sub Ensure()
        If Ready Then Return
        Ready = True
        Dim RegistryDir As String = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        Dim DataDir As String = Path.Combine(Path.GetDirectoryName(RegistryDir), "data") & "/"
        If Directory.Exists(RegistryDir) Then Directory.Delete(RegistryDir, True)
        If Directory.Exists(DataDir) Then Directory.Delete(DataDir, True)
        Dim Shipped As String = Path.Combine(RepoRoot(), "001_Email2DBCoreEmail2DB", "settings", "registry")
        For Each F As String In Directory.GetFiles(Shipped, "*", SearchOption.AllDirectories)
            Dim Target As String = Path.Combine(RegistryDir, F.Substring(Shipped.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(Target))
            File.WriteAllText(Target, File.ReadAllText(F).Replace("@DATADIR@", DataDir))
        Next
        Directory.CreateDirectory(DataDir)
        If Not Answers() Then
            Dim P As Process = Process.Start(New ProcessStartInfo("bash", Path.Combine(RepoRoot(), ".ci", "services", "server.sh") & " start") With {.UseShellExecute = False})
            P.WaitForExit()
        End If
        LogIn()
    End Sub

    Private Function Answers() As Boolean
        Try
            Using C As New Net.Sockets.TcpClient("127.0.0.1", 8005)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    ' Kept apart: Mono may run Core's type initializer when it compiles a method that touches Core.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub LogIn()
        Core.NoMessageBox = True
        Server.Login("127.0.0.1", "admin", "admin")
    End Sub

    Public Function RepoRoot() As String
        Dim Dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Dir, "Email2DB.slnx"))
            Dir = Path.GetDirectoryName(Dir.TrimEnd("/"c, "\"c))
        Loop
        Return Dir
    End Function
End Module
