Imports System.Data
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Script.Serialization
Imports System.Net.Mail
Imports RestSharp

Partial Public Class Service1
    Implements IService1

#Region "DBBasic"
    ''' <summary>
    ''' Returns the first column of the first row of a TOP 1 query. It returns Nothing when no row
    ''' matches, when the value is database null or when the query fails. Failures are appended to
    ''' sError_Glo instead of being raised. NomeTabella may be a table name or a full SELECT, whose
    ''' own column list is replaced by NomeCampo.
    ''' </summary>
    Private Function DLookupQ(NomeCampo As Object, NomeTabella As Object, Optional Condizione As Object = Nothing, Optional ReturnNull As Object = Nothing) As Object

        Dim cmdOggetto As New SqlCommand
        Dim adpTesti As New SqlDataAdapter
        Try
            cmdOggetto.Connection = dbConnection
            cmdOggetto.CommandType = CommandType.Text

            Dim dbReader As SqlDataReader

            Dim pos As Integer
            Dim pos1 As String
            Dim pos2 As Integer

            Dim FromSQL As String

            Dim StrSql As String

            ' For a full SELECT, everything from its first FROM onward is kept and any ORDER BY
            ' tail is dropped. With "SELECT a FROM T ORDER BY b", FROM is at 10, so the
            ' 17-character right part is "FROM T ORDER BY b". ORDER BY sits at 8 in that part,
            ' which leaves "FROM T ".
            If Left(Trim(NomeTabella), 6) = "SELECT" Then
                pos = InStr(1, NomeTabella, "FROM", vbTextCompare)
                pos1 = Right(NomeTabella, Len(NomeTabella) - pos + 1)
                pos2 = InStr(1, pos1, "ORDER BY", vbTextCompare)

                If pos2 <> 0 Then
                    pos1 = Left(pos1, pos2 - 1)
                End If

                StrSql = "SELECT TOP 1 " & NomeCampo & " "
                StrSql = StrSql & pos1
            Else
                StrSql = "SELECT TOP 1 " & NomeCampo
                StrSql = StrSql & " FROM " & NomeTabella
            End If

            ' The condition is appended after WHERE as raw SQL text; a null or empty condition
            ' leaves the query unfiltered.
            If Not Nullo_Vuoto(Condizione) Then
                StrSql = StrSql & " WHERE " & Condizione
            End If

            cmdOggetto.CommandText = StrSql

            adpTesti.SelectCommand = cmdOggetto

            ' The reader runs on the shared dbConnection and is closed before returning, so that
            ' connection is free for later commands.
            dbReader = adpTesti.SelectCommand.ExecuteReader()

            If dbReader.HasRows Then
                ' TOP 1 yields at most one row, so this loop runs at most once.
                While (dbReader.Read())
                    If Not IsDBNull(dbReader(0)) Then
                        DLookupQ = dbReader(0)
                    Else
                        DLookupQ = Nothing
                    End If

                End While

            Else
                DLookupQ = Nothing
            End If
            dbReader.Close()
            dbReader = Nothing

        Catch ex As Exception
            ' Errors accumulate in the shared sError_Glo text, and the result is then left as
            ' Nothing.
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
        End Try


    End Function

    ''' <summary>
    ''' Counts rows when NomeCampo is "*", non-null values of a column when op is 0, or distinct
    ''' values of that column for any other op. For "Cd" with op 1 on table T, the text is "SELECT
    ''' Count(Distinct [Cd]) AS E1  FROM T". A SELECT in NomeTabella is trimmed the same way as in
    ''' DLookupQ.
    ''' </summary>
    Private Function DCountQ(NomeCampo As Object, NomeTabella As Object, Condizione As Object, Optional op As Object = 0) As Integer
        Dim dbReader As SqlDataReader
        Try

            Dim pos As Object
            Dim pos1 As Object
            Dim pos2 As Object

            Dim FromSQL As String

            Dim StrSql As String

            If Left(Trim(NomeTabella), 6) = "SELECT" Then
                pos = InStr(1, NomeTabella, "FROM", vbTextCompare)
                pos1 = Right(NomeTabella, Len(NomeTabella) - pos + 1)
                pos2 = InStr(1, pos1, "ORDER BY", vbTextCompare)

                If pos2 <> 0 Then
                    pos1 = Left(pos1, pos2 - 1)
                End If

                ' The column name is wrapped in brackets, so NomeCampo must be a bare column name
                ' here, not an expression.
                If NomeCampo = "*" Then
                    StrSql = "SELECT Count(*) AS E1 "
                ElseIf op = 0 Then
                    StrSql = "SELECT Count([" & NomeCampo & "]) AS E1 "
                Else
                    StrSql = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                End If

                StrSql = StrSql & pos1
            Else

                If NomeCampo = "*" Then
                    StrSql = "SELECT Count(*) AS E1 "
                Else
                    If op = 0 Then
                        StrSql = "SELECT Count([" & NomeCampo & "]) AS E1 "
                    Else
                        StrSql = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                    End If
                End If

                StrSql = StrSql & " FROM " & NomeTabella
            End If

            If Not Nullo_Vuoto(Condizione) Then
                StrSql = StrSql & " WHERE " & Condizione
            End If

            ' GetReaderFromSQL applies its default 30-second timeout here.
            dbReader = GetReaderFromSQL(StrSql)

            If dbReader.HasRows Then
                While (dbReader.Read())
                    DCountQ = dbReader(0)
                    Exit While
                End While
            Else
                DCountQ = 0
            End If

            dbReader.Close()

        Catch ex As Exception
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
            ' Nothing converts to 0 for the Integer result, so a failed count looks the same as an
            ' empty one.
            DCountQ = Nothing
        Finally
            dbReader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns 1 when at least one row matches and 0 otherwise, including on failure, since Nothing
    ''' converts to 0. Unlike the other D functions here, NomeTabella is always placed after FROM as
    ''' a table name.
    ''' </summary>
    Private Function DExistsQ(NomeCampo As Object, NomeTabella As Object, Condizione As Object) As Integer
        Try

            Dim pos As Object
            Dim pos1 As Object
            Dim pos2 As Object

            Dim FromSQL As String

            Dim StrSql As String

            If NomeCampo = "*" Then
                StrSql = "SELECT TOP 1 1 "
            Else
                StrSql = "SELECT TOP 1 [" & NomeCampo & "] "
            End If

            StrSql = StrSql & " FROM " & NomeTabella

            If Not Nullo_Vuoto(Condizione) Then
                StrSql = StrSql & " WHERE " & Condizione
            End If

            Dim dbReader As SqlDataReader

            dbReader = GetReaderFromSQL(StrSql)

            ' Only the presence of a row is checked; the reader is never advanced.
            If dbReader.HasRows Then
                DExistsQ = 1
            Else
                DExistsQ = 0
            End If

            dbReader.Close()

        Catch ex As Exception
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
            DExistsQ = Nothing
        Finally
        End Try

    End Function

    ''' <summary>
    ''' A SELECT in NomeTabella is trimmed as in DLookupQ. A null maximum, as when no row matches,
    ''' gives 0, and the value is converted to Integer on return.
    ''' </summary>
    Private Function DMaxQ(NomeCampo As Object, NomeTabella As Object, Condizione As Object) As Integer
        Dim dbReader As SqlDataReader
        Try

            Dim pos As Object
            Dim pos1 As Object
            Dim pos2 As Object

            Dim FromSQL As String

            Dim StrSql As String

            If Left(Trim(NomeTabella), 6) = "SELECT" Then
                pos = InStr(1, NomeTabella, "FROM", vbTextCompare)
                pos1 = Right(NomeTabella, Len(NomeTabella) - pos + 1)
                pos2 = InStr(1, pos1, "ORDER BY", vbTextCompare)

                If pos2 <> 0 Then
                    pos1 = Left(pos1, pos2 - 1)
                End If

                StrSql = "SELECT Max(" & NomeCampo & ") "
                StrSql = StrSql & pos1
            Else

                StrSql = "SELECT Max(" & NomeCampo & ")"
                StrSql = StrSql & " FROM " & NomeTabella
            End If

            If Not Nullo_Vuoto(Condizione) Then
                StrSql = StrSql & " WHERE " & Condizione
            End If

            dbReader = GetReaderFromSQL(StrSql)
            If dbReader.HasRows Then
                While (dbReader.Read())
                    If Nullo_Vuoto(dbReader(0)) Then
                        DMaxQ = 0
                    Else
                        DMaxQ = dbReader(0)
                    End If
                    Exit While
                End While
            End If
            dbReader.Close()

        Catch ex As Exception
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
            ' As in the other D functions, Nothing becomes 0 in the Integer result.
            DMaxQ = Nothing
        Finally
            dbReader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sums NomeCampo over the table or over the FROM part of a SELECT. NomeCampo is not bracketed
    ''' here, so it may be an expression.
    ''' </summary>
    Private Function DSumQ(NomeCampo As Object, NomeTabella As Object, Condizione As Object) As Integer
        Dim dbReader As SqlDataReader
        Try

            Dim pos As Object
            Dim pos1 As Object
            Dim pos2 As Object

            Dim FromSQL As String

            Dim StrSql As String

            If Left(Trim(NomeTabella), 6) = "SELECT" Then
                pos = InStr(1, NomeTabella, "FROM", vbTextCompare)
                pos1 = Right(NomeTabella, Len(NomeTabella) - pos + 1)
                pos2 = InStr(1, pos1, "ORDER BY", vbTextCompare)

                If pos2 <> 0 Then
                    pos1 = Left(pos1, pos2 - 1)
                End If


                StrSql = "SELECT Sum(" & NomeCampo & ") "
                StrSql = StrSql & pos1
            Else

                StrSql = "SELECT Sum(" & NomeCampo & ")"
                StrSql = StrSql & " FROM " & NomeTabella
            End If

            ' IsNothing is checked before Nullo_Vuoto, so both Nothing and empty text skip the
            ' WHERE clause.
            If Not IsNothing(Condizione) Then
                If Not Nullo_Vuoto(Condizione) Then
                    StrSql = StrSql & " WHERE " & Condizione
                End If
            End If

            dbReader = GetReaderFromSQL(StrSql)
            If dbReader.HasRows Then
                While (dbReader.Read())

                    ' A sum over no matching rows is null, which ZeroSeNullo turns into 0; the
                    ' Double is then converted to the Integer result.
                    DSumQ = ZeroSeNullo(dbReader(0))
                    Exit While

                End While
            Else
                DSumQ = 0
            End If
            dbReader.Close()

        Catch ex As Exception
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
            DSumQ = Nothing
        Finally
            dbReader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Executes a query and hands the open reader to the caller, who must read it and close it.
    ''' CommandTimeout is in seconds. On failure, the error is appended to sError_Glo and Nothing is
    ''' returned.
    ''' </summary>
    Private Function GetReaderFromSQL(ByVal SQLScript As String, Optional pTimeOutCommand As Integer = 30) As SqlDataReader
        Dim CommandoSQL As New SqlCommand
        Dim AdapterSQL As New SqlDataAdapter
        Try

            CommandoSQL.Connection = dbConnection

            CommandoSQL.CommandType = CommandType.Text
            CommandoSQL.CommandTimeout = pTimeOutCommand
            CommandoSQL.CommandText = SQLScript
            AdapterSQL.SelectCommand = CommandoSQL
            GetReaderFromSQL = AdapterSQL.SelectCommand.ExecuteReader()
            ' Disposing the command and adapter here does not close the reader that was already
            ' returned.
            CommandoSQL.Dispose()
            AdapterSQL.Dispose()
            CommandoSQL = Nothing
            AdapterSQL = Nothing

        Catch ex As Exception
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows and gives the affected row count from ExecuteNonQuery,
    ''' which is -1 for statements other than INSERT, UPDATE and DELETE. A failure gives 0 and is
    ''' logged to sError_Glo.
    ''' </summary>
    Private Function RunCommandFromSQL(ByVal SQLScript As String, Optional pTimeOutCommand As Integer = 30) As Integer
        Dim CommandoSQL As New SqlCommand

        Try
            CommandoSQL.Connection = dbConnection

            CommandoSQL.CommandType = CommandType.Text

            CommandoSQL.CommandText = SQLScript

            CommandoSQL.CommandTimeout = pTimeOutCommand

            Dim iRetVal As Integer
            iRetVal = CommandoSQL.ExecuteNonQuery()
            CommandoSQL.Dispose()
            CommandoSQL = Nothing

            RunCommandFromSQL = iRetVal

        Catch ex As Exception
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns the current time of day on a fixed base date chosen by Versione_Aldelix: "7" uses 1
    ''' January 1900, and any other value uses 30 December 1899. At 14:05:09 with "7", the text
    ''' built is "1900-1-1 14:05:09".
    ''' </summary>
    Private Function TimeBW()
        Dim saa As String

        If Versione_Aldelix = "7" Then
            ' Hours and minutes come from TimeOfDay and seconds from Date.Now, each as two digits.
            saa = "1900-1-1 " & Format(TimeOfDay, "HH") & ":" & Format(TimeOfDay, "mm") & ":" & Format(Date.Now, "ss")
        Else
            saa = "1899-12-30 " & Format(TimeOfDay, "HH") & ":" & Format(TimeOfDay, "mm") & ":" & Format(Date.Now, "ss")
        End If

        ' CDate parses the built text into a Date, which is returned untyped as Object.
        TimeBW = CDate(saa)
    End Function

#End Region

End Class
