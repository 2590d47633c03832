' The rules the jobs rest on: sign-in and its cached token, and the cases where a client or staff member is refused.
Public Class RuleTests

    <Fact>
    Public Sub StaleCachedToken_IsRenewedAndCached()
        Dim db = NewClub()
        Dim tok = NewPlatformUser(db, "CL009")
        ' The cached row has the right facility id but a token the platform does not accept, so
        ' the job must sign in again.
        Seed(db, "INSERT INTO wTmp_Centri_MyWellness_SQL (FacilityURL, Token, FacilityID) VALUES ('" & db & "', 'expired', '" & SignIn(db)(1) & "')")

        ' The delete succeeds after the renewal.
        Assert.Equal(0, SoldeRel(db, "3 " & tok))

        Assert.Null(PlatformUser(db, "CL009"))
        ' The cache then holds exactly one row, with a token the platform issued.
        Dim cache = Table(db, "SELECT Token FROM wTmp_Centri_MyWellness WHERE FacilityURL='" & db & "'")
        Assert.Contains(Assert.Single(cache.Rows.Cast(Of DataRow)).Item(0), CType(Facility(db)("tokens"), Object()))
    End Sub

    <Fact>
    Public Sub Start_RefusedWithoutSettingsOrWithOtherCredentials()
        ' A database without platform settings fails at once with -1, which Mono reports as 255.
        Assert.Equal(Failed, SoldeRel(NewDb("sr"), "1 CL010"))

        Dim db = NewClub(pwd:="other")
        SignIn(db)   ' the facility already knows the club under its own password
        AddClient(db, "CL010")
        ' A rejected sign-in fails the start, leaving no user, no stored ID and no cached token.
        Assert.Equal(Failed, SoldeRel(db, "1 CL010"))
        Assert.Equal(0, Facility(db)("users").Count)
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL010'"))
        Assert.Equal(0, Scalar(db, "SELECT Count(*) FROM wTmp_Centri_MyWellness"))
    End Sub

    <Fact>
    Public Sub CreateClient_RefusedForUnsyncedInstructorOrCodeInUse()
        Dim db = NewClub()
        AddStaff(db, "IS2")
        AddClient(db, "CL011", ", Codice_Istruttore", ", 'IS2'")
        ' A create is refused when the client's instructor is not yet on the platform.
        Assert.Equal(Failed, SoldeRel(db, "1 CL011"))
        Assert.Null(PlatformUser(db, "CL011"))

        NewPlatformUser(db, "CL012")
        AddClient(db, "CL012")
        ' An external id already in use refuses the create, stores no ID and leaves the existing
        ' user as the only one.
        Assert.Equal(Failed, SoldeRel(db, "1 CL012"))
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL012'"))
        Assert.Equal(1, Facility(db)("users").Count)
    End Sub

    <Fact>
    Public Sub UpdateClient_UnknownOnPlatform_ClearsItsId()
        Dim db = NewClub()
        AddClient(db, "CL013", ", ID_MyWellness, Data_MyWellness", ", 'deleted-elsewhere', '2024-05-05'")

        ' The update fails for an ID the platform does not know, and both ID_MyWellness and
        ' Data_MyWellness are cleared.
        Assert.Equal(Failed, SoldeRel(db, "2 CL013"))

        Dim row = Table(db, "SELECT ID_MyWellness, Data_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL013'").Rows(0)
        Assert.True(IsDBNull(row(0)) And IsDBNull(row(1)))
    End Sub

    <Fact>
    Public Sub Staff_RefusedWithoutEmailOrBirthDate_ReusedWhenAlreadyOnPlatform()
        Dim db = NewClub()
        AddStaff(db, "IS3", email:=Nothing)
        ' A staff create without an email is refused with -1.
        Assert.Equal(Failed, SoldeRel(db, "1 IS3"))
        AddStaff(db, "IS5")
        Seed(db, "UPDATE Anagrafica_Istruttori SET Data_Nascita=NULL, Data_MyWellness='2024-05-05' WHERE Codice_Istruttore='IS5'")
        Assert.Equal(0, SoldeRel(db, "2 IS5"))   ' an update lacking data is only logged
        Assert.Empty(PlatformStaff(db))

        Dim s = SignIn(db)
        ' An instructor with the same data is created directly on the platform, and job 1 for IS4
        ' must reuse its staffId and update the address instead of adding a second staff member.
        Dim existing = Post(db, "core/facility/" & s(1) & "/createstaffmember", New Dictionary(Of String, Object) From {
            {"role", Instructor}, {"firstName", "Luca"}, {"lastName", "Bianchi"}, {"gender", "M"}, {"dateOfBirth", "1985-03-02"},
            {"email", "luca@example.it"}, {"token", s(0)}})("data")("staffId")
        AddStaff(db, "IS4")
        Assert.Equal(0, SoldeRel(db, "1 IS4"))
        Dim st = Assert.Single(PlatformStaff(db))
        Assert.Equal(existing & "|Via Po 2", st("staffId") & "|" & st("address1"))
        Assert.Equal(existing, Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Istruttori WHERE Codice_Istruttore='IS4'"))
    End Sub

End Class
