' Module-level state and small helpers shared by the rest of the program. Public fields hold the
' log file name, three SQL Server connections created without a connection string, base URLs,
' credentials and a facility id, which other code fills in and reads. The structures carry
' facility-user and staff data between calls. Nullo_Vuoto tests a value for null or blank and logs
' its own errors through WriteToFile, which appends text to a file.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Data.SqlClient
Imports System.Resources

Public Module modGeneral

    ''' <summary>
    ''' A relative path, so the log is created in the process's current working directory.
    ''' </summary>
    Public LogFile As String = "SoldeRel.log"
    ''' <summary>
    ''' The connections are only constructed here, so a connection string must be assigned before
    ''' any of them is opened.
    ''' </summary>
    Public dbConnection As New SqlClient.SqlConnection
    Public dbConnection1 As New SqlClient.SqlConnection
    Public dbConnection2 As New SqlClient.SqlConnection

    Public BaseUrlApplication As String
    Public BaseUrlCoreFacility As String
    Public BaseUrlCoreFacilityUser As String
    Public BaseUrlCoreStaff As String
    Public BaseUrlCoreUser As String

    Public FacilityUrl As String
    Public Username As String
    Public Password As String

    Public facilityIdNew As String

    Public Structure CreateFacilityUserFromThirdPartyResult
        Public result As String
        Public userID As String
        Public facilityUserId As String
        Public permanentToken As String
    End Structure
    Public Structure GetFacilityUserFromPermanentTokenResult
        Dim userID As String
        Dim facilityUserId As String
        Dim token As String
    End Structure
    Public Structure TypeFacilityUser
        Dim firstName As String
        Dim lastName As String
        Dim birthDate As String
        Dim gender As String
        Dim email As String
        Dim address1 As String
        Dim city As String
        Dim zipCode As String
        Dim stateProvince As String
        Dim phoneNumber As String
        Dim mobilePhoneNumber As String
        Dim notes As String
        Dim PictureContent As String
        Dim externalId As String
        ''' <summary>
        ''' Like the other reference fields, this list is Nothing in a new structure until code
        ''' assigns it.
        ''' </summary>
        Dim AssignedStaffs As List(Of TypeStaffList)
        Dim facilityUserID As String
        Dim UserID As String
        Dim Membership As Boolean
        Dim token As String
    End Structure
    Public Structure TypeFacilityUserUpdate
        Dim firstName As String
        Dim lastName As String
        Dim birthDate As String
        Dim gender As String
        Dim Email As String
        Dim address1 As String
        Dim city As String
        Dim zipCode As String
        Dim stateProvince As String
        Dim phoneNumber As String
        Dim mobilePhoneNumber As String
        Dim notes As String
        Dim PictureContent As String
        Dim AssignedStaffs() As String
        Dim token As String
    End Structure
    Public Structure TypeStaffList
        Dim staffId As String
        Dim roleId As String
        Dim firstName As String
        Dim lastName As String
        Dim gender As String
        Dim dateOfBirth As String
        Dim email As String
    End Structure

    ''' <summary>
    ''' Returns True for DBNull, for Nothing (Trim of Nothing gives an empty string) and for text
    ''' that is empty after trimming. For example, "   " gives True, while 0 gives False because it
    ''' becomes "0".
    ''' </summary>
    Public Function Nullo_Vuoto(ByVal NomeVar As Object) As Boolean
        Try

            ' The result is set first, so if the string conversion in Trim throws, the error is
            ' logged and the function returns False.
            Nullo_Vuoto = False
            If IsDBNull(NomeVar) Then
                Nullo_Vuoto = True
                Exit Function
            End If

            If Trim(NomeVar) = "" Then
                Nullo_Vuoto = True
            End If
            Exit Function

        Catch ex As Exception
            WriteToFile(Now.ToString & " - Funzione Nullo_Vuoto - Errore: " & ex.Message & vbCrLf, LogFile)
        End Try
    End Function

    ''' <summary>
    ''' Writes content exactly as given, without adding a line break, so callers end each entry with
    ''' vbCrLf. Failures go to the console and are not rethrown, so logging never stops the caller.
    ''' </summary>
    Public Sub WriteToFile(content As String, path As String)
        Dim logWriter As StreamWriter = Nothing
        Try
            ' Passing True appends to the file, creating it if it does not exist.
            logWriter = New StreamWriter(path, True)
            logWriter.Write(content)
        Catch ex As IOException
            Console.WriteLine(ex.Message)
            Console.Write(ex.StackTrace)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine("")
                Console.WriteLine(ex.InnerException.Message)
                Console.Write(ex.InnerException.StackTrace)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Console.Write(ex.StackTrace)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine("")
                Console.WriteLine(ex.InnerException.Message)
                Console.Write(ex.InnerException.StackTrace)
            End If
        Finally
            If logWriter IsNot Nothing Then
                ' Closing here flushes the buffered text, on both the success and the failure
                ' path.
                logWriter.Close()
            End If
        End Try
    End Sub

End Module
