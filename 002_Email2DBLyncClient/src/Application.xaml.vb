' Writes unhandled dispatcher exceptions of the WPF application to the same error log file the
' bootstrapper uses, and exposes the executing assembly's metadata. The handler formats one
' timestamped entry and passes it to WriteToFile. WriteToFile creates the file or appends to it
' unless the -errlogoff argument is present.
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.IO
Imports System.Windows

Class Application
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        Dim strError As String
        ' Each entry starts with the current UTC time in year/month/day 24-hour form, followed by
        ' the exception's full text including its stack trace.
        strError = Format(Date.UtcNow, "yyyy/MM/dd HH:mm:ss") + " - " + "Exception during runtime: " + e.Exception.ToString
        ' The handler only logs; e.Handled is not set here.
        WriteToFile(strError)
    End Sub

    ''' <summary>
    ''' Scans the arguments for -errlogoff in any letter case and creates the folder if needed. It
    ''' then clears attributes such as read-only on an existing file and appends, or creates a new
    ''' file. Any failure shows a message box instead of propagating.
    ''' </summary>
    Private Sub WriteToFile(errString As String)

        Dim LogFilefolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Seldelio Software\Email2DBLyncClient"
        Dim LogFileName As String = LogFilefolder + "\Email2DBLyncClientErrorLog.log"
        Dim EnableErrorLogging As Boolean = True

        'Check command line arguments for disabling error logging
        Dim CommandLineArgs() As String = Environment.GetCommandLineArgs()
        If CommandLineArgs.Length > 0 Then
            For i As Integer = 0 To UBound(CommandLineArgs)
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
                    System.IO.File.SetAttributes(LogFileName, FileAttributes.Normal)

                    'Open file and write entry
                    Using fs As New FileStream(LogFileName, FileMode.Append, FileAccess.Write)
                        Dim Writer As New StreamWriter(fs)

                        Writer.WriteLine(errString)
                        Writer.Flush()
                        Writer.Close()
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

    Friend ReadOnly Property Info() As AssemblyInfo
        Get
            ' A new AssemblyInfo is built on every read, so values such as title or version come
            ' from the executing assembly's attributes.
            Return New AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property


End Class
