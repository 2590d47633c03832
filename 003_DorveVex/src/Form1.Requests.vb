' Gives the main form its database, encryption, HTTP and lock helpers, along with its own disposal
' and layout code. Database work goes through the shared strSQL field and the GetReaderFromSQL and
' RunCommandFromSQL helpers. Most helpers catch errors, write them to LogFile through WriteToFile
' and return a default value instead of throwing. Get_Stato_ServicePay and Get_Stato_SmallPay turn
' status text into integer codes. Semaphore uses a row in the Semafori table as a lock, so each
' acquire (-1) should be paired with a later release (0) for the same number.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports System.Web.Script
Imports System.Web

Partial Public Class Form1
  Inherits System.Windows.Forms.Form

  'Richiesto da Progettazione Windows Form


  Public Function Num_Contatore_Fatture(TipoFattura As String, AnnoRif As Integer, CodiceContatore As String) As Integer

    ' Returns 0 when TipoFattura is empty, when no row matches, or when an error is logged,
    ' because the implicit return value is never set in those cases. If several rows match, the
    ' value read last wins.
    Try

      If Nullo_Vuoto(TipoFattura) Then
        Return 0
      End If

      Dim dr As SqlClient.SqlDataReader

      ' The query text is kept in the class-level strSQL field, which the other database helpers
      ' here also overwrite.
      strSQL = "SELECT Contatore AS NumCont FROM Contatori_Fatture WHERE TipoFattura =" & CChrQ(TipoFattura) &
          " AND Anno = " & AnnoRif & " AND CodiceContatore=" & CChrQ(CodiceContatore)
      dr = GetReaderFromSQL(strSQL, 30)
      ' The inner Finally closes the reader even when CInt fails, and that exception is then
      ' logged by the outer Catch.
      Try
      If Not dr.HasRows Then
        Num_Contatore_Fatture = 0
      Else

        While (dr.Read())

          Num_Contatore_Fatture = CInt(dr.Item("NumCont"))

        End While
      End If

      Finally
        dr.Close()
      End Try
      dr = Nothing

    Catch ex As Exception
      WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodInfo.GetCurrentMethod.ToString & ": " & ex.Message & vbCrLf, LogFile)
    End Try

  End Function

  ''' <summary>
  ''' Uses the ASCII bytes of sKey as the key, so a 16-character key fits KeySize 128. A key of
  ''' another length is not caught here, and the exception goes to the caller. The provider's
  ''' default CBC mode with PKCS7 padding applies.
  ''' </summary>
  Function AES_Encrypt(dataToEncrypt As String, sKey As String)
    Dim aes As New System.Security.Cryptography.AesCryptoServiceProvider()
    aes.KeySize = 128

    aes.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey)


    ' A new random 16-byte IV is made on every call, so the same input gives different output each
    ' time.
    Dim IV(15) As Byte
    Using rng As New RNGCryptoServiceProvider()
      rng.GetBytes(IV)
    End Using

    aes.IV = IV
    Dim encrypt As System.Security.Cryptography.ICryptoTransform = aes.CreateEncryptor()
    Dim ms As New System.IO.MemoryStream()
    Dim cs As New System.Security.Cryptography.CryptoStream(ms, encrypt, System.Security.Cryptography.CryptoStreamMode.Write)

    Dim dataToEncryptByte As Byte() = New System.Text.UTF8Encoding(True).GetBytes(dataToEncrypt)

    ' The IV passes through the CryptoStream ahead of the UTF-8 payload. For a 5-byte input,
    ' 16+5=21 bytes are padded to 32, which gives 44 Base64 characters.
    cs.Write(IV, 0, IV.Length)

    cs.Write(dataToEncryptByte, 0, dataToEncryptByte.Length)

    ' Closing the CryptoStream flushes the final padded block, which must happen before ms.ToArray
    ' is read.
    cs.Close()
    Return Convert.ToBase64String(ms.ToArray())
  End Function

  ''' <summary>
  ''' Builds a 32-byte key by copying the 16-byte MD5 digest of the UTF-8 password at offset 0 and
  ''' again at offset 15. Any exception gives an empty string.
  ''' </summary>
  Function AES_Encrypt_old(ByVal input As String, ByVal pass As String) As String
    Dim AES As New System.Security.Cryptography.RijndaelManaged
    Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
    Dim encrypted As String = ""

    Try
      Dim hash(31) As Byte

      Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.UTF8.GetBytes(pass))

      Array.Copy(temp, 0, hash, 0, 16)

      Array.Copy(temp, 0, hash, 15, 16)

      AES.Key = hash

      AES.Mode = System.Security.Cryptography.CipherMode.CBC

      AES.Padding = System.Security.Cryptography.PaddingMode.PKCS7

      Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateEncryptor

      Dim Buffer As Byte() = System.Text.ASCIIEncoding.UTF8.GetBytes(input)


      ' A single TransformFinalBlock call applies PKCS7 padding. A 20-byte input becomes 32 bytes,
      ' which gives 44 Base64 characters.
      encrypted = Convert.ToBase64String(DESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))

      Return encrypted
    Catch ex As Exception
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Setting TLS 1.2 through ServicePointManager affects every later request in the process. A
  ''' Bearer Authorization header is added only when token is not empty.
  ''' </summary>
  Private Function SendRequest(ByVal uri As String, ByVal jsonDataBytes As Byte(), ByVal contentType As String, ByVal method As String, ByVal token As String) As String
    Dim response As String

    Try
      ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
      Dim request As WebRequest = WebRequest.Create(uri)
      request.ContentType = contentType
      request.Method = method
      If Not Nullo_Vuoto(token) Then
        request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & token)
      End If
      ' A body is written only for a non-empty array. A Nothing array fails on Length and ends in
      ' the general Catch, which returns Nothing.
      If jsonDataBytes.Length > 0 Then
        request.ContentLength = jsonDataBytes.Length
        Dim writer As Stream = request.GetRequestStream()
        writer.Write(jsonDataBytes, 0, jsonDataBytes.Length)
        writer.Close()
      End If

      Using responseStream As Stream = request.GetResponse.GetResponseStream
        Dim reader As New StreamReader(responseStream)
        response = reader.ReadToEnd
        reader.Close()
        responseStream.Close()
      End Using

      Return response
    Catch wex As WebException
      ' When the server replies with an HTTP error status, its error body is returned like a
      ' normal response, so callers must read the content to tell them apart.
      Dim httpResponse As HttpWebResponse = DirectCast(wex.Response, HttpWebResponse)
      If httpResponse Is Nothing Then
        WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodInfo.GetCurrentMethod.ToString & ": " & wex.Message & vbCrLf, LogFile)
        ' When there is no HTTP response at all, such as a connection failure, the error is logged
        ' and Nothing is returned.
        Return response
      End If
      Using streamReader = New StreamReader(httpResponse.GetResponseStream())
        response = streamReader.ReadToEnd()
      End Using
      Return response
    Catch ex As Exception
      WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodInfo.GetCurrentMethod.ToString & ": " & ex.Message & vbCrLf, LogFile)
    End Try
  End Function


  ''' <summary>
  ''' Exact, case-sensitive lookup. With op 1, activation states map to 1–5, and with op 2, invoice
  ''' states map to 1–12. For example, "PAID" gives 3 with op 2 but 0 with op 1. Unknown text, or
  ''' any other op, gives 0.
  ''' </summary>
  Private Function Get_Stato_ServicePay(op As Integer, DesStato As String) As Integer

    Try

      If op = 1 Then

        'PRE ATTIVAZIONE
        Select Case DesStato
          Case "NEW"
            Return 1
          Case "ACTIVE"
            Return 2
          Case "BLOCKED"
            Return 3
          Case "CLOSED"
            Return 4
          Case "CANCELED"
            Return 5
        End Select

      ElseIf op = 2 Then

        'STATO FATTURA in ServicePay
        Select Case DesStato
          Case "PLANNED"
            Return 1
          Case "UNSOLVED"
            Return 2
          Case "PAID"
            Return 3
          Case "CLOSED"
            Return 4
          Case "CANCELED"
            Return 5
          Case "ERROR"
            Return 6
          Case "WORKING"
            Return 7
          Case "PROCESSING"
            Return 8
          Case "ONGOING_INQUIRY"
            Return 9
          Case "CLOSED_INQUIRY"
            Return 10
          Case "DISPUTE"
            Return 11
          Case "DISPUTED"
            Return 12
        End Select
      End If

    Catch ex As Exception
      WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodInfo.GetCurrentMethod.ToString & ": " & ex.Message & vbCrLf, LogFile)
    End Try

  End Function

  ''' <summary>
  ''' Same scheme for the Italian labels: op 1 maps to 1–4 and op 2 maps to 1–5. For example,
  ''' "PAGATO" with op 2 gives 2.
  ''' </summary>
  Private Function Get_Stato_SmallPay(op As Integer, DesStato As String) As Integer

    Try

      If op = 1 Then

        'PRE ATTIVAZIONE
        Select Case DesStato
          Case "IN ATTIVAZIONE"
            Return 1
          Case "ATTIVO"
            Return 2
          Case "NON ATTIVO"
            Return 3
          Case "CONCLUSO"
            Return 4
        End Select

      ElseIf op = 2 Then

        'STATO FATTURA in Small Pay
        Select Case DesStato
          Case "DA PAGARE"
            Return 1
          Case "PAGATO"
            Return 2
          Case "INSOLUTO"
            Return 3
          Case "ELIMINATO"
            Return 4
          Case "IN ELABORAZIONE"
            Return 5
        End Select
      End If
    Catch ex As Exception
      WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodInfo.GetCurrentMethod.ToString & ": " & ex.Message & vbCrLf, LogFile)
    End Try
  End Function
  ''' <summary>
  ''' Acquiring inserts a row for the given number, and any exception from that insert counts as the
  ''' lock being busy. It retries up to 8 times with 100 ms pauses, about 0.8 seconds in total, and
  ''' returns False if all attempts fail. Releasing deletes the row whatever host made it.
  ''' </summary>
  Function Semaphore(ByVal SuffissoTabellaSemaforo As Integer, ByVal op As Integer)
    '-1 acquisisco - 0 rilascio
    Dim LockCounter As Integer = 0
    Dim SemaforoRilasciato As Boolean = False
    Try
      Dim HostName As String

      ' The host name is stored in the lock row alongside the fixed user name.
      HostName = AcquisisciHostName(1)
      Select Case op
        Case -1 ' acquisisco
          While LockCounter < 8 And Not SemaforoRilasciato
            Try
              strSQL = "INSERT INTO Semafori (Cd_Semaforo, UserName, HostName) " &
              " SELECT " & Num_SqlQ(SuffissoTabellaSemaforo) & ",'EasyPay'," & CChrQ(HostName)

              RunCommandFromSQL(strSQL, 30)
              SemaforoRilasciato = True
            Catch ex As Exception
              LockCounter += 1
              Threading.Thread.Sleep(100)
            End Try
          End While
        Case 0  ' rilascio
          While Not SemaforoRilasciato
            ' The flag is set before the DELETE, so the release loop runs once. If the DELETE
            ' throws, the error is logged and True is still returned.
            SemaforoRilasciato = True
            strSQL = "DELETE FROM Semafori " &
            " WHERE Cd_Semaforo = " & Num_SqlQ(SuffissoTabellaSemaforo)
            RunCommandFromSQL(strSQL, 30)
          End While
      End Select
    Catch ex As Exception
      WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodInfo.GetCurrentMethod.ToString & ": " & ex.Message & vbCrLf, LogFile)
    End Try
    Return SemaforoRilasciato
  End Function

  'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' The Finally makes sure the base form is disposed even if disposing the components throws.
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
  'Può essere modificata in Progettazione Windows Form.  
  'Non modificarla nell'editor del codice.
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
    Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
    Me.LblMessaggi = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'ProgressBar1
    '
    Me.ProgressBar1.Location = New System.Drawing.Point(26, 64)
    Me.ProgressBar1.Name = "ProgressBar1"
    Me.ProgressBar1.Size = New System.Drawing.Size(232, 23)
    Me.ProgressBar1.TabIndex = 5
    '
    'LblMessaggi
    '
    Me.LblMessaggi.AutoSize = True
    Me.LblMessaggi.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.LblMessaggi.Location = New System.Drawing.Point(12, 123)
    Me.LblMessaggi.Name = "LblMessaggi"
    Me.LblMessaggi.Size = New System.Drawing.Size(103, 17)
    Me.LblMessaggi.TabIndex = 6
    Me.LblMessaggi.Text = "Elaborazione"
    '
    'Form1
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(284, 189)
    Me.Controls.Add(Me.LblMessaggi)
    Me.Controls.Add(Me.ProgressBar1)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "Form1"
    Me.Text = "Gestione Pay"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class
