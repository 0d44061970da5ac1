Imports System.IO

''' <summary>
''' Fills Mono's registry folder (MONO_REGISTRY_PATH, set by test.runsettings) with a fresh copy of the
''' settings that ship with Core (001_Email2DBCoreEmail2DB/settings) before Core is first touched,
''' and keeps message boxes off.
''' </summary>
Public Module TestSettings
    Private Ready As Boolean
    Public RegistryDir As String
    Public DataDir As String
    ''' <summary>Core's last error right after its start-up (Nothing when none).</summary>
    Public StartupError As String

    Public Sub Ensure()
        If Ready Then Return
        Ready = True
        RegistryDir = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        DataDir = Path.Combine(Path.GetDirectoryName(RegistryDir), "data") & "/"
        If Directory.Exists(RegistryDir) Then Directory.Delete(RegistryDir, True)
        If Directory.Exists(DataDir) Then Directory.Delete(DataDir, True)
        CopyRegistry(RegistryDir)
        Directory.CreateDirectory(DataDir)
        QuietCore()
    End Sub

    Public Sub CopyRegistry(ByVal Dir As String)
        Dim Shipped As String = Path.Combine(RepoRoot(), "001_Email2DBCoreEmail2DB", "settings", "registry")
        For Each F As String In Directory.GetFiles(Shipped, "*", SearchOption.AllDirectories)
            Dim Target As String = Path.Combine(Dir, F.Substring(Shipped.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(Target))
            File.WriteAllText(Target, File.ReadAllText(F).Replace("@DATADIR@", DataDir))
        Next
    End Sub

    ' Kept apart: Mono may run Core's type initializer when it compiles a method that touches Core.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub QuietCore()
        StartupError = Core.SystemErrorLast
        Core.NoMessageBox = True
    End Sub

    Public Function RepoRoot() As String
        Dim Dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Dir, "Email2DB.slnx"))
            Dir = Path.GetDirectoryName(Dir.TrimEnd("/"c, "\"c))
        Loop
        Return Dir
    End Function
End Module
