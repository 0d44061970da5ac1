''' <summary>
''' Checks when accounts and triggers are due and how users, folders and organisations are looked
''' up, using objects built in memory. Each test first runs TestSettings.Ensure, so Core's settings
''' exist before Core is touched. Organisations go into the shared Core.Organizations list, which
''' grows across tests. Day masks start at Sunday, which is why TodayOff indexes by Weekday minus
''' one.
''' </summary>
Public Class SchedulingTests
    Public Sub New()
        TestSettings.Ensure()
    End Sub

    Private Shared Function TodayOff() As String
        Dim Days As Char() = "YYYYYYY".ToCharArray
        ' Weekday gives 1 for Sunday up to 7 for Saturday, so on a Wednesday (4) index 3 turns N,
        ' giving YYYNYYY.
        Days(Weekday(Today) - 1) = "N"c
        Return New String(Days)
    End Function

    ' An account is due when its interval has passed or a listed time is now, on its days only.
    <Fact>
    Public Sub AccountIsDueByItsSchedule()
        ' The part before the bar gives a five-minute interval and the letters allow every day, so
        ' six minutes since the last check is due and one minute is not.
        Dim Account As New clsAccount With {.Schedule = "05|YYYYYYY", .LastChecked = Now.AddMinutes(-6)}
        Assert.True(Account.CheckNow)
        Assert.Equal(5S, Account.CheckEveryMins)
        Account.LastChecked = Now.AddMinutes(-1)
        Assert.False(Account.CheckNow)

        ' The forced check is due once, and the second call shows that CheckNow clears the flag.
        Account.MustCheckNow = True
        Assert.True(Account.CheckNow)
        Assert.False(Account.CheckNow)

        Account.Schedule = "05|" & TodayOff()
        Account.LastChecked = Now.AddHours(-1)
        Assert.False(Account.CheckNow)

        ' A leading 1 lists HH:mm times. The current minute is listed and the last check was an
        ' hour ago, so it is due until LastChecked is set to now.
        Account.Schedule = "1" & Now.AddMinutes(-5).ToString("HH:mm") & "," & Now.ToString("HH:mm") & "|YYYYYYY"
        Assert.True(Account.CheckNow)
        Account.LastChecked = Now
        Assert.False(Account.CheckNow)

        Account.Schedule = "05"
        Assert.False(Account.CheckNow)
    End Sub

    <Fact>
    Public Sub ScheduleReadsAsText()
        Assert.Equal("Daily At 13:08 17:30 (Mon,Tue,Wed,Thu,Fri)", New clsAccount With {.Schedule = "113:08,17:30|NYYYYYN"}.CheckedEvery)
        Assert.Equal("Every 10 Minutes", New clsAccount With {.Schedule = "", .CheckEveryMins = 10}.CheckedEvery)
    End Sub

    ' A trigger's week of hours: an N at the current hour stops it, on any day of the week.
    <Fact>
    Public Sub TriggerRunsInItsHours()
        ' 168 letters cover 24 hours for each of 7 days, so an all-Y or all-N mask decides the
        ' result whatever hour the test runs.
        Assert.True(New clsAccountTrigger With {.Schedule = ""}.INSchedule)
        Assert.True(New clsAccountTrigger With {.Schedule = New String("Y"c, 168)}.INSchedule)
        Assert.False(New clsAccountTrigger With {.Schedule = New String("N"c, 168)}.INSchedule)
    End Sub

    ' Users log in with the plain or the hashed password; addresses, domains and folders are
    ' found through the organisation's domain.
    <Fact>
    Public Sub UsersFoldersAndOrganisationsAreFound()
        Dim Org As New clsUserOrganization With {.Name = "Acme Ltd", .Domain = "acme.test"}
        Core.Organizations.Add(Org)
        Dim Ann As New clsUser With {.UserName = "ann", .Password = Core.MD5Hash("pw"), .Email = "ann,a.smith@acme.test", .OrganizationID = Org.ID}
        Dim Bob As New clsUser With {.UserName = "bob", .Password = "plain", .Email = "bob", .OrganizationID = Org.ID}
        Dim Users As New colUsers
        Users.Add(Ann)
        Users.Add(Bob)
        Dim Sales As New clsUserFolder With {.Name = "Sales", .Email = "sales;orders@acme.test", .OrganizationID = Org.ID}
        Dim Folders As New colUserFolders
        Folders.Add(Sales)

        ' A stored hash matches either the plain password or the hash itself.
        Assert.Same(Ann, Users.UserFromCredentials("ann", "pw"))
        Assert.Same(Ann, Users.UserFromCredentials("ann", Core.MD5Hash("pw")))
        Assert.Same(Bob, Users.UserFromCredentials("bob", "plain"))
        Assert.Null(Users.UserFromCredentials("ann", "wrong"))
        Assert.Same(Ann, Users.FindUserFromEmail(" A.Smith@ACME.test"))
        Assert.Same(Bob, Users.FindUserFromEmail("bob@acme.test"))
        Assert.Null(Users.FindUserFromEmail("bob@acme.test", Bob.ID))
        Assert.True(Users.AcceptedDomain("ACME.TEST"))
        Assert.Same(Sales, Folders.FindFolderForEmail("sales@acme.test"))
        Assert.Same(Sales, Folders.FindFolderForEmail("orders@acme.test"))
        Assert.Null(Folders.FindFolderForEmail("ann@acme.test"))
        ' The lookup trims and ignores case and returns a 1-based position, so the organisation
        ' just added, being last, has the number Count.
        Assert.Equal(Core.Organizations.Count, Core.Organizations.OrganizationNoFromDomain(" Acme.Test "))
        Assert.Equal(Org.ID, Users.OrganizationIDForUserID(Bob.ID))
        Assert.Equal("Email2DBI_Acme_Ltd", New clsAccount With {.OrganizationID = Org.ID}.InternalDatabaseName)
        Assert.Equal("Email2DBI_Admin", New clsAccount With {.OrganizationID = "none"}.InternalDatabaseName)
    End Sub
End Class
