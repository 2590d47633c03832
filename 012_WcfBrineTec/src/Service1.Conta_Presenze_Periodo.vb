' Counts a client's attendance records within a date range, limited to the weekdays enabled in a
' stored interval and optionally to a structure, enrollment, add-on and package. The method first
' reads seven day flags from Intervalli_DD. It then builds a COUNT query over Presenze joined to
' Presenze_Strutture. Weekday clauses derived from the flags are appended before the query runs.
' One data reader is reused for both queries, and the Finally block closes whichever one is still
' open.
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.OleDb
Imports System.Web.Script.Serialization
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Security.Cryptography

Partial Public Class Service1
    Implements IService1

    ''' <summary>
    ''' Returns the count as an untyped value. The caller must pass Data1 &lt;= Data2 for BETWEEN to
    ''' match any rows. Optional filters are skipped when Codice_Struttura is null or empty and when
    ''' Aggiunta or ID_Pacchetto is zero or negative.
    ''' </summary>
    Private Function Conta_Presenze_Periodo(Cliente, IDIntervallo, Data1, Data2, Iscrizione, Aggiunta, Optional Codice_Struttura = Nothing, Optional ID_Pacchetto = 0)
        Dim MyReader As SqlClient.SqlDataReader = Nothing
        Try
            Dim Contatore As Integer = 0
            Dim WhereCondition1 As Integer
            Dim WhereCondition2 As Integer
            Dim Lunedi0 As Integer = 0
            Dim Martedi0 As Integer = 0
            Dim Mercoledi0 As Integer = 0
            Dim Giovedi0 As Integer = 0
            Dim Venerdi0 As Integer = 0
            Dim Sabato0 As Integer = 0
            Dim Domenica0 As Integer = 0

            Dim DayOfWeek As Integer = Weekday(Data2, DayOfWeek:=vbMonday)

            ' SQL is not declared in this method, so each call overwrites that shared member.
            SQL = "SELECT TOP 1 Lun, Mar, Mer, Gio, Ven, Sab, Dom FROM Intervalli_DD WHERE ID=" & Num_SqlQ(IDIntervallo)
            MyReader = GetReaderFromSQL(SQL, 30)
            ' If the interval ID has no row, all seven flags stay 0. Every weekday is then
            ' excluded and the count is 0.
            If MyReader.HasRows Then
                While MyReader.Read()
                    Lunedi0 = MyReader("Lun")
                    Martedi0 = MyReader("Mar")
                    Mercoledi0 = MyReader("Mer")
                    Giovedi0 = MyReader("Gio")
                    Venerdi0 = MyReader("Ven")
                    Sabato0 = MyReader("Sab")
                    Domenica0 = MyReader("Dom")
                End While
            End If
            MyReader.Close()

            ' With a structure code, each matching Presenze_Strutture row is counted. Without one,
            ' distinct ID_Presenza values are counted instead, so a presence linked to several
            ' structures counts once.
            If Not Nullo_Vuoto(Codice_Struttura) Then
                SQL = "SELECT Count(Presenze_Strutture.ID) AS ContPresenzeStruttura " &
                  " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza " &
                  " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza Between " & Data_SqlQ(Data1) _
                  & " And " & Data_SqlQ(Data2) & " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Codice_Struttura)
            Else
                SQL = "SELECT Count(Distinct Presenze_Strutture.ID_Presenza) AS ContPresenzeStruttura " &
                  " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza " &
                  " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Presenze.Data_Presenza Between " & Data_SqlQ(Data1) _
                  & " And " & Data_SqlQ(Data2)
            End If

            ' These filters are appended before the weekday clauses, because those clauses are
            ' concatenated onto the end of SQL at query time.
            If Not Nullo_Vuoto(Iscrizione) Then
                SQL += " AND Presenze_Strutture.Iscrizione=" & CChrQ(Iscrizione)
            End If

            If Aggiunta > 0 Then
                SQL += " AND Presenze_Strutture.ID_Aggiunta=" & Num_SqlQ(Aggiunta)
            End If

            If ID_Pacchetto > 0 Then
                SQL += " AND Presenze_Strutture.ID_Pacchetto=" & Num_SqlQ(ID_Pacchetto)
            End If

            ' WhereCondition1 and WhereCondition2 act as "group opened" flags. The first enabled
            ' day opens an "AND (" group of = tests joined by OR. The first disabled day opens a
            ' separate "AND (" group of <> tests joined by AND.
            WhereCondition1 = 0
            Dim WhereCondition11 As String = ""
            WhereCondition2 = 0
            Dim WhereCondition22 As String = ""
            ' The numbers follow DATEPART(weekday) with SQL Server's default DATEFIRST of 7:
            ' Sunday=1, Monday=2 … Saturday=7. With a different DATEFIRST setting, the flags would
            ' map to different days.
            If Lunedi0 <> 0 Then
                If WhereCondition1 = 0 Then
                    WhereCondition1 = 1
                    WhereCondition11 += " AND (DATEPART(weekday,Presenze.Data_Presenza)=2"
                Else
                    WhereCondition11 += " OR DATEPART(weekday,Presenze.Data_Presenza)=2"
                End If
            Else
                If WhereCondition2 = 0 Then
                    WhereCondition2 = 1
                    WhereCondition22 += " AND (DATEPART(weekday,Presenze.Data_Presenza)<>2"
                Else
                    WhereCondition22 += " AND DATEPART(weekday,Presenze.Data_Presenza)<>2"
                End If
            End If
            If Martedi0 <> 0 Then
                If WhereCondition1 = 0 Then
                    WhereCondition1 = 1
                    WhereCondition11 += " AND (DATEPART(weekday,Presenze.Data_Presenza)=3"
                Else
                    WhereCondition11 += " OR DATEPART(weekday,Presenze.Data_Presenza)=3"
                End If
            Else
                If WhereCondition2 = 0 Then
                    WhereCondition2 = 1
                    WhereCondition22 += " AND (DATEPART(weekday,Presenze.Data_Presenza)<>3"
                Else
                    WhereCondition22 += " AND DATEPART(weekday,Presenze.Data_Presenza)<>3"
                End If
            End If
            If Mercoledi0 <> 0 Then
                If WhereCondition1 = 0 Then
                    WhereCondition1 = 1
                    WhereCondition11 += " AND (DATEPART(weekday,Presenze.Data_Presenza)=4"
                Else
                    WhereCondition11 += " OR DATEPART(weekday,Presenze.Data_Presenza)=4"
                End If
            Else
                If WhereCondition2 = 0 Then
                    WhereCondition2 = 1
                    WhereCondition22 += " AND (DATEPART(weekday,Presenze.Data_Presenza)<>4"
                Else
                    WhereCondition22 += " AND DATEPART(weekday,Presenze.Data_Presenza)<>4"
                End If
            End If
            If Giovedi0 <> 0 Then
                If WhereCondition1 = 0 Then
                    WhereCondition1 = 1
                    WhereCondition11 += " AND (DATEPART(weekday,Presenze.Data_Presenza)=5"
                Else
                    WhereCondition11 += " OR DATEPART(weekday,Presenze.Data_Presenza)=5"
                End If
            Else
                If WhereCondition2 = 0 Then
                    WhereCondition2 = 1
                    WhereCondition22 += " AND (DATEPART(weekday,Presenze.Data_Presenza)<>5"
                Else
                    WhereCondition22 += " AND DATEPART(weekday,Presenze.Data_Presenza)<>5"
                End If
            End If
            If Venerdi0 <> 0 Then
                If WhereCondition1 = 0 Then
                    WhereCondition1 = 1
                    WhereCondition11 += " AND (DATEPART(weekday,Presenze.Data_Presenza)=6"
                Else
                    WhereCondition11 += " OR DATEPART(weekday,Presenze.Data_Presenza)=6"
                End If
            Else
                If WhereCondition2 = 0 Then
                    WhereCondition2 = 1
                    WhereCondition22 += " AND (DATEPART(weekday,Presenze.Data_Presenza)<>6"
                Else
                    WhereCondition22 += " AND DATEPART(weekday,Presenze.Data_Presenza)<>6"
                End If
            End If
            If Sabato0 <> 0 Then
                If WhereCondition1 = 0 Then
                    WhereCondition1 = 1
                    WhereCondition11 += " AND (DATEPART(weekday,Presenze.Data_Presenza)=7"
                Else
                    WhereCondition11 += " OR DATEPART(weekday,Presenze.Data_Presenza)=7"
                End If
            Else
                If WhereCondition2 = 0 Then
                    WhereCondition2 = 1
                    WhereCondition22 += " AND (DATEPART(weekday,Presenze.Data_Presenza)<>7"
                Else
                    WhereCondition22 += " AND DATEPART(weekday,Presenze.Data_Presenza)<>7"
                End If
            End If
            If Domenica0 <> 0 Then
                If WhereCondition1 = 0 Then
                    WhereCondition1 = 1
                    WhereCondition11 += " AND (DATEPART(weekday,Presenze.Data_Presenza)=1"
                Else
                    WhereCondition11 += " OR DATEPART(weekday,Presenze.Data_Presenza)=1"
                End If
            Else
                If WhereCondition2 = 0 Then
                    WhereCondition2 = 1
                    WhereCondition22 += " AND (DATEPART(weekday,Presenze.Data_Presenza)<>1"
                Else
                    WhereCondition22 += " AND DATEPART(weekday,Presenze.Data_Presenza)<>1"
                End If
            End If
            ' Each group is closed only if it was opened. With all flags set, only the = group
            ' exists; with none set, only the <> group exists.
            If WhereCondition1 = 1 Then
                WhereCondition11 += ")"
            End If
            If WhereCondition2 = 1 Then
                WhereCondition22 += ")"
            End If

            ' Example: with Lun=1, Mer=1 and the rest 0, the query gets " AND (weekday=2 OR
            ' weekday=4)". It also gets " AND (weekday<>3 AND <>5 AND <>6 AND <>7 AND <>1)", so
            ' only Mondays and Wednesdays are counted.
            MyReader = GetReaderFromSQL(SQL + WhereCondition11 + WhereCondition22, 30)
            If MyReader.HasRows Then
                While MyReader.Read()
                    ' The COUNT query returns a single row, so the loop assigns Contatore once.
                    ' Contatore stays 0 if no row comes back.
                    Contatore = MyReader("ContPresenzeStruttura")
                End While
            End If
            MyReader.Close()

            Conta_Presenze_Periodo = Contatore
            ' Clearing the reference lets the Finally block skip a second close on the success
            ' path.
            MyReader = Nothing

        Catch ex As Exception
            ' On any error, the log text is appended to sError_Glo and no return value is
            ' assigned. The caller then receives Nothing rather than a count.
            sError_Glo += GetErrorLog(ex)
        Finally
            ' Closes the reader left open when an exception interrupts either query.
            If MyReader IsNot Nothing AndAlso Not MyReader.IsClosed Then MyReader.Close()
        End Try
    End Function

End Class
