' One test per job of SoldeRel.exe: a fresh club database, a run with the job's arguments, then the rows and the
' platform stand-in's state it left.
Public Class JobTests

    <Fact>
    Public Sub CreateClient_SendsProfilePhotoAndMembership()
        ' Job 1 creates a client on the platform, sending the profile, the photo and the
        ' membership built from its enrolments.
        Dim db = NewClub()
        ' The extra columns give a photo path, a note and a pending-change date, and a successful
        ' create must clear that date.
        AddClient(db, "CL001", ", Foto, Note_I, Data_MyWellness", ", '" & Photo() & "', 'Allergica', '2024-05-05'")
        ' The expired earlier enrolment only sets memberSince, to its start, and the current one
        ' gives startOn and expiresOn.
        Enrol(db, "CL001", "AB1", True, "2020-01-01", "2020-12-31", "2020-12-31")
        Enrol(db, "CL001", "AB1", False, "2024-01-10", "2099-12-31")
        ' Group 7 is tied to subscription AB1 through Tipologia 4, and its name goes into the
        ' membership description lowercased, with underscores, a leading # and a trailing space,
        ' so 'Gold Plan' becomes '#gold_plan '.
        Seed(db, "INSERT INTO Tabella_Gruppi_MyWellness (Cd_Gruppo, DesGruppo) VALUES (7, 'Gold Plan')",
                 "INSERT INTO Gestione_Gruppi_MyWellness (Cd_Gruppo, Tipologia, Codice) VALUES (7, 4, 'AB1')")

        ' SoldeRel prepends the server and database, so "1 CL001" is the job number and then the
        ' client code.
        Assert.Equal(0, SoldeRel(db, "1 CL001"))

        Dim u = PlatformUser(db, "CL001")
        Assert.Equal("Anna|Rossi|1990-05-04|F|anna@example.it|Via Roma 1|Bologna|3331234567|Allergica",
                     String.Join("|", u("firstName"), u("lastName"), u("dateOfBirth"), u("gender"), u("email"), u("address1"), u("city"), u("mobilePhoneNumber"), u("notes")))
        ' The first two bytes, FF D8, are the JPEG start marker, so the PNG file is sent as JPEG.
        Assert.Equal("FF-D8", BitConverter.ToString(Convert.FromBase64String(u("pictureContent")), 0, 2))
        Dim m = u("membership")
        Assert.Equal("Subscribe|2024-01-10|2099-12-31|2020-01-01|#gold_plan ",
                     String.Join("|", m("operation"), m("startOn"), m("expiresOn"), m("memberSince"), m("description")))
        Dim row = Table(db, "SELECT ID_MyWellness, Data_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL001'").Rows(0)
        ' The platform's permanent token becomes the client's ID_MyWellness, and Data_MyWellness
        ' goes back to DBNull.
        Assert.Equal(u("permanentToken"), row(0))
        Assert.IsType(Of DBNull)(row(1))
        ' the sign-in is cached for the facility
        Assert.Contains(Scalar(db, "SELECT Token FROM wTmp_Centri_MyWellness WHERE FacilityURL='" & db & "'"), CType(Facility(db)("tokens"), Object()))
    End Sub

    <Fact>
    Public Sub CreateClient_WithoutBirthDateOrEnrolmentEnd_SendsNeither()
        ' The client has no birth date, and its enrolment has no Data_Fine.
        Dim db = NewClub()
        AddClient(db, "CL005")
        Seed(db, "UPDATE Anagrafica_Clienti SET Data_Nascita=NULL WHERE Codice_Cliente='CL005'",
                 "INSERT INTO Gestione_Iscrizioni (Codice_Iscrizione, Codice_Cliente, Codice_Abbonamento, Scaduta, Data_Inizio, Data_Fine) VALUES ('I5', 'CL005', 'AB1', 0, '2024-01-10', NULL)")

        Assert.Equal(0, SoldeRel(db, "1 CL005"))

        Assert.Null(PlatformUser(db, "CL005")("dateOfBirth"))
        Dim m = PlatformUser(db, "CL005")("membership")
        ' expiresOn comes out empty because String.Join turns a null into an empty string, so the
        ' end date must not be sent at all.
        Assert.Equal("Subscribe|2024-01-10|", String.Join("|", m("operation"), m("startOn"), m("expiresOn")))
    End Sub

    <Fact>
    Public Sub UpdateClient_SendsPhotoAndEndsMembership()
        Dim db = NewClub()
        ' NewPlatformUser first makes the client a platform member, and its token goes into
        ' ID_MyWellness, so job 2 updates this user rather than creating one.
        AddClient(db, "CL002", ", Foto, ID_MyWellness, Data_MyWellness", ", '" & Photo() & "', '" & NewPlatformUser(db, "CL002", member:=True) & "', '2024-05-05'")
        ' The only enrolment is expired, and its Data_Scadenza is later than Data_Fine. The update
        ' must unsubscribe and use Data_Scadenza as expiresOn.
        Enrol(db, "CL002", "AB1", True, "2023-01-01", "2023-12-31", "2024-03-31")

        Assert.Equal(0, SoldeRel(db, "2 CL002"))

        Dim u = PlatformUser(db, "CL002")
        Assert.Equal("anna@example.it|Via Roma 1|Bologna", String.Join("|", u("email"), u("address1"), u("city")))
        Assert.Equal("FF-D8", BitConverter.ToString(Convert.FromBase64String(u("pictureContent")), 0, 2))
        ' The membership ends as UnSubscribe with active False, and its expiry is the enrolment's
        ' Data_Scadenza.
        Assert.Equal("UnSubscribe|False|2024-03-31", String.Join("|", u("membership")("operation"), u("membership")("active"), u("membership")("expiresOn")))
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT Data_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL002'"))
    End Sub

    <Fact>
    Public Sub CreateInstructor_BecomesPlatformStaff_ThenUpdatedByItsId()
        Dim db = NewClub()
        ' The IS prefix makes AddStaff write an instructor row.
        AddStaff(db, "IS1")
        Seed(db, "UPDATE Anagrafica_Istruttori SET Data_MyWellness='2024-05-05'")

        Assert.Equal(0, SoldeRel(db, "1 IS1"))

        Dim s = Assert.Single(PlatformStaff(db))
        ' role carries the Instructor constant, sex 1 becomes gender M, and the city code is
        ' resolved to its description.
        Assert.Equal(Instructor & "|Luca|Bianchi|1985-03-02|M|luca@example.it|Via Po 2|Bologna|40121|3337654321",
                     String.Join("|", s("role"), s("firstName"), s("lastName"), s("dateOfBirth"), s("gender"), s("email"), s("address1"), s("city"), s("zipCode"), s("mobilePhoneNumber")))
        Dim row = Table(db, "SELECT ID_MyWellness, Data_MyWellness FROM Anagrafica_Istruttori WHERE Codice_Istruttore='IS1'").Rows(0)
        ' The platform's staffId is stored back as ID_MyWellness.
        Assert.Equal(s("staffId"), row(0))
        Assert.IsType(Of DBNull)(row(1))

        ' a pending change goes to the stored ID, also one the staff list does not match as written
        Seed(db, "UPDATE Anagrafica_Istruttori SET ID_MyWellness=UPPER(ID_MyWellness), Indirizzo='Via Po 3', Data_MyWellness='2024-05-06'")
        ' Job 2 must reach the staff member through the uppercased stored ID and update it, rather
        ' than creating a second one that Assert.Single would reject.
        Assert.Equal(0, SoldeRel(db, "2 IS1"))
        Assert.Equal("Via Po 3", Assert.Single(PlatformStaff(db))("address1"))
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT Data_MyWellness FROM Anagrafica_Istruttori WHERE Codice_Istruttore='IS1'"))
    End Sub

    <Fact>
    Public Sub Chain_ConsultantPerFacility_ThenClientSyncedInEach()
        ' These two databases only supply names, which serve as the two facility URLs of chain
        ' mode.
        Dim fa = NewDb("fa"), fb = NewDb("fb")
        Dim db = NewClub(facilities:={fa, fb})
        AddStaff(db, "CO1")

        ' Job 2 on a consultant that no facility holds yet creates it in each facility and records
        ' one Gestione_MyWellness row per centre, with Tipologia 2.
        Assert.Equal(0, SoldeRel(db, "2 CO1"))

        Dim sa = CStr(Assert.Single(PlatformStaff(fa))("staffId")), sb = CStr(Assert.Single(PlatformStaff(fb))("staffId"))
        Assert.Equal(Consultant, PlatformStaff(fa)(0)("role"))
        ' Each row reads Cd_Centro|Tipologia|ID, so centre 1 maps to the first facility's staffId
        ' and centre 2 to the second's.
        Assert.Equal({"1|2|" & sa, "2|2|" & sb},
                     Table(db, "SELECT Cd_Centro, Tipologia, ID_MyWellness FROM Gestione_MyWellness WHERE Codice='CO1' ORDER BY Cd_Centro").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))

        AddClient(db, "CL003", ", Codice_Consulente", ", 'CO1'")
        ' In each facility the client's consultant is assigned under that facility's own staffId.
        Assert.Equal(0, SoldeRel(db, "1 CL003"))

        For Each f In {fa, fb}
            Dim a = Assert.Single(CType(PlatformUser(f, "CL003")("assignedStaffs"), Object()))
            Assert.Equal(If(f = fa, sa, sb) & "|" & Consultant, a("staffId") & "|" & a("roleId"))
        Next
        ' The stored ID is the second facility's token, and the steps below show that this single
        ' value still reaches the client in both facilities.
        Assert.Equal(PlatformUser(fb, "CL003")("permanentToken"), Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL003'"))

        ' the one permanent token reaches the client in each facility: check-ins at centres 1 and 2, an update, a delete
        Seed(db, "INSERT INTO wTmp_MyWellness (Codice_Cliente, Ora_Presenza, Cd_Centro, Selezionato) VALUES ('CL003', '2024-06-01 18:30:00', 1, 0)",
                 "INSERT INTO wTmp_MyWellness (Codice_Cliente, Ora_Presenza, Cd_Centro, Selezionato) VALUES ('CL003', '2024-06-01 19:00:00', 2, 0)",
                 "UPDATE Anagrafica_Clienti SET Note_I='Allergica', Data_MyWellness='2024-05-05' WHERE Codice_Cliente='CL003'")
        ' Job 6 sends each pending check-in to the facility mapped to its Cd_Centro and empties
        ' wTmp_MyWellness once all of them succeed.
        Assert.Equal(0, SoldeRel(db, "6"))
        Assert.Equal(0, SoldeRel(db, "2 CL003"))
        Assert.Equal(0, Scalar(db, "SELECT Count(*) FROM wTmp_MyWellness"))
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT Data_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL003'"))
        For Each f In {fa, fb}
            ' Each facility receives only the visit from its own centre, told apart by the time.
            Assert.Contains(If(f = fa, " 18:30:00 ", " 19:00:00 "), CStr(Assert.Single(CType(Facility(f)("visits"), Object()))("visitDate")))
            Assert.Equal("Allergica", PlatformUser(f, "CL003")("notes"))
        Next
        ' Job 3 is given the stored ID as the permanent token and removes the client from both
        ' facilities.
        Assert.Equal(0, SoldeRel(db, "3 " & Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL003'")))
        Assert.True(PlatformUser(fa, "CL003") Is Nothing And PlatformUser(fb, "CL003") Is Nothing)
    End Sub

    <Fact>
    Public Sub Chain_CheckInOfClientMissingFromFirstFacility_IsLoggedAndTheOthersGo()
        ' In the first facility only CL015 exists, while the second holds both clients, and each
        ' stored ID is the second facility's token.
        Dim fs = NewDb("fs"), fn = NewDb("fn")
        Dim db = NewClub(facilities:={fs, fn})
        AddClient(db, "CL014", ", ID_MyWellness", ", '" & NewPlatformUser(fn, "CL014") & "'")   ' on the platform in N only
        ' This user exists only so that CL015 is also in the first facility, and its token there
        ' is discarded.
        NewPlatformUser(fs, "CL015")
        AddClient(db, "CL015", ", ID_MyWellness", ", '" & NewPlatformUser(fn, "CL015") & "'")
        Seed(db, "INSERT INTO wTmp_MyWellness (Codice_Cliente, Ora_Presenza, Cd_Centro, Selezionato) VALUES ('CL014', '2024-06-01 17:00:00', 1, 0)",
                 "INSERT INTO wTmp_MyWellness (Codice_Cliente, Ora_Presenza, Cd_Centro, Selezionato) VALUES ('CL015', '2024-06-01 18:30:00', 1, 0)",
                 "INSERT INTO wTmp_MyWellness (Codice_Cliente, Ora_Presenza, Cd_Centro, Selezionato) VALUES ('CL015', '2024-06-01 19:00:00', 2, 0)")
        ' The log sits beside the executable and grows across runs, so only text after its current
        ' length is read.
        Dim log = Path.Combine(Path.GetDirectoryName(Exe("002_SoldeRel", "SoldeRel")), "SoldeRel.log")
        Dim seen = If(File.Exists(log), File.ReadAllText(log).Length, 0)

        ' A failed check-in does not fail the job, and the exit code stays 0.
        Assert.Equal(0, SoldeRel(db, "6"))

        ' Only the CL014 row stays queued, and the rows that were sent are removed.
        Assert.Equal("CL014", Assert.Single(Table(db, "SELECT Codice_Cliente FROM wTmp_MyWellness").Rows.Cast(Of DataRow))(0))
        For Each f In {fs, fn}
            ' CL015's two check-ins reach the first and second facility by centre, even though its
            ' stored token came from the second.
            Assert.Equal("CL015", Assert.Single(CType(Facility(f)("visits"), Object()))("externalId"))
        Next
        ' Lines are cut after " del cliente ", which is 13 characters, and then sorted, so the
        ' order of logging does not matter. The failed check-in ends with the platform's
        ' UserNotFound error.
        Dim lines = File.ReadAllText(log).Substring(seen).Split({vbCrLf}, StringSplitOptions.None).Where(Function(l) l.Contains(" del cliente CL01"))
        Assert.Equal({"CL014 non riuscita. - UserNotFound", "CL015. - ", "CL015. - "}, lines.Select(Function(l) l.Substring(l.IndexOf(" del cliente ") + 13)).OrderBy(Function(l) l))
    End Sub

    <Fact>
    Public Sub DeleteClient_ByPermanentToken()
        Dim db = NewClub()
        ' Job 3 takes the permanent token itself as its argument.
        Dim tok = NewPlatformUser(db, "CL004")

        Assert.Equal(0, SoldeRel(db, "3 " & tok))

        Assert.Null(PlatformUser(db, "CL004"))
    End Sub

    <Fact>
    Public Sub FullAlignment_StaffThenClients()
        ' Job 4 aligns staff and clients in one run, so the instructor created here must already
        ' have a staffId when CLA is assigned to it.
        Dim db = NewClub()
        AddStaff(db, "IS1")
        ' CLA is already a platform member, with a pending change and the instructor IS1.
        AddClient(db, "CLA", ", Codice_Istruttore, ID_MyWellness, Data_MyWellness", ", 'IS1', '" & NewPlatformUser(db, "CLA", member:=True) & "', '2024-05-05'")
        Enrol(db, "CLA", "AB1", False, "2024-02-01", "2099-01-31")
        AddClient(db, "CLB")
        Enrol(db, "CLB", "AB1", False, "2024-02-01", "2099-01-31")
        AddClient(db, "CLC")
        ' Subscription AB2 has MyWellness 0, so CLC must not be created and keeps a null ID.
        Enrol(db, "CLC", "AB2", False, "2024-02-01", "2099-01-31")

        Assert.Equal(0, SoldeRel(db, "4"))

        Dim staffId = CStr(Assert.Single(PlatformStaff(db))("staffId"))
        Assert.Equal(staffId, Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Istruttori WHERE Codice_Istruttore='IS1'"))
        Dim ua = PlatformUser(db, "CLA")
        Dim a = Assert.Single(CType(ua("assignedStaffs"), Object()))
        Assert.Equal(staffId & "|" & Instructor, a("staffId") & "|" & a("roleId"))
        ' An existing member gets the operation Update with the current enrolment's dates.
        Assert.Equal("Update|2024-02-01|2099-01-31", String.Join("|", ua("membership")("operation"), ua("membership")("startOn"), ua("membership")("expiresOn")))
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT Data_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CLA'"))
        ' CLB, enrolled in AB1 but not yet on the platform, is created and gets its token stored.
        Assert.Equal(PlatformUser(db, "CLB")("permanentToken"), Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CLB'"))
        Assert.Null(PlatformUser(db, "CLC"))
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CLC'"))
    End Sub

    <Fact>
    Public Sub CheckIns_SentAsVisits()
        Dim db = NewClub()
        ' CL006 is on the platform, while CL007 has no ID_MyWellness.
        AddClient(db, "CL006", ", ID_MyWellness", ", '" & NewPlatformUser(db, "CL006") & "'")
        AddClient(db, "CL007")
        Seed(db, "INSERT INTO wTmp_MyWellness (Codice_Cliente, Ora_Presenza, Cd_Centro, Selezionato) VALUES ('CL006', '2024-06-01 18:30:00', 1, 0)",
                 "INSERT INTO wTmp_MyWellness (Codice_Cliente, Ora_Presenza, Cd_Centro, Selezionato) VALUES ('CL007', '2024-06-01 19:00:00', 1, 0)")

        Assert.Equal(0, SoldeRel(db, "6"))

        Dim v = Assert.Single(CType(Facility(db)("visits"), Object()))
        Assert.Equal("CL006", v("externalId"))
        ' visitDate carries today's date with the time of Ora_Presenza, and the stored date part
        ' is not used.
        Assert.StartsWith(Date.Now.ToString("yyyy-MM-dd") & " 18:30:00 ", CStr(v("visitDate")))
        ' the row of a client not on the platform stays, flagged
        Assert.Equal("CL007|1", String.Join("|", Table(db, "SELECT Codice_Cliente, Selezionato FROM wTmp_MyWellness").Rows.Cast(Of DataRow).Single().ItemArray))
    End Sub

    <Fact>
    Public Sub BulkDelete_InChainMode()
        Dim f = NewDb("fc")
        ' Chain mode with a single facility, mapped to centre 1.
        Dim db = NewClub(facilities:={f})
        Dim tok = NewPlatformUser(f, "CL008")
        ' The MyWellness table lists tokens to delete: one is on the facility, and one is unknown
        ' to it.
        Seed(db, "INSERT INTO MyWellness (ID_MyWellness, Eliminato) VALUES ('" & tok & "', 0)",
                 "INSERT INTO MyWellness (ID_MyWellness, Eliminato) VALUES ('not-on-platform', 0)")

        SoldeRel(db, "7")

        Assert.Null(PlatformUser(f, "CL008"))
        ' Eliminato becomes 1 only for the token the platform deleted, and the unknown one stays
        ' 0.
        Assert.Equal(1, Scalar(db, "SELECT Eliminato FROM MyWellness WHERE ID_MyWellness='" & tok & "'"))
        Assert.Equal(0, Scalar(db, "SELECT Eliminato FROM MyWellness WHERE ID_MyWellness='not-on-platform'"))
    End Sub

End Class
