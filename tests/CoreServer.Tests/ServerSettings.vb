Imports System.IO

' Core's globals are shared: the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out Core's shipped settings (TestSettings, shared with Core.Tests), starts the server stand-in
''' (.ci/services/server.sh) unless it answers already, and logs in once as the stand-in's administrator.
''' </summary>
Public Module ServerSettings
    Private Ready As Boolean

    Public Sub Ensure()
        If Ready Then Return
        Ready = True
        TestSettings.Ensure()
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
        Server.Login("127.0.0.1", "admin", "admin")
    End Sub

End Module
