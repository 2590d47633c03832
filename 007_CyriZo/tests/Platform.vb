' Test data for CyriZo: the settings row and mailing rows in a fresh database, and the mailing platform's store
' (stubs/MailChimp.Net) in a file of its own, named to the program through MAILCHIMP_STORE_FILE.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Platform

    Public Const ApiKey As String = "k-0a1b2c3d-us7"
    Public Const Audience As String = "aud0000001"

    ''' <summary>A database with the platform key (stored encoded, as the program keeps it) and the sender.</summary>
    Public Function NewMailingDb() As String
        Dim db = NewDb("cyrizo")
        Exec(db, "INSERT INTO Impostazioni_Funzionamento (MailChimpAPIKey, EMail_Indirizzo_Mittente, EMail_Nome_Mittente) VALUES ('" &
                 AldelixMailing.EncryptString_ACCESS(10, ApiKey).Replace("'", "''") & "', 'news@palestra.it', 'Palestra Aldelix')")
        Return db
    End Function

    ''' <summary>One row of wTmp_Mailing: "code|name|surname|email", for task 7, communication 3 unless told.</summary>
    Public Sub AddMailing(db As String, row As String, Optional task As Integer = 7, Optional conferma As Integer = 0, Optional audienceId As String = Audience)
        Dim f = row.Split("|"c)
        Exec(db, "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Nome, Cognome, Email, Oggetto_Messaggio, ID_Modello, ID_Audience, Conferma, ID_Task, Cd_Comunicazione) " &
                 "VALUES ('" & f(0) & "', '" & f(1) & "', '" & f(2) & "', '" & f(3) & "', 'Offerte di dicembre', 11, '" & audienceId & "', " & conferma & ", " & task & ", 3)")
    End Sub

    Public Function Conferma(db As String, email As String) As Integer
        Return CInt(Scalar(db, "SELECT Conferma FROM wTmp_Mailing WHERE Email='" & email & "'"))
    End Function

    ''' <summary>A store with the key, the audience "Clienti" (FNAME, LNAME, CDTOMMYS unless told), the given members ("email|Status|CDTOMMYS"),
    ''' user template 11 and the given campaigns; the program's runs read and change it.</summary>
    Public Function NewStore(members As String(), Optional campaigns As JArray = Nothing, Optional codeField As Boolean = True) As String
        Dim ms As New JArray
        For Each m In members
            Dim f = m.Split("|"c)
            ms.Add(New JObject(New JProperty("EmailAddress", f(0)), New JProperty("Status", f(1)),
                               New JProperty("MergeFields", New JObject(New JProperty("FNAME", "N"), New JProperty("LNAME", "C"), New JProperty("CDTOMMYS", f(2))))))
        Next
        Dim fields As New JArray From {Field(1, "FNAME"), Field(2, "LNAME")}
        If codeField Then fields.Add(Field(3, "CDTOMMYS"))
        Dim store As New JObject(
            New JProperty("ApiKey", ApiKey),
            New JProperty("Lists", New JArray(New JObject(New JProperty("Id", Audience), New JProperty("Name", "Clienti"),
                                                          New JProperty("MergeFields", fields), New JProperty("Members", ms)))),
            New JProperty("Templates", New JArray(New JObject(New JProperty("Id", 11), New JProperty("Name", "Newsletter"), New JProperty("Type", "User")),
                                                  New JObject(New JProperty("Id", 12), New JProperty("Name", "Base"), New JProperty("Type", "Base")))),
            New JProperty("Campaigns", If(campaigns, New JArray)))
        Dim p = Path.Combine(Path.GetTempPath(), "cyrizo_" & Guid.NewGuid().ToString("N").Substring(0, 8), "store.json")
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, store.ToString())
        Environment.SetEnvironmentVariable("MAILCHIMP_STORE_FILE", p)
        Return p
    End Function

    Private Function Field(id As Integer, tag As String) As JObject
        Return New JObject(New JProperty("MergeId", id), New JProperty("Tag", tag), New JProperty("Name", tag), New JProperty("Type", "text"))
    End Function

    ''' <summary>A campaign entry of the store: title, status, and for a sent one its recipients.</summary>
    Public Function Campaign(id As String, title As String, status As String, Optional sentTo As String() = Nothing) As JObject
        Return New JObject(
            New JProperty("Campaign", New JObject(New JProperty("Id", id), New JProperty("Type", "Regular"), New JProperty("Status", status),
                New JProperty("CreateTime", Now.AddDays(-1)),
                New JProperty("SendTime", If(status = "sent", CType(Now.AddDays(-1), Object), Nothing)),
                New JProperty("Settings", New JObject(New JProperty("Title", title), New JProperty("SubjectLine", "Oggetto " & title), New JProperty("TemplateId", 11))),
                New JProperty("Recipients", New JObject(New JProperty("ListId", Audience))))),
            New JProperty("SentTo", New JArray(If(sentTo, New String() {}))),
            New JProperty("Activity", New JArray(If(sentTo, New String() {}).Select(Function(e) New JObject(New JProperty("EmailAddress", e), New JProperty("Activity", New JArray(New JObject(New JProperty("Action", "Open")))))))))
    End Function

    Public Function Store(p As String) As JObject
        Return JObject.Parse(File.ReadAllText(p))
    End Function

    Public Function Member(store As JObject, email As String) As JToken
        Return store("Lists")(0)("Members").FirstOrDefault(Function(m) m("EmailAddress").ToString() = email)
    End Function

    ''' <summary>Runs CyriZo.exe on the database with the other arguments; returns the exit code.</summary>
    Public Function CyriZo(db As String, args As String) As Integer
        Return Run(Exe("007_CyriZo", "CyriZo"), """" & ConnStr(db) & ";Persist Security Info=True"" " & args)
    End Function

End Module
