Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpServerUtility
Imports MimeKit
Imports System.Security
Partial Public Class clsWebClass
#Region " Codice Aggiunto "
#End Region

#Region " Codice Aggiunto "
	''' <summary>
	''' Returns Nothing when Cliente has no Clienti_NoAttivita row for the activity code Attivita.
	''' Otherwise it returns a message naming the blocked activity, so any non-Nothing result means
	''' the activity is not allowed. The op argument is never read.
	''' </summary>
	Private Function Verifica_Attivita_NonConsentite(ByRef op As Object, ByRef Cliente As Object, ByRef Attivita As Object) As String
		Const NomeFunzione As String = "Verifica_Attivita_NonConsentite"
		Dim rs2 As SqlDataReader
		Dim StrSql As String
		Dim Ritorno As Object
		Dim Statement As String
		Dim DesAttivita As String
		Try
			Ritorno = Nothing
			' The shared connection cnGlob gets its connection string only while it is closed. A
			' connection that is already open is reused as it is.
			If cnGlob.State <> ConnectionState.Open Then
				cnGlob.ConnectionString = strConnection
				cnGlob.Open()
			End If
			' TOP 1 means at most one blocking row is read. Cliente and Attivita pass through
			' CChrQ before they are joined into the SQL text.
			StrSql = "SELECT TOP 1 Clienti_NoAttivita.Tipologia, Clienti_NoAttivita.Codice_Struttura " & _
					 " FROM Clienti_NoAttivita " & _
					 " WHERE Clienti_NoAttivita.Codice_Cliente=" & CChrQ(Cliente) & _
					 " AND Clienti_NoAttivita.Codice_Struttura=" & CChrQ(Attivita)
			rs2 = GetReaderFromSQL(StrSql, Nothing, 30)
			If rs2.HasRows = True Then
				Do While rs2.Read()
					' Tipologia picks the table that holds the description: 1 for facilities, 2
					' for courses, 3 for services. All three are looked up with the same
					' Codice_Struttura value. Any other value leaves DesAttivita unset, so the
					' message shows an empty name.
					Select Case rs2("Tipologia")
						Case 1	'Struttura
							DesAttivita = CStr(DLookUpQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(rs2("Codice_Struttura"))))
						Case 2	'Corso
							DesAttivita = CStr(DLookUpQ("Descrizione", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(rs2("Codice_Struttura"))))
						Case 3	'Servizio 
							DesAttivita = CStr(DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rs2("Codice_Struttura"))))
					End Select
					Statement = "L'utente non ha l'abilitazione per l'attività " & DesAttivita & ". Impossibile proseguire!"
					Ritorno = Statement
					Exit Do
				Loop
			End If
			rs2.Close()
			Verifica_Attivita_NonConsentite = Ritorno
L_Exit:
			Exit Function
		Catch ex As Exception
			' On error TuttoOK is cleared, the error is logged and the function returns Nothing.
			TuttoOK = False
			MsgErrore = ex.Message.ToString
			Dim Errore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
			Call WriteLog(Errore)
			Verifica_Attivita_NonConsentite = Nothing
		Finally
			rs2 = Nothing
		End Try
	End Function
	''' <summary>
	''' Recursively expands the Distinte_Abbonamenti tree below Articolo, writing
	''' wTmp_DistinteWeb_SQL rows tagged with Radice and Cliente. Livello and Livello_p are shared
	''' class fields. Each call raises both on entry and lowers both on a normal return, so they
	''' track the depth across the recursion. Returns 1 on success, and 0 on error or for a leaf
	''' found at Livello_p 0.
	''' </summary>
	Private Function Esplosione_Gruppi_Abbonamenti(ByRef Radice As Object, ByRef Articolo As Object, ByRef Cliente As Object) As Object
		'*******************************
		' Esplosione distinte abbonamenti
		'*******************************
		Const NomeFunzione As String = "Esplosione_Gruppi_Abbonamenti"
		Dim StrSql, StrSql2 As String
		Dim Figlio As String
		Dim Padre As String
		Dim valore As Object
		Dim rs As SqlDataReader
		Try
			'Ripristinata connessione al Database se risultava chiusa
			If cnGlob.State <> ConnectionState.Open Then
				cnGlob.ConnectionString = strConnection
				cnGlob.Open()
			End If
			'Timbro un nuovo livello
			Livello = Livello + 1
			Livello_p = Livello_p + 1
			If CShort(DCountQ("*", "Distinte_Abbonamenti", "Codice_Padre=" & CChrQ(Articolo), 0)) = 0 Then
				' Livello_p is 0 here only if it was -1 before this call. In that case nothing is
				' written and 0 is returned. Otherwise the row that the parent call already
				' inserted for this article gets Foglia = -1, which marks it as a leaf.
				If Livello_p = 0 Then
					Esplosione_Gruppi_Abbonamenti = 0
				Else
					StrSql = "UPDATE wTmp_DistinteWeb_SQL " & _
							 " SET Foglia = -1 " & _
							 " WHERE Cd_figlio=" & CChrQ(Articolo) & _
							 " AND Codice_Cliente=" & CChrQ(Cliente)
					RunCommandFromSQL(StrSql, Nothing, 30)
					Livello = Livello - 1
					Livello_p = Livello_p - 1
					Esplosione_Gruppi_Abbonamenti = 1
				End If
				' Jumps past the inserts and the recursion, because a leaf has nothing more to
				' expand.
				GoTo L_Exit
			End If
			' Bulk-inserts every direct child that exists in Anagrafica_Abbonamenti, with Fatto 0
			' and the child's description. These children are not expanded further here.
			StrSql = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Fatto, Codice_Cliente) " & _
					 " SELECT " & CChrQ(Radice) & _
							   ", " & CChrQ(Articolo) & _
							   ", Distinte_Abbonamenti.Codice_Figlio, " & Num_SqlQ(Livello) & _
							   ", " & Num_SqlQ(Livello_p) & _
							   ", Anagrafica_Abbonamenti.Descrizione, " & _
							   "0, " & CChrQ(Cliente) & _
					 " FROM Distinte_Abbonamenti" & _
									 " INNER JOIN Anagrafica_Abbonamenti ON Distinte_Abbonamenti.Codice_Figlio = Anagrafica_Abbonamenti.Codice_Abbonamento " & _
					 " WHERE (Distinte_Abbonamenti.Codice_Padre = " & CChrQ(Articolo) & ") " & _
					 " ORDER BY Anagrafica_Abbonamenti.Descrizione"
			RunCommandFromSQL(StrSql, Nothing, 30)
			'Caricamento Gruppi
			StrSql = "SELECT Tabella_Gruppi.DesGruppo AS Descrizione," & _
			"Distinte_Abbonamenti.Codice_Padre,Distinte_Abbonamenti.Codice_Figlio  " & _
			"FROM Distinte_Abbonamenti INNER JOIN Tabella_Gruppi ON Distinte_Abbonamenti.Codice_Figlio = Tabella_Gruppi.Codice  " & _
			"WHERE (Distinte_Abbonamenti.Codice_Padre = " & CChrQ(Articolo) & ") " & _
			"ORDER BY Distinte_Abbonamenti.Codice_Figlio"
			rs = GetReaderFromSQL(StrSql, Nothing, 30)
			If rs.HasRows = True Then
				Do While rs.Read()
					'Inserimento records nella tabella WebTmp...
					Figlio = CStr(rs("Codice_Figlio"))
					Padre = CStr(rs("Codice_Padre"))
					valore = rs("Descrizione")
					StrSql2 = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Codice_Cliente) " & _
							 " VALUES (" & CChrQ(Radice) & _
										", " & CChrQ(Articolo) & _
										", " & CChrQ(Figlio) & _
										", " & Livello & _
										", " & Livello_p & _
										", " & CChrQ(valore) & _
										", " & CChrQ(Cliente) & ")"
					RunCommandFromSQL(StrSql2, Nothing, 30)
					' Depth first: the whole subtree of Figlio is written before the next sibling
					' group is read. The result of the recursive call is not checked.
					Ritorno = Esplosione_Gruppi_Abbonamenti(Radice, Figlio, Cliente)
				Loop
			Else
				' With no group children, a row with a Null child and Fatto 1 is written for
				' Articolo. This also happens when the first insert added subscription children.
				StrSql2 = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Fatto, Codice_Cliente) " & _
						 " VALUES (" & CChrQ(Radice) & _
									", " & CChrQ(Articolo) & _
									", " & "Null" & _
									", " & Livello & _
									", " & Livello_p & _
									", " & "Null" & _
									", 1" & _
									", " & CChrQ(Cliente) & ")"
				RunCommandFromSQL(StrSql2, Nothing, 30)
			End If
			rs.Close()
			'Ritorna un livello
			Livello = Livello - 1
			Livello_p = Livello_p - 1
			Esplosione_Gruppi_Abbonamenti = 1
L_Exit:
			Exit Function
		Catch ex As Exception
			TuttoOK = False
			MsgErrore = ex.Message.ToString
			Dim Errore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
			Call WriteLog(Errore)
			Esplosione_Gruppi_Abbonamenti = 0
		Finally
			rs = Nothing
		End Try
	End Function
	''' <summary>
	''' Busy-waits until Ritardo whole seconds have passed on the Timer clock. A Ritardo of 0
	''' returns at once. Int truncates the difference, so with Ritardo 2 the loop ends once 2.0
	''' seconds have elapsed.
	''' </summary>
	Private Function Attendi(ByRef Ritardo As Short)
		Const NomeFunzione As String = "Attendi"
		Dim t1 As Double
		Try
			If Ritardo = 0 Then Exit Function
			t1 = Timer
			Do
			Loop Until Int(Timer - t1) >= Ritardo
L_Exit:
			Exit Function
		Catch ex As Exception
			TuttoOK = False
			MsgErrore = ex.Message.ToString
			Dim Errore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
			Call WriteLog(Errore)
		End Try
	End Function
#End Region

#Region " Obsoleta - ELIMINARE"
	''' <summary>
	''' Strips one leading and one trailing "#" and returns the rest. Null or empty input returns
	''' Nothing. NomeVar is ByRef, so the caller's variable is stripped too. For example, "#abc#"
	''' gives "abc", and "##" becomes "#" after the first step and "" after the second.
	''' </summary>
	Private Function LinkZeroSeNullo(ByRef NomeVar As Object) As String
		'*******************************
		'Toglie il carattere # iniziale e finale dal link;
		'restituisce Nothing se il link non è definito
		'*******************************
		Const NomeFunzione As String = "LinkZeroSeNullo"
		Try
			If Nullo_Vuoto(NomeVar) Then
				LinkZeroSeNullo = Nothing
			Else
				'Check se lnkBase inizia per #
				If Left(NomeVar, 1) = "#" Then
					NomeVar = Right(NomeVar, Len(NomeVar) - 1)
				End If
				'Check se lnkBase finisce con #
				If Right(NomeVar, 1) = "#" Then
					NomeVar = Left(NomeVar, Len(NomeVar) - 1)
				End If
				LinkZeroSeNullo = NomeVar
			End If
		Catch ex As Exception
			TuttoOK = False
			MsgErrore = ex.Message.ToString
			Dim Errore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
			Call WriteLog(Errore)
			LinkZeroSeNullo = Nothing
		End Try
	End Function
#End Region

#Region " OBSOLETE.... DA ELIMINARE"
	''' <summary>
	''' For op 1, converts Orario to minutes since midnight as hour times 60 plus minutes. For
	''' example, 14:35 gives 14*60+35 = 875. Any other op returns 0.
	''' </summary>
	Private Function Converti_Ora(ByRef op As Object, ByRef Orario As Object) As Integer
		'********************************
		'Riceve l'orario e restituisce
		'il numero di minuti che sono trascorsi da mezzanotte.
		'********************************
		Const NomeFunzione As String = "Converti_Ora"
		Dim Ritorno As Integer
		Dim OraToMinut As Integer
		Dim MinutIntDelGiorno As Integer
		Try
		If op = 1 Then
			OraToMinut = DatePart(DateInterval.Hour, CDate(Orario))
			If OraToMinut = 0 Or OraToMinut = 24 Then OraToMinut = 0
			OraToMinut = OraToMinut * 60
			MinutIntDelGiorno = DatePart(DateInterval.Minute, CDate(Orario))
			Ritorno = OraToMinut + MinutIntDelGiorno
		End If
		Converti_Ora = Ritorno
L_Exit:
		Exit Function
		Catch ex As Exception
			TuttoOK = False
			MsgErrore = ex.Message.ToString
			Dim Errore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
			Call WriteLog(Errore)
			Converti_Ora = Nothing
		End Try
	End Function
#End Region

	''' <summary>
	''' Builds a CONFEMAIL fragment with the first Registrazioni_Web ID_Web where TipoOp is 1 for
	''' EMail, plus the activation URL. The Finally block always appends ESITO, ERRMSG and the
	''' closing tag. An unregistered address leaves Key at 0 and sets TuttoOK to False with a
	''' message. An exception thrown earlier leaves out ATTIVAZ and URLATTIVAZ.
	''' </summary>
	Public Function EMail_Conferma(ByRef EMail As String,
								   ByRef Url_Attiva As String) As String
		Dim Risultato As String
		Dim query As String
		Dim Key As Integer
		Const NomeFunzione As String = "EMail_Conferma"
		Dim Ritorno As Integer
		Dim OraToMinut As Integer
		Dim MinutIntDelGiorno As Integer
		Dim rs As SqlDataReader

		Dim DataX As String = Format(Today, "dd/MM/yyyy")

		Risultato = "<CONFEMAIL>"
		Try
			TuttoOK = 1
			MsgErrore = Nothing

			'Ripristinata connessione al Database se risultava chiusa
			If cnGlob.State <> ConnectionState.Open Then
				cnGlob.ConnectionString = strConnection
				cnGlob.Open()
			End If

			query = "SELECT TOP 1 ID_Web " & _
					" FROM Registrazioni_Web " & _
					" WHERE TipoOp=1" & _
					" AND EMail=" & CChrQ(EMail)
			rs = GetReaderFromSQL(query, Nothing, 30)
			If rs.HasRows = True Then
				Do While rs.Read()
					Key = rs("ID_Web")
					Exit Do
				Loop
			Else
				TuttoOK = False
				MsgErrore = "Attenzione! EMail non registrata correttamente. Effettuare nuovamente la procedura di registrazione."
			End If
			rs.Close()

			Risultato += "<ATTIVAZ>" & BW_CStr(Key) & "</ATTIVAZ>"
			' Url_Attiva sits inside CDATA, so characters such as & or < in the URL need no
			' escaping.
			Risultato += "<URLATTIVAZ><![CDATA[" & Url_Attiva & "]]></URLATTIVAZ>"

lExit:
			Exit Function
		Catch ex As Exception
			TuttoOK = False
			MsgErrore = ex.Message.ToString
			Dim Errore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
			Call WriteLog(Errore)
		Finally
			Risultato += "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
			Risultato += "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

			Risultato += "</CONFEMAIL>"
			EMail_Conferma = Risultato
			rs = Nothing
			' This method closes the shared connection on the way out, after the result string is
			' complete.
			If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
		End Try
	End Function

	''' <summary>
	''' Returns the capacity MaxClienti for Attivita. The two-letter code prefix ST, CS or SE picks
	''' the table. For CS and SE, a positive IDOrario reads the timetable row instead of the master
	''' record. An unknown prefix leaves 0, unless an override matches.
	''' </summary>
	Private Function Capienza_Attivita(ByRef Attivita As Object,
									   ByRef IDOrario As Object,
									   ByRef Datarif As Object) As Integer
		Const NomeFunzione As String = "Capienza_Attivita"
		Dim StrSql As String
		Dim Ritorno As Object
		Dim rs As SqlDataReader
		Try
			Ritorno = 0
			If cnGlob.State <> ConnectionState.Open Then
				cnGlob.ConnectionString = strConnection
				cnGlob.Open()
			End If
			Select Case Left(CStr(Attivita), 2)
				Case "ST"
					Ritorno = DLookUpQ("MaxClienti", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(Attivita))
				Case "CS"
					If IDOrario > 0 Then
						Ritorno = DLookUpQ("MaxClienti", "Orario_Istruttori_Corsi", "Codice_Corso=" & CChrQ(Attivita) & " AND ID=" & CLng(IDOrario))
					Else
						Ritorno = DLookUpQ("MaxClienti", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(Attivita))
					End If
				Case "SE"
					If IDOrario > 0 Then
						Ritorno = DLookUpQ("MaxClienti", "Orario_Servizi", "Codice_Servizio=" & CChrQ(Attivita) & " AND ID=" & CLng(IDOrario))
					Else
						Ritorno = DLookUpQ("MaxClienti", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(Attivita))
					End If
			End Select
			' An override applies when its row covers all timetables (IDOrario 0) or the given
			' one, and when its DaData–AData range contains Datarif. ORDER BY ID DESC makes the
			' most recently added row win. For example, with valid rows ID 4 at capacity 20 and ID
			' 9 at capacity 12, the result is 12.
			StrSql = "SELECT TOP 1 MaxClienti " & _
					 " FROM Capienza_Attivita_Mod " & _
					 " WHERE Codice=" & CChrQ(Attivita) & _
					 " And (IDOrario=0 Or IDOrario=" & CLng(IDOrario) & ")" & _
					 " And DaData<=" & Data_SqlQ(Datarif) & _
					 " And AData>=" & Data_SqlQ(Datarif) & _
					 " ORDER BY ID DESC"
			rs = GetReaderFromSQL(StrSql, Nothing, 30)
			If rs.HasRows = True Then
				Do While rs.Read()
					' A matching override replaces the value found in the master or timetable
					' table.
					Ritorno = rs("MaxClienti")
					Exit Do
				Loop
			End If
			rs.Close()
			Capienza_Attivita = Ritorno
L_Exit:
			Exit Function
		Catch ex As Exception
			TuttoOK = False
			MsgErrore = ex.Message.ToString
			Dim Errore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
			Call WriteLog(Errore)
			Capienza_Attivita = Nothing
		Finally
			rs = Nothing
		End Try
	End Function

End Class
