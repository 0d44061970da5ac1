' Bootstraps the WPF application with Caliburn.Micro and a MEF container. The constructor first
' refuses to run when another process with the same name exists, then calls Initialize, which
' leads Caliburn.Micro to call Configure and later OnStartup. Configure fills the container that
' GetInstance reads, so the root MainViewModel and the shared services are resolved through it.
' Type load failures during startup are written to a log file under the user's roaming application
' data folder, and the application then shuts down.
Imports System.Threading
Imports System.Windows
Imports Caliburn.Micro
Imports System.Reflection
Imports System.IO
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Composition.Primitives
Imports System.Linq
Imports Email2DBLyncClient.ViewModels


Public Class AppBootstrapper
    Inherits BootstrapperBase
    ''' <summary>
    ''' Stays Nothing until Configure runs; GetInstance depends on it being filled first.
    ''' </summary>
    Private m_CompositionContainer As CompositionContainer
    Private objMutex As Mutex

    Public Sub New()
        ' Passing True lets the base class attach to the current WPF Application's startup and
        ' exit events, which is how OnStartup gets called.
        MyBase.New(True)

        Dim appname As String = Assembly.GetExecutingAssembly().GetName().Name
        ' Named after the executing assembly, created without taking initial ownership, and kept
        ' in a field for the life of the bootstrapper.
        objMutex = New Mutex(False, appname)

        Dim p As Process = Process.GetCurrentProcess()
        Dim cProcesses() As Process

        ' The result includes this process too, so a length of 2 means one other copy is already
        ' running.
        cProcesses = System.Diagnostics.Process.GetProcessesByName(p.ProcessName)

        If cProcesses.Length > 1 Then
            MessageBox.Show("Another instance of 'Email2DBLyncClient' is already running!", "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Application.Current.Shutdown()
            ' Returning before Initialize means Configure never runs and the container stays
            ' Nothing.
            Return
        End If

        ' Must come last in the constructor; it triggers Configure, after which GetInstance can
        ' serve requests.
        Initialize()
    End Sub

    Protected Overrides Sub OnStartup(ByVal sender As Object, ByVal e As StartupEventArgs)

        Try
            MyBase.OnStartup(sender, e)
            ' Resolved through GetInstance, so this fails if MainViewModel has no export in the
            ' container built by Configure.
            DisplayRootViewFor(Of MainViewModel)()

        Catch ex As Reflection.ReflectionTypeLoadException

            ' Only ReflectionTypeLoadException is caught here. Each loader exception is written
            ' followed by a blank line, and the assembly binding log is appended when a missing
            ' file reports one.
            Dim sb As New System.Text.StringBuilder
            For Each exSub As Exception In ex.LoaderExceptions
                sb.AppendLine(exSub.ToString())
                Dim exFileNotFound As System.IO.FileNotFoundException = TryCast(exSub, System.IO.FileNotFoundException)
                If exFileNotFound IsNot Nothing Then
                    If Not String.IsNullOrEmpty(exFileNotFound.FusionLog) Then
                        sb.AppendLine("Fusion Log:")
                        sb.AppendLine(exFileNotFound.FusionLog)
                    End If
                End If
                sb.AppendLine()
            Next

            WriteToFile(sb.ToString)
            ' Shuts down after logging, because the root view could not be shown.
            Application.Current.Shutdown()
        End Try
    End Sub

    Protected Overrides Sub Configure()

        ' Each assembly Caliburn.Micro scans gets its own catalog. OfType converts the sequence to
        ' the ComposablePartCatalog type that AggregateCatalog takes.
        m_CompositionContainer =
            New CompositionContainer(
                New AggregateCatalog(
                    AssemblySource.Instance.Select(Function(x As Assembly) New AssemblyCatalog(x)).OfType(Of ComposablePartCatalog)()))

        ' Adds lookup rules so that names under the login and error dialog namespaces are also
        ' looked up in Email2DBLyncClient.Views with the View suffix.
        ViewLocator.AddNamespaceMapping("Email2DBLyncClient.Dialogs.LoginDialog.Views", "Email2DBLyncClient.Views", "View")
        ViewLocator.AddNamespaceMapping("Email2DBLyncClient.Dialogs.ErrorDialog.Views", "Email2DBLyncClient.Views", "View")

        Dim compositionBatch As New CompositionBatch()

        ' A single window manager and a single event aggregator are registered, so every import of
        ' these contracts gets the same instance.
        compositionBatch.AddExportedValue(Of IWindowManager)(New WindowManager())
        compositionBatch.AddExportedValue(Of IEventAggregator)(New EventAggregator())
        ' The container also exports itself, so composed parts can import it.
        compositionBatch.AddExportedValue(m_CompositionContainer)

        ' Applies the whole batch at once; exports are only visible to GetInstance after this
        ' call.
        m_CompositionContainer.Compose(compositionBatch)

    End Sub

    ''' <summary>
    ''' Example: for IWindowManager with an empty key, the contract is the type's full name, which
    ''' matches the WindowManager added in Configure. A key that is supplied takes the place of the
    ''' type. When several exports match, the first is returned; when none match, an exception is
    ''' thrown.
    ''' </summary>
    Protected Overrides Function GetInstance(ByVal serviceType As Type, ByVal key As String) As Object
        Dim contract As String = If(String.IsNullOrEmpty(key), AttributedModelServices.GetContractName(serviceType), key)
        Dim exports As IEnumerable(Of Object) = m_CompositionContainer.GetExportedValues(Of [Object])(contract)

        If exports.Count() > 0 Then
            Return exports.First()
        End If

        Throw New Exception(String.Format("Could not locate any instances of contract {0}.", contract))
    End Function

    ''' <summary>
    ''' Appends to a fixed log file unless logging was turned off on the command line. A failure to
    ''' write is reported in a message box and is not rethrown.
    ''' </summary>
    Private Sub WriteToFile(errString As String)
        Dim LogFilefolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Seldelio Software\Email2DBLyncClient"
        Dim LogFileName As String = LogFilefolder + "\Email2DBLyncClientErrorLog.log"
        Dim EnableErrorLogging As Boolean = True

        'Check command line arguments for disabling error logging
        Dim CommandLineArgs() As String = Environment.GetCommandLineArgs()
        If CommandLineArgs.Length > 0 Then
            For i As Integer = 0 To UBound(CommandLineArgs)
                ' The switch is matched in any letter case and in any position, including element
                ' 0, which holds the program path.
                Select Case CommandLineArgs(i).ToLower
                    Case "-errlogoff"
                        EnableErrorLogging = False
                End Select
            Next
        End If

        'Create the file if it doesn't exist or write to the end of it if it exists
        If EnableErrorLogging Then
            Try

                If Not System.IO.Directory.Exists(LogFilefolder) Then
                    System.IO.Directory.CreateDirectory(LogFilefolder)
                End If

                If System.IO.File.Exists(LogFileName) Then
                    ' Resetting the attributes to Normal clears a read-only flag, so the append
                    ' below does not fail because of it.
                    System.IO.File.SetAttributes(LogFileName, FileAttributes.Normal)

                    'Open file and write entry
                    Using fs As New FileStream(LogFileName, FileMode.Append, FileAccess.Write)
                        Using Writer As New StreamWriter(fs)

                            Writer.WriteLine(errString)
                            Writer.Flush()
                            Writer.Close()
                        End Using
                        fs.Close()
                    End Using
                Else
                    'Create new file and write entry
                    Using Writer As New StreamWriter(LogFileName)
                        Writer.WriteLine(errString)
                        Writer.Flush()
                        Writer.Close()
                    End Using
                End If

            Catch ex As Exception
                MessageBox.Show("Unable to add entry to 'Email2DBLyncClientErrorLog.log'", "Write To Error Log Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
        End If
    End Sub

End Class
