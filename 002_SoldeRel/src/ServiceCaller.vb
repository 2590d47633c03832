' Wraps a JSON-over-HTTPS web service that manages facility users, staff, visits and memberships.
' Each function except AccessIntegration builds a one-object JSON body that includes the session
' token, posts it through SendRequest, and reads the reply as nested dictionaries. Results come
' back through ByRef token and sError, not through exceptions. AccessIntegration obtains the token
' and caches it in the wTmp_Centri_MyWellness table, and most functions copy each reply's token
' into the caller's variable so the next call uses the latest one. Outside AccessIntegration, 429
' replies trigger timed resends and TokenNotValid replies trigger a forced AccessIntegration
' refresh and a rebuilt request, both bounded by MaxStep.
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Text.Encoding
Imports System.Text
Imports System.Threading

''' <summary>
''' The class keeps only the three settings below. The session token lives in the callers' ByRef
''' variables and in the table that AccessIntegration reads and writes.
''' </summary>
Public Class ServiceCaller
    Dim sProfessionalAppID = "<PROFESSIONAL_APP_ID>"
    ''' <summary>
    ''' Milliseconds to wait before resending after a 429. 30000 ms is 30 s, and both SendRequest
    ''' and the callers' reply checks use it.
    ''' </summary>
    Dim SleepTime = 30000
    ''' <summary>
    ''' Every retry counter is compared to this value with &lt;. Counters start at 0, so there are
    ''' at most 3 waits or 3 token refreshes, and a fourth 429 is reported as an error.
    ''' </summary>
    Dim MaxStep = 3


    ''' <summary>
    ''' Has no declared return type and returns Nothing; its results arrive through token,
    ''' facilityId and sError. Without Refresh it reuses a token cached for FacilityUrl and logs in
    ''' only when no non-null token is found. With Refresh it always logs in and rewrites the cached
    ''' row, which is how the other functions call it after TokenNotValid.
    ''' </summary>
    Function AccessIntegration(serviceUrl As String, username As String, password As String, apiKey As String, ByRef token As String, ByRef facilityId As String, ByRef sError As String, Optional Refresh As Boolean = False)
        Dim postDataJson As String
        Dim uri As String

        ' One command object serves both the lookup and the later write, so its Parameters are
        ' cleared before each use; otherwise a second @FacilityURL would be added beside the
        ' first.
        Dim dbAdapter As New SqlClient.SqlDataAdapter
        Dim DbReader As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim sSQL As String
        Dim Exist As Boolean

        Try
            ' dbConnection is used as it stands and is not opened here, so it must already be open
            ' when this runs.
            cmd.Connection = dbConnection
            cmd.CommandType = CommandType.Text
            If Not Refresh Then
                sSQL = "SELECT Token, FacilityID  FROM wTmp_Centri_MyWellness  WHERE FacilityURL=@FacilityURL"
                cmd.CommandText = sSQL
                cmd.Parameters.Clear()
                ' The cache key is FacilityUrl, a value from outside this function, not the
                ' serviceUrl argument. A Nothing key is replaced by an empty string.
                cmd.Parameters.AddWithValue("@FacilityURL", If(FacilityUrl, ""))

                dbAdapter.SelectCommand = cmd
                DbReader = dbAdapter.SelectCommand.ExecuteReader()

                If DbReader.HasRows Then
                    ' If several rows match, the last one with a non-null Token wins. A row whose
                    ' Token is DBNull is skipped and leaves Exist False, which leads to a fresh
                    ' login and an INSERT.
                    While (DbReader.Read())
                        If Not IsDBNull(DbReader(0)) Then
                            Exist = True
                            token = DbReader(0)
                            facilityId = DbReader(1)
                        End If
                    End While
                End If

                ' The reader is closed before any later ExecuteNonQuery on the same connection,
                ' because an open reader blocks further commands on a connection without multiple
                ' active result sets.
                DbReader.Close()
                DbReader = Nothing
            End If

            ' A Refresh call skips the lookup entirely, so Exist stays False and the login always
            ' runs.
            If Not Exist Or Refresh Then
                Dim serializerNews As New JavaScriptSerializer
                Dim list = New List(Of Dictionary(Of String, Object))()
                Dim dict As Dictionary(Of String, Object) = Nothing
                dict = New Dictionary(Of String, Object)()
                dict.Add("apiKey", apiKey)
                dict.Add("username", username)
                dict.Add("password", password)
                list.Add(dict)
                ' Dictionary keys become JSON property names exactly as written, so their spelling
                ' and case are what the service receives.
                postDataJson = serializerNews.Serialize(list)

                ' Serializing a one-item list gives
                ' [{"apiKey":"k","username":"u","password":"p"}]. These two lines drop the leading
                ' [ and the trailing ], so the service receives the bare object. The same trimming
                ' appears in every function below with the same effect.
                If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
                If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

                Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(postDataJson)

                uri = serviceUrl & "AccessIntegration"
                ' The token passed here is whatever the caller held. SendRequest turns only apiKey
                ' into a header, so the credentials reach the service through the JSON body.
                Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


                If Not Nullo_Vuoto(JsonResult) Then
                    Dim deserializerSend2 As New JavaScriptSerializer
                    ' JavaScriptSerializer turns JSON objects into Dictionary(Of String, Object)
                    ' and arrays into indexable lists. The chained indexing below is late bound
                    ' and throws into the Catch when a key is missing.
                    Dim MyResult = deserializerSend2.Deserialize(Of Dictionary(Of String, Object))(JsonResult)
                    ' The error branch is chosen by a substring search over the raw reply text,
                    ' not by a parsed field. Any reply containing the text errors is handled as a
                    ' failure, and its first errorMessage becomes sError.
                    If InStr(JsonResult, "errors") > 0 Then
                        sError = MyResult("errors")(0)("errorMessage")
                    Else
                        token = MyResult("token")
                        ' Only the first entry of data.facilities is kept. An empty facilities
                        ' array throws and ends in the Catch with token already overwritten.
                        facilityId = MyResult("data")("facilities")(0)("id")

                        ' A refresh rewrites the cached row for FacilityUrl; a first login writes
                        ' a new row through the INSERT below.
                        If Refresh Then
                            sSQL = "UPDATE wTmp_Centri_MyWellness  SET Token=@Token, FacilityID=@FacilityID  WHERE FacilityURL=@FacilityURL"
                            cmd.CommandText = sSQL
                            cmd.Parameters.Clear()
                            ' If(x, "") stores an empty string in place of Nothing for each
                            ' parameter.
                            cmd.Parameters.AddWithValue("@Token", If(token, ""))
                            cmd.Parameters.AddWithValue("@FacilityID", If(facilityId, ""))
                            cmd.Parameters.AddWithValue("@FacilityURL", If(FacilityUrl, ""))
                            cmd.ExecuteNonQuery()
                        Else
                            sSQL = "INSERT INTO wTmp_Centri_MyWellness_SQL (FacilityURL, Token, FacilityID)  VALUES (@FacilityURL, @Token, @FacilityID)"
                            cmd.CommandText = sSQL
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@FacilityURL", If(FacilityUrl, ""))
                            cmd.Parameters.AddWithValue("@Token", If(token, ""))
                            cmd.Parameters.AddWithValue("@FacilityID", If(facilityId, ""))
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                Else
                    ' Reached when SendRequest returned no text, which happens after any request
                    ' exception it did not retry.
                    sError = "Generic error"
                End If
            End If

        Catch ex As Exception
            ' Every failure ends here, including a missing key in the reply. The message goes to
            ' sError and is also appended to LogFile, and token and facilityId keep whatever they
            ' held when the exception was thrown.
            sError = ex.Message
            WriteToFile(Now.ToString & " - Errore: " & sError & vbNewLine, LogFile)
        End Try

    End Function

    ''' <summary>
    ''' Registers a facility user from userData and returns the ids and permanentToken from the
    ''' reply. It returns Nothing with sError set for a reported error, an already-used external id,
    ''' a reported e-mail-and-data match, or an empty reply. Only the success path copies the
    ''' reply's token back.
    ''' </summary>
    Function CreateFacilityUserFromThirdParty(serviceUrl As String, apiKey As String, ByRef token As String, userData As TypeFacilityUser, ByRef sError As String) As CreateFacilityUserFromThirdPartyResult

        Try

            Dim postDataJson As String
            Dim uri As String

' newToken sits before the body is built because the body embeds token. After a refresh the
' request must be serialized again with the new token, whereas anotherTry resends the same bytes
' after a 429 wait.
newToken:
            '--------CHIAMATA AL SERVIZIO DI CREAZIONE UTENTE----------------------
            Dim serializerSend As New JavaScriptSerializer
            Dim listSend = New List(Of Dictionary(Of String, Object))()
            Dim Dict As Dictionary(Of String, Object) = Nothing

            Dict = New Dictionary(Of String, Object)()
            Dict.Add("firstName", userData.firstName)
            Dict.Add("lastName", userData.lastName)
            Dict.Add("dateOfBirth", userData.birthDate)
            Dict.Add("gender", userData.gender)
            Dict.Add("externalId", userData.externalId)
            ' The token travels inside the body, so a refreshed token makes the data bytes below
            ' stale until they are rebuilt.
            Dict.Add("token", token)
            listSend.Add(Dict)
            postDataJson = serializerSend.Serialize(listSend)
            If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
            If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

            Dim data As Byte() = UTF8.GetBytes(postDataJson)


            uri = serviceUrl & "CreateFacilityUserFromThirdParty"

            ' These counters are declared without an initializer after the newToken label, so
            ' jumping back to newToken does not reset them. nAttese429 counts rate-limit waits and
            ' nRinnoviToken counts token refreshes across the whole call, each capped at MaxStep. The same
            ' holds in every method below that uses this pattern.
            Dim nAttese429 As Int16 '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Int16 '--> variabile per la verifica validità token
anotherTry:
            ' SendRequest may already have waited out its own 429 exceptions before returning
            ' here.
            Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerResult As New JavaScriptSerializer
                Dim ResultData = deserializerResult.Deserialize(Of Dictionary(Of String, Object))(JsonResult)

                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultData("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        ' TokenNotValid forces AccessIntegration with Refresh True, which
                        ' overwrites token through ByRef and puts the facility id into
                        ' facilityIdNew. Control restarts at newToken only when the refresh
                        ' reported no error; otherwise sError holds the refresh error and the
                        ' function exits.
                        nRinnoviToken += 1
                        sError = ""
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo newToken
                        End If
                    End If

                    ' Any other error reply, or one whose retry limit is used up, returns Nothing
                    ' with sError set.
                    Exit Function
                End If

                ' These two outcomes come in replies without the errors text, so they are detected
                ' here by substring. sError is built as data.result, " - ", data.message, then the
                ' function falls through to return Nothing and leaves token unchanged.
                If InStr(JsonResult, "ExternalIdAlreadyUsed") > 0 Then
                    sError = ResultData("data")("result") & " - " & ResultData("data")("message")

                ElseIf InStr(JsonResult, "UserEMailAndDataMatchFound") > 0 Then
                    sError = ResultData("data")("result") & " - " & ResultData("data")("message")

                Else
                    ' Success path: data supplies the four fields, and the reply's token replaces
                    ' the caller's token.
                    Dim result2 As New CreateFacilityUserFromThirdPartyResult

                    result2.result = ResultData("data")("result")
                    result2.userID = ResultData("data")("userId")
                    result2.facilityUserId = ResultData("data")("facilityUserId")
                    result2.permanentToken = ResultData("data")("permanentToken")

                    token = ResultData("token")

                    Return result2
                End If
            Else
                sError = "Generic error"
            End If

        Catch ex As Exception
            ' Exceptions from any branch, including missing keys, are reported through sError
            ' only; this Catch writes nothing to LogFile.
            sError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fetches one facility user by posting to serviceUrl &amp; "/details". The user is addressed
    ''' by serviceUrl itself, and the body carries only the token. Returns ids, names, the
    ''' membership flag and assigned staff, or Nothing with sError set.
    ''' </summary>
    Function FacilityUserDetails(serviceUrl As String, apiKey As String, ByRef token As String, facilityUserId As String, ByRef sError As String) As TypeFacilityUser

        Dim postDataJson As String
        Dim uri As String

        Try

            '-------------------Specifico l'URL del centro attraverso facilityUSerID (serviceUrl).

newToken:
            '--------CHIAMATA AL SERVIZIO DI DETTAGLIO UTENTE----------------------
            Dim serializerSend As New JavaScriptSerializer
            Dim listSend = New List(Of Dictionary(Of String, Object))()
            Dim Dict As Dictionary(Of String, Object) = Nothing

            Dict = New Dictionary(Of String, Object)()
            ' Only the token is sent, so after a refresh the jump to newToken is what puts the new
            ' token into the body.
            Dict.Add("token", token)
            listSend.Add(Dict)
            postDataJson = serializerSend.Serialize(listSend)
            If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
            If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

            Dim data As Byte() = UTF8.GetBytes(postDataJson)

            Dim result As New TypeFacilityUser


            Dim nAttese429 As Int16 '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Int16 '--> variabile per la verifica validità token
anotherTry:
            ' Set after the label, so a 429 resend recomputes the same address. For a serviceUrl
            ' ending in the id 123, the request goes to that address followed by /details, e.g.
            ' .../123/details.
            uri = serviceUrl & "/details"
            Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerResult As New JavaScriptSerializer
                Dim ResultData = deserializerResult.Deserialize(Of Dictionary(Of String, Object))(JsonResult)

                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultData("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        nRinnoviToken += 1
                        sError = ""
                        ' A successful refresh restarts at newToken so the body is rebuilt with
                        ' the new token; a failed one leaves its message in sError and exits.
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo newToken
                        End If
                    End If

                    Exit Function
                End If


                ' data.id becomes the facility user id, and data.user supplies the account id and
                ' names. A missing key throws and returns Nothing through the Catch.
                result.facilityUserID = ResultData("data")("id")
                result.UserID = ResultData("data")("user")("id")
                result.firstName = ResultData("data")("user")("firstName")
                result.lastName = ResultData("data")("user")("lastName")

                ' Membership keeps its default unless data.hasMembership compares equal to "True"
                ' under late binding.
                If ResultData("data")("hasMembership") = "True" Then
                    result.Membership = True
                End If

                '---Staff association ---
                Dim List As New List(Of TypeStaffList)

                ' Walks data.facilityData.assignedStaffs. An empty array gives 0 To -1 and no
                ' iterations, so AssignedStaffs becomes an empty list, not Nothing.
                For i As Int16 = 0 To ResultData("data")("facilityData")("assignedStaffs").count - 1
                    Dim lst As New TypeStaffList

                    lst.roleId = ResultData("data")("facilityData")("assignedStaffs")(i)("roleId")
                    lst.staffId = ResultData("data")("facilityData")("assignedStaffs")(i)("staffId")
                    List.Add(lst)
                Next

                result.AssignedStaffs = List
                ' The reply's token replaces the caller's token only after every field has been
                ' read successfully.
                token = ResultData("token")
                Return result
            Else
                sError = "Generic error"

            End If
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Posts the editable fields of userData, plus its assigned staff, to serviceUrl unchanged.
    ''' Returns a TypeFacilityUser holding only data.id; its other fields stay at their defaults.
    ''' </summary>
    Function FacilityUserUpdate(serviceUrl As String, apiKey As String, ByRef token As String, userData As TypeFacilityUser, ByRef sError As String) As TypeFacilityUser

        Dim postDataJson As String
        Dim uri As String

        Try

            '-------------------Specifico l'URL del centro attraverso facilityUSerID (serviceUrl).

newToken:
            '--------CHIAMATA AL SERVIZIO DI AGGIORNAMENTO UTENTE----------------------
            Dim serializerSend As New JavaScriptSerializer
            Dim listSend = New List(Of Dictionary(Of String, Object))()
            Dim Dict As Dictionary(Of String, Object) = Nothing

            Dict = New Dictionary(Of String, Object)()
            ' Keys are sent exactly as spelled, so Address1, Email and the other capitalised keys
            ' keep their capitals, while birthDate and gender do not.
            Dict.Add("birthDate", userData.birthDate)
            Dict.Add("gender", userData.gender)
            Dict.Add("Address1", userData.address1)
            Dict.Add("Email", userData.email)
            Dict.Add("ZipCode", userData.zipCode)
            Dict.Add("City", userData.city)
            Dict.Add("StateProvince", userData.stateProvince)
            Dict.Add("PhoneNumber", userData.phoneNumber)
            Dict.Add("MobilePhoneNumber", userData.mobilePhoneNumber)
            Dict.Add("PictureContent", userData.PictureContent)
            Dict.Add("Notes", userData.notes)
            Dict.Add("token", token)

            Dim dict1 As Dictionary(Of String, Object) = Nothing
            Dim list1 = New List(Of Dictionary(Of String, Object))()
            ' Each assigned staff member becomes a {staffId, roleId} object in the assignedStaffs
            ' array. An empty list sends an empty array, and an AssignedStaffs of Nothing throws
            ' into the Catch.
            For i = 0 To userData.AssignedStaffs.Count - 1
                dict1 = New Dictionary(Of String, Object)()
                dict1.Add("staffId", userData.AssignedStaffs(i).staffId)
                dict1.Add("roleId", userData.AssignedStaffs(i).roleId)
                list1.Add(dict1)
            Next
            Dict.Add("assignedStaffs", list1)

            listSend.Add(Dict)
            postDataJson = serializerSend.Serialize(listSend)
            If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
            If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

            Dim data As Byte() = UTF8.GetBytes(postDataJson)

            Dim result As New TypeFacilityUser


            Dim nAttese429 As Int16 '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Int16 '--> variabile per la verifica validità token
anotherTry:
            ' serviceUrl is used with nothing appended, so the caller supplies the complete update
            ' address.
            uri = serviceUrl
            Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerResult As New JavaScriptSerializer
                Dim ResultData = deserializerResult.Deserialize(Of Dictionary(Of String, Object))(JsonResult)

                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultData("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        nRinnoviToken += 1
                        sError = ""
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo newToken
                        End If
                    End If

                    Exit Function
                End If


                ' Only data.id is read from the reply; any other data it carries is ignored.
                result.facilityUserID = ResultData("data")("id")

                token = ResultData("token")
                Return result
            Else
                sError = "Generic error"

            End If
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Posts only the token to serviceUrl. With no declared return type it returns Nothing on every
    ''' path, so success shows up as a replaced token and an sError this function did not set.
    ''' </summary>
    Function FacilityUserDelete(serviceUrl As String, facilityUrl As String, apiKey As String, ByRef token As String, ByRef sError As String)

        Dim postDataJson As String
        Dim uri As String

        Try

newToken:
            '----------------------CHIAMATA AL SERVIZIO DI CANCELLAZIONE UTENTE---------------------------
            Dim serializerSend As New JavaScriptSerializer
            Dim listSend = New List(Of Dictionary(Of String, Object))()
            Dim Dict As Dictionary(Of String, Object) = Nothing

            Dict = New Dictionary(Of String, Object)()
            Dict.Add("token", token)
            listSend.Add(Dict)
            postDataJson = serializerSend.Serialize(listSend)
            If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
            If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

            Dim data As Byte() = UTF8.GetBytes(postDataJson)


            Dim nAttese429 As Int16 '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Int16 '--> variabile per la verifica validità token
anotherTry:
            ' serviceUrl is the full delete address; nothing is appended to it.
            uri = serviceUrl
            Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerResult As New JavaScriptSerializer
                Dim ResultData = deserializerResult.Deserialize(Of Dictionary(Of String, Object))(JsonResult)

                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultData("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        nRinnoviToken += 1
                        sError = ""
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo newToken
                        End If
                    End If

                    ' A reported error, or a used-up retry limit, exits with sError holding the
                    ' message.
                    Exit Function
                End If


                ' On success the only effect visible to the caller is this new token.
                token = ResultData("token")

            Else
                sError = "Generic error"

            End If

        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks a user up in two steps. First it resolves permanentToken to user ids, then it builds
    ''' the details address from the facility user id and returns FacilityUserDetails' result. token
    ''' is passed by reference through both steps, so a refresh in either one reaches the caller.
    ''' </summary>
    Function GetFacilityUserFromPermanentToken(serviceUrl As String, apiKey As String, ByRef token As String, permanentToken As String, ByRef sError As String) As TypeFacilityUser

        Dim postDataJson As String
        Dim uri As String
        Dim OutputString As String


        Try

            '-------------------Specifico l'URL del centro attraverso facilityUSerID (serviceUrl).

newToken:
            '--------CHIAMATA AL SERVIZIO DI DETTAGLIO UTENTE----------------------
            Dim serializerSend As New JavaScriptSerializer
            Dim listSend = New List(Of Dictionary(Of String, Object))()
            Dim Dict As Dictionary(Of String, Object) = Nothing

            Dict = New Dictionary(Of String, Object)()
            Dict.Add("permanentToken", permanentToken)
            Dict.Add("token", token)
            listSend.Add(Dict)
            postDataJson = serializerSend.Serialize(listSend)
            If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
            If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

            Dim data As Byte() = UTF8.GetBytes(postDataJson)

            ' This object only carries the two ids from the first reply to the second call; it is
            ' never returned.
            Dim result As New GetFacilityUserFromPermanentTokenResult


            Dim nAttese429 As Int16 '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Int16 '--> variabile per la verifica validità token
anotherTry:
            ' The address is built after the label, so each resend uses serviceUrl followed by
            ' GetFacilityUserFromPermanentToken.
            uri = serviceUrl & "GetFacilityUserFromPermanentToken"
            Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerResult As New JavaScriptSerializer
                Dim ResultData = deserializerResult.Deserialize(Of Dictionary(Of String, Object))(JsonResult)

                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultData("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        nRinnoviToken += 1
                        sError = ""
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo newToken
                        End If
                    End If

                    Exit Function
                End If


                result.userID = ResultData("data")("userId")
                ' The facility user id read here addresses the second request.
                result.facilityUserId = ResultData("data")("facilityUserId")

                ' The token from this first reply is stored before the details call, which sends
                ' it and may replace it again.
                token = ResultData("token")

                OutputString = result.facilityUserId
                ' When Nullo_Vuoto accepts the id, the function returns Nothing without setting
                ' sError.
                If Nullo_Vuoto(OutputString) Then Exit Function
                ' The serviceUrl parameter is reused for the details address,
                ' BaseUrlCoreFacilityUser followed by the id; FacilityUserDetails then appends
                ' /details.
                serviceUrl = BaseUrlCoreFacilityUser & OutputString

                ' Errors from the details step come back in the same sError, and its Nothing
                ' result is returned as is.
                Return FacilityUserDetails(serviceUrl, apiKey, token, OutputString, sError)
            Else
                sError = "Generic error"

            End If

        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Records a visit on visitDate for the user addressed by serviceUrl. Returns True when the
    ''' reply has no errors text, and False with sError after a reported error. An empty reply sets
    ''' sError and falls through to return False, and the Catch's Return Nothing also yields False
    ''' for a Boolean.
    ''' </summary>
    Function Visit(serviceUrl As String, facilityUrl As String, apiKey As String, ByRef token As String, visitDate As String, ByRef sError As String) As Boolean
        Dim postDataJson As String
        Dim uri As String

        Try

newToken:
            '----------------------CHIAMATA AL SERVIZIO DI VISITA---------------------------
            Dim serializerSend As New JavaScriptSerializer
            Dim listSend = New List(Of Dictionary(Of String, Object))()
            Dim Dict As Dictionary(Of String, Object) = Nothing

            Dict = New Dictionary(Of String, Object)()
            ' visitDate is sent as the caller's text, without reformatting.
            Dict.Add("visitDate", visitDate)
            Dict.Add("token", token)
            listSend.Add(Dict)
            postDataJson = serializerSend.Serialize(listSend)
            If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
            If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

            Dim data As Byte() = UTF8.GetBytes(postDataJson)


            Dim nAttese429 As Integer '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Integer '--> variabile per la verifica validità token
anotherTry:
            uri = serviceUrl
            Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerResult As New JavaScriptSerializer
                Dim ResultData = deserializerResult.Deserialize(Of Dictionary(Of String, Object))(JsonResult)

                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultData("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        nRinnoviToken += 1
                        sError = ""
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo newToken
                        End If
                    End If

                    ' Reached for a reported error, for a 429 after the last wait, or after a
                    ' failed or exhausted token refresh.
                    Return False
                End If


                ' Success copies the reply's token back; no other reply field is read.
                token = ResultData("token")
                Return True
            Else
                sError = "Generic error"
            End If

        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends the membership operation named by op to serviceUrl as given. Its counters are declared
    ''' before the label, and its body is built after it, so both the 429 wait and the token refresh
    ''' jump to anotherTry and rebuild with the current token. It never copies a token from the
    ''' reply.
    ''' </summary>
    Function SaveMembership(op As String, serviceUrl As String, apiKey As String, ByRef token As String, facilityUserId As String,
                              memberSince As Date, membershipStartOn As Date, membershipExpireOn As Date, membershipDescription As String, ByRef sError As String) As Boolean
        Try

            Dim nAttese429 As Integer        '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Integer        '--> variabile per la verifica validità token

anotherTry:
            Dim serializerSend2 As New JavaScriptSerializer
            Dim ListSend2 = New List(Of Dictionary(Of String, Object))
            Dim DictCreate2 As Dictionary(Of String, Object) = Nothing

            DictCreate2 = New Dictionary(Of String, Object)()
            DictCreate2.Add("operation", op)

            ' Subscribe and Update send the start date, the member-since date, and either
            ' expiresOn or noExpiration. Renew adds nothing beyond operation and token. For
            ' UnSubscribe, this block adds expiresOn. Any other op sends only operation and token.
            Select Case op
                Case "Subscribe", "Update"
                    ' Dates are sent as yyyy-MM-dd text produced by Format.
                    DictCreate2.Add("startOn", Format(membershipStartOn, "yyyy-MM-dd"))
                    ' Comparing a Date with Nothing tests for the default Date value, so a caller
                    ' passes Nothing to mean no expiry. noExpiration is then sent as the string
                    ' true, not as a JSON boolean.
                    If membershipExpireOn = Nothing Then
                        DictCreate2.Add("noExpiration", "true")
                    Else
                        DictCreate2.Add("expiresOn", Format(membershipExpireOn, "yyyy-MM-dd"))
                    End If
                    DictCreate2.Add("memberSince", Format(memberSince, "yyyy-MM-dd"))
                    If Not Nullo_Vuoto(membershipDescription) Then DictCreate2.Add("description", membershipDescription)
                Case "Renew"

                Case "UnSubscribe"
                    If Not IsDBNull(membershipExpireOn) Then
                        DictCreate2.Add("expiresOn", Format(membershipExpireOn, "yyyy-MM-dd"))
                    End If
            End Select

            DictCreate2.Add("token", token)
            ListSend2.Add(DictCreate2)
            Dim postDataJson2 = serializerSend2.Serialize(ListSend2)

            If Left$(postDataJson2, 1) = "[" Then postDataJson2 = Mid(postDataJson2, 2, Len(postDataJson2))
            If Right$(postDataJson2, 1) = "]" Then postDataJson2 = Mid(postDataJson2, 1, Len(postDataJson2) - 1)

            Dim data2 As Byte() = UTF8.GetBytes(postDataJson2)

            ' serviceUrl is used unchanged, with no path appended.
            Dim JsonResult = SendRequest(serviceUrl, data2, "application/json", "POST", apiKey, token)

            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerCreate2 As New JavaScriptSerializer
                Dim ResultCreate2 = deserializerCreate2.Deserialize(Of Dictionary(Of String, Object))(JsonResult)

                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultCreate2("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        nRinnoviToken += 1
                        sError = ""
                        ' After a successful refresh, control returns to anotherTry, which
                        ' reserializes the body with the new token.
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo anotherTry
                        End If
                    End If

                    Return False
                Else

                    ' Success means only that the reply lacks the errors text; the reply's token
                    ' is not read.
                    Return True
                End If

            Else
                ' An empty reply sets this message and falls through to return False.
                sError = "Generic Error"
            End If
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the facility's staff from serviceUrl &amp; "staffs" as TypeStaffList entries. staffs
    ''' is appended with no separator, so serviceUrl has to end in / for it to form its own path
    ''' segment.
    ''' </summary>
    Function Staffs(serviceUrl As String, facilityUrl As String, apiKey As String, ByRef token As String, RoleType As Integer, ByRef sError As String) As List(Of TypeStaffList)
        Dim postDataJson As String
        Dim uri As String

        Try

newToken:
            '----------------------CHIAMATA AL SERVIZIO DI DETTAGLIO STAFF---------------------------
            Dim serializerSend As New JavaScriptSerializer
            Dim listSend = New List(Of Dictionary(Of String, Object))()
            Dim Dict As Dictionary(Of String, Object) = Nothing

            Dict = New Dictionary(Of String, Object)()
            Dict.Add("token", token)
            listSend.Add(Dict)
            postDataJson = serializerSend.Serialize(listSend)
            If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
            If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

            Dim data As Byte() = UTF8.GetBytes(postDataJson)


            Dim nAttese429 As Integer '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Integer '--> variabile per la verifica validità token
anotherTry:
            ' The address is rebuilt on each resend but does not change between attempts.
            uri = serviceUrl & "staffs"
            Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerResult As New JavaScriptSerializer
                Dim ResultData = deserializerResult.Deserialize(Of Dictionary(Of String, Object))(JsonResult)


                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultData("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        nRinnoviToken += 1
                        sError = ""
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo newToken
                        End If
                    End If

                    Exit Function
                End If

                '---Staff association ---
                Dim List As New List(Of TypeStaffList)
                Dim cont As Int32
                ' Each element of data becomes one TypeStaffList. roleId comes from the first
                ' element of roles, so a staff member with an empty roles array throws and the
                ' whole call returns Nothing.
                For cont = 0 To ResultData("data").count - 1
                    Dim lst As New TypeStaffList

                    lst.roleId = ResultData("data")(cont)("roles")(0)("id")
                    lst.staffId = ResultData("data")(cont)("staffId")
                    lst.firstName = ResultData("data")(cont)("firstName")
                    lst.lastName = ResultData("data")(cont)("lastName")
                    lst.gender = ResultData("data")(cont)("gender")
                    lst.dateOfBirth = ResultData("data")(cont)("dateOfBirth")
                    ' Only email is treated as optional. A missing email key raises and becomes an
                    ' empty string, while any other missing key fails the whole list.
                    Try
                        lst.email = ResultData("data")(cont)("email")
                    Catch
                        lst.email = ""
                    End Try
                    List.Add(lst)
                Next

                ' The token is copied back only after every entry has been read.
                token = ResultData("token")

                Return List
            Else
                sError = "Generic error"

            End If
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a staff member and returns the service's staffId. When the service reports
    ''' StaffMemberAlreadyCreated, it returns the existing staffId instead. Other reported failures
    ''' return Nothing with sError set.
    ''' </summary>
    Function CreateStaffMember(serviceUrl As String, facilityUrl As String, apiKey As String, ByRef token As String, FirstName As String, LastName As String, _
                               DateOfBirth As Date, Gender As String, EMail As String, RoleType As Integer, ByRef sError As String) As String
        Dim postDataJson As String
        Dim uri As String

        Try

newToken:
            '----------------------CHIAMATA AL SERVIZIO DI CREAZIONE STAFF---------------------------
            Dim serializerSend As New JavaScriptSerializer
            Dim listSend = New List(Of Dictionary(Of String, Object))()
            Dim Dict As Dictionary(Of String, Object) = Nothing


            Dict = New Dictionary(Of String, Object)()
            Dim StaffRole As String
            ' RoleType 0 and 2 select the role identifiers labelled beside them.
            Select Case RoleType
                Case 0
                    StaffRole = "af2cbea8-388E-4eac-a12a-1ae6fd43f8c0"     '--> TERAPISTA
                Case 1

                Case 2
                    StaffRole = "a4e71fa1-dbd3-415e-a95d-368b52750f49"     '--> FITNESS INSTRUCTOR
                Case 3

                Case 4

                Case 5

            End Select
            Dict.Add("role", StaffRole)
            Dict.Add("firstName", FirstName)
            Dict.Add("lastName", LastName)
            Dict.Add("gender", Gender)
            ' The birth date is sent as yyyy-MM-dd text.
            Dict.Add("dateOfBirth", Format(DateOfBirth, "yyyy-MM-dd"))
            Dict.Add("email", EMail)
            Dict.Add("token", token)
            listSend.Add(Dict)
            postDataJson = serializerSend.Serialize(listSend)
            If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
            If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

            Dim data As Byte() = UTF8.GetBytes(postDataJson)

            Dim nAttese429 As Integer '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Integer '--> variabile per la verifica validità token

anotherTry:
            ' createstaffmember is appended with no separator, the same way Staffs appends staffs.
            uri = serviceUrl & "createstaffmember"
            Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerResult As New JavaScriptSerializer
                Dim ResultData = deserializerResult.Deserialize(Of Dictionary(Of String, Object))(JsonResult)

                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultData("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        nRinnoviToken += 1
                        sError = ""
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo newToken
                        End If
                    End If

                    Exit Function
                End If

                ' Checked after the errors test, so only replies that carry errorMessage inside
                ' data reach it. StaffMemberAlreadyCreated is handled as success and returns the
                ' existing id along with the reply's token.
                If (InStr(JsonResult, "errorMessage")) > 0 Then
                    If ResultData("data")("result") = "StaffMemberAlreadyCreated" Then
                        Dim staffid As String = ResultData("data")("staffId")
                        token = ResultData("token")
                        Return staffid
                    Else
                        ' Any other data-level error goes into sError, and the function falls
                        ' through to return Nothing with token unchanged.
                        sError = ResultData("data")("errorMessage")
                    End If
                Else
                    ' A reply without errorMessage is a plain success; data.staffId is returned
                    ' and the reply's token is kept.
                    Dim staffid As String = ResultData("data")("staffId")
                    token = ResultData("token")
                    Return staffid
                End If

            Else
                sError = "Generic error"

            End If
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts the staff member's personal and contact fields to serviceUrl &amp; "/update". Returns
    ''' a TypeStaffList holding only data.id as staffId; every other field of the result keeps its
    ''' default.
    ''' </summary>
    Function UpdateStaffMember(serviceUrl As String, facilityUrl As String, apiKey As String, ByRef token As String, FirstName As String, LastName As String, _
                               DateOfBirth As Date, Gender As String, Address As String, City As String, ZipCode As String, StateProvince As String, _
                                PhoneNumber As String, MobilePhoneNumber As String, EMail As String, ByRef sError As String) As TypeStaffList
        Dim postDataJson As String
        Dim uri As String

        Try

newToken:
            '----------------------CHIAMATA AL SERVIZIO DI AGGIORNAMENTO STAFF---------------------------
            Dim serializerSend As New JavaScriptSerializer
            Dim listSend = New List(Of Dictionary(Of String, Object))()
            Dim Dict As Dictionary(Of String, Object) = Nothing

            Dict = New Dictionary(Of String, Object)()
            Dict.Add("firstName", FirstName)
            Dict.Add("lastName", LastName)
            Dict.Add("gender", Gender)
            ' The date goes out under birthDate here, whereas CreateStaffMember sends it as
            ' dateOfBirth; the key names follow each endpoint.
            Dict.Add("birthDate", Format(DateOfBirth, "yyyy-MM-dd"))
            Dict.Add("email", EMail)
            Dict.Add("address1", Address)
            Dict.Add("city", City)
            Dict.Add("zipCode", ZipCode)
            Dict.Add("stateProvince", StateProvince)
            Dict.Add("phoneNumber", PhoneNumber)
            Dict.Add("mobilePhoneNumber", MobilePhoneNumber)
            Dict.Add("token", token)
            listSend.Add(Dict)
            postDataJson = serializerSend.Serialize(listSend)
            If Left$(postDataJson, 1) = "[" Then postDataJson = Mid(postDataJson, 2, Len(postDataJson))
            If Right$(postDataJson, 1) = "]" Then postDataJson = Mid(postDataJson, 1, Len(postDataJson) - 1)

            Dim data As Byte() = UTF8.GetBytes(postDataJson)

            Dim nAttese429 As Integer '--> variabile per la spaziatura delle chiamate al servizio
            Dim nRinnoviToken As Integer '--> variabile per la verifica validità token

anotherTry:
            ' For a serviceUrl ending in a staff id, the request goes to that address followed by
            ' /update.
            uri = serviceUrl & "/update"
            Dim JsonResult = SendRequest(uri, data, "application/json", "POST", apiKey, token)


            If Not Nullo_Vuoto(JsonResult) Then
                Dim deserializerResult As New JavaScriptSerializer
                Dim ResultData = deserializerResult.Deserialize(Of Dictionary(Of String, Object))(JsonResult)

                If InStr(JsonResult, "errors") > 0 Then
                    sError = ResultData("errors")(0)("errorMessage")

                    '--- GESTIONE CHIAMATA MULTIPLA (MAGGIORE DI 30 SECONDI) error = {"status":"error","errors":[{"errorCode":"TooManyRequests","errorMessage":"HTTP/1.1 429 Too Many Request"}]}
                    If (InStr(JsonResult, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                        sError = ""
                        nAttese429 += 1
                        Thread.Sleep(SleepTime)
                        GoTo anotherTry
                    End If

                    '--- LA SESSIONE E' SCADUTA - LA RICHIAMO E RICOMINCIO
                    If (InStr(JsonResult, "TokenNotValid") <> 0) AndAlso (nRinnoviToken < MaxStep) Then
                        nRinnoviToken += 1
                        sError = ""
                        AccessIntegration(BaseUrlApplication, Username, Password, apiKey, token, facilityIdNew, sError, True)
                        If Nullo_Vuoto(sError) Then
                            GoTo newToken
                        End If
                    End If

                    ' A reported error, or a used-up retry limit, returns Nothing with sError set.
                    Exit Function
                End If

                Dim result As New TypeStaffList
                ' data.id is the only field read back from the reply.
                result.staffId = ResultData("data")("id")
                token = ResultData("token")

                Return result
            Else
                sError = "Generic error"

            End If

        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Performs one HTTP request and returns the whole response body as a string, or Nothing when
    ''' the request fails. Only apiKey becomes a header; the token reaches the service through the
    ''' JSON body built by the caller. Exceptions whose message contains 429 are retried here before
    ''' any caller logic sees them.
    ''' </summary>
    Private Function SendRequest(ByVal uri As String, ByVal jsonDataBytes As Byte(), ByVal contentType As String, ByVal method As String, ByVal apiKey As String, ByVal token As String) As String
        ' Create the web request based on the action of the request

        Dim OutputString As String

        ' Starts at zero on every call, so a caller that resends after its own 429 wait gets a
        ' fresh set of internal retries.
        Dim nAttese429 As Integer

anotherTry:
        Try
            ' ServicePointManager.SecurityProtocol is process-wide, so this line affects every
            ' later request in the process. It is set again on each attempt.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim request = WebRequest.Create(uri)
            request.ContentType = contentType
            request.Method = method
            ' Both headers are added on each attempt because a new request object is created every
            ' time.
            request.Headers.Add("X-MWAPPS-CLIENT", "thirdParties")
            request.Headers.Add("X-MWAPPS-APIKEY", apiKey)

            ' If this is a POST or PUT request where we are adding data to the request
            If jsonDataBytes.Length > 0 Then
                ' Get the request stream object
                request.ContentLength = jsonDataBytes.Length

                ' ContentLength is set before the request stream is opened, and the stream is
                ' closed so the body is complete before GetResponse.
                With request.GetRequestStream
                    ' Add the data to the request stream
                    .Write(jsonDataBytes, 0, jsonDataBytes.Length)
                    .Close()
                End With
            End If

            ' Get the response object
            Using response As WebResponse = request.GetResponse
                ' Get response stream 
                Using responseStream As Stream = response.GetResponseStream()
                    ' Use the stream reader to store it in the return string 
                    Using sr As StreamReader = New StreamReader(responseStream)
                        ' Reached only for a success status. For an error status GetResponse
                        ' throws, so any JSON sent with that status is not read, and callers see
                        ' Nothing and report Generic error.
                        OutputString = sr.ReadToEnd()
                        sr.Close()
                    End Using
                    responseStream.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Each failed attempt is logged with this method's signature, including attempts that
            ' will be retried.
            WriteToFile($"{Now.ToString} - Errore funzione {System.Reflection.MethodBase.GetCurrentMethod().ToString}:  {ex.Message}" & vbNewLine, LogFile)
            ' Only exceptions whose message contains 429 are retried, up to MaxStep times with a
            ' 30 s wait each. This counter is separate from the callers' nAttese429. Any other failure,
            ' or a 429 after the last retry, leaves OutputString as Nothing.
            If (InStr(ex.Message, "429") <> 0) AndAlso (nAttese429 < MaxStep) Then
                nAttese429 += 1
                Thread.Sleep(SleepTime)
                GoTo anotherTry
            End If
        End Try


        ' OutputString is Nothing when the last attempt failed; callers check it before parsing.
        Return OutputString
    End Function


End Class
