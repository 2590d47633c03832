Option Explicit On

Imports System.IO
Imports System.Text

Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.ServiceModel.Description

Module Mod_General

    Public Const TITOLO As String = "*** Contoso Print Manager ***"

    Public Const TIMER_INTERVAL As Integer = 2000

    '  ****************************    
    '  MANAGER DI STAMPA LOCALE
    '  ****************************

    Public Const DASTAMPARE As Integer = 1
    Public Const INSTAMPA As Integer = 2
    Public Const STAMPATO As Integer = 3
    Public Const ERRORESTAMPA As Integer = 4

    ''' <summary>
    ''' Example: assembly Pm in C:\App logs to C:\App\Pm.log; every error handler in this module
    ''' appends here.
    ''' </summary>
    Public AppFileLog As String = My.Application.Info.DirectoryPath.ToString & "\" & My.Application.Info.AssemblyName.ToString & ".log"
    Public AppPath As String = My.Application.Info.DirectoryPath.ToString & "\"

    '  ************************        
    '  STAMPANTI SCONTRINI   
    '  ************************
    Public Path_Stampante_Scontrini_CL As String

    Public Const NOMESCONTRINO_DITRON As String = "Scontr.txt"
    Public Const NOMESCONTRINOLOG_DITRON As String = "Scontr.log"

    Public Const NOMESCONTRINO_CUSTOM As String = "Scontr.dsf"
    Public Const NOMESCONTRINOLOG_CUSTOM As String = "scontr.out"

    Public Const NOMESCONTRINO_EPSON As String = "Scontr.txt"
    Public Const NOMESCONTRINOCHECK_EPSON As String = "Scontr.on"

    ''' <summary>
    ''' 1 while CoEcrCom1 holds an open connection, 0 otherwise; in this module only
    ''' Avvia_Stampa_Ditron changes it.
    ''' </summary>
    Public EcrOpen As Integer = 0

    Public Function IsNullOrWhiteSpaceOrEmpty(ByVal pParam As String) As Boolean

        '  *********************************************************
        '  VERIFICA SE ESISTE
        '  *********************************************************

        Dim ApplicationError As Boolean = False

        ' IsNullOrWhiteSpace is also True for Nothing and for an empty string.
        If String.IsNullOrWhiteSpace(pParam) Then
            ApplicationError = True
        ElseIf String.IsNullOrEmpty(pParam) Then
            ApplicationError = True
        End If

        Return ApplicationError

    End Function

    ''' <summary>
    ''' Allows you to break a phrase or sentence into one
    ''' word at a time.  Most useful if you are doing a word
    ''' by word comparison within the phrase...
    ''' </summary>
    ''' <param name="varPhrase">The phrase you wish to extract a word from</param>
    ''' <param name="iWordNum">the word's sequence number in the phrase
    ''' -4 = 4th last
    ''' -3 = 3rd last
    ''' -2 = second last
    ''' -1 = last word
    ''' 0 = the whole phrase (not one word!)
    ''' 1 = first word
    ''' 2 = second word
    ''' 3 = third word
    ''' n(3)...
    ''' </param>
    ''' <param name="strDelimiter">Some phrases may be separated by other characters
    ''' leave blank for "space" or set your own...</param>
    ''' <param name="bRemoveLeadingDelimiters">optionally ignore leading delimiters (e.g. "   Sample string... b  et  cetera")
    ''' True = ignore delimiters at start of string
    ''' False = do not ignore delimiters at start of string (DEFAULT)
    ''' </param>
    ''' <param name="bIgnoreDoubleDelimiters">bracket an area in a string with delimiters to 
    ''' make sure the right word is used (default = false)
    ''' True = multiple delimiters e.g."",  or "  " are treated as one delimiter
    ''' False = Empty strings and multiple delimiters are treated as separate entities
    ''' </param>
    ''' <returns>the seperated and requested word or null</returns>
    ''' <remarks></remarks>
    Public Function ParseWord(ByVal varPhrase As String _
                , ByVal iWordNum As Integer _
                , Optional ByVal strDelimiter As String = " " _
                , Optional ByVal bRemoveLeadingDelimiters As Boolean = False _
                , Optional ByVal bIgnoreDoubleDelimiters As Boolean = False) As String


        Dim s_ArrayOfWords() As String
        Dim s_WorkingPhrase As String = Nothing
        Dim s_ResultantWord As String = Nothing
        Dim iLenPrePass As Long
        Dim iLenDel As Long
        Dim bErrorExit As Boolean

        '  ******************** parameter validation ********************

        If IsError(varPhrase) Then

            bErrorExit = True

        Else

            '  Only if the string is empty or blank we do treat an entry as NULL.

            s_WorkingPhrase = IIf(IsNullOrWhiteSpaceOrEmpty(varPhrase), Nothing, varPhrase)

            ' A phrase that is Nothing, empty or only whitespace makes the function return
            ' Nothing.
            If s_WorkingPhrase = Nothing Then
                bErrorExit = True
            End If

        End If

        If iWordNum = 0 And Not bErrorExit Then
            s_ResultantWord = s_WorkingPhrase
            ' Word number 0 returns the phrase unchanged; bErrorExit here only stops the later
            ' steps.
            bErrorExit = True
        End If

        If Not bErrorExit Then '  check to see if there is a delimiter (there always is, but by default it is " ")

            iLenDel = Len(strDelimiter)   '  the length of the delimiter
            ' An empty delimiter makes the function return Nothing.
            If iLenDel = 0 Then
                '  the search string will find every wordbreak...
                bErrorExit = True
            End If
        End If

        If Not bErrorExit Then '  clean up any unwanted delimiters

            s_WorkingPhrase = varPhrase

            If bRemoveLeadingDelimiters Then
                '  this routine will search for repeated instances of a delimiter at the start of the phrase
                s_WorkingPhrase = IIf(IsNullOrWhiteSpaceOrEmpty(varPhrase), Nothing, varPhrase)
                ' Example: with delimiter " ", "   a b" becomes "a b". The loop ends on an empty
                ' string, because Left of "" never equals a non-empty delimiter.
                While Left(s_WorkingPhrase, iLenDel) = strDelimiter
                    s_WorkingPhrase = Mid(s_WorkingPhrase, iLenDel + 1)  '  ignore the delimiter
                End While
            End If

            '  Example of a potential unwanted delimiter sequence: the double space "Sample string... ab  ce  dee "
            '  this loop will get rid of these...

            If bIgnoreDoubleDelimiters Then
                ' Each pass halves runs of delimiters and repeats until the length stops changing:
                ' "a    b" becomes "a  b", then "a b".
                Do
                    iLenPrePass = Len(s_WorkingPhrase)
                    '  standardize multiple repeated delimiters to single instances:
                    s_WorkingPhrase = Replace(s_WorkingPhrase, strDelimiter & strDelimiter, strDelimiter)
                Loop Until Len(s_WorkingPhrase) = iLenPrePass
            End If

            '  if there is nothing to work with, then bail out...
            If Len(s_WorkingPhrase) = 0 Then
                bErrorExit = True
            End If
        End If

        If Not bErrorExit Then

            ' A trailing delimiter yields an empty last element, so asking "a b " for word -1
            ' returns Nothing.
            s_ArrayOfWords = Split(s_WorkingPhrase, strDelimiter)

            If UBound(s_ArrayOfWords) >= 0 Then

                If iWordNum > 0 Then
                    '  work out the word number required (basically adjusted down by one to match the array)
                    iWordNum = iWordNum - 1
                    ' A word number past the last word leaves the result Nothing.
                    If iWordNum <= UBound(s_ArrayOfWords) Then
                        s_ResultantWord = s_ArrayOfWords(iWordNum)
                    End If
                Else
                    '  this is for a "from the last word" type of result needed (-1 is the last word in the array)
                    iWordNum = UBound(s_ArrayOfWords) + iWordNum + 1 '  +1 is required to access the last element in the array when the -1  iWordNum is supplied
                    ' Negative numbers count from the end: with "a b c" (UBound 2), -1 gives index
                    ' 2 ("c") and -3 gives index 0 ("a"); -4 gives -1 and the result stays
                    ' Nothing.
                    If iWordNum >= 0 Then
                        s_ResultantWord = s_ArrayOfWords(iWordNum)
                    End If
                End If

            End If
        End If

        ' String = Nothing is also True for "", so an empty word produced by two adjacent
        ' delimiters is returned as Nothing.
        If s_ResultantWord = Nothing Then
            Return Nothing
        Else
            Return s_ResultantWord
        End If
    End Function


    Public Function GetAppVersion() As String

        On Error GoTo error_handler

        GetAppVersion = CStr(My.Application.Info.Version.Major) + "." + Format(My.Application.Info.Version.Minor, "00") + _
                                "." + Format(My.Application.Info.Version.Revision, "000")

        Exit Function

error_handler:
        ' Any error while reading the version yields this fixed string instead of an exception.
        GetAppVersion = "0.00.000"

    End Function

    Public Function AddBackslash(ByVal pName As String) As String

        '  *********************************************************
        '  AGGIUNGE UN BACKSLASH ALLA FINE
        '  *********************************************************

        If Len(pName) = 0 Then
            ' Empty or Nothing input returns Nothing rather than "\".
            AddBackslash = Nothing
        Else
            ' At most one backslash is added: "C:\dir" gives "C:\dir\", and "C:\dir\" is returned
            ' as it is.
            If Right(pName, 1) = "\" Then
                AddBackslash = pName
            Else
                AddBackslash = pName & "\"
            End If
        End If

    End Function

    Public Function RemoveBackslash(ByVal pName As String) As String

        '  *********************************************************
        '  RIMUOVE UN BACKSLASH DALLA FINE
        '  *********************************************************

        If Len(pName) = 0 Then
            RemoveBackslash = Nothing
        Else
            If Right(pName, 1) = "\" Then
                ' Only one trailing backslash is removed: "C:\dir\\" gives "C:\dir\", and "C:\"
                ' gives "C:".
                RemoveBackslash = Left(pName, Len(pName) - 1)
            Else
                RemoveBackslash = pName
            End If
        End If

    End Function


    Sub FTPListDirectoryContents(ByVal pFTPAddress As String, ByVal pFTPusername As String,
                                 ByVal pFTPpassword As String)

        '  *********************************************************
        '  LISTA DIRECTORY FTP
        '  *********************************************************

        Dim request As System.Net.FtpWebRequest
        Dim response As System.Net.FtpWebResponse
        Dim responseStream As System.IO.Stream
        Dim reader As System.IO.StreamReader

        Try
            'Create a request for the specified remote file name
            request = System.Net.WebRequest.Create("ftp://" & pFTPAddress)

            'Specify the directory details to be listed
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectory

            'Setting of a connection not persistent
            request.KeepAlive = False

            'Specify the user name and password for the FTP server (if using secure servers)
            request.Credentials = New System.Net.NetworkCredential(pFTPusername, pFTPpassword)

            'Open the connection and get the response
            response = request.GetResponse()

            'Get the response stream itself to read from it
            responseStream = response.GetResponseStream()

            'Read and display the directory contents 
            reader = New System.IO.StreamReader(responseStream)

            ' The listing is only written to the console; nothing is returned to the caller.
            System.Console.WriteLine(reader.ReadToEnd())

            'Close the response and response stream
            reader.Close()
            response.Close()
            responseStream.Close()

            responseStream = Nothing

        Catch ex As Exception

            ' Errors are only appended to the log file; the caller is not told.
            FS_WriteTextFile(AppFileLog, Now & ":" & ex.Message.ToString & vbCrLf, False)

        End Try
    End Sub


    ''' <summary>
    ''' Returns True once the whole file has been written locally; any failure is logged and returns
    ''' False.
    ''' </summary>
    Public Function FTPDownloadFile(ByVal pFTPAddressWithFile As String, ByVal pFTPusername As String, _
                                    ByVal pFTPpassword As String, _
                                    ByVal pFullFileNameToDownload As String) As Boolean

        '  *********************************************************
        '  DOWNLOAD file via FTP
        '  *********************************************************

        '  ***************************************
        '      Return TRUE if file downloaded
        '  ***************************************

        Dim request As System.Net.FtpWebRequest
        Dim response As System.Net.FtpWebResponse
        Dim responseStream As System.IO.Stream
        Dim writer As System.IO.FileStream

        Try
            'Create a request for the specified remote file name
            request = System.Net.WebRequest.Create("ftp://" & pFTPAddressWithFile)

            'Specify the method of the request as retrieve file
            request.Method = System.Net.WebRequestMethods.Ftp.DownloadFile

            'Setting of a connection not persistent
            request.KeepAlive = False

            'Specify the user name and password for the FTP server
            request.Credentials = New System.Net.NetworkCredential(pFTPusername, pFTPpassword)

            'Open the connection and get the response
            response = request.GetResponse()

            'Get the response stream itself to read from it
            responseStream = response.GetResponseStream()
            ' FileMode.Create replaces an existing local file. The bytes are copied as they
            ' arrive, so text in any encoding and binary files come through unchanged.
            writer = New FileStream(pFullFileNameToDownload, FileMode.Create)

            'Read the file contents and write them to file
            responseStream.CopyTo(writer)

            'Close the writer, the response stream and the response
            writer.Close()
            responseStream.Close()
            response.Close()
            writer.Close()

            responseStream = Nothing
            response = Nothing

            FTPDownloadFile = True

        Catch ex As Exception

            FTPDownloadFile = False
            FS_WriteTextFile(AppFileLog, Now & ":" & ex.Message.ToString & vbCrLf, False)

        End Try

    End Function


    Public Function FTPUploadFile(ByVal pFTPAddress As String, ByVal pFTPusername As String, _
                                  ByVal pFTPpassword As String, _
                                  ByVal pFileNameToUpload As String, _
                                  ByVal pFullFileNameToUpload As String) As Boolean

        '  *********************************************************
        '  UPLOAD file via FTP
        '  *********************************************************

        '  ***************************************
        '      Return TRUE if file uploaded
        '  ***************************************

        Dim request As System.Net.FtpWebRequest
        Dim byteArray As Byte()

        Try

            'Create a request for the specified remote file name
            request = System.Net.WebRequest.Create("ftp://" & pFTPAddress & "/" & pFileNameToUpload)

            'Specify the method of the request as upload file
            request.Method = System.Net.WebRequestMethods.Ftp.UploadFile

            'Setting of a connection not persistent
            request.KeepAlive = False

            'Specify the user name and password for the FTP server
            request.Credentials = New System.Net.NetworkCredential(pFTPusername, pFTPpassword)

            'Open the file to be uploaded
            Using readerSource As New System.IO.FileStream(pFullFileNameToUpload, FileMode.Open, FileAccess.Read)

                'read the file contents as array of bytes
                byteArray = New System.IO.BinaryReader(readerSource).ReadBytes(CInt(readerSource.Length))

            End Using

            'assign the array of bytes length to request content length
            request.ContentLength = byteArray.Length

            ' The file's bytes are sent as they are; ContentLength was set to that byte count,
            ' which must match what is written to this stream.
            Using requestStream As System.IO.Stream = request.GetRequestStream()

                'write the bytes to request stream
                requestStream.Write(byteArray, 0, byteArray.Length)

            End Using

            'get response
            Using response As System.Net.FtpWebResponse = request.GetResponse()
            End Using

            request = Nothing

            ' Reached only after GetResponse in the empty Using returns, which is where a server
            ' rejection of the upload surfaces as an exception.
            FTPUploadFile = True

        Catch ex As Exception

            FTPUploadFile = False

            FS_WriteTextFile(AppFileLog, Now & ":" & ex.Message.ToString & vbCrLf, False)

        End Try

    End Function


    Public Function FTPDeleteFile(ByVal pFTPAddressWithFile As String, ByVal pFTPusername As String, _
                                   ByVal pFTPpassword As String) As Boolean

        '  *********************************************************
        '  DELETE file via FTP
        '  *********************************************************

        '  ***************************************
        '      Return TRUE if file deleted
        '  ***************************************

        Dim request As System.Net.FtpWebRequest
        Dim response As System.Net.FtpWebResponse

        Try
            'Create a request for the specified remote file name
            request = System.Net.WebRequest.Create("ftp://" & pFTPAddressWithFile)

            'Specify the method of the request as delete file
            request.Method = System.Net.WebRequestMethods.Ftp.DeleteFile

            'Setting of a connection not persistent
            request.KeepAlive = False

            'Specify the user name and password for the FTP server
            request.Credentials = New System.Net.NetworkCredential(pFTPusername, pFTPpassword)

            'Open the connection and get the response
            response = request.GetResponse()

            ' GetResponse throws on a failed delete, so reaching here means the server accepted
            ' it.
            response.Close()

            FTPDeleteFile = True

        Catch ex As Exception

            FTPDeleteFile = False

            FS_WriteTextFile(AppFileLog, Now & ":" & ex.Message.ToString & vbCrLf, False)

        End Try


    End Function


    ''' <summary>
    ''' Returns True only when the listing contains pFileNameToFind. A failed connection or listing
    ''' also returns False after logging, so False does not prove the file is absent.
    ''' </summary>
    Public Function FTPFindFile(ByVal pFTPAddress As String, ByVal pFTPusername As String, _
                      ByVal pFTPpassword As String, _
                      ByVal pFileNameToFind As String) As Boolean

        '  *********************************************************
        '  LISTA DIRECTORY FTP
        '  *********************************************************

        '  ***************************************
        '        Restituisce TRUE se trovato
        '  ***************************************

        Dim request As System.Net.FtpWebRequest
        Dim response As System.Net.FtpWebResponse
        Dim responseStream As System.IO.Stream
        Dim reader As System.IO.StreamReader

        Dim RetStatus As Boolean

        Dim responseLine As String

        Try

            RetStatus = False

            'Create a request for the specified remote file name
            request = System.Net.WebRequest.Create("ftp://" & pFTPAddress)

            'Specify the directory details to be listed
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectory

            'Setting of a connection not persistent
            request.KeepAlive = False

            'Specify the user name and password for the FTP server (if using secure servers)
            request.Credentials = New System.Net.NetworkCredential(pFTPusername, pFTPpassword)

            'Open the connection and get the response
            response = request.GetResponse()

            'Get the response stream itself to read from it
            responseStream = response.GetResponseStream()

            'Read the directory contents 
            reader = New System.IO.StreamReader(responseStream)

            'Check if exists  


            While reader.EndOfStream = False

                responseLine = reader.ReadLine()

                ' The whole line must equal pFileNameToFind; ListDirectory returns one name per
                ' line.
                If responseLine = pFileNameToFind Then

                    RetStatus = True

                    Exit While

                End If

            End While


            'Close the response and response stream
            reader.Close()
            response.Close()
            responseStream.Close()

            reader = Nothing
            responseStream = Nothing
            response = Nothing



        Catch ex As Exception

            RetStatus = False

            FS_WriteTextFile(AppFileLog, Now & ":" & ex.Message.ToString & vbCrLf, False)

        End Try


        Return RetStatus

    End Function

    ''' <summary>
    ''' Returns the first listed name that contains the extension and is not in
    ''' FileToSkipCollection, or Nothing when none matches or any error occurs.
    ''' </summary>
    Public Function FTPFindFileByExtension(ByVal pFTPAddress As String,
                                           ByVal pFTPusername As String,
                                           ByVal pFTPpassword As String,
                                           ByVal pFileExtToFind As String,
                                           ByVal FileToSkipCollection As Collection) As String

        '  *********************************************************
        '  LISTA DIRECTORY FTP
        '  *********************************************************

        '  ***************************************
        '      Restituisce il Filename se trovato
        '  ***************************************

        Dim request As System.Net.FtpWebRequest
        Dim response As System.Net.FtpWebResponse
        Dim responseStream As System.IO.Stream
        Dim reader As System.IO.StreamReader

        Dim responseLine As String = Nothing
        Dim RetWord As String
        Dim FileToFind As String = Nothing

        Try

            RetWord = Nothing

            'Create a request for the specified remote file name
            request = System.Net.WebRequest.Create("ftp://" & pFTPAddress)

            'Specify the directory details to be listed
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectory

            'Setting of a connection not persistent
            request.KeepAlive = False

            'Specify the user name and password for the FTP server (if using secure servers)
            request.Credentials = New System.Net.NetworkCredential(pFTPusername, pFTPpassword)

            'Open the connection and get the response
            response = request.GetResponse()

            'Get the response stream itself to read from it
            responseStream = response.GetResponseStream()

            'Read the directory contents 
            reader = New System.IO.StreamReader(responseStream)

            'Check if exists  

            Select Case Len(pFileExtToFind)

                ' Only three forms pass: three characters without a dot get one prepended ("txt"
                ' becomes ".txt"); four or five characters must start with a dot (".txt",
                ' ".json"). "json" and ".gz" are rejected. The check runs after the listing is
                ' requested, and the thrown error is caught below, logged, and Nothing is
                ' returned.
                Case 3

                    If Left(pFileExtToFind, 1) = "." Then
                        Throw New ArgumentException("Estensione file non valida.")
                    Else
                        FileToFind = "." & pFileExtToFind
                    End If

                Case 4

                    If Left(pFileExtToFind, 1) <> "." Then
                        Throw New ArgumentException("Estensione file non valida.")
                    Else
                        FileToFind = pFileExtToFind
                    End If

                Case 5

                    If Left(pFileExtToFind, 1) <> "." Then
                        Throw New ArgumentException("Estensione file non valida.")
                    Else
                        FileToFind = pFileExtToFind
                    End If

                Case Else
                    Throw New ArgumentException("Estensione file non valida.")

            End Select


            While reader.EndOfStream = False

                responseLine = reader.ReadLine()

                If CollectionContains(FileToSkipCollection, responseLine) = False Then

                    ' InStr matches anywhere in the name, so ".txt" also matches "a.txt.bak"; the
                    ' first such name in listing order wins.
                    If InStr(responseLine, FileToFind) > 0 Then

                        RetWord = responseLine

                        Exit While

                    End If

                End If


            End While


            'Close the response stream and the response
            responseStream.Close()
            reader.Close()
            response.Close()

            responseStream = Nothing
            reader = Nothing
            response = Nothing

        Catch ex As Exception

            RetWord = Nothing

            FS_WriteTextFile(AppFileLog, Now & ":" & ex.Message.ToString & vbCrLf, False)

        End Try


        Return RetWord

    End Function


    Public Function FS_CopyFile(ByVal pSource As String, _
                             ByVal pDestination As String, _
                             ByVal pOverWrite As Boolean) As Boolean

        '  *********************************************************
        '  COPIA FILE 
        '  *********************************************************

        On Error Resume Next

        ' With pOverWrite False an existing destination raises an error, which Resume Next turns
        ' into a False return.
        My.Computer.FileSystem.CopyFile(pSource, pDestination, pOverWrite)

        FS_CopyFile = (Err.Number = 0)

        Err.Clear()

    End Function

    Public Function FS_DeleteFile(ByVal pFileName As String) As Boolean

        '  *********************************************************
        '  DELETE FILE 
        '  *********************************************************

        On Error Resume Next

        My.Computer.FileSystem.DeleteFile(pFileName)

        ' Success means the file is absent afterwards, so deleting a file that never existed also
        ' returns True.
        FS_DeleteFile = Not (My.Computer.FileSystem.FileExists(pFileName))

        Err.Clear()

    End Function

    Public Function FS_WriteTextFile(ByVal FileName As String, ByVal Text As String, ByVal fOverwrite As Boolean,
                                     Optional ConvertToUTF8 As Boolean = False) As Boolean

        '  *********************************************************
        '  WRITE TO TEXT FILE 
        '  *********************************************************

        On Error Resume Next

        Dim RetStatus As Boolean = False

        ' The third argument means append, so fOverwrite False adds to the end of the file; every
        ' log call in this module passes False.
        My.Computer.FileSystem.WriteAllText(FileName, Text, Not fOverwrite)

        RetStatus = (Err.Number = 0)

        If RetStatus = True Then

            If ConvertToUTF8 = True Then

                RetStatus = False

                ' The converted text is first written beside the file as FileName.UTF8 and then
                ' copied over it; the .UTF8 file is left in place.
                If EncoderConvert(FileName, FileName & ".UTF8", System.Text.Encoding.UTF8) Then

                    RetStatus = FS_CopyFile(FileName & ".UTF8", FileName, True)

                End If


            End If

        End If

        FS_WriteTextFile = RetStatus

        Err.Clear()

    End Function


    Function CollectionContains(ByVal myCol As Collection, ByVal checkVal As Object) As Boolean

        '  *********************************************************
        '  VERIFICA SE ESISTE UN ITEM NELLA COLLEZIONE
        '  *********************************************************

        On Error Resume Next

        Dim retval As Boolean = False  'Setup return value
        Dim thisItem As Object   'Storage for each item while looping

        ' Items are compared with late-bound =; the first equal item returns True at once.
        For Each thisItem In myCol  'Go through collection
            If thisItem = checkVal Then 'See if item = evaluating item
                retval = True 'If found set return value
                Return retval 'Leave the function
            End If
        Next thisItem

        Return retval
    End Function

    ''' <summary>
    ''' Returns 0 when the printer reply starts with "OK." and 1 on any failure. Failures are shown
    ''' in a blocking message box, not logged, so the caller waits until it is dismissed.
    ''' </summary>
    Public Function Avvia_Stampa_Ditron(ByVal PortaStampanteScontrini As Integer, ByVal pPath_Stampante_Scontrini As String, ByVal pNOMESCONTRINO_DITRON As String, ByVal pNOMESCONTRINOLOG_DITRON As String) As Integer

        '  *********************************************************
        '  STAMPA CON STAMPANTE DITRON
        '  *********************************************************


        Dim ParamStr As String
        Dim ReturnStr As String = Nothing
        Dim ErrCode_Ecr As Object

        Dim RetOK As Integer

        Try

            RetOK = 0

            ' stringa dei parametri
            ParamStr = "PORT = " & PortaStampanteScontrini & ",CURDIR = '" & pPath_Stampante_Scontrini & "'" ' Open parameters


            ' A connection left open by an earlier call that failed after Open is closed first, so
            ' Open always starts from a closed control.
            If EcrOpen = 1 Then

                ' si chiude l'ECR
                ErrCode_Ecr = frmStampaDitron.CoEcrCom1.Close()

                EcrOpen = 0

            End If

            If EcrOpen = 0 Then

                ' apertura ECR
                ErrCode_Ecr = frmStampaDitron.CoEcrCom1.Open(ParamStr)

                ' Open returns 0 on success; any other code is thrown below.
                If ErrCode_Ecr = 0 Then

                    ' si imposta l'ECR come aperta
                    EcrOpen = 1

                    ' abilita la ricezione di tutti gli eventi
                    frmStampaDitron.CoEcrCom1.EventMask = 255
                    ' abilita la traduzione da DOS a Windows
                    frmStampaDitron.CoEcrCom1.EnableTradDC = True

                    frmStampaDitron.CoEcrCom1.OperatingMode = 0

                    ' With the module's default names this sends "@ Scontr.txt, Scontr.log".
                    Dim Comando As String = "@ " & pNOMESCONTRINO_DITRON & ", " & pNOMESCONTRINOLOG_DITRON

                    ErrCode_Ecr = frmStampaDitron.CoEcrCom1.EcrCmd(Comando, ReturnStr)

                    ' Success is judged only from the reply text; anything not starting with "OK."
                    ' makes the function return 1.
                    If Left(ReturnStr, 3) <> "OK." Then
                        RetOK = 1
                    End If

                    ' Closing after every receipt keeps EcrOpen at 0 between calls.
                    ErrCode_Ecr = frmStampaDitron.CoEcrCom1.Close()

                    ' si imposta l'ECR come chiusa
                    EcrOpen = 0

                Else

                    ' Caught just below, so an Open error reaches the user as a message box with
                    ' the control's error code, and the function returns 1.
                    Throw New ArgumentException("Funzione Avvia_Stampa_Ditron - Errore: " & ErrCode_Ecr)

                End If

            End If

        Catch ex As Exception

            RetOK = 1

            MsgBox(ex.Message.ToString, MsgBoxStyle.Critical, TITOLO)

        End Try


        Return RetOK


    End Function


    ''' <summary>
    ''' Decodes inputFileName with enc and always writes UTF-16 (Encoding.Unicode) text to
    ''' outputFileName.
    ''' </summary>
    Private Sub DecoderConvert(ByVal inputFileName As String, ByVal outputFileName As String, ByVal enc As System.Text.Encoding)

        '  *********************************************************
        '  CONVERSIONE FORMATO FILE DA UTF8 A ANSI 
        '  *********************************************************

        '   Funzione non utilizzata per il momento......tenuta soltanto come esempio di conversione

        Dim sw As New System.IO.StreamWriter(outputFileName, False, System.Text.Encoding.Unicode)
        Dim fs As New System.IO.FileStream(inputFileName, IO.FileMode.Open)

        Dim fr As New System.IO.BinaryReader(fs)
        Dim byteBuffer() As Byte

        Dim charBuffer() As Char
        Dim dec As System.Text.Decoder = enc.GetDecoder()

        Dim bufferSize As Integer = 64
        ' For UTF-8, GetMaxCharCount(10) is 11, so bufferSize stays 64 and 256 bytes are read at a
        ' time.
        If (bufferSize < enc.GetMaxCharCount(10)) Then
            bufferSize = enc.GetMaxCharCount(10)
        End If

        ' ReDim takes an upper bound, so these arrays hold bufferSize+1 and bufferSize*4+1
        ' elements.
        ReDim charBuffer(bufferSize)
        ReDim byteBuffer(bufferSize * 4)

        Dim readCount As Integer
        Do
            readCount = fr.Read(byteBuffer, 0, bufferSize * 4)

            Dim completed As Boolean = False
            Dim byteIndex As Integer = 0

            While (completed = False)

                Dim bytesUsed As Integer
                Dim charsUsed As Integer

                Dim isFinal As Boolean = (readCount = 0)

                ' isFinal is True only for the last, empty read, so a multi-byte sequence split
                ' across two reads is held by the decoder instead of being replaced.
                dec.Convert(byteBuffer, byteIndex, readCount - byteIndex, _
                             charBuffer, 0, bufferSize, isFinal, _
                             bytesUsed, charsUsed, completed)

                sw.Write(charBuffer, 0, charsUsed)

                byteIndex += bytesUsed
            End While

        Loop While (readCount <> 0)

        sw.Close()
        fs.Close()
        fr.Close()

    End Sub


    ''' <summary>
    ''' Reads inputFileName with StreamReader's encoding detection and writes it to outputFileName
    ''' in enc. Returns False and logs on failure.
    ''' </summary>
    Private Function EncoderConvert(ByVal inputFileName As String, ByVal outputFileName As String, ByVal enc As System.Text.Encoding) As Boolean

        '  *********************************************************
        '  CONVERSIONE FORMATO FILE DA ANSI A UTF8 
        '  *********************************************************

        Dim readCount As Integer

        Dim RetStatus As Boolean = False


        Try

            ' FileMode.Create truncates an existing output file before the input is opened.
            Dim fs As New System.IO.FileStream(outputFileName, IO.FileMode.Create)
            Dim fw As New System.IO.BinaryWriter(fs)

            Dim sr As New System.IO.StreamReader(inputFileName)

            Dim enc_out As System.Text.Encoder = enc.GetEncoder()

            Dim bufferSize As Integer = 64

            ' For UTF-8, GetMaxByteCount(10) is 33, so bufferSize stays 64.
            If (bufferSize < enc.GetMaxByteCount(10)) Then bufferSize = enc.GetMaxByteCount(10)

            Dim byteBuff(bufferSize) As Byte
            Dim charBuff(bufferSize * 4) As Char


            Do
                ' Up to 256 characters are read at a time, while each Convert call may emit at
                ' most bufferSize bytes, so the inner loop runs until the chunk is used up.
                readCount = sr.Read(charBuff, 0, bufferSize * 4)

                Dim completed As Boolean = False
                Dim byteIndex As Integer = 0

                While completed = False
                    Dim bytesUsed, charsUsed As Integer

                    Dim isFinal As Boolean = (readCount = 0)

                    ' byteIndex counts characters consumed from charBuff. Flush is True only after
                    ' the final zero-length read, so a surrogate pair split across reads stays in
                    ' the encoder until its second half arrives.
                    enc_out.Convert(charBuff, byteIndex, readCount - byteIndex, byteBuff, 0, _
                        bufferSize, isFinal, charsUsed, bytesUsed, completed)

                    ' Encoder output carries no byte-order mark, so the written file has none.
                    fw.Write(byteBuff, 0, bytesUsed)

                    byteIndex += charsUsed
                End While

            Loop While readCount <> 0

            fw.Close()
            fs.Close()
            sr.Close()

            RetStatus = True

        Catch ex As Exception

            ' This log write uses the default ConvertToUTF8 False, so a failing conversion cannot
            ' call back into EncoderConvert.
            FS_WriteTextFile(AppFileLog, Now & ":" & ex.Message.ToString & vbCrLf, False)

        Finally

            ' Set in Finally, so the result is True only when every step above completed.
            EncoderConvert = RetStatus

        End Try


    End Function


    Public Enum HashMethod
        MD5
        SHA1
        SHA384
    End Enum

    ''' <summary>
    ''' Every method hashes the contents of the named file; SHA1 and SHA384 return Base64, MD5
    ''' returns hex. Any other Algorithm value leaves algo Nothing, so ComputeHash throws.
    ''' </summary>
    Public Function GenerateHashDigest(ByVal FileSource As String, ByVal Algorithm As Mod_General.HashMethod) As String
        Dim algo As System.Security.Cryptography.HashAlgorithm = Nothing
        Select Case Algorithm
            Case HashMethod.SHA1
                algo = New SHA1CryptoServiceProvider
            Case HashMethod.SHA384
                algo = New SHA384Managed
            Case HashMethod.MD5
                Return GetFilesMD5Hash(FileSource)
        End Select
        Dim buffer() As Byte
        buffer = System.IO.File.ReadAllBytes(FileSource)
        ' A SHA1 digest is 20 bytes, giving 28 Base64 characters; a SHA384 digest is 48 bytes,
        ' giving 64 characters.
        Return Convert.ToBase64String(algo.ComputeHash(buffer))
    End Function

    Private Function GetFilesMD5Hash(ByVal FileSource As String) As String
        ' input : Used to read the contents of the file to be hashed
        Dim md5 As New MD5CryptoServiceProvider
        ' FileMode.Open throws if the file is missing, and nothing in this function catches it.
        ' FileShare.Read lets other readers keep the file open while it is hashed.
        Dim input As New FileStream(FileSource, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)

        md5.ComputeHash(input)

        input.Close()
        Dim hash As Byte() = md5.Hash
        ' construct a new string based upon the file hash
        Dim hashString As New System.Text.StringBuilder
        For Each hashByte As Byte In hash
            ' X2 gives two uppercase hex digits per byte, so the 16-byte MD5 digest becomes 32
            ' characters; byte 10 becomes "0A".
            hashString.Append(String.Format("{0:X2}", hashByte))
        Next
        Return hashString.ToString
    End Function

End Module
