Imports System.IO
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartupTests
    Public Sub New()
        TestSettings.Ensure()
    End Sub

    <Fact>
    Public Sub StartsQuietlyWithRegistrySettingsAndATrial()
        ' TestSettings captures Core's last error right after its first start, so Nothing means
        ' the copied registry settings loaded without an error.
        Assert.Null(TestSettings.StartupError)
        ' The data path comes from the copied registry, where TestSettings filled in DataDir,
        ' which already ends in a slash.
        Assert.Equal(TestSettings.DataDir & "\", Core.DDFPath)
        Assert.Equal("127.0.0.1", Core.GlobalSettings.WebAccessDNS)
        Assert.Equal(8005S, Core.GlobalSettings.WebAccessPort)
        ' On this first start with the copied registry, Core begins an evaluation at level 3 that
        ' expires 30 days from today.
        Assert.True(Core.MyLicence.EvaluationVersion)
        Assert.False(Core.MyLicence.EvaluationExpired)
        Assert.Equal(3S, Core.MyLicence.Level)
        Assert.Equal(Today.AddDays(30), Core.MyLicence.EvaluationExpires)
    End Sub

    ' The key is opened by the same name as clsLicence does, so Mono serves the same (not yet
    ' flushed) key.
    Private Const LicenceKey As String = "SOFTWARE\\LICENSES\123-198920-19924"

    <Fact>
    Public Sub FirstStartStoresTheTrialMarkerAndLaterStartsReadItBack()
        Dim Marker As String = Registry.LocalMachine.OpenSubKey(LicenceKey).GetValue("V3", "").ToString
        Assert.NotEqual("", Marker)

        ' A second licence object reads back the stored marker rather than starting another trial,
        ' so its expiry matches and the marker is unchanged.
        Dim Later As New clsLicence
        Assert.True(Later.EvaluationVersion)
        Assert.False(Later.EvaluationExpired)
        Assert.Equal(Core.MyLicence.EvaluationExpires, Later.EvaluationExpires)
        Assert.Equal(10S, Later.MaxNodes)
        Assert.Equal(Marker, Registry.LocalMachine.OpenSubKey(LicenceKey).GetValue("V3", "").ToString)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("ABCDE-FGHIJ-KLMNO-PQRST-UVWXY1")>
    <InlineData("not a serial")>
    Public Sub NoSerialValidates(Serial As String)
        Assert.False(Core.MyLicence.ValidSerialNumber(Serial))
    End Sub

    <Fact>
    Public Sub ErrorsAreLoggedBesideTheExecutable()
        ' The GUID makes the text unique, so the search below finds exactly one log file even if
        ' older logs remain.
        Dim Mark As String = "probe " & Guid.NewGuid.ToString
        Core.SystemError("StartupTests", Mark)
        Assert.EndsWith(Mark & " FROM StartupTests", Core.SystemErrorLast)
        Assert.Single(Directory.GetFiles(Path.GetDirectoryName(Application.ExecutablePath), "SystemError_*.log").Where(Function(F) File.ReadAllText(F).Contains(Mark)))
    End Sub

    ' A start-up error (here: the licence key is missing) is logged, not shown in a modal box
    ' before the caller could set NoMessageBox; afterwards message boxes are on again.
    <Fact>
    Public Sub StartUpErrorsAreOnlyLogged()
        ' This builds a separate registry copy without the licenses folder, so the licence key is
        ' missing.
        Dim RegDir As String = Path.Combine(Path.GetTempPath(), "email2db-core-tests", "nolicence")
        If Directory.Exists(RegDir) Then Directory.Delete(RegDir, True)
        TestSettings.CopyRegistry(RegDir)
        Directory.Delete(Path.Combine(RegDir, "LocalMachine", "software", "licenses"), True)

        Dim OldPath As String = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        ' A new AppDomain has its own statics, so Core starts again there, and the copied setup
        ' keeps assembly loading the same.
        Dim Domain As AppDomain = AppDomain.CreateDomain("nolicence", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", RegDir)
            ' StartupProbe derives from MarshalByRefObject, so this returns a proxy and Start runs
            ' inside the new domain.
            Dim Probe As StartupProbe = Domain.CreateInstanceAndUnwrap(GetType(StartupProbe).Assembly.FullName, GetType(StartupProbe).FullName)
            Dim Result() As String = Probe.Start()
            ' The error comes from Globals.GetSerials, and NoMessageBox reads False after
            ' start-up.
            Assert.EndsWith("FROM Globals.GetSerials", Result(0))
            Assert.Equal("False", Result(1))
        Finally
            ' The old value is restored so later tests use the shared registry copy again.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", OldPath)
            AppDomain.Unload(Domain)
        End Try
    End Sub
End Class

Public Class StartupProbe
    Inherits MarshalByRefObject

    ''' <summary>
    ''' NoInlining keeps the reference to Core inside Start, so Core is started only when Start runs
    ''' in the probe's domain.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Function Start() As String()
        Return New String() {Core.SystemErrorLast, Core.NoMessageBox.ToString}
    End Function
End Class
