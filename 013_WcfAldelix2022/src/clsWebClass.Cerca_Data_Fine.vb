' Computes the end date of a period that starts at a reference date, using the length and unit
' stored for one row of Intervalli_DD. It opens the shared connection if needed and reads the
' count and unit code through GetReaderFromSQL. It then shifts the reference date by the count
' minus one and moves to the end of that day, week, month or year. On failure it logs the error,
' sets TuttoOK and MsgErrore, and returns Nothing.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes.SqlXml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Web.HttpServerUtility
Imports System.Web.HttpUtility
Imports System.Data.SqlClient.SqlError
Imports MailKit
Imports System.Security.Cryptography
Imports System.Web

Partial Public Class clsWebClass

    Private Function Cerca_Data_Fine(ByRef Intervallo As Object, ByRef Datarif As Object) As String
        Dim NomeSP As String = "Cerca_Data_Fine"
        Dim strSQL As String
        Dim MySqlRd As SqlDataReader
        Dim Today As Date
        Dim xGiorni As Integer
        Dim xPeriodo As Integer
        Dim giorno As Object
        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            Today = CDate(Format(DateAndTime.Today, "dd/MM/yyyy"))
            ' Datarif is ByRef, so an empty or null reference date is replaced in the caller's
            ' variable with today's date as a string.
            If Nullo_Vuoto(Datarif) Then
                Datarif = BW_CStr(Today)
            End If
            ' With these zero defaults, a missing row matches no case below and the function
            ' returns Nothing.
            xGiorni = 0
            xPeriodo = 0
            strSQL = "SELECT DDIntervallo, Periodo_SMA  FROM Intervalli_DD " & _
                     " WHERE ID=" & CLng(Intervallo)
            MySqlRd = GetReaderFromSQL(strSQL, , 30)
            If MySqlRd.HasRows = True Then
                While MySqlRd.Read() = True
                    xGiorni = MySqlRd("DDIntervallo")
                    xPeriodo = MySqlRd("Periodo_SMA")
                    ' Only the first row is read.
                    Exit While
                End While
            End If
            MySqlRd.Close()
            ' Unit codes are 1 days, 2 weeks, 3 months and 4 years. Adding the count minus one
            ' makes the starting period count as the first.
            Select Case xPeriodo
                Case 1
                    Cerca_Data_Fine = DateAdd(DateInterval.Day, xGiorni - 1, CDate(Datarif))
                Case 2
                    Dim temp As Object
                    temp = DateAdd(DateInterval.WeekOfYear, xGiorni - 1, CDate(Datarif))
                    ' For example, a count of 3 from a Wednesday adds two weeks, Weekday with
                    ' Monday first gives 3, and 7 - 3 = 4 more days lands on Sunday.
                    giorno = Weekday(CDate(temp), FirstDayOfWeek.Monday)
                    Cerca_Data_Fine = DateAdd(DateInterval.Day, 7 - giorno, CDate(temp))
                Case 3
                    Dim temp As Object
                    Dim mese As Integer
                    Dim ultimo As Object
                    temp = DateAdd(DateInterval.Month, xGiorni - 1, CDate(Datarif))
                    mese = Month(CDate(temp))
                    ' Picks the last day of the shifted month, giving February 29 when the year
                    ' divides by 4.
                    Select Case mese
                        Case 4, 6, 9, 11
                            ultimo = 30
                        Case 2
                            If Year(CDate(temp)) Mod 4 = 0 Then
                                ultimo = 29
                            Else
                                ultimo = 28
                            End If
                        Case Else
                            ultimo = 31
                    End Select
                    Cerca_Data_Fine = DateSerial(Year(CDate(temp)), Month(CDate(temp)), ultimo)
                Case 4
                    Dim temp As Object
                    temp = DateAdd(DateInterval.Year, xGiorni - 1, CDate(Datarif))
                    Cerca_Data_Fine = DateSerial(Year(CDate(temp)), 12, 31)
            End Select
        Catch ex As Exception
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeSP &
                     " Numero errore: " & Err.Number &
                     " Messaggio errore: " & MsgErrore)
            Cerca_Data_Fine = Nothing
        Finally
            ' Closes the reader when an exception left it open.
            If MySqlRd IsNot Nothing AndAlso Not MySqlRd.IsClosed Then MySqlRd.Close()
            MySqlRd = Nothing
        End Try
    End Function
End Class
