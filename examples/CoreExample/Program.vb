' Example of Core as a library: logs in to the Email2DB server at the address and port of Core's settings
' (WebAccessDNS, WebAccessPort), lists the accounts and their triggers, changes the first trigger's
' description, saves it on the server and reads it back. Start it with run.sh (it lays out the settings).
Module Program
    Function Main(ByVal Args() As String) As Integer
        Return Run(If(Args.Length > 0, Args(0), "admin"), If(Args.Length > 1, Args(1), "admin"))
    End Function

    ' Kept apart: Mono may run Core's type initializer when it compiles a method that touches Core.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function Run(ByVal UserName As String, ByVal Password As String) As Integer
        Core.NoMessageBox = True
        If Not Server.Login(GlobalSettings.WebAccessDNS, UserName, Password) Then
            Console.WriteLine("Login failed: " & Server.HTTPLastError)
            Return 1
        End If
        Console.WriteLine("Logged in to " & Server.ServerURL & " as " & Server.LoggedInUserFullName & " (" & Server.LoggedInOrganization & ")")
        Dim First As clsAccountTrigger = Nothing
        For Each Account As clsAccount In Accounts
            Server.GetAccountTriggers(Account)
            Console.WriteLine("Account " & Account.AccountID & ": " & Account.Name & " (" & Account.Triggers.Count & " triggers)")
            For Each Trigger As clsAccountTrigger In Account.Triggers
                Console.WriteLine("  Trigger " & Trigger.TriggerID & ": " & Trigger.Name & " - " & Trigger.Details)
                If First Is Nothing Then First = Trigger
            Next
        Next
        If First Is Nothing Then Return 0
        First.Details = "Changed by the Core example at " & Now.ToString("yyyy-MM-dd HH:mm:ss")
        If Not First.Save() Then
            Console.WriteLine("Saving the trigger failed: " & Server.HTTPLastError)
            Return 1
        End If
        First.Details = ""
        Server.GetTrigger(First)
        Console.WriteLine("Saved and read back: " & First.Name & " - " & First.Details)
        Return 0
    End Function
End Module
