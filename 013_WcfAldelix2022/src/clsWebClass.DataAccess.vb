Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization
Partial Public Class clsWebClass

    ''' <summary>
    ''' One connection shared by every helper in this class. Each helper sets strConnection and
    ''' opens it whenever State is not Open, so callers never open it themselves, and every reader
    ''' and command below runs on it.
    ''' </summary>
    Public cnGlob As New SqlClient.SqlConnection
    ' Set while a method keeps its writes in one transaction: commands given none run in it.
    Private TransGlob As SqlClient.SqlTransaction

    ''' <summary>
    ''' Counts rows and returns the first column of the first row. It returns 0 when there are no
    ''' rows, or after logging when any step throws. A non-zero op gives Count(Distinct) only when
    ''' NomeTabella is a table name, not a SELECT.
    ''' </summary>
    Private Function DCountQ(ByRef NomeCampo, ByRef NomeTabella, ByRef Condizione, Optional ByRef op = 0) As Integer

        Const NomeFunzione = "DCountQ"
        Dim [iF], iG, iK

        Dim sSQL As String
        Dim objDataReader As SqlClient.SqlDataReader

        Try
            If Not (cnGlob.State = ConnectionState.Open) Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' A SELECT passed as NomeTabella is reused from its first FROM onward, with its own
            ' column list replaced by the Count.
            If Left(Trim(NomeTabella), 6) = "SELECT" Then

                [iF] = InStr(1, NomeTabella, "FROM", vbTextCompare)
                ' Example: "SELECT a FROM T ORDER BY a" has FROM at 10 and length 26. Right keeps
                ' 26-10+1=17 characters, "FROM T ORDER BY a". InStr then finds ORDER BY at 8, and
                ' Left keeps the first 7, "FROM T ".
                iG = Right(NomeTabella, Len(NomeTabella) - [iF] + 1)
                iK = InStr(1, iG, "ORDER BY", vbTextCompare)
                ' ORDER BY is cut off because WHERE is appended after this text and must not
                ' follow an ORDER BY clause.
                If iK <> 0 Then iG = Left(iG, iK - 1)


                If NomeCampo = "*" Then
                    sSQL = "SELECT Count(*) AS E1 "
                Else
                    sSQL = "SELECT Count([" & NomeCampo & "]) AS E1 "
                End If
                sSQL = sSQL & iG

            Else


                If NomeCampo = "*" Then
                    sSQL = "SELECT Count(*) AS E1 "
                Else
                    If op = 0 Then
                        sSQL = "SELECT Count([" & NomeCampo & "]) AS E1 "
                    Else
                        sSQL = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                    End If
                End If
                sSQL = sSQL & " FROM " & NomeTabella

            End If

            ' WHERE is always appended here, so Condizione must hold a condition. An empty one
            ' leaves a bare WHERE, the query fails, and the Catch returns 0.
            sSQL = sSQL & " WHERE " & Condizione

            ' GetReaderFromSQL returns Nothing when the query fails. Reading HasRows on Nothing
            ' then throws, so failures end in this function's Catch and yield 0.
            objDataReader = GetReaderFromSQL(sSQL, Nothing, 30)
            If objDataReader.HasRows Then
                While (objDataReader.Read)
                    DCountQ = objDataReader(0)
                    Exit While
                End While
            Else
                DCountQ = 0
            End If
            objDataReader.Close()
            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            Dim strScrivi As String
            strScrivi = "Funzione: " & NomeFunzione & " Messaggio errore: " & MsgErrore
            Call WriteLog(strScrivi)
            DCountQ = 0
        Finally
            objDataReader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns 1 when at least one row of NomeTabella meets Condizione, and 0 otherwise or on any
    ''' error. NomeCampo plays no part in the query.
    ''' </summary>
    Private Function DExistsQ(ByRef NomeCampo, ByRef NomeTabella, ByRef Condizione) As Integer

        Const NomeFunzione = "DExistsQ"

        Dim sSQL As String

        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' SELECT 1 WHERE EXISTS yields exactly one row or none, so HasRows alone gives the
            ' answer without reading a value.
            sSQL = "SELECT 1  WHERE " & "EXISTS(SELECT * FROM " & NomeTabella & " WHERE " & Condizione & ")"
            Dim objDataReader As SqlClient.SqlDataReader
            objDataReader = GetReaderFromSQL(sSQL, Nothing, 30)
            If objDataReader.HasRows Then
                DExistsQ = 1
            Else
                DExistsQ = 0
            End If
            objDataReader.Close()
            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            Dim strScrivi As String
            strScrivi = "Funzione: " & NomeFunzione & " Messaggio errore: " & MsgErrore
            Call WriteLog(strScrivi)
            DExistsQ = 0
        Finally

        End Try

    End Function

    ''' <summary>
    ''' No return type is declared, so the result is an Object that keeps the column's own type,
    ''' such as a number, date or text. A null maximum, as over no matching rows, becomes 0, and so
    ''' does an error.
    ''' </summary>
    Private Function DMaxQ(ByRef NomeCampo, ByRef NomeTabella, ByRef Condizione)

        Const NomeFunzione = "DMaxQ"

        Dim [iF], iG, iK

        Dim sSQL As String
        Dim objDataReader As SqlClient.SqlDataReader

        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            If Left(Trim(NomeTabella), 6) = "SELECT" Then

                [iF] = InStr(1, NomeTabella, "FROM", vbTextCompare)
                iG = Right(NomeTabella, Len(NomeTabella) - [iF] + 1)
                iK = InStr(1, iG, "ORDER BY", vbTextCompare)
                If iK <> 0 Then iG = Left(iG, iK - 1)

                ' NomeCampo is not bracketed here, unlike in DCountQ, so it may be an expression
                ' as well as a column name.
                sSQL = "SELECT Max(" & NomeCampo & ") "
                sSQL = sSQL & iG

            Else

                sSQL = "SELECT Max(" & NomeCampo & ")"
                sSQL = sSQL & " FROM " & NomeTabella

            End If

            sSQL = sSQL & " WHERE " & Condizione
            objDataReader = GetReaderFromSQL(sSQL, Nothing, 30)
            If objDataReader.HasRows Then
                While (objDataReader.Read)
                    ' Max without GROUP BY always returns one row, which is NULL when nothing
                    ' matches. This test turns that case into 0.
                    If Nullo_Vuoto(objDataReader(0)) Then
                        DMaxQ = 0
                    Else
                        DMaxQ = objDataReader(0)
                    End If

                    Exit While
                End While
            End If
            objDataReader.Close()
            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            Dim strScrivi As String
            strScrivi = "Funzione: " & NomeFunzione & " Messaggio errore: " & MsgErrore
            Call WriteLog(strScrivi)
            DMaxQ = 0
        Finally
            objDataReader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Mirrors DMaxQ with Min. It returns an Object of the column's type, 0 for a null minimum, and
    ''' 0 after a logged error.
    ''' </summary>
    Private Function DMinQ(ByRef NomeCampo, ByRef NomeTabella, ByRef Condizione)

        Const NomeFunzione = "DMinQ"

        Dim [iF], iG, iK

        Dim sSQL As String
        Dim objDataReader As SqlClient.SqlDataReader

        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            If Left(Trim(NomeTabella), 6) = "SELECT" Then

                [iF] = InStr(1, NomeTabella, "FROM", vbTextCompare)
                iG = Right(NomeTabella, Len(NomeTabella) - [iF] + 1)
                iK = InStr(1, iG, "ORDER BY", vbTextCompare)
                If iK <> 0 Then iG = Left(iG, iK - 1)

                sSQL = "SELECT Min(" & NomeCampo & ") "
                sSQL = sSQL & iG

            Else

                sSQL = "SELECT Min(" & NomeCampo & ")"
                sSQL = sSQL & " FROM " & NomeTabella

            End If

            sSQL = sSQL & " WHERE " & Condizione
            objDataReader = GetReaderFromSQL(sSQL, Nothing, 30)
            If objDataReader.HasRows Then
                While (objDataReader.Read)
                    If Nullo_Vuoto(objDataReader(0)) Then
                        DMinQ = 0
                    Else
                        DMinQ = objDataReader(0)
                    End If
                    Exit While
                End While
            End If
            objDataReader.Close()
            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            Dim strScrivi As String
            strScrivi = "Funzione: " & NomeFunzione & " Messaggio errore: " & MsgErrore
            Call WriteLog(strScrivi)
            DMinQ = 0
        Finally
            objDataReader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a Sum in the same way as DMaxQ and returns it as a Double, with 0.0 on error.
    ''' </summary>
    Private Function DSumQ(ByRef NomeCampo, ByRef NomeTabella, ByRef Condizione) As Double

        Const NomeFunzione = "DSumQ"

        Dim [iF], iG, iK

        Dim sSQL As String
        Dim objDataReader As SqlClient.SqlDataReader

        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            If Left(Trim(NomeTabella), 6) = "SELECT" Then

                [iF] = InStr(1, NomeTabella, "FROM", vbTextCompare)
                iG = Right(NomeTabella, Len(NomeTabella) - [iF] + 1)
                iK = InStr(1, iG, "ORDER BY", vbTextCompare)
                If iK <> 0 Then iG = Left(iG, iK - 1)

                sSQL = "SELECT Sum(" & NomeCampo & ") "
                sSQL = sSQL & iG

            Else

                sSQL = "SELECT Sum(" & NomeCampo & ")"
                sSQL = sSQL & " FROM " & NomeTabella

            End If

            ' Unlike the other helpers, WHERE is added only when Condizione is neither Nothing nor
            ' empty according to Nullo_Vuoto. A blank condition therefore sums every row of the
            ' source.
            If Not IsNothing(Condizione) Then
                If Not (Nullo_Vuoto(Condizione)) Then sSQL = sSQL & " WHERE " & Condizione
            End If
            objDataReader = GetReaderFromSQL(sSQL, Nothing, 30)
            If objDataReader.HasRows Then
                While (objDataReader.Read)
                    ' Sum over no matching rows yields NULL, so the value goes through ZeroSeNullo
                    ' before it becomes the Double result.
                    DSumQ = ZeroSeNullo(objDataReader(0))
                    Exit While
                End While
            Else
                DSumQ = 0.0#
            End If
            objDataReader.Close()
            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            Dim strScrivi As String
            strScrivi = "Funzione: " & NomeFunzione & " Messaggio errore: " & MsgErrore
            Call WriteLog(strScrivi)
            DSumQ = 0.0#
        Finally
            objDataReader = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns the first column of the first row. It returns Nothing when there is no row, when
    ''' Nullo_Vuoto judges the value null or empty, or after a logged error.
    ''' </summary>
    Private Function DLookUpQ(ByRef NomeCampo, ByRef NomeTabella, ByRef Condizione)

        Const NomeFunzione = "DLookupQ"

        Dim [iF], iG, iK
        Dim sSQL As String
        Dim objDataReader As SqlClient.SqlDataReader

        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If


            If Left(Trim(NomeTabella), 6) = "SELECT" Then

                [iF] = InStr(1, NomeTabella, "FROM", vbTextCompare)
                iG = Right(NomeTabella, Len(NomeTabella) - [iF] + 1)
                iK = InStr(1, iG, "ORDER BY", vbTextCompare)
                ' Because ORDER BY is removed from a SELECT source, the first row read depends on
                ' the database's order. Put any needed choice of row into Condizione.
                If iK <> 0 Then iG = Left(iG, iK - 1)

                sSQL = "SELECT " & NomeCampo & " "
                sSQL = sSQL & iG

            Else

                sSQL = "SELECT " & NomeCampo
                sSQL = sSQL & " FROM " & NomeTabella

            End If

            sSQL = sSQL & " WHERE " & Condizione

            objDataReader = GetReaderFromSQL(sSQL, Nothing, 30)
            If objDataReader.HasRows Then
                While (objDataReader.Read)
                    If Not Nullo_Vuoto(objDataReader(0)) Then
                        DLookUpQ = objDataReader(0)
                    Else
                        DLookUpQ = Nothing
                    End If
                    Exit While
                End While
            Else
                DLookUpQ = Nothing
            End If
            objDataReader.Close()
            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            Dim strScrivi As String
            strScrivi = "Funzione: " & NomeFunzione & " Messaggio errore: " & MsgErrore
            Call WriteLog(strScrivi)
            DLookUpQ = Nothing
        Finally
            objDataReader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs a query and hands back its open reader. The caller must close it, since it stays on
    ''' cnGlob. On failure the error is logged to MsgErrore and WriteLog, and the result is Nothing.
    ''' </summary>
    Private Function GetReaderFromSQL(ByVal SQLScript As String, Optional ByVal pObjTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal pTimeOutCommand As Integer = 30) As SqlClient.SqlDataReader

        Dim objCommand As New SqlClient.SqlCommand
        Dim objDataAdapter As New SqlClient.SqlDataAdapter

        Const NomeFunzione = "GetReaderFromSQL"

        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' An explicit pObjTrans takes precedence. Only when none is given does the command
            ' join TransGlob, if that is set.
            If IsNothing(pObjTrans) Then pObjTrans = TransGlob
            With objCommand
                .Connection = cnGlob
                .CommandType = CommandType.Text

                If Not IsNothing(pObjTrans) Then
                    .Transaction = pObjTrans
                End If
                .CommandTimeout = pTimeOutCommand
                .CommandText = SQLScript
            End With

            objDataAdapter.SelectCommand = objCommand
            Dim objDataReader As SqlClient.SqlDataReader

            objDataReader = objDataAdapter.SelectCommand.ExecuteReader
            GetReaderFromSQL = objDataReader
            Exit Function
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            Dim strScrivi As String
            strScrivi = "Funzione: " & NomeFunzione & " Messaggio errore: " & MsgErrore
            Call WriteLog(strScrivi)
        Finally
            ' Only the command and adapter are disposed here. The returned reader is left open for
            ' the caller.
            objCommand.Dispose()
            objDataAdapter.Dispose()
            objCommand = Nothing
            objDataAdapter = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Executes a non-query and returns ExecuteNonQuery's affected-row count. After a logged
    ''' exception the result is the Integer default 0, the same as a statement that touched no rows,
    ''' so check MsgErrore to tell the two apart.
    ''' </summary>
    Private Function RunCommandFromSQL(ByVal SQLScript As String, Optional ByVal pObjTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal pTimeOutCommand As Integer = 30) As Integer

        Dim objCommand As New SqlClient.SqlCommand

        Const NomeFunzione = "RunCommandFromSQL"

        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Falls back on TransGlob in the same way as GetReaderFromSQL, so writes made while a
            ' transaction is held join it.
            If IsNothing(pObjTrans) Then pObjTrans = TransGlob
            With objCommand
                .Connection = cnGlob
                .CommandType = CommandType.Text
                .CommandText = SQLScript
                If Not IsNothing(pObjTrans) Then
                    .Transaction = pObjTrans
                End If
                .CommandTimeout = pTimeOutCommand
            End With

            RunCommandFromSQL = objCommand.ExecuteNonQuery()
            Exit Function
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            Dim strScrivi As String
            strScrivi = "Funzione: " & NomeFunzione & " Messaggio errore: " & MsgErrore
            Call WriteLog(strScrivi)
        Finally
            objCommand.Dispose()
            objCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counts rows by reading the whole result one row at a time, which suits any SELECT but costs
    ''' a full read. The result is 0 for no rows and also after a logged error.
    ''' </summary>
    Private Function GetRecordCountFromSQL(ByVal SQLScript As String, Optional ByVal pObjTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal pTimeOutCommand As Integer = 30) As Long

        Dim objCommand As New SqlClient.SqlCommand
        Dim objDataAdapter As New SqlClient.SqlDataAdapter

        Const NomeFunzione = "GetRecordCountFromSQL"
        Dim objDataReader As SqlClient.SqlDataReader = Nothing

        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Only pObjTrans is used for the transaction here. TransGlob is not consulted.
            With objCommand
                .Connection = cnGlob
                .CommandType = CommandType.Text
                If Not IsNothing(pObjTrans) Then
                    .Transaction = pObjTrans
                End If
                .CommandTimeout = pTimeOutCommand
                .CommandText = SQLScript
            End With

            Dim RetVal As Long = 0

            objDataAdapter.SelectCommand = objCommand

            objDataReader = objDataAdapter.SelectCommand.ExecuteReader
            If objDataReader.HasRows Then
                While (objDataReader.Read)
                    RetVal = RetVal + 1
                End While
            End If
            objDataReader.Close()
            GetRecordCountFromSQL = RetVal
            Exit Function
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            Dim strScrivi As String
            strScrivi = "Funzione: " & NomeFunzione & " Messaggio errore: " & MsgErrore
            Call WriteLog(strScrivi)
        Finally
            objCommand.Dispose()
            objDataAdapter.Dispose()
            objCommand = Nothing
            objDataAdapter = Nothing
            ' On the exception path the reader may still be open. Closing it here frees cnGlob for
            ' the next command.
            If Not IsNothing(objDataReader) AndAlso Not objDataReader.IsClosed Then objDataReader.Close()
        End Try

    End Function

    ''' <summary>
    ''' Starts a file or program through the Windows shell. pOperation is the shell verb, and pParam
    ''' holds the arguments. The call does not wait for the started process.
    ''' </summary>
    Friend Sub ProcShellExecute(ByVal pPathFileName As String, ByVal pOperation As String, ByVal pParam As String, Optional ByVal WinStyle As ProcessWindowStyle = ProcessWindowStyle.Normal)

        Dim p As New System.Diagnostics.Process
        With p.StartInfo
            .FileName = pPathFileName
            .UseShellExecute = True
            .Verb = pOperation
            .Arguments = pParam
            .LoadUserProfile = True
            .WindowStyle = WinStyle
        End With
        p.Start()
        ' Dispose releases only this Process object's resources. The started process keeps
        ' running.
        p.Dispose()

    End Sub

    ''' <summary>
    ''' Replaces the connection created by the field initializer with a fresh, unopened one, and
    ''' clears MsgErrore so a new instance starts with no error text.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        cnGlob = New SqlClient.SqlConnection()
        MsgErrore = Nothing
    End Sub

    ''' <summary>
    ''' Sequential layout keeps these fields in declared order when the structure is marshaled to
    ''' unmanaged code.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure TipoMCArray
        Dim Cd_MoneyCard As Integer
        Dim ID_TipoMC As Integer
        Dim Descrizi As String
        Dim IDRif As Integer
        Dim ImportoUti As Double
    End Structure
    ''' <summary>
    ''' Also laid out sequentially for marshaling. It holds three text fields in the declared order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure TipoArrayRisposta
        Dim Campo1 As String
        Dim Campo2 As String
        Dim Campo3 As String
    End Structure
End Class
