Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail

Partial Public Class clsWebClass

    ''' <summary>
    ''' Builds one XML CLIENTE document for the code in Cliente. It holds the person's name and
    ''' email, the centre's phone and email, the contacts of the assigned staff, a set of
    ''' client-only status flags and counters, the list of centres, and finally ESITO and ERRMSG.
    ''' The first two characters of Cliente choose the registry table. Only the "CL" prefix gets
    ''' staff contacts and the status section; other prefixes get the same tags left empty, so the
    ''' element layout stays fixed for whoever reads the XML.
    ''' </summary>
    Public Function Carica_Nominativo(ByRef Cliente As String) As String
        Dim RS As SqlDataReader

        Const NomeFunzione As String = "Carica_Nominativo"

        Dim TelCentro As Object
        Dim EMailCentro As Object
        Dim EMailCo As Object
        Dim CellCo As Object
        Dim EMailIs As Object
        Dim CellIs As Object
        Dim EMailFi As Object
        Dim CellFi As Object
        Dim EMailEt As Object
        Dim CellEt As Object
        Dim EMailMe As Object
        Dim CellMe As Object
        Dim PayPal As Object

        Dim StrSql As String
        Dim LenCliente As String
        Dim MyCount As Object
        Dim MyCont As Object
        Dim DataOdierna As Date
        Dim SiTrovato As Integer

        Dim XMLRet As String

        ' XMLRet grows by string concatenation throughout. The root opened here is closed only in
        ' the Finally block, so every exit path returns a closed CLIENTE element, including a
        ' failure halfway through.
        XMLRet = "<CLIENTE>"
        Try

            ' cnGlob is not local to this method. It is opened here only when it is not already
            ' open, and the Finally block closes it whenever it is open, so each call ends with
            ' the connection closed.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK and MsgErrore also live outside this method and are reset on each call.
            ' Their values end up in the ESITO and ERRMSG tags written in Finally.
            TuttoOK = 1
            MyCount = 0
            MyCont = 0
            ' SiTrovato becomes 1 only in the "CL" case. Later it decides whether the client-only
            ' flags are queried or written empty.
            SiTrovato = 0
            MsgErrore = Nothing

            ' DataOdierna is the day bound for every date filter below: unread messages, bookings,
            ' videos, documents and partner offers all compare against it.
            DataOdierna = Format(Today(), "dd/MM/yyyy")

            StrSql = "SELECT Telefono, EMail FROM Impostazioni_Palestra"

            ' The centre settings are read first so they can be copied into the found record. Only
            ' the first row is used; with no row, TelCentro and EMailCentro stay Nothing.
            RS = GetReaderFromSQL(StrSql, Nothing, 30)

            If RS.HasRows = True Then

                Do While RS.Read
                    TelCentro = RS("Telefono")
                    EMailCentro = RS("EMail")
                    Exit Do
                Loop

            End If

            RS.Close()

            ' The prefix decides the source table. For example, "CL0042" gives "CL" and the client
            ' query, and "IS17" gives "IS" and the instructors table; an empty or unknown prefix
            ' falls to Case Else.
            LenCliente = Left(Cliente, 2)

            Select Case LenCliente
                Case "CL"
                    SiTrovato = 1

                    ' The LEFT JOINs keep the client row even when a consultant, instructor,
                    ' physiotherapist, beautician or doctor code matches no registry row. Those
                    ' contact columns then come back NULL.
                    StrSql = "SELECT TOP 1 Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Anagrafica_Clienti.EMail, " &
                             " Anagrafica_Consulenti.Cellulare AS Cellulare_CO, Anagrafica_Consulenti.EMail AS EMail_CO, " &
                             " Anagrafica_Istruttori.Cellulare AS Cellulare_IS, Anagrafica_Istruttori.EMail AS EMail_IS, " &
                             " Anagrafica_Fisioterapisti.Cellulare AS Cellulare_FI, Anagrafica_Fisioterapisti.EMail AS EMail_FI, " &
                             " Anagrafica_Estetisti.Cellulare AS Cellulare_ET, Anagrafica_Estetisti.EMail AS EMail_ET, " &
                             " Anagrafica_Medici.Cellulare AS Cellulare_ME, Anagrafica_Medici.EMail AS EMail_ME " &
                             " FROM Anagrafica_Clienti LEFT JOIN Anagrafica_Consulenti ON Anagrafica_Clienti.Codice_Consulente=Anagrafica_Consulenti.Codice_Consulente " &
                             " LEFT JOIN Anagrafica_Istruttori ON Anagrafica_Clienti.Codice_Istruttore=Anagrafica_Istruttori.Codice_Istruttore " &
                             " LEFT JOIN Anagrafica_Fisioterapisti ON Anagrafica_Clienti.Codice_Fisioterapista=Anagrafica_Fisioterapisti.Codice_Fisioterapista " &
                             " LEFT JOIN Anagrafica_Estetisti ON Anagrafica_Clienti.Codice_Estetista=Anagrafica_Estetisti.Codice_Estetista " &
                             " LEFT JOIN Anagrafica_Medici ON Anagrafica_Clienti.Codice_Medico=Anagrafica_Medici.Codice_Medico " &
                             " WHERE Anagrafica_Clienti.Codice_Cliente=" & CChrQ(Cliente)
                ' The staff and operator cases select NULL under the same aliases as the client
                ' query. That way the single reading loop below can read every column by name,
                ' whatever the table.
                Case "CO"
                    StrSql = "SELECT TOP 1 Anagrafica_Consulenti.Cognome, Anagrafica_Consulenti.Nome, Anagrafica_Consulenti.EMail, " &
                             " Null AS Cellulare_CO, Null AS EMail_CO, " &
                             " Null AS Cellulare_IS, Null AS EMail_IS, " &
                             " Null AS Cellulare_FI, Null AS EMail_FI, " &
                             " Null AS Cellulare_ET, Null AS EMail_ET, " &
                             " Null AS Cellulare_ME, Null AS EMail_ME " &
                             " FROM Anagrafica_Consulenti " &
                             " WHERE Anagrafica_Consulenti.Codice_Consulente=" & CChrQ(Cliente)
                Case "IS"
                    StrSql = "SELECT TOP 1 Anagrafica_Istruttori.Cognome, Anagrafica_Istruttori.Nome, Anagrafica_Istruttori.EMail, " &
                             " Null AS Cellulare_CO, Null AS EMail_CO, " &
                             " Null AS Cellulare_IS, Null AS EMail_IS, " &
                             " Null AS Cellulare_FI, Null AS EMail_FI, " &
                             " Null AS Cellulare_ET, Null AS EMail_ET, " &
                             " Null AS Cellulare_ME, Null AS EMail_ME " &
                             " FROM Anagrafica_Istruttori " &
                             " WHERE Anagrafica_Istruttori.Codice_Istruttore=" & CChrQ(Cliente)
                Case "ME"
                    StrSql = "SELECT TOP 1 Anagrafica_Medici.Cognome, Anagrafica_Medici.Nome, Anagrafica_Medici.EMail, " &
                             " Null AS Cellulare_CO, Null AS EMail_CO, " &
                             " Null AS Cellulare_IS, Null AS EMail_IS, " &
                             " Null AS Cellulare_FI, Null AS EMail_FI, " &
                             " Null AS Cellulare_ET, Null AS EMail_ET, " &
                             " Null AS Cellulare_ME, Null AS EMail_ME " &
                             " FROM Anagrafica_Medici " &
                             " WHERE Anagrafica_Medici.Codice_Medico=" & CChrQ(Cliente)
                Case "FI"
                    StrSql = "SELECT TOP 1 Anagrafica_Fisioterapisti.Cognome, Anagrafica_Fisioterapisti.Nome, Anagrafica_Fisioterapisti.EMail, " &
                             " Null AS Cellulare_CO, Null AS EMail_CO, " &
                             " Null AS Cellulare_IS, Null AS EMail_IS, " &
                             " Null AS Cellulare_FI, Null AS EMail_FI, " &
                             " Null AS Cellulare_ET, Null AS EMail_ET, " &
                             " Null AS Cellulare_ME, Null AS EMail_ME " &
                             " FROM Anagrafica_Fisioterapisti " &
                             " WHERE Anagrafica_Fisioterapisti.Codice_Fisioterapista=" & CChrQ(Cliente)
                Case "ET"
                    StrSql = "SELECT TOP 1 Anagrafica_Estetisti.Cognome, Anagrafica_Estetisti.Nome, Anagrafica_Estetisti.EMail, " &
                             " Null AS Cellulare_CO, Null AS EMail_CO, " &
                             " Null AS Cellulare_IS, Null AS EMail_IS, " &
                             " Null AS Cellulare_FI, Null AS EMail_FI, " &
                             " Null AS Cellulare_ET, Null AS EMail_ET, " &
                             " Null AS Cellulare_ME, Null AS EMail_ME " &
                             " FROM Anagrafica_Estetisti " &
                             " WHERE Anagrafica_Estetisti.Codice_Estetista=" & CChrQ(Cliente)
                Case "OP"
                    StrSql = "SELECT TOP 1 Anagrafica_Operatori.Cognome, Anagrafica_Operatori.Nome, Anagrafica_Operatori.EMail, " &
                             " Null AS Cellulare_CO, Null AS EMail_CO, " &
                             " Null AS Cellulare_IS, Null AS EMail_IS, " &
                             " Null AS Cellulare_FI, Null AS EMail_FI, " &
                             " Null AS Cellulare_ET, Null AS EMail_ET, " &
                             " Null AS Cellulare_ME, Null AS EMail_ME " &
                             " FROM Anagrafica_Operatori " &
                             " WHERE Anagrafica_Operatori.Codice_Operatore=" & CChrQ(Cliente)
                ' This query can never return rows, so an unknown prefix takes the same not-found
                ' path as a missing code and gets the "NOMINATIVO SCONOSCIUTO!" message.
                Case Else
                    StrSql = "SELECT 1 WHERE 1=0"
            End Select

            RS = GetReaderFromSQL(StrSql, Nothing, 30)

            If RS.HasRows = True Then

                ' TOP 1 in the queries plus Exit Do here means at most one record is turned into
                ' XML.
                Do While RS.Read
                    EMailCo = RS("EMail_CO")
                    EMailIs = RS("EMail_IS")
                    EMailFi = RS("EMail_FI")
                    EMailEt = RS("EMail_ET")
                    EMailMe = RS("EMail_ME")
                    CellCo = RS("Cellulare_CO")
                    CellIs = RS("Cellulare_IS")
                    CellFi = RS("Cellulare_FI")
                    CellEt = RS("Cellulare_ET")
                    CellMe = RS("Cellulare_ME")

                    ' Each text value goes inside CDATA so names and addresses containing < or &
                    ' keep the XML well formed. The centre values read earlier are repeated inside
                    ' this record.
                    XMLRet &= "<NOMINATIVO><![CDATA["
                    XMLRet &= StringaZeroSeNullo(RS("Cognome") + " " + RS("Nome"))
                    XMLRet &= "]]></NOMINATIVO>"

                    XMLRet &= "<EMAIL><![CDATA["
                    XMLRet &= StringaZeroSeNullo(RS("EMail"))
                    XMLRet &= "]]></EMAIL>"

                    XMLRet &= "<EMAILCENTRO><![CDATA["
                    XMLRet &= StringaZeroSeNullo(EMailCentro)
                    XMLRet &= "]]></EMAILCENTRO>"

                    XMLRet &= "<TELCENTRO><![CDATA["
                    XMLRet &= StringaZeroSeNullo(TelCentro)
                    XMLRet &= "]]></TELCENTRO>"

                    XMLRet &= "<EMAILCONSULENTE><![CDATA["
                    XMLRet &= StringaZeroSeNullo(EMailCo)
                    XMLRet &= "]]></EMAILCONSULENTE>"

                    XMLRet &= "<CELLCONSULENTE><![CDATA["
                    XMLRet &= StringaZeroSeNullo(CellCo)
                    XMLRet &= "]]></CELLCONSULENTE>"

                    XMLRet &= "<EMAILISTRUTTORE><![CDATA["
                    XMLRet &= StringaZeroSeNullo(EMailIs)
                    XMLRet &= "]]></EMAILISTRUTTORE>"

                    XMLRet &= "<CELLISTRUTTORE><![CDATA["
                    XMLRet &= StringaZeroSeNullo(CellIs)
                    XMLRet &= "]]></CELLISTRUTTORE>"

                    XMLRet &= "<EMAILFISIOTERAPISTA><![CDATA["
                    XMLRet &= StringaZeroSeNullo(EMailFi)
                    XMLRet &= "]]></EMAILFISIOTERAPISTA>"

                    XMLRet &= "<CELLFISIOTERAPISTA><![CDATA["
                    XMLRet &= StringaZeroSeNullo(CellFi)
                    XMLRet &= "]]></CELLFISIOTERAPISTA>"

                    XMLRet &= "<EMAILESTETISTA><![CDATA["
                    XMLRet &= StringaZeroSeNullo(EMailEt)
                    XMLRet &= "]]></EMAILESTETISTA>"

                    XMLRet &= "<CELLESTETISTA><![CDATA["
                    XMLRet &= StringaZeroSeNullo(CellEt)
                    XMLRet &= "]]></CELLESTETISTA>"

                    XMLRet &= "<EMAILMEDICO><![CDATA["
                    XMLRet &= StringaZeroSeNullo(EMailMe)
                    XMLRet &= "]]></EMAILMEDICO>"

                    XMLRet &= "<CELLMEDICO><![CDATA["
                    XMLRet &= StringaZeroSeNullo(CellMe)
                    XMLRet &= "]]></CELLMEDICO>"

                    Exit Do
                Loop

            Else

                ' The not-found branch writes the same tags empty so the XML shape matches the
                ' found case. TuttoOK keeps the value 1 set at the start, and the reason goes only
                ' into MsgErrore.
                XMLRet &= "<NOMINATIVO></NOMINATIVO>"
                XMLRet &= "<EMAIL></EMAIL>"
                XMLRet &= "<EMAILCENTRO></EMAILCENTRO>"
                XMLRet &= "<TELCENTRO></TELCENTRO>"
                XMLRet &= "<EMAILCONSULENTE></EMAILCONSULENTE>"
                XMLRet &= "<CELLCONSULENTE></CELLCONSULENTE>"
                XMLRet &= "<EMAILISTRUTTORE></EMAILISTRUTTORE>"
                XMLRet &= "<CELLISTRUTTORE></CELLISTRUTTORE>"
                XMLRet &= "<EMAILFISIOTERAPISTA></EMAILFISIOTERAPISTA>"
                XMLRet &= "<CELLFISIOTERAPISTA></CELLFISIOTERAPISTA>"
                XMLRet &= "<EMAILESTETISTA></EMAILESTETISTA>"
                XMLRet &= "<CELLESTETISTA></CELLESTETISTA>"
                XMLRet &= "<EMAILMEDICO></EMAILMEDICO>"
                XMLRet &= "<CELLMEDICO></CELLMEDICO>"
                MsgErrore = "NOMINATIVO SCONOSCIUTO!"

            End If

            RS.Close()

            ' The status section runs for every "CL" prefix, even when no client row matched the
            ' code.
            If SiTrovato = 1 Then

                ' NEWCOM counts unread (Letto=0) Clienti_WebCom rows of Tipologia=1 whose
                ' Data_Inizio to Data_Fine window contains today. This is the same client, type
                ' and date window that Carica_WebMobile lists for op "1", restricted to unread
                ' rows.
                MyCont = DCountQ("*", "Clienti_WebCom", "Tipologia=1 And Codice_Cliente=" & CChrQ(Cliente) & " And Letto=0 And (Data_Inizio<=" & Data_SqlQ(DataOdierna) & " And Data_Fine>=" & Data_SqlQ(DataOdierna) & ")", 0)

                XMLRet &= "<NEWCOM>" & BW_CStr(MyCont) & "</NEWCOM>"

                ' NEWAVV is the same count for Tipologia=2, the rows Carica_WebMobile lists for op
                ' "2".
                MyCont = DCountQ("*", "Clienti_WebCom", "Tipologia=2 And Codice_Cliente=" & CChrQ(Cliente) & " And Letto=0 And (Data_Inizio<=" & Data_SqlQ(DataOdierna) & " And Data_Fine>=" & Data_SqlQ(DataOdierna) & ")", 0)

                XMLRet &= "<NEWAVV>" & BW_CStr(MyCont) & "</NEWAVV>"


                MyCont = 0

                ' IRR is 1 when at least one Giornale row for this client has one of the listed
                ' Modalita values, else 0. EXISTS stops at the first match instead of counting.
                StrSql = "SELECT 1 " &
                         " WHERE EXISTS(SELECT * FROM Giornale " &
                         " WHERE Codice_Cliente = " & CChrQ(Cliente) & " And Modalita IN (2,3,5,8,14,19,20,21))"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then
                    MyCont = 1
                End If

                RS.Close()

                XMLRet &= "<IRR>" & BW_CStr(MyCont) & "</IRR>"


                ' CARRELLO adds five separate counts into MyCont; for example, 2 enrolments, 1 bar
                ' item, 0 packages, 1 certificate and 0 top-ups give 4. Each COUNT query returns
                ' exactly one row, so every HasRows test passes and each block adds its total.
                MyCont = 0

                StrSql = "SELECT Count(*) AS Tot FROM Gestione_Iscrizioni " &
                         " WHERE Codice_Cliente=" & CChrQ(Cliente) & " And Web_Pren<>0 And Fatto=0"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then

                    Do While RS.Read
                        MyCont += RS("Tot")
                        Exit Do
                    Loop

                End If

                RS.Close()

                StrSql = "SELECT Count(*) AS Tot FROM Gestione_Bar " &
                         " WHERE Codice_Cliente=" & CChrQ(Cliente) & " And Web_Pren<>0 And Fatto=0"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then

                    Do While RS.Read
                        MyCont += RS("Tot")
                        Exit Do
                    Loop

                End If

                RS.Close()


                ' Each package counts once: three pending rows in package 7 and one in package 9
                ' add 2, not 4.
                StrSql = "SELECT Count(Distinct ID_Pacchetto) AS Tot " &
                         " FROM Gestione_Aggiunte " &
                         " WHERE Codice_Cliente=" & CChrQ(Cliente) & " And Web_Pren<>0 And Fatto=0"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then

                    Do While RS.Read
                        MyCont += RS("Tot")
                        Exit Do
                    Loop

                End If

                RS.Close()


                ' The INNER JOIN counts once per matching ScadenzeFisse_Dettaglio row, so a client
                ' row whose ID_Scadenza matches two detail rows adds 2. Rows with no match, with
                ' ID_Scadenza 0, or without a positive Costo_Certificato add nothing.
                StrSql = "SELECT Count(AnagraficaC_Clienti.ID) AS Tot " &
                         " FROM AnagraficaC_Clienti INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " &
                         " WHERE AnagraficaC_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " And AnagraficaC_Clienti.ID_Scadenza>0 And AnagraficaC_Clienti.Web_Pren<>0 And AnagraficaC_Clienti.Fatto=0 And AnagraficaC_Clienti.Costo_Certificato>0"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then

                    Do While RS.Read
                        MyCont += RS("Tot")
                        Exit Do
                    Loop

                End If

                RS.Close()


                ' A top-up counts only when the card belongs to this client, the card's ID_TipoMC
                ' is above 0 and exists in Tabella_MoneyCard, and the amount is positive.
                StrSql = "SELECT Count(Gestione_MoneyCard_Ricarica.ID) AS Tot " &
                         " FROM Gestione_MoneyCard_Ricarica INNER JOIN Gestione_MoneyCard ON Gestione_MoneyCard_Ricarica.Cd_MoneyCard=Gestione_MoneyCard.Cd_MoneyCard INNER JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " &
                         " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " And Gestione_MoneyCard.ID_TipoMC>0 And Gestione_MoneyCard_Ricarica.Fatto=0 And Gestione_MoneyCard_Ricarica.Importo>0 And Gestione_MoneyCard_Ricarica.Web_Pren<>0"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then

                    Do While RS.Read
                        MyCont += RS("Tot")
                        Exit Do
                    Loop

                End If

                RS.Close()


                XMLRet &= "<CARRELLO>" & BW_CStr(MyCont) & "</CARRELLO>"

                ' PREN checks course bookings, then service bookings, then shared bookings, each
                ' from today on. Each later query runs only while MyCont is still 0, so the first
                ' hit ends the chain and the result is 1 or 0.
                MyCont = 0

                StrSql = "SELECT 1 " &
                         " WHERE EXISTS(SELECT * FROM Gestione_Prenotazioni_Corsi " &
                         " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " And Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(DataOdierna) & ")"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then
                    MyCont = 1
                End If

                RS.Close()


                If MyCont = 0 Then

                    StrSql = "SELECT 1 " &
                             " WHERE EXISTS(SELECT * FROM Gestione_Prenotazioni_Servizi " &
                             " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " And Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(DataOdierna) & ")"

                    RS = GetReaderFromSQL(StrSql, Nothing, 30)

                    If RS.HasRows = True Then
                        MyCont = 1
                    End If

                    RS.Close()

                End If


                If MyCont = 0 Then

                    ' Here the client is matched through Booking_Clienti, while the date comes
                    ' from the linked Gestione_Prenotazioni row.
                    StrSql = "SELECT 1 " &
                             " WHERE EXISTS(SELECT Booking_Clienti.* FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
                             " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " And Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(DataOdierna) & ")"

                    RS = GetReaderFromSQL(StrSql, Nothing, 30)

                    If RS.HasRows = True Then
                        MyCont = 1
                    End If

                    RS.Close()


                End If


                XMLRet &= "<PREN>" & BW_CStr(MyCont) & "</PREN>"

                'PROMO
                Ritorno = Verifica_Promo(Cliente)


                ' Verifica_Promo is called just before this, and the check then looks for this
                ' client's Modalita=1 rows in wTmp_PromoWeb_SQL; keep the call ahead of the query.
                MyCont = 0

                StrSql = "SELECT 1 " &
                         " WHERE EXISTS(SELECT * FROM wTmp_PromoWeb_SQL " &
                         " WHERE Modalita=1 And Codice_Cliente=" & CChrQ(Cliente) & ")"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then
                    MyCont = 1
                End If

                RS.Close()

                XMLRet &= "<PROMO>" & BW_CStr(MyCont) & "</PROMO>"

                'CONV
                Ritorno = Verifica_Convenzioni(Cliente)


                ' This follows the same pattern as PROMO, after Verifica_Convenzioni, but checks
                ' Modalita=2 rows.
                MyCont = 0

                StrSql = "SELECT 1 " &
                         " WHERE EXISTS(SELECT * FROM wTmp_PromoWeb_SQL " &
                         " WHERE Modalita=2 And Codice_Cliente=" & CChrQ(Cliente) & ")"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then
                    MyCont = 1
                End If

                RS.Close()

                XMLRet &= "<CONV>" & BW_CStr(MyCont) & "</CONV>"

                'VIDEO
                MyCont = 0

                ' VIDEO is 1 when some active video dated up to today has an ID that is not among
                ' this client's Tipologia=3 Tipo_WebCom values. Under SQL NOT IN rules, a single
                ' NULL Tipo_WebCom in the subquery makes the test match nothing, which gives 0.
                StrSql = "SELECT 1 " &
                         " WHERE EXISTS(SELECT ID FROM Video_WebCom WHERE Attivo<>0 And Data_Reg<=" & Data_SqlQ(DataOdierna) & " And ID Not In " &
                         " (SELECT Tipo_WebCom FROM Clienti_WebCom WHERE Tipologia=3 And Codice_Cliente=" & CChrQ(Cliente) & "))"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then
                    MyCont = 1
                End If

                RS.Close()

                XMLRet &= "<VIDEO>" & BW_CStr(MyCont) & "</VIDEO>"

                'DOC
                MyCont = 0

                ' DOC works the same way with Doc_WebCom and Tipologia=4, but has no Attivo
                ' condition. The same NOT IN and NULL rule applies.
                StrSql = "SELECT 1 " &
                         " WHERE EXISTS(SELECT ID FROM Doc_WebCom WHERE Data_Reg<=" & Data_SqlQ(DataOdierna) & " And ID Not In " &
                         " (SELECT Tipo_WebCom FROM Clienti_WebCom WHERE Tipologia=4 And Codice_Cliente=" & CChrQ(Cliente) & "))"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then
                    MyCont = 1
                End If

                RS.Close()

                XMLRet &= "<DOC>" & BW_CStr(MyCont) & "</DOC>"

                'PARTNER
                MyCont = 0

                ' PARTNER does not depend on the client. It is 1 when any offer has no end date
                ' (AData NULL) or ends today or later.
                StrSql = "SELECT 1 " &
                         " WHERE EXISTS(SELECT ID FROM Partner_Offerte_WebCom WHERE (AData Is Null Or AData>=" & Data_SqlQ(DataOdierna) & "))"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then
                    MyCont = 1
                End If

                RS.Close()

                XMLRet &= "<PARTNER>" & BW_CStr(MyCont) & "</PARTNER>"


                'PayPal
                PayPal = 0

                ' The CASE turns the payment code into 0 or 1, and a NULL code fails the "=0"
                ' test, so it yields 1. Only the first settings row is read; with no rows, PayPal
                ' stays 0.
                StrSql = "SELECT CASE WHEN Cd_Pagamento_PayPal=0 THEN 0 ELSE 1 END AS PayPal " &
                         " FROM Impostazioni_Funzionamento"

                RS = GetReaderFromSQL(StrSql, Nothing, 30)

                If RS.HasRows = True Then

                    Do While RS.Read
                        PayPal = RS("PayPal")
                        Exit Do
                    Loop

                End If

                RS.Close()

                XMLRet &= "<PAYPAL>" & BW_CStr(PayPal) & "</PAYPAL>"

            Else

                ' Non-client prefixes, known or not, get the same flag tags empty, so the element
                ' order stays the same.
                XMLRet &= "<NEWCOM></NEWCOM>"
                XMLRet &= "<NEWAVV></NEWAVV>"
                XMLRet &= "<IRR></IRR>"
                XMLRet &= "<CARRELLO></CARRELLO>"
                XMLRet &= "<PREN></PREN>"
                XMLRet &= "<PROMO></PROMO>"
                XMLRet &= "<CONV></CONV>"
                XMLRet &= "<VIDEO></VIDEO>"
                XMLRet &= "<DOC></DOC>"
                XMLRet &= "<PARTNER></PARTNER>"
                XMLRet &= "<PAYPAL></PAYPAL>"

            End If


            'LISTA CENTRI
            XMLRet &= "<LISTACENTRI>"

            ' Unlike the sections above, the centre list is built for every caller. Every row with
            ' NoMobile=0 is emitted in Descrizi order, one CENTRO element each.
            StrSql = "SELECT Codice_Centro, Descrizi " &
                     " FROM Tabella_Centri_Web " &
                     " WHERE NoMobile=0 " &
                     " ORDER BY Descrizi"

            RS = GetReaderFromSQL(StrSql, Nothing, 30)

            If RS.HasRows = True Then

                Do While RS.Read
                    XMLRet &= "<CENTRO>"

                    XMLRet &= "<CODCENTRO>"
                    XMLRet &= BW_CStr(RS("Codice_Centro"))
                    XMLRet &= "</CODCENTRO>"

                    XMLRet &= "<DESCENTRO><![CDATA["
                    XMLRet &= StringaZeroSeNullo(RS("Descrizi"))
                    XMLRet &= "]]></DESCENTRO>"

                    XMLRet &= "</CENTRO>"
                Loop

            End If

            RS.Close()

            XMLRet &= "</LISTACENTRI>"
        Catch ex As Exception
            ' On any exception the partial XML built so far is kept. TuttoOK marks the failure,
            ' and the message is logged with the function name before Finally closes the document.
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            XMLRet &= "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            ' MsgErrore is Nothing on success, and concatenating Nothing adds an empty string, so
            ' ERRMSG is then an empty CDATA section.
            XMLRet &= "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            XMLRet &= "</CLIENTE>"

            ' The return value is assigned in Finally, so it is set on both the success and the
            ' failure path.
            Carica_Nominativo = XMLRet
            RS = Nothing

            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function

End Class
