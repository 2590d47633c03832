' The unattended send: CyriZo.exe "<connection>" 1 <ID_Task> <Cd_Comunicazione>, then the marks in wTmp_Mailing, the
' exit code and what the mailing platform's store holds.
Public Class UnattendedTests

    ''' <summary>
    ''' The unattended run for task 7, communication 3 is expected to exit with 2 after sending.
    ''' Rows of another task and a row with a malformed address must stay unmarked.
    ''' </summary>
    <Fact>
    Public Sub UnattendedSend_ImportsSegmentsSendsAndExits2()
        Dim db = NewMailingDb()
        AddMailing(db, "C001|Mario|Rossi|mario@rossi.it")
        AddMailing(db, "C002|Anna|Bianchi|anna@bianchi.it")
        AddMailing(db, "C009|Altro|Task|altro@task.it", task:=8)
        AddMailing(db, "C010|Email|Errata|errata@")
        ' Automatic titles carry a twelve-digit stamp whose first six digits are the date in
        ' yyMMdd. The run must delete the campaign dated seven days back and keep the one dated
        ' six days back.
        Dim old = "CAMPTMP_" & Format(Today.AddDays(-7), "yyMMdd") & "101010_AUTOCOM"
        Dim recent = "CAMPTMP_" & Format(Today.AddDays(-6), "yyMMdd") & "101010_AUTOCOM"
        ' The audience lacks the CDTOMMYS field and Anna is Archived. The run therefore has to add
        ' the field and bring her back to Subscribed with code C002.
        Dim p = NewStore({"anna@bianchi.it|Archived|C002"}, New JArray(Campaign("old0000001", old, "sent", {"x@y.it"}), Campaign("new0000001", recent, "sent")), codeField:=False)

        Assert.Equal(2, CyriZo(db, "1 7 3"))

        ' In order: both task-7 rows with valid addresses are marked 1, the task-8 row is left at
        ' 0, and "errata@" is left at 0.
        Assert.Equal({1, 1, 0, 0}, {Conferma(db, "mario@rossi.it"), Conferma(db, "anna@bianchi.it"), Conferma(db, "altro@task.it"), Conferma(db, "errata@")})
        Dim s = Store(p)
        Assert.Equal("Subscribed|Mario|Rossi|C001", String.Join("|", Member(s, "mario@rossi.it")("Status"), Member(s, "mario@rossi.it")("MergeFields")("FNAME"), Member(s, "mario@rossi.it")("MergeFields")("LNAME"), Member(s, "mario@rossi.it")("MergeFields")("CDTOMMYS")))
        Assert.Equal("Subscribed|C002", Member(s, "anna@bianchi.it")("Status").ToString() & "|" & Member(s, "anna@bianchi.it")("MergeFields")("CDTOMMYS").ToString())
        ' A row of another task never reaches the audience.
        Assert.Null(Member(s, "altro@task.it"))
        ' the old automatic campaign is gone, the recent one stays, the new one is sent to the segment of the two rows
        Dim sent = s("Campaigns").Single(Function(c) c("Campaign")("Id").ToString() <> "new0000001")
        ' "new0000001" is the six-day-old campaign, which must survive. The other remaining
        ' campaign is therefore the one this run made.
        Assert.Contains(s("Campaigns"), Function(c) c("Campaign")("Id").ToString() = "new0000001")
        Assert.Matches("^CAMPTMP_\d{12}_AUTOCOM$", sent("Campaign")("Settings")("Title").ToString())
        Assert.Equal("sent|Offerte di dicembre|Palestra Aldelix|news@palestra.it|11", String.Join("|", sent("Campaign")("Status"), sent("Campaign")("Settings")("SubjectLine"), sent("Campaign")("Settings")("FromName"), sent("Campaign")("Settings")("ReplyTo"), sent("Campaign")("Settings")("TemplateId")))
        Assert.Equal({"anna@bianchi.it", "mario@rossi.it"}, sent("SentTo").Select(Function(x) x.ToString()).OrderBy(Function(x) x))
        ' The sent campaign targets a saved segment, found through the id in its recipients, and
        ' that segment holds exactly the two imported members.
        Dim seg = s("Lists")(0)("Segments").Single(Function(x) x("Id").ToString() = sent("Campaign")("Recipients")("SegmentOptions")("SavedSegmentId").ToString())
        Assert.StartsWith("CAMPTMP_SEGM", seg("Name").ToString())
        Assert.Equal(2, seg("Members").Count())
    End Sub

    <Fact>
    Public Sub UnattendedSend_UnmarksFailedRows_AndSendsToTheNewAddressOfAMovedCode()
        Dim db = NewMailingDb()
        AddMailing(db, "C003|Luca|Verdi|luca@verdi.it")
        AddMailing(db, "C004|Sara|Neri|nuovo@neri.it")
        ' Code C003 belongs to an unsubscribed member, and code C004 sits on an older address than
        ' the one in the row.
        Dim p = NewStore({"luca@verdi.it|Unsubscribed|C003", "vecchio@neri.it|Subscribed|C004"})

        Assert.Equal(2, CyriZo(db, "1 7 3"))

        ' The row of the unsubscribed member is unmarked, while the row whose code moved to a new
        ' address is marked.
        Assert.Equal({0, 1}, {Conferma(db, "luca@verdi.it"), Conferma(db, "nuovo@neri.it")})
        Dim s = Store(p)
        Assert.Equal("Unsubscribed", Member(s, "luca@verdi.it")("Status").ToString())
        ' The old holder of C004 is expected to be Archived, with its code wrapped in # so that
        ' only the new address carries C004.
        Assert.Equal("Archived|#C004#", Member(s, "vecchio@neri.it")("Status").ToString() & "|" & Member(s, "vecchio@neri.it")("MergeFields")("CDTOMMYS").ToString())
        Assert.Equal("Subscribed|C004", Member(s, "nuovo@neri.it")("Status").ToString() & "|" & Member(s, "nuovo@neri.it")("MergeFields")("CDTOMMYS").ToString())
        ' Only the new address receives the campaign; the unsubscribed member is left out.
        Assert.Equal({"nuovo@neri.it"}, s("Campaigns").Single()("SentTo").Select(Function(x) x.ToString()))
    End Sub

    <Fact>
    Public Sub UnattendedSend_Fails1_AndUnmarksEveryRow_OnUnknownAudienceOrNoRows()
        Dim db = NewMailingDb()
        ' Both rows start marked, and the first names an audience the store doesn't have.
        AddMailing(db, "C001|Mario|Rossi|mario@rossi.it", conferma:=1, audienceId:="nessuna")
        AddMailing(db, "C009|Altro|Task|altro@task.it", task:=8, conferma:=1)
        Dim p = NewStore({})

        ' The run fails with 1 and clears the marks across the whole table, even on the task-8
        ' row, and no campaign is made.
        Assert.Equal(1, CyriZo(db, "1 7 3"))
        Assert.Equal({0, 0}, {Conferma(db, "mario@rossi.it"), Conferma(db, "altro@task.it")})
        Assert.Empty(Store(p)("Campaigns"))

        ' Marks are set back to 1 so that the second run's effect is visible.
        Exec(db, "UPDATE wTmp_Mailing_SQL SET Conferma=1")
        ' Task 99 has no rows, yet the run still exits with 1 and clears the marks.
        Assert.Equal(1, CyriZo(db, "1 99 3"))
        Assert.Equal(0, Conferma(db, "altro@task.it"))
    End Sub

End Class
