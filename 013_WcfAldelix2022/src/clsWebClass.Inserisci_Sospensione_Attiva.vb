Imports System.Data.SqlClient
Partial Public Class clsWebClass

	'=============================================================================================================
	'=============================================================================================================
	'=============================================================================================================
	Public Function Inserisci_Sospensione_Attiva(ByRef op As String, ByRef Cliente As String, ByRef Datarif As String, ByRef NDay As String, ByRef DesSosp As String,
												 ByRef Iscrizione As String, ByRef ID_Aggiunta As String, ByRef ID_Pacchetto As String, ByRef ID As String) As String
		' Handles suspensions for one client in three modes chosen by op. "1" lists the
		' suspensions of a subscription (Iscrizione), or of an Aggiunta or Pacchetto, with usage
		' totals. "2" deletes one future suspension by ID. "3" validates a new suspension of NDay
		' days from Datarif and inserts it. The result is an XML string wrapped in ABBONAMENTO
		' whose ESITO and ERRMSG carry TuttoOK and MsgErrore. All parameters are ByRef, and
		' DesSosp and ID_Pacchetto can be overwritten, so the caller sees those changes.
		Dim NomeFunzione As String = "Inserisci_Sospensione_Attiva"
		Dim strXTmp As String
		Dim TmpData As String
		Dim TmpOra As String

		' ID_Sessione, TuttoOK, MsgErrore, Ritorno and cnGlob are not declared in this method, so
		' they live outside it and are shared with other code. TuttoOK and MsgErrore are reset
		' below before any query runs.
		ID_Sessione = Genera_Random()
		Dim TmpStr As String = " ID_Sessione=" & ID_Sessione

		' TmpData is today as a dd/MM/yyyy string. It is compared with suspension start dates and
		' written into the log rows with TmpOra. CDate(TmpData) later parses it back, so those
		' comparisons rely on the current culture reading day before month.
		TmpData = Format(Today, "dd/MM/yyyy")
		TmpOra = Format(Now, "HH:mm")


		Dim rstT As SqlDataReader
		Dim rstT1 As SqlDataReader
		' The opening tag is written before the Try so that the Finally block can append the
		' outcome tags and the closing tag, giving a complete envelope even when an exception is
		' caught.
		strXTmp = "<ABBONAMENTO>"
		Try
			' The shared connection is opened here only if it is not already open, and Finally
			' closes it at the end of the call.
			If cnGlob.State <> ConnectionState.Open Then
				cnGlob.ConnectionString = strConnection
				cnGlob.Open()
			End If
			TuttoOK = 1
			MsgErrore = vbNullString

			Dim strSQL As String

			Dim CognomeNome As Object

			' The client's surname and name are read once up front because cases 2 and 3 write
			' them into Log_Operatore. Only the first row is used (Exit Do), and CognomeNome stays
			' Nothing when the client code matches no row.
			strSQL = "SELECT TOP 1 Cognome, Nome " &
					 " FROM Anagrafica_Clienti " &
					 " WHERE Codice_Cliente=" & CChrQ(Cliente)
			rstT = GetReaderFromSQL(strSQL)
			If rstT.HasRows Then
				Do While rstT.Read
					CognomeNome = rstT("Cognome") & " " & rstT("Nome")
					Exit Do
				Loop
			End If
			rstT.Close()

			' op selects the mode. Any value other than "1", "2" or "3" runs no further query and
			' returns ESITO 1 with an empty message.
			Select Case op
				'CANCELLAZIONE SOSPENSIONE
				Case "1" '1=cancellazione
					Dim MaxNumSosp As Object = 0
					Dim MaxGiorniSosp As Object = 0
					Dim DurataSosp As Object
					Dim Min_Giorni_Sosp As Object = 0
					Dim MaxGiorniSosp_U As Object = 0
					Dim CodiceDurata As Object
					Dim NumSosp As Object
					Dim QgSospTot As Object

					' Defaults come from Impostazioni_Funzionamento and are then overridden by the
					' subscription or package record. Max_Num_Sosp and Min_Giorni_Sosp are
					' replaced only when the record holds a value above zero, while
					' Max_Giorni_Sosp and Max_Giorni_Sosp_U are taken from the record as they are.
					strSQL = "SELECT Max_Num_Sosp, Min_Giorni_Sosp " &
							 " FROM Impostazioni_Funzionamento"
					rstT = GetReaderFromSQL(strSQL)
					If rstT.HasRows Then
						Do While rstT.Read
							MaxNumSosp = rstT("Max_Num_Sosp")
							Min_Giorni_Sosp = rstT("Min_Giorni_Sosp")
							Exit Do
						Loop
					End If
					rstT.Close()

					' With a subscription code, the listing is built from Gestione_Iscrizioni.
					' Otherwise the Else branch works from the Aggiunta or Pacchetto IDs.
					If Not Nullo_Vuoto(Iscrizione) Then
						strSQL = "SELECT TOP 1 Gestione_Iscrizioni.Descrizione, Anagrafica_Abbonamenti.Max_Num_Sosp, " &
								 "Anagrafica_Abbonamenti.Max_Giorni_Sosp, " &
								 "Anagrafica_Abbonamenti.Max_Giorni_Sosp_U, Anagrafica_Abbonamenti.Min_Giorni_Sosp " &
								 " FROM Anagrafica_Abbonamenti INNER JOIN Gestione_Iscrizioni ON Anagrafica_Abbonamenti.Codice_Abbonamento=Gestione_Iscrizioni.Codice_Abbonamento " &
								 " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Iscrizioni.Codice_Iscrizione=" & CChrQ(Iscrizione)
						rstT = GetReaderFromSQL(strSQL)
						If rstT.HasRows Then
							Do While rstT.Read
								' In this case DurataSosp holds the subscription description, sent
								' as DESCRIZI. In case 3 the same name holds the subscription code
								' instead.
								DurataSosp = rstT("Descrizione")
								If rstT("Max_Num_Sosp") > 0 Then MaxNumSosp = rstT("Max_Num_Sosp")
								MaxGiorniSosp = rstT("Max_Giorni_Sosp")
								If rstT("Min_Giorni_Sosp") > 0 Then Min_Giorni_Sosp = rstT("Min_Giorni_Sosp")
								MaxGiorniSosp_U = rstT("Max_Giorni_Sosp_U")

								Exit Do
							Loop
						End If
						rstT.Close()

						strXTmp = strXTmp & "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(DurataSosp) & "]]></DESCRIZI>"

						Dim Data_Inizio_Sospensione As Object
						Dim Data_Fine_Sospensione As Object
						Dim Cancellabile As Object
						Dim QgSosp As Object
						NumSosp = 0
						QgSospTot = 0

						' Only suspensions with an end date and NoRecupero=0 are listed and
						' counted, ordered by start date. Rows with NoRecupero set neither appear
						' nor count toward the totals.
						strSQL = "SELECT ID, Data_Inizio_Sospensione, Data_Fine_Sospensione, DesSospensione " &
								 " FROM Gestione_Sospensioni " &
								 " WHERE Data_Fine_Sospensione Is Not Null AND Codice_Iscrizione=" & CChrQ(Iscrizione) & " AND NoRecupero=0 " &
								 " ORDER BY Data_Inizio_Sospensione"
						rstT = GetReaderFromSQL(strSQL)
						If rstT.HasRows Then
							Do While rstT.Read
								strXTmp = strXTmp & "<SOSPENSIONE>"

								Data_Inizio_Sospensione = Format(rstT("Data_Inizio_Sospensione"), "dd/MM/yyyy")
								Data_Fine_Sospensione = Format(rstT("Data_Fine_Sospensione"), "dd/MM/yyyy")
								' DesSosp is the caller's ByRef parameter reused as scratch. After
								' the loop, the caller holds the description of the last
								' suspension listed, or Nothing.
								If Not Nullo_Vuoto(rstT("DesSospensione")) Then DesSosp = rstT("DesSospensione") Else DesSosp = vbNullString

								' A suspension is cancellable only when it starts after today, the
								' same rule the DELETE in case 2 enforces. One starting tomorrow
								' gets CANC 1; one starting today gets 0.
								If CDate(Data_Inizio_Sospensione) <= CDate(TmpData) Then
									Cancellabile = 0
								Else
									Cancellabile = 1
								End If

								strXTmp = strXTmp & "<ID>" & BW_CStr(rstT("ID")) & "</ID>"

								strXTmp = strXTmp & "<DATAINI>" & Data_Inizio_Sospensione & "</DATAINI>"
								strXTmp = strXTmp & "<DATAFIN>" & Data_Fine_Sospensione & "</DATAFIN>"

								strXTmp = strXTmp & "<DESCSOSP><![CDATA[" & StringaZeroSeNullo(DesSosp) & "]]></DESCSOSP>"

								strXTmp = strXTmp & "<ISCRIZIONE>" & Iscrizione & "</ISCRIZIONE>"
								strXTmp = strXTmp & "<IDAGGIUNTA>0</IDAGGIUNTA>"
								strXTmp = strXTmp & "<IDPACCHETTO>0</IDPACCHETTO>"
								strXTmp = strXTmp & "<CANC>" & BW_CStr(Cancellabile) & "</CANC>"

								strXTmp = strXTmp & "</SOSPENSIONE>"

								' Days are counted inclusively. A suspension from the 1st to the
								' 5th gives DateDiff 4, plus 1, so 5 days.
								QgSosp = DateDiff("d", Data_Inizio_Sospensione, Data_Fine_Sospensione) + 1

								QgSospTot = QgSospTot + QgSosp

								' Finds the excluded periods that overlap the suspension: those
								' ending inside it, starting inside it, or covering it entirely.
								' Their overlapping days are subtracted from QgSospTot, so GSOSP
								' counts only days outside excluded periods.
								strSQL = "SELECT Inizio_Periodo, Fine_Periodo " &
										 " FROM Periodi_Esclusi " &
										 " WHERE ((Fine_Periodo BETWEEN " & Data_SqlQ(Data_Inizio_Sospensione) & " AND " & Data_SqlQ(Data_Fine_Sospensione) & ") OR (Inizio_Periodo BETWEEN " & Data_SqlQ(Data_Inizio_Sospensione) & " AND " & Data_SqlQ(Data_Fine_Sospensione) & ") OR (Inizio_Periodo <= " & Data_SqlQ(Data_Inizio_Sospensione) & " AND Fine_Periodo >= " & Data_SqlQ(Data_Fine_Sospensione) & "))"
								rstT1 = GetReaderFromSQL(strSQL)
								If rstT1.HasRows Then
									Dim Inizio_Sosp As Object
									Dim Fine_Sosp As Object

									Do While rstT1.Read
										Inizio_Sosp = rstT1("Inizio_Periodo")
										Fine_Sosp = rstT1("Fine_Periodo")
										' The branches subtract the overlap. A period covering the
										' whole suspension removes all QgSosp days, and one lying
										' inside removes its own length. One starting before
										' removes from the suspension start to its end, and one
										' ending after removes from its start to the suspension
										' end. Example: a suspension from the 1st to the 10th (10
										' days) with an excluded 8th to 15th takes the last
										' branch, DateDiff+1 = 3, leaving 7.
										If Inizio_Sosp < Data_Inizio_Sospensione And Fine_Sosp > Data_Fine_Sospensione Then
											QgSospTot = QgSospTot - QgSosp
										ElseIf Inizio_Sosp >= Data_Inizio_Sospensione And Fine_Sosp <= Data_Fine_Sospensione Then
											QgSospTot = QgSospTot - (DateDiff("d", Inizio_Sosp, Fine_Sosp) + 1)
										ElseIf Inizio_Sosp < Data_Inizio_Sospensione And Fine_Sosp <= Data_Fine_Sospensione Then
											QgSospTot = QgSospTot - (DateDiff("d", Data_Inizio_Sospensione, Fine_Sosp) + 1)
										ElseIf Inizio_Sosp >= Data_Inizio_Sospensione And Fine_Sosp > Data_Fine_Sospensione Then
											QgSospTot = QgSospTot - (DateDiff("d", Inizio_Sosp, Data_Fine_Sospensione) + 1)
										End If
									Loop
								End If
								rstT1.Close()

								' NumSosp counts each listed suspension, including ones already
								' ended, and is reported as NSOSP.
								NumSosp = NumSosp + 1
							Loop
						End If
						rstT.Close()
					Else
						Dim CodicePacchetto As Object
						Dim CodicePacchettoM As Object

						' A zero ID_Pacchetto means the lookup is by the Gestione_Aggiunte row ID;
						' otherwise it is by package. The first matching row supplies the codes.
						If ID_Pacchetto = 0 Then
							strSQL = "SELECT ID_Pacchetto, Codice_Pacchetto, Codice_PacchettoM " &
									 " FROM Gestione_Aggiunte " &
									 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & CLng(ID_Aggiunta)
						Else
							strSQL = "SELECT ID_Pacchetto, Codice_Pacchetto, Codice_PacchettoM " &
									 " FROM Gestione_Aggiunte " &
									 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID_Pacchetto=" & CLng(ID_Pacchetto)
						End If
						rstT = GetReaderFromSQL(strSQL)
						If rstT.HasRows Then
							Do While rstT.Read
								' ID_Pacchetto is overwritten from the row, and since it is ByRef
								' the caller receives the package ID found for the Aggiunta. When
								' that ID is above zero, the later queries switch to package mode.
								ID_Pacchetto = rstT("ID_Pacchetto")
								CodicePacchetto = rstT("Codice_Pacchetto")
								CodicePacchettoM = rstT("Codice_PacchettoM")
								If ID_Pacchetto > 0 Then
									If Nullo_Vuoto(CodicePacchetto) <> 0 Then
										CodiceDurata = rstT("Codice_PacchettoM")
									Else
										CodiceDurata = rstT("Codice_Pacchetto")
									End If
								End If

								Exit Do
							Loop
						End If
						rstT.Close()

						' Package limits are read first and multiple-package limits second. When
						' both codes are set, the Anagrafica_Pacchetti_Multipli values win,
						' subject to the same above-zero rule for Max_Num_Sosp and
						' Min_Giorni_Sosp.
						If Not Nullo_Vuoto(CodicePacchetto) Then
							strSQL = "SELECT TOP 1 Descrizione, Max_Num_Sosp, Max_Giorni_Sosp, Min_Giorni_Sosp, Max_Giorni_Sosp_U " &
									 " FROM Anagrafica_Pacchetti " &
									 " WHERE Codice_Pacchetto=" & CChrQ(CodicePacchetto)
							rstT = GetReaderFromSQL(strSQL)
							If rstT.HasRows Then
								Do While rstT.Read
									DurataSosp = rstT("Descrizione")
									If rstT("Max_Num_Sosp") > 0 Then MaxNumSosp = rstT("Max_Num_Sosp")
									MaxGiorniSosp = rstT("Max_Giorni_Sosp")
									If rstT("Min_Giorni_Sosp") > 0 Then Min_Giorni_Sosp = rstT("Min_Giorni_Sosp")
									MaxGiorniSosp_U = rstT("Max_Giorni_Sosp_U")
									Exit Do
								Loop
							End If
							rstT.Close()
						End If

						If Not Nullo_Vuoto(CodicePacchettoM) Then
							strSQL = "SELECT TOP 1 Descrizione, Max_Num_Sosp, Max_Giorni_Sosp, Min_Giorni_Sosp, Max_Giorni_Sosp_U " &
									 " FROM Anagrafica_Pacchetti_Multipli " &
									 " WHERE Codice_PacchettoM=" & CChrQ(CodicePacchettoM)
							rstT = GetReaderFromSQL(strSQL)
							If rstT.HasRows Then
								Do While rstT.Read
									DurataSosp = rstT("Descrizione")
									If rstT("Max_Num_Sosp") > 0 Then MaxNumSosp = rstT("Max_Num_Sosp")
									MaxGiorniSosp = rstT("Max_Giorni_Sosp")
									If rstT("Min_Giorni_Sosp") > 0 Then Min_Giorni_Sosp = rstT("Min_Giorni_Sosp")
									MaxGiorniSosp_U = rstT("Max_Giorni_Sosp_U")
									Exit Do
								Loop
							End If
							rstT.Close()
						End If

						' When Nullo_Vuoto flags DurataSosp, for instance because neither package
						' lookup ran, the literal INTEGRAZIONE is sent as DESCRIZI.
						If Nullo_Vuoto(DurataSosp) <> 0 Then DurataSosp = "INTEGRAZIONE"

						strXTmp = "<ABBONAMENTO>"
						strXTmp = strXTmp & "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(DurataSosp) & "]]></DESCRIZI>"

						Dim Data_Inizio_Sospensione As Object
						Dim Data_Fine_Sospensione As Object
						Dim Cancellabile As Object
						Dim QgSosp As Object
						NumSosp = 0
						QgSospTot = 0

						If ID_Pacchetto = 0 Then
							' This list has no ORDER BY, so its rows come in whatever order the
							' server returns, unlike the start-date order of the subscription
							' list.
							strSQL = "SELECT ID, Data_Inizio_Sospensione, Data_Fine_Sospensione, DesSospensione " &
									 " FROM Gestione_Sospensioni " &
									 " WHERE Data_Fine_Sospensione Is Not Null AND ID_Aggiunta=" & CLng(ID_Aggiunta) & " AND NoRecupero=0"
						Else
							strSQL = "SELECT ID, Data_Inizio_Sospensione, Data_Fine_Sospensione, DesSospensione " &
									 " FROM Gestione_Sospensioni " &
									 " WHERE Data_Fine_Sospensione Is Not Null AND ID_Pacchetto=" & CLng(ID_Pacchetto) & " AND NoRecupero=0"
						End If
						rstT = GetReaderFromSQL(strSQL)
						If rstT.HasRows Then
							Do While rstT.Read
								strXTmp = strXTmp & "<SOSPENSIONE>"

								Data_Inizio_Sospensione = Format(rstT("Data_Inizio_Sospensione"), "dd/MM/yyyy")
								Data_Fine_Sospensione = Format(rstT("Data_Fine_Sospensione"), "dd/MM/yyyy")
								If Not Nullo_Vuoto(rstT("DesSospensione")) Then DesSosp = rstT("DesSospensione") Else DesSosp = vbNullString

								If CDate(Data_Inizio_Sospensione) <= CDate(TmpData) Then
									Cancellabile = 0
								Else
									Cancellabile = 1
								End If

								strXTmp = strXTmp & "<ID>" & BW_CStr(rstT("ID")) & "</ID>"

								strXTmp = strXTmp & "<DATAINI>" & Data_Inizio_Sospensione & "</DATAINI>"
								strXTmp = strXTmp & "<DATAFIN>" & Data_Fine_Sospensione & "</DATAFIN>"

								strXTmp = strXTmp & "<DESCSOSP><![CDATA[" & StringaZeroSeNullo(DesSosp) & "]]></DESCSOSP>"

								' ISCRIZIONE is left empty, and exactly one of IDAGGIUNTA and
								' IDPACCHETTO carries the real ID while the other is 0. This
								' matches the parameters case 2 passes on to Aggiorna_DateFine.
								strXTmp = strXTmp & "<ISCRIZIONE></ISCRIZIONE>"
								If ID_Pacchetto = 0 Then
									strXTmp = strXTmp & "<IDAGGIUNTA>" & BW_CStr(ID_Aggiunta) & "</IDAGGIUNTA>"
									strXTmp = strXTmp & "<IDPACCHETTO>0</IDPACCHETTO>"
								Else
									strXTmp = strXTmp & "<IDAGGIUNTA>0</IDAGGIUNTA>"
									strXTmp = strXTmp & "<IDPACCHETTO>" & BW_CStr(ID_Pacchetto) & "</IDPACCHETTO>"
								End If
								strXTmp = strXTmp & "<CANC>" & BW_CStr(Cancellabile) & "</CANC>"

								strXTmp = strXTmp & "</SOSPENSIONE>"

								QgSosp = DateDiff("d", Data_Inizio_Sospensione, Data_Fine_Sospensione) + 1

								QgSospTot = QgSospTot + QgSosp

								strSQL = "SELECT Inizio_Periodo, Fine_Periodo " &
										 " FROM Periodi_Esclusi " &
										 " WHERE ((Fine_Periodo BETWEEN " & Data_SqlQ(Data_Inizio_Sospensione) & " AND " & Data_SqlQ(Data_Fine_Sospensione) & ") OR (Inizio_Periodo BETWEEN " & Data_SqlQ(Data_Inizio_Sospensione) & " AND " & Data_SqlQ(Data_Fine_Sospensione) & ") OR (Inizio_Periodo <= " & Data_SqlQ(Data_Inizio_Sospensione) & " AND Fine_Periodo >= " & Data_SqlQ(Data_Fine_Sospensione) & "))"
								rstT1 = GetReaderFromSQL(strSQL)
								If rstT1.HasRows Then
									Dim Inizio_Sosp As Object
									Dim Fine_Sosp As Object

									Do While rstT1.Read
										Inizio_Sosp = rstT1("Inizio_Periodo")
										Fine_Sosp = rstT1("Fine_Periodo")
										If Inizio_Sosp < Data_Inizio_Sospensione And Fine_Sosp > Data_Fine_Sospensione Then
											QgSospTot = QgSospTot - QgSosp
										ElseIf Inizio_Sosp >= Data_Inizio_Sospensione And Fine_Sosp <= Data_Fine_Sospensione Then
											QgSospTot = QgSospTot - (DateDiff("d", Inizio_Sosp, Fine_Sosp) + 1)
										ElseIf Inizio_Sosp < Data_Inizio_Sospensione And Fine_Sosp <= Data_Fine_Sospensione Then
											QgSospTot = QgSospTot - (DateDiff("d", Data_Inizio_Sospensione, Fine_Sosp) + 1)
										ElseIf Inizio_Sosp >= Data_Inizio_Sospensione And Fine_Sosp > Data_Fine_Sospensione Then
											QgSospTot = QgSospTot - (DateDiff("d", Inizio_Sosp, Data_Fine_Sospensione) + 1)
										End If
									Loop
								End If
								rstT1.Close()

								NumSosp = NumSosp + 1
							Loop
						End If
						rstT.Close()
					End If

					' The totals follow the list in both branches. GSOSPCONS and NSOSPCONS are the
					' allowed days and count, GSOSP and NSOSP the amounts used, and MINGSOSP and
					' MAXGSOSP the per-suspension minimum and maximum. MaxGiorniSosp and
					' MaxGiorniSosp_U stay 0 when no limit record was read.
					strXTmp = strXTmp & "<GSOSPCONS>" & BW_CStr(MaxGiorniSosp) & "</GSOSPCONS>"
					strXTmp = strXTmp & "<GSOSP>" & BW_CStr(QgSospTot) & "</GSOSP>"
					strXTmp = strXTmp & "<NSOSPCONS>" & BW_CStr(MaxNumSosp) & "</NSOSPCONS>"
					strXTmp = strXTmp & "<NSOSP>" & BW_CStr(NumSosp) & "</NSOSP>"
					strXTmp = strXTmp & "<MINGSOSP>" & BW_CStr(Min_Giorni_Sosp) & "</MINGSOSP>"
					strXTmp = strXTmp & "<MAXGSOSP>" & BW_CStr(MaxGiorniSosp_U) & "</MAXGSOSP>"
				Case "2" '2=conferma cancellazione
					' The row is removed only if it starts strictly after today and belongs to
					' this client through its subscription, an Aggiunta or a package. Otherwise
					' the DELETE matches no row.
					strSQL = "DELETE FROM Gestione_Sospensioni " &
							 " WHERE ID=" & CLng(ID) & " AND Data_Inizio_Sospensione>" & Data_SqlQ(TmpData) &
							 " AND (Codice_Iscrizione IN (SELECT Codice_Iscrizione FROM Gestione_Iscrizioni WHERE Codice_Cliente=" & CChrQ(Cliente) & ")" &
							 " OR ID_Aggiunta IN (SELECT ID FROM Gestione_Aggiunte WHERE Codice_Cliente=" & CChrQ(Cliente) & ")" &
							 " OR (ID_Pacchetto>0 AND ID_Pacchetto IN (SELECT ID_Pacchetto FROM Gestione_Aggiunte WHERE Codice_Cliente=" & CChrQ(Cliente) & ")))"
					RunCommandFromSQL(strSQL)

					' The log row with Op 51 is written whether or not the DELETE removed
					' anything, using the CognomeNome read at the start.
					strSQL = "INSERT INTO Log_Operatore " &
							 "(Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " &
							 "VALUES ('WEB', 'SERVER WEB', " &
							 CChrQ(Cliente) & ", " &
							 CChrQ(CognomeNome) & ", " &
							 "51, " &
							 "'Cancellazione sospensione', " &
							 Data_SqlQ(TmpData) & ", " &
							 Ora_SqlQ(TmpOra) & ")"
					RunCommandFromSQL(strSQL)

					' Aggiorna_DateFine is called with 4 and the subscription code when Iscrizione
					' is given, otherwise with 5, ID_Aggiunta and ID_Pacchetto. Its result goes to
					' the shared Ritorno.
					If Not Nullo_Vuoto(Iscrizione) Then
						Ritorno = Aggiorna_DateFine(4, "", "", Iscrizione, 0, 0, 0)
					Else
						Ritorno = Aggiorna_DateFine(5, "", "", "", ID_Aggiunta, 0, ID_Pacchetto)
					End If
				Case "3"
					'VERIFICA ESISTENZA SOSPENSIONI GIA' INSERITE PRIMA DI SCRIVERE LA NUOVA SOSPENSIONE
					If Nullo_Vuoto(Datarif) <> 0 Or CInt(NDay) < 1 Then
						TuttoOK = 0
						MsgErrore = "Attenzione! Inserire i dati corretti necessari per la sospensione."
					End If

					'dati sospensione
					Dim MaxNumSosp As Object = 0
					Dim MaxGiorniSosp As Object = 0
					Dim DurataSosp As Object
					Dim Min_Giorni_Sosp As Object = 0
					Dim MaxGiorniSosp_U As Object = 0

					' The same defaults as in case 1, overridden later by the subscription or
					' package record.
					strSQL = "SELECT Max_Num_Sosp, Min_Giorni_Sosp " &
							 " FROM Impostazioni_Funzionamento"
					rstT = GetReaderFromSQL(strSQL)
					If rstT.HasRows Then
						Do While rstT.Read
							MaxNumSosp = rstT("Max_Num_Sosp")
							Min_Giorni_Sosp = rstT("Min_Giorni_Sosp")
							Exit Do
						Loop
					End If
					rstT.Close()

					Dim Da_Data As Object
					Dim A_Data As Object

					' The new suspension spans NDay days inclusive, because DateAdd adds NDay
					' minus 1. Datarif on the 1st with NDay 10 gives A_Data on the 10th.
					Da_Data = Format(CDate(Datarif), "dd/MM/yyyy")
					A_Data = Format(DateAdd("d", CInt(NDay) - 1, CDate(Da_Data)), "dd/MM/yyyy")
					If Not Nullo_Vuoto(Iscrizione) Then
						Dim DataIscrOd As Object
						Dim DataIscrDo As Object

						strSQL = "SELECT TOP 1 Codice_Abbonamento, Data_Inizio, Data_Fine " &
								 " FROM Gestione_Iscrizioni " &
								 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(Iscrizione)
						rstT = GetReaderFromSQL(strSQL)
						If rstT.HasRows Then
							Do While rstT.Read
								' Here DurataSosp holds the subscription code, later used to read
								' the limits from Anagrafica_Abbonamenti.
								DurataSosp = rstT("Codice_Abbonamento")

								DataIscrOd = rstT("Data_Inizio")
								DataIscrDo = rstT("Data_Fine")
								Exit Do
							Loop
						End If
						rstT.Close()

						' Only the start date is checked against the subscription's Data_Inizio
						' and Data_Fine; the end date may run past Data_Fine.
						If CDate(Da_Data) < DataIscrOd Or CDate(Da_Data) > DataIscrDo Then
							TuttoOK = 0
							MsgErrore = "Attenzione! Periodo di sospensione non compreso in abbonamento."
						End If

						' Looks for an existing suspension of this subscription that contains
						' A_Data or ends between Da_Data and A_Data. For a new span from the 1st
						' to the 10th, an existing 5th–7th matches by its end and an existing
						' 8th–20th by containing the 10th. NoRecupero rows are checked too.
						strSQL = "SELECT * FROM Gestione_Sospensioni " &
								 " WHERE Codice_Iscrizione=" & CChrQ(Iscrizione) & " AND ((Data_Fine_Sospensione>=" & Data_SqlQ(A_Data) & " AND Data_Inizio_Sospensione<=" & Data_SqlQ(A_Data) & ") OR (Data_Fine_Sospensione<=" & Data_SqlQ(A_Data) & " AND Data_Fine_Sospensione>=" & Data_SqlQ(Da_Data) & "))"
						rstT = GetReaderFromSQL(strSQL)
						If rstT.HasRows Then
							Do While rstT.Read
								TuttoOK = 0
								MsgErrore = "Attenzione! Il periodo di sospensione è stato già inserito."
								Exit Do
							Loop
						End If
						rstT.Close()

						' The limits are read and checked only if no earlier check failed. Each
						' later failing check overwrites MsgErrore, so the message returned is
						' that of the last failing check, while TuttoOK stays 0.
						If TuttoOK <> 0 Then
							strSQL = "SELECT TOP 1 Max_Num_Sosp, Max_Giorni_Sosp, Min_Giorni_Sosp, Max_Giorni_Sosp_U " &
									 " FROM Anagrafica_Abbonamenti " &
									 " WHERE Codice_Abbonamento=" & CChrQ(DurataSosp)
							rstT = GetReaderFromSQL(strSQL)
							If rstT.HasRows Then
								Do While rstT.Read
									If rstT("Max_Num_Sosp") > 0 Then MaxNumSosp = rstT("Max_Num_Sosp")
									MaxGiorniSosp = rstT("Max_Giorni_Sosp")
									If rstT("Min_Giorni_Sosp") > 0 Then Min_Giorni_Sosp = rstT("Min_Giorni_Sosp")
									MaxGiorniSosp_U = rstT("Max_Giorni_Sosp_U")
									Exit Do
								Loop
							End If
							rstT.Close()

							' NDay must be at least Min_Giorni_Sosp and at most MaxGiorniSosp_U; a
							' limit of zero or less skips its check.
							If Min_Giorni_Sosp > 0 And CInt(NDay) < Min_Giorni_Sosp Then
								TuttoOK = 0
								MsgErrore = "Attenzione! Non è possibile registrare sospensioni con durata minore di " & CInt(Min_Giorni_Sosp) & " giorni."
							End If
							If MaxGiorniSosp_U > 0 And CInt(NDay) > MaxGiorniSosp_U Then
								TuttoOK = 0
								MsgErrore = "Attenzione! Non è possibile registrare sospensioni con durata maggiore di " & CInt(MaxGiorniSosp_U) & " giorni."
							End If

							Dim Data_Inizio_Sospensione As Object
							Dim Data_Fine_Sospensione As Object
							Dim Numero_Sospensioni As Object = 0
							Dim QgSosp As Object
							Dim QgSospTot As Object = 0

							' The existing total is recomputed as in case 1, with excluded periods
							' subtracted, for the count and day checks below.
							strSQL = "SELECT ID, Data_Inizio_Sospensione, Data_Fine_Sospensione, DesSospensione " &
									 " FROM Gestione_Sospensioni " &
									 " WHERE Data_Fine_Sospensione Is Not Null AND Codice_Iscrizione=" & CChrQ(Iscrizione) & " AND NoRecupero=0 " &
									 " ORDER BY Data_Inizio_Sospensione"
							rstT = GetReaderFromSQL(strSQL)
							If rstT.HasRows Then
								Dim Inizio_Sosp As Object
								Dim Fine_Sosp As Object

								Do While rstT.Read
									Data_Inizio_Sospensione = Format(rstT("Data_Inizio_Sospensione"), "dd/MM/yyyy")
									Data_Fine_Sospensione = Format(rstT("Data_Fine_Sospensione"), "dd/MM/yyyy")

									QgSosp = DateDiff("d", Data_Inizio_Sospensione, Data_Fine_Sospensione) + 1
									QgSospTot = QgSospTot + QgSosp

									strSQL = "SELECT Inizio_Periodo, Fine_Periodo " &
											 " FROM Periodi_Esclusi " &
											 " WHERE ((Fine_Periodo BETWEEN " & Data_SqlQ(Data_Inizio_Sospensione) & " AND " & Data_SqlQ(Data_Fine_Sospensione) & ") OR (Inizio_Periodo BETWEEN " & Data_SqlQ(Data_Inizio_Sospensione) & " AND " & Data_SqlQ(Data_Fine_Sospensione) & ") OR (Inizio_Periodo <= " & Data_SqlQ(Data_Inizio_Sospensione) & " AND Fine_Periodo >= " & Data_SqlQ(Data_Fine_Sospensione) & "))"
									rstT1 = GetReaderFromSQL(strSQL)
									If rstT1.HasRows Then
										Do While rstT1.Read
											Inizio_Sosp = rstT1("Inizio_Periodo")
											Fine_Sosp = rstT1("Fine_Periodo")
											If Inizio_Sosp < Data_Inizio_Sospensione And Fine_Sosp > Data_Fine_Sospensione Then
												QgSospTot = QgSospTot - QgSosp
											ElseIf Inizio_Sosp >= Data_Inizio_Sospensione And Fine_Sosp <= Data_Fine_Sospensione Then
												QgSospTot = QgSospTot - (DateDiff("d", Inizio_Sosp, Fine_Sosp) + 1)
											ElseIf Inizio_Sosp < Data_Inizio_Sospensione And Fine_Sosp <= Data_Fine_Sospensione Then
												QgSospTot = QgSospTot - (DateDiff("d", Data_Inizio_Sospensione, Fine_Sosp) + 1)
											ElseIf Inizio_Sosp >= Data_Inizio_Sospensione And Fine_Sosp > Data_Fine_Sospensione Then
												QgSospTot = QgSospTot - (DateDiff("d", Inizio_Sosp, Data_Fine_Sospensione) + 1)
											End If
										Loop
									End If
									rstT1.Close()

									Numero_Sospensioni = Numero_Sospensioni + 1
								Loop
							End If
							rstT.Close()

							' The count limit rejects once existing suspensions have reached it:
							' with MaxNumSosp 2 and two existing, a third is refused. The message
							' reports the existing count.
							If MaxNumSosp > 0 And Numero_Sospensioni >= MaxNumSosp Then
								TuttoOK = 0
								MsgErrore = "Attenzione! E' stato superato il numero di " & CInt(Numero_Sospensioni) & " sospensioni consentite per l'abbonamento selezionato."
							End If

							' The day limit adds NDay to the days already used. With MaxGiorniSosp
							' 30, 25 used and NDay 6, the sum is 31 and the request is refused.
							' The new span's days are not reduced by excluded periods.
							If MaxGiorniSosp > 0 And (QgSospTot + CInt(NDay)) > MaxGiorniSosp Then
								TuttoOK = 0
								MsgErrore = "Attenzione! E' stato superato il numero di " & CInt(MaxGiorniSosp) & " giorni di sospensione consentiti per l'abbonamento selezionato."
							End If
						End If

						' On success, the suspension is stored with ID_Aggiunta and ID_Pacchetto 0
						' and logged with Op 49. Then the client's bookings for this subscription
						' dated from Da_Data to A_Data inclusive are deleted. The statements are
						' issued one by one, so an exception part way leaves the earlier ones in
						' place.
						If TuttoOK <> 0 Then
							strSQL = "INSERT INTO Gestione_Sospensioni " &
									 "(Data_Inizio_Sospensione, Data_Fine_Sospensione, DesSospensione, Codice_Iscrizione, ID_Aggiunta, ID_Pacchetto, NoRecupero, Codice_Operatore) " &
									 " VALUES (" & Data_SqlQ(Da_Data) & ", " & Data_SqlQ(A_Data) & ", " & CChrQ(DesSosp) & ", " & CChrQ(Iscrizione) & ", 0, 0, 0, 'WEB')"
							RunCommandFromSQL(strSQL)

							strSQL = "INSERT INTO Log_Operatore " &
									 "(Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " &
									 "VALUES ('WEB', 'SERVER WEB', " &
									 CChrQ(Cliente) & ", " &
									 CChrQ(CognomeNome) & ", " &
									 "49, " &
									 "'Inserimento sospensione', " &
									 Data_SqlQ(TmpData) & ", " &
									 Ora_SqlQ(TmpOra) & ")"
							RunCommandFromSQL(strSQL)

							strSQL = "DELETE Booking_Clienti " &
									 " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti " &
									 "ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
									 " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Booking_Clienti.Codice_Iscrizione=" & CChrQ(Iscrizione) &
									 " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Da_Data) & " AND Gestione_Prenotazioni.Data_Prenotazione<=" & Data_SqlQ(A_Data)
							RunCommandFromSQL(strSQL)

							strSQL = "DELETE FROM Gestione_Prenotazioni_Corsi " &
									 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(Iscrizione) &
									 " AND Data_Prenotazione>=" & Data_SqlQ(Da_Data) & " AND Data_Prenotazione<=" & Data_SqlQ(A_Data)
							RunCommandFromSQL(strSQL)

							strSQL = "DELETE FROM Gestione_Prenotazioni_Servizi " &
									 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(Iscrizione) &
									 " AND Data_Prenotazione>=" & Data_SqlQ(Da_Data) & " AND Data_Prenotazione<=" & Data_SqlQ(A_Data)
							RunCommandFromSQL(strSQL)

							' Active enrolled course frequencies linked to the subscription's
							' Iscrizioni_Strutture rows get InUso 0 and IDRif 1, with
							' Data_Scadenza set to the suspension start.
							strSQL = "UPDATE Clienti_Frequenze_Corsi " &
									 " SET InUso=0, IDRif=1, Data_Scadenza=" & Data_SqlQ(Da_Data) &
									 " WHERE Enroll<>0 AND InUso<>0 AND ID_Iscrizione In " &
									 " (SELECT ID FROM Iscrizioni_Strutture WHERE Codice_Iscrizione=" & CChrQ(Iscrizione) & ")"
							RunCommandFromSQL(strSQL)

							' Aggiorna_DateFine runs last, after the new row and the booking
							' cleanup are written.
							Ritorno = Aggiorna_DateFine(4, "", "", Iscrizione, 0, 0, 0)
						End If
					Else
						Dim Da_Data_Inizio As Object
						Dim A_Data_Fine As Object
						Dim CodicePacchetto As Object
						Dim CodicePacchettoM As Object

						' For an Aggiunta, its row gives the allowed range. For a package, the
						' rows of all its Aggiunte are grouped, taking the earliest Data_Inizio
						' and latest Data_Fine.
						If ID_Pacchetto = 0 Then
							strSQL = "SELECT ID_Pacchetto, Codice_Pacchetto, Codice_PacchettoM, Data_Inizio, Data_Fine " &
									 " FROM Gestione_Aggiunte " &
									 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & CLng(ID_Aggiunta)
						Else
							strSQL = "SELECT ID_Pacchetto, Codice_Pacchetto, Codice_PacchettoM, MIN(Data_Inizio) AS Data_Inizio, MAX(Data_Fine) AS Data_Fine " &
									 " FROM Gestione_Aggiunte " &
									 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID_Pacchetto=" & CLng(ID_Pacchetto) &
									 " GROUP BY ID_Pacchetto, Codice_Pacchetto, Codice_PacchettoM"
						End If
						rstT = GetReaderFromSQL(strSQL)
						If rstT.HasRows Then
							Do While rstT.Read
								ID_Pacchetto = rstT("ID_Pacchetto")
								CodicePacchetto = rstT("Codice_Pacchetto")
								CodicePacchettoM = rstT("Codice_PacchettoM")
								Da_Data_Inizio = rstT("Data_Inizio")
								A_Data_Fine = rstT("Data_Fine")
								If ID_Pacchetto > 0 Then
									If Nullo_Vuoto(CodicePacchetto) <> 0 Then
										DurataSosp = rstT("Codice_PacchettoM")
									Else
										DurataSosp = rstT("Codice_Pacchetto")
									End If
								End If

								Exit Do
							Loop
						End If
						rstT.Close()

						' As with subscriptions, only the start date is checked against that
						' range.
						If CDate(Da_Data) < Da_Data_Inizio Or CDate(Da_Data) > A_Data_Fine Then
							TuttoOK = 0
							MsgErrore = "Attenzione! Periodo di sospensione non compreso nel pacchetto."
						End If

						' The same overlap test as for subscriptions, keyed by ID_Aggiunta or
						' ID_Pacchetto. ID_Pacchetto may already have been replaced by the package
						' of the Aggiunta.
						If ID_Pacchetto = 0 Then
							strSQL = "SELECT * FROM Gestione_Sospensioni " &
									 " WHERE ID_Aggiunta=" & CLng(ID_Aggiunta) &
									 " AND ((Data_Fine_Sospensione>=" & Data_SqlQ(A_Data) &
									 " AND Data_Inizio_Sospensione<=" & Data_SqlQ(A_Data) &
									 ") OR (Data_Fine_Sospensione<=" & Data_SqlQ(A_Data) &
									 " AND Data_Fine_Sospensione>=" & Data_SqlQ(Da_Data) & "))"
						Else
							strSQL = "SELECT * FROM Gestione_Sospensioni " &
									 " WHERE ID_Pacchetto=" & CLng(ID_Pacchetto) &
									 " AND ((Data_Fine_Sospensione>=" & Data_SqlQ(A_Data) &
									 " AND Data_Inizio_Sospensione<=" & Data_SqlQ(A_Data) &
									 ") OR (Data_Fine_Sospensione<=" & Data_SqlQ(A_Data) &
									 " AND Data_Fine_Sospensione>=" & Data_SqlQ(Da_Data) & "))"
						End If
						rstT = GetReaderFromSQL(strSQL)
						If rstT.HasRows Then
							Do While rstT.Read
								TuttoOK = 0
								MsgErrore = "Attenzione! Il periodo di sospensione è stato già inserito."
								Exit Do
							Loop
						End If
						rstT.Close()

						' Limits come from Anagrafica_Pacchetti, then
						' Anagrafica_Pacchetti_Multipli, the second winning when both codes are
						' set. The same duration, count and day checks as for subscriptions then
						' apply.
						If TuttoOK <> 0 Then
							If Not Nullo_Vuoto(CodicePacchetto) Then
								strSQL = "SELECT TOP 1 Max_Num_Sosp, Max_Giorni_Sosp, Min_Giorni_Sosp, Max_Giorni_Sosp_U " &
										 " FROM Anagrafica_Pacchetti " &
										 " WHERE Codice_Pacchetto=" & CChrQ(CodicePacchetto)
								rstT = GetReaderFromSQL(strSQL)
								If rstT.HasRows Then
									Do While rstT.Read
										If rstT("Max_Num_Sosp") > 0 Then MaxNumSosp = rstT("Max_Num_Sosp")
										MaxGiorniSosp = rstT("Max_Giorni_Sosp")
										If rstT("Min_Giorni_Sosp") > 0 Then Min_Giorni_Sosp = rstT("Min_Giorni_Sosp")
										MaxGiorniSosp_U = rstT("Max_Giorni_Sosp_U")
										Exit Do
									Loop
								End If
								rstT.Close()
							End If

							If Not Nullo_Vuoto(CodicePacchettoM) Then
								strSQL = "SELECT TOP 1 Max_Num_Sosp, Max_Giorni_Sosp, Min_Giorni_Sosp, Max_Giorni_Sosp_U " &
										 " FROM Anagrafica_Pacchetti_Multipli " &
										 " WHERE Codice_PacchettoM=" & CChrQ(CodicePacchettoM)
								rstT = GetReaderFromSQL(strSQL)
								If rstT.HasRows Then
									Do While rstT.Read
										If rstT("Max_Num_Sosp") > 0 Then MaxNumSosp = rstT("Max_Num_Sosp")
										MaxGiorniSosp = rstT("Max_Giorni_Sosp")
										If rstT("Min_Giorni_Sosp") > 0 Then Min_Giorni_Sosp = rstT("Min_Giorni_Sosp")
										MaxGiorniSosp_U = rstT("Max_Giorni_Sosp_U")
										Exit Do
									Loop
								End If
								rstT.Close()
							End If

							If Min_Giorni_Sosp > 0 And CInt(NDay) < Min_Giorni_Sosp Then
								TuttoOK = 0
								MsgErrore = "Attenzione! Non è possibile registrare sospensioni con durata minore di " & CInt(Min_Giorni_Sosp) & " giorni."
							End If
							If MaxGiorniSosp_U > 0 And CInt(NDay) > MaxGiorniSosp_U Then
								TuttoOK = 0
								MsgErrore = "Attenzione! Non è possibile registrare sospensioni con durata maggiore di " & CInt(MaxGiorniSosp_U) & " giorni."
							End If

							Dim Data_Inizio_Sospensione As Object
							Dim Data_Fine_Sospensione As Object
							Dim Numero_Sospensioni As Object = 0
							Dim QgSosp As Object
							Dim QgSospTot As Object = 0

							If ID_Pacchetto = 0 Then
								strSQL = "SELECT ID, Data_Inizio_Sospensione, Data_Fine_Sospensione, DesSospensione " &
										 " FROM Gestione_Sospensioni " &
										 " WHERE Data_Fine_Sospensione Is Not Null AND ID_Aggiunta=" & CLng(ID_Aggiunta) & " AND NoRecupero=0"
							Else
								strSQL = "SELECT ID, Data_Inizio_Sospensione, Data_Fine_Sospensione, DesSospensione " &
										 " FROM Gestione_Sospensioni " &
										 " WHERE Data_Fine_Sospensione Is Not Null AND ID_Pacchetto=" & CLng(ID_Pacchetto) & " AND NoRecupero=0"
							End If
							rstT = GetReaderFromSQL(strSQL)
							If rstT.HasRows Then
								Dim Inizio_Sosp As Object
								Dim Fine_Sosp As Object

								Do While rstT.Read
									Data_Inizio_Sospensione = Format(rstT("Data_Inizio_Sospensione"), "dd/MM/yyyy")
									Data_Fine_Sospensione = Format(rstT("Data_Fine_Sospensione"), "dd/MM/yyyy")

									QgSosp = DateDiff("d", Data_Inizio_Sospensione, Data_Fine_Sospensione) + 1
									QgSospTot = QgSospTot + QgSosp

									strSQL = "SELECT Inizio_Periodo, Fine_Periodo " &
											 " FROM Periodi_Esclusi " &
											 " WHERE ((Fine_Periodo BETWEEN " & Data_SqlQ(Data_Inizio_Sospensione) & " AND " & Data_SqlQ(Data_Fine_Sospensione) & ") OR (Inizio_Periodo BETWEEN " & Data_SqlQ(Data_Inizio_Sospensione) & " AND " & Data_SqlQ(Data_Fine_Sospensione) & ") OR (Inizio_Periodo <= " & Data_SqlQ(Data_Inizio_Sospensione) & " AND Fine_Periodo >= " & Data_SqlQ(Data_Fine_Sospensione) & "))"
									rstT1 = GetReaderFromSQL(strSQL)
									If rstT1.HasRows Then
										Do While rstT1.Read
											Inizio_Sosp = rstT1("Inizio_Periodo")
											Fine_Sosp = rstT1("Fine_Periodo")
											If Inizio_Sosp < Data_Inizio_Sospensione And Fine_Sosp > Data_Fine_Sospensione Then
												QgSospTot = QgSospTot - QgSosp
											ElseIf Inizio_Sosp >= Data_Inizio_Sospensione And Fine_Sosp <= Data_Fine_Sospensione Then
												QgSospTot = QgSospTot - (DateDiff("d", Inizio_Sosp, Fine_Sosp) + 1)
											ElseIf Inizio_Sosp < Data_Inizio_Sospensione And Fine_Sosp <= Data_Fine_Sospensione Then
												QgSospTot = QgSospTot - (DateDiff("d", Data_Inizio_Sospensione, Fine_Sosp) + 1)
											ElseIf Inizio_Sosp >= Data_Inizio_Sospensione And Fine_Sosp > Data_Fine_Sospensione Then
												QgSospTot = QgSospTot - (DateDiff("d", Inizio_Sosp, Data_Fine_Sospensione) + 1)
											End If
										Loop
									End If
									rstT1.Close()

									Numero_Sospensioni = Numero_Sospensioni + 1
								Loop
							End If
							rstT.Close()

							If MaxNumSosp > 0 And Numero_Sospensioni >= MaxNumSosp Then
								TuttoOK = 0
								MsgErrore = "Attenzione! E' stato superato il numero di " & CInt(Numero_Sospensioni) & " sospensioni consentite per il pacchetto selezionato."
							End If

							If MaxGiorniSosp > 0 And (QgSospTot + CInt(NDay)) > MaxGiorniSosp Then
								TuttoOK = 0
								MsgErrore = "Attenzione! E' stato superato il numero di " & CInt(MaxGiorniSosp) & " giorni di sospensione consentiti per il pacchetto selezionato."
							End If
						End If

						If TuttoOK <> 0 Then
							' The new row has a Null Codice_Iscrizione and carries the Aggiunta
							' and package IDs; DesSosp is stored as the caller passed it.
							strSQL = "INSERT INTO Gestione_Sospensioni " &
									 "(Data_Inizio_Sospensione, Data_Fine_Sospensione, DesSospensione, Codice_Iscrizione, ID_Aggiunta, ID_Pacchetto, NoRecupero, Codice_Operatore) " &
									 " VALUES (" & Data_SqlQ(Da_Data) & ", " & Data_SqlQ(A_Data) & ", " & CChrQ(DesSosp) & ", Null, " & Num_SqlQ(ID_Aggiunta) & ", " & Num_SqlQ(ID_Pacchetto) & ", 0, 'WEB')"
							RunCommandFromSQL(strSQL)

							' Bookings and course frequencies are cleared by ID_Aggiunta when
							' there is no package. Otherwise they are cleared by ID_Pacchetto,
							' with frequencies matched through all Aggiunte of the package.
							If ID_Pacchetto = 0 Then
								strSQL = "DELETE Booking_Clienti " &
										 " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti " &
										 "ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
										 " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Booking_Clienti.ID_Aggiunta=" & CLng(ID_Aggiunta) &
										 " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Da_Data) & " AND Gestione_Prenotazioni.Data_Prenotazione<=" & Data_SqlQ(A_Data)
								RunCommandFromSQL(strSQL)

								strSQL = "DELETE FROM Gestione_Prenotazioni_Corsi " &
										 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID_Aggiunta=" & CLng(ID_Aggiunta) &
										 " AND Data_Prenotazione>=" & Data_SqlQ(Da_Data) & " AND Data_Prenotazione<=" & Data_SqlQ(A_Data)
								RunCommandFromSQL(strSQL)

								strSQL = "DELETE FROM Gestione_Prenotazioni_Servizi " &
										 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID_Aggiunta=" & CLng(ID_Aggiunta) &
										 " AND Data_Prenotazione>=" & Data_SqlQ(Da_Data) & " AND Data_Prenotazione<=" & Data_SqlQ(A_Data)
								RunCommandFromSQL(strSQL)

								strSQL = "UPDATE Clienti_Frequenze_Corsi " &
										 " SET InUso=0, IDRif=1, Data_Scadenza=" & Data_SqlQ(Da_Data) &
										 " WHERE Enroll<>0 AND InUso<>0 AND ID_Aggiunta=" & CLng(ID_Aggiunta)
								RunCommandFromSQL(strSQL)
							Else
								strSQL = "DELETE Booking_Clienti " &
										 " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti " &
										 "ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
										 " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Booking_Clienti.ID_Pacchetto=" & CLng(ID_Pacchetto) &
										 " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Da_Data) & " AND Gestione_Prenotazioni.Data_Prenotazione<=" & Data_SqlQ(A_Data)
								RunCommandFromSQL(strSQL)

								strSQL = "DELETE FROM Gestione_Prenotazioni_Corsi " &
										 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID_Pacchetto=" & CLng(ID_Pacchetto) &
										 " AND Data_Prenotazione>=" & Data_SqlQ(Da_Data) & " AND Data_Prenotazione<=" & Data_SqlQ(A_Data)
								RunCommandFromSQL(strSQL)

								strSQL = "DELETE FROM Gestione_Prenotazioni_Servizi " &
										 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID_Pacchetto=" & CLng(ID_Pacchetto) &
										 " AND Data_Prenotazione>=" & Data_SqlQ(Da_Data) & " AND Data_Prenotazione<=" & Data_SqlQ(A_Data)
								RunCommandFromSQL(strSQL)

								strSQL = "UPDATE Clienti_Frequenze_Corsi " &
										 " SET InUso=0, IDRif=1, Data_Scadenza=" & Data_SqlQ(Da_Data) &
										 " WHERE Enroll<>0 AND InUso<>0 AND ID_Aggiunta In " &
										 " (SELECT ID FROM Gestione_Aggiunte WHERE ID_Pacchetto=" & CLng(ID_Pacchetto) & ")"
								RunCommandFromSQL(strSQL)
							End If

							' Called with 5 and the Aggiunta and package IDs after the writes
							' above, so it runs once they are stored.
							Ritorno = Aggiorna_DateFine(5, "", "", "", ID_Aggiunta, 0, ID_Pacchetto)
						End If
					End If
			End Select
		Catch ex As Exception
			' Any exception ends the work: TuttoOK becomes 0, the exception text becomes the
			' message, and WriteLog records the function name and Err.Number.
			TuttoOK = 0
			MsgErrore = ex.Message.ToString
			Dim mytxt As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
			WriteLog(mytxt)
		Finally
			' ESITO and ERRMSG are appended last, whichever path ran, after the listing and totals
			' in case 1.
			strXTmp = strXTmp & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
			strXTmp = strXTmp & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
			strXTmp = strXTmp & "</ABBONAMENTO>"

			' The return value is set inside Finally by assigning to the function name, so the
			' envelope is returned even when the Catch ran.
			Inserisci_Sospensione_Attiva = strXTmp

			rstT = Nothing
			rstT1 = Nothing
			' The reader variables are cleared and the shared connection is closed before
			' returning.
			If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
		End Try
	End Function


End Class
