' Wraps the MailChimp.Net client for a Windows Forms front end, reading and changing audiences
' (lists), contacts, tags, segments, merge fields, templates, campaigns and reports through the
' shared mailChimp manager. Inizializza_MailChimp must build that manager from MAILCHIMPAPIKEY
' before any other method here runs. Reads block on Task.Result, and many methods first call
' IsInternetAvailable; when it fails they fall through without assigning, so they return Nothing,
' False or 0. Where a method has a Try block, caught exceptions are typically passed to
' GenerateErrorLog and produce the same empty result. Read results are flattened into strings
' whose fields are joined by "<>", so callers split them by position. Several writes start a
' request without waiting for it, and campaign deletion, cloning and sending are then confirmed by
' helpers that poll MailChimp once per second up to a timeout.
Imports MailChimp.Net
Imports MailChimp.Net.Models
Imports MailChimp.Net.Interfaces
Imports MailChimp.Net.Core
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net.NetworkInformation
Imports System.Reflection


Module modMain

    Public Const MAILCHIMPNEWTAGTEXT As String = "(Nuovo Tag...)"
    Public Const MAILCHIMPNEWAUDIENCETEXT As String = "(Nuova Audience...)"
    Public Const MAILCHIMPSHOWALLAUDIENCETEXT As String = "(Tutte)"
    Public Const MAILCHIMPNEWAUDIENCEID As String = "00000"
    Public Const MAILCHIMPSHOWALLAUDIENCEID As String = "00000"
    ''' <summary>
    ''' Merge field tag read into the last column of every contact row and by
    ''' GetCdAldelixByListAndEmail.
    ''' </summary>
    Public Const MAILCHIMPMERGEFIELDTOMMYS As String = "CDTOMMYS"
    Public Const MAILCHIMPFORMTITLE As String = "ALDELIX - MailChimp"
    Public Const MAILCHIMPFILTERDATEOP1 As String = "Ultimi 15 giorni"
    Public Const MAILCHIMPFILTERDATEOP2 As String = "Ultimo Mese"
    Public Const MAILCHIMPFILTERDATEOP3 As String = "Ultimi 3 Mesi"
    Public Const MAILCHIMPFILTERDATEOPRANGE As String = "Intervallo di Date..."
    Public Const CLONECAMPAIGNSUFFIX As String = "_CLONE"
    ''' <summary>
    ''' RemoveSystemCampaign tests the last 8 characters of a campaign title against this value,
    ''' which matches its length; if the suffix changes length, that literal 8 must change with it.
    ''' </summary>
    Public Const AUTOCOMCAMPAIGNSUFFIX As String = "_AUTOCOM"
    ''' <summary>
    ''' Compared with DateDiff in whole days: a campaign whose title stamp is 7 or more days before
    ''' today is deleted by RemoveSystemCampaign, while one stamped 6 days ago is kept.
    ''' </summary>
    Public Const MAXDAYSBEFOREDELETECAMPAIGN As Integer = 7

    ''' <summary>
    ''' Read only by Inizializza_MailChimp, so it must be set before that call; a key assigned
    ''' afterwards has no effect until the manager is built again.
    ''' </summary>
    Public MAILCHIMPAPIKEY As String = Nothing

    ''' <summary>
    ''' Stays Nothing until Inizializza_MailChimp runs; every MailChimp request in this module goes
    ''' through this single instance, so a call made before initialisation fails with a
    ''' NullReferenceException, which propagates from methods that have no Try block, such as
    ''' ExistMergeField and ExistCampaign.
    ''' </summary>
    Public mailChimp As MailChimpManager

    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, the same value GetCampaignSchedule returns when it
    ''' cannot read a send time, so callers can compare against this constant.
    ''' </summary>
    Public Const DATENULL As Date = Nothing
    Public oListCDTOMMYS As List(Of String)

    Public dbConnection As New SqlConnection

    Public EditCampaignWithSuccess As Boolean = False
    Public CreateCampaignWithSuccess As Boolean = False

    Public MainConnString As String = Nothing

    Public IsAutomaticSend As Boolean = False

    Public MainIdAudience As String = Nothing
    Public MainAudienceName As String = Nothing
    Public MainTemplateShareLink As String = Nothing
    Public MainTemplateID As Integer = 0
    Public MainFromEmail As String = Nothing
    Public MainFromName As String = Nothing
    Public MainSubject As String = Nothing
    Public ID_Task As Integer = 0
    Public Cd_Comunicazione As Integer = 0


    Public Function RemoveSubscriberFromGroup(ListID, GroupCategoryName, GroupName, Email) As Boolean

        Dim bolResult As Boolean = False

        Return bolResult

    End Function

    ''' <summary>
    ''' No return type is declared, so the function value is an Object: the text of the updated
    ''' Member on success, or the text of a MailChimpException. Exceptions of other types, including
    ''' those wrapped by Task.Result, are not caught here and reach the caller.
    ''' </summary>
    Public Function AssignSubscriberToGroup(ListID, GroupCategoryName, GroupName, Email)

        Dim GroupCategoryID, GroupID

        ' Recupero Cd_Interest_Category
        GroupCategoryID = GetGroupCategoryIDbyGroupCategoryName(ListID, GroupCategoryName)

        ' Recupero Cd_Interest_From_Group
        GroupID = GetGroupIDbyGroupName(ListID, GroupCategoryName, GroupName)

        Try
            ' Call Assign
            Dim m As New Member
            ' The member is identified by email alone; AddOrUpdate creates it when absent, and the
            ' interests dictionary marks the group key as selected.
            m.EmailAddress = Email
            'Select groups' ID which now become true
            m.Interests = New Dictionary(Of String, Boolean) From {{GroupID, True}}

            ' Esecuzione Aggiornamento
            ' If you only want to update the interests not mentioned in the request and leave the interests not listed as is then specify true for  the  newInterestsReplaceConfirmation parameter in Add Or Update Member
            Dim result As Member = mailChimp.Members.AddOrUpdateAsync(ListID, m, Nothing).Result
            AssignSubscriberToGroup = result.ToString()

        Catch ex As MailChimpException
            AssignSubscriberToGroup = ex.ToString()
        End Try

    End Function

    Public Function CreateGroup(ListID, GroupCategoryName, NewGroupName) As Boolean

        Dim bolResult As Boolean = False

        Return bolResult

    End Function

    ''' <summary>
    ''' Builds one string of all interest categories of the list as "Title - Id" entries, each
    ''' followed by the literal text " &lt; br &gt; " (spaces included), in the order the API
    ''' returns them.
    ''' </summary>
    Public Function GetGroupsCategory(ListID)

        Dim ReturnResult As String = ""

        Dim interestCategories As IEnumerable(Of InterestCategory) = mailChimp.InterestCategories.GetAllAsync(ListID, Nothing).Result

        For Each oCategory In interestCategories
            ReturnResult &= oCategory.Title & " - " & oCategory.Id & " < br > "
        Next

        GetGroupsCategory = ReturnResult

    End Function


#Region "  GRUPPI"

    ''' <summary>
    ''' Resolves the category by its title first, then concatenates each interest of that category
    ''' as "Name(Id)" followed by " &lt; br &gt; ". An unknown category title yields an empty id,
    ''' which is passed on to the interests request unchanged.
    ''' </summary>
    Public Function GetGroups(ListID, GroupCategoryName)

        Dim GroupCategoryID
        Dim ReturnResult As String
        Dim interests As IEnumerable(Of Interest)

        ' Recupero Cd_Interest_Category
        GroupCategoryID = GetGroupCategoryIDbyGroupCategoryName(ListID, GroupCategoryName)

        ReturnResult = ""

        interests = mailChimp.Interests.GetAllAsync(ListID, GroupCategoryID, Nothing).Result

        For Each oInterest In interests
            ReturnResult &= oInterest.Name & "(" & oInterest.Id & ") < br > "
        Next

        GetGroups = ReturnResult

    End Function

    ''' <summary>
    ''' Exact, case-sensitive comparison of interest names within the category found by title;
    ''' returns False when no interest matches or the category has none.
    ''' </summary>
    Private Function DoesGroupExist(listId, GroupCategoryName, GroupName) As Boolean

        Dim GroupCategoryID = GetGroupCategoryIDbyGroupCategoryName(listId, GroupCategoryName)
        Dim interests As IEnumerable(Of Interest) = mailChimp.Interests.GetAllAsync(listId, GroupCategoryID, Nothing).Result

        For Each oInterest In interests
            If oInterest.Name = GroupName Then
                Return True
            End If
        Next

        Return False

    End Function

    Public Function GetGroupIDbyGroupName(ListID, GroupCategoryName, NameofGroupToReturn)

        GetGroupIDbyGroupName = Nothing

    End Function

    ''' <summary>
    ''' Returns the Id of the first category whose title equals the given name exactly; when none
    ''' matches, the empty string is returned, which callers pass on as the category id.
    ''' </summary>
    Public Function GetGroupCategoryIDbyGroupCategoryName(ListID, GroupCategoryName)

        Dim ReturnResult As String = ""

        Dim interestCategories As IEnumerable(Of InterestCategory) = mailChimp.InterestCategories.GetAllAsync(ListID, Nothing).Result

        For Each oCategory In interestCategories
            If GroupCategoryName = oCategory.Title Then
                Return oCategory.Id
            End If
        Next

        Return ReturnResult

    End Function

#End Region


    ''' <summary>
    ''' Each entry is "Id&lt;&gt;Name". When the network check fails, the function is left
    ''' unassigned and returns Nothing, the same value used after an exception, so callers cannot
    ''' tell offline from failure.
    ''' </summary>
    Public Function GetLists() As List(Of String)

        Try
            If IsInternetAvailable() Then

                GetLists = New List(Of String)

                Dim Lists As IEnumerable(Of List) = mailChimp.Lists.GetAllAsync(New ListRequest).Result

                For Each oList In Lists

                    ' Callers split on "<>": index 0 is the audience id, index 1 its display name.
                    GetLists.Add(oList.Id & "<>" & oList.Name)

                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetLists = Nothing

        Catch ex As Exception
            GetLists = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function


    ''' <summary>
    ''' Returns the audience name for an id, or Nothing when offline, when the id is unknown (the
    ''' request throws) or on any other error.
    ''' </summary>
    Public Function GetListNameById(IdList As String) As String
        Try
            If IsInternetAvailable() Then

                Dim MailChimpList As [List] = ModMain.mailChimp.Lists.GetAsync(IdList).Result

                GetListNameById = MailChimpList.Name
            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetListNameById = Nothing
        Catch ex As Exception
            GetListNameById = Nothing
            GenerateErrorLog(ex)
        End Try
    End Function


    ''' <summary>
    ''' Collects contacts of five statuses (archived, cleaned, pending, subscribed, unsubscribed)
    ''' into one list of "&lt;&gt;" rows built by PutContactsInListOfString. Each status is paged
    ''' separately by GetContacts_Sub, which also drives the import progress bar on frmMain, so that
    ''' form must exist when this runs.
    ''' </summary>
    Public Function GetContacts(ByVal ListID As String) As List(Of String)

        Try

            If IsInternetAvailable() Then

                Dim MemberRequest_Archived As New MemberRequest
                Dim MemberRequest_Cleaned As New MemberRequest
                Dim MemberRequest_Pending As New MemberRequest
                Dim MemberRequest_Subscribed As New MemberRequest
                Dim MemberRequest_Transactional As New MemberRequest
                Dim MemberRequest_NotSet As New MemberRequest
                Dim MemberRequest_Unsubscribed As New MemberRequest

                ' Each total is a separate request; the totals decide how many pages of 1000
                ' GetContacts_Sub fetches and appear in the progress text.
                Dim TotalArchived As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Archived).Result
                Dim TotalCleaned As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Cleaned).Result
                Dim TotalPending As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Pending).Result
                Dim TotalSubscribed As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Subscribed).Result
                Dim TotalTransactional As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Transactional).Result
                Dim TotalNotSet As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.NotSet).Result
                Dim TotalUnsubscribed As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Unsubscribed).Result

                Dim ListOfContacts As New List(Of String)

                ' Popolamento Archiviati
                MemberRequest_Archived.Status = Status.Archived
                ' The status groups are appended in this fixed order to the same list, so archived
                ' rows always come before cleaned, pending, subscribed and unsubscribed ones.
                GetContacts_Sub(ListID, TotalArchived, MemberRequest_Archived, ListOfContacts, "Analisi dei Contatti Archiviati in corso (" & TotalArchived & ") ...")

                ' Popolamento Puliti
                MemberRequest_Cleaned.Status = Status.Cleaned
                GetContacts_Sub(ListID, TotalCleaned, MemberRequest_Cleaned, ListOfContacts, "Analisi dei Contatti Puliti in corso (" & TotalCleaned & ") ...")

                ' Popolamento In Attesa
                MemberRequest_Pending.Status = Status.Pending
                GetContacts_Sub(ListID, TotalPending, MemberRequest_Pending, ListOfContacts, "Analisi dei Contatti in Attesa in corso (" & TotalPending & ") ...")

                ' Popolamento Iscritti
                MemberRequest_Subscribed.Status = Status.Subscribed
                GetContacts_Sub(ListID, TotalSubscribed, MemberRequest_Subscribed, ListOfContacts, "Analisi dei Contatti Iscritti in corso (" & TotalSubscribed & ") ...")

                ' Popolamento Non più Iscritti
                MemberRequest_Unsubscribed.Status = Status.Unsubscribed
                GetContacts_Sub(ListID, TotalUnsubscribed, MemberRequest_Unsubscribed, ListOfContacts, "Analisi dei Contatti non Iscritti in corso (" & TotalUnsubscribed & ") ...")

                Return ListOfContacts

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            Return Nothing

        Catch ex As Exception
            GetContacts = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function


    ''' <summary>
    ''' Downloads one status group in pages of at most 1000 members and appends the formatted rows
    ''' to aList, advancing the progress bar once before the first page and once after each page.
    ''' The request object carries the status filter and is reused, with Limit and Offset rewritten
    ''' for each page.
    ''' </summary>
    Private Sub GetContacts_Sub(ByVal ListID As String, ByVal TotalItems As Long, ByRef oMemberRequest As MemberRequest, ByRef aList As List(Of String), ByVal MsgProgressBar As String)

        Dim ProgressBarValue As Long = 0

        ' Above 1000 members the bar gets 1 + ceiling(TotalItems / 1000) steps. Example: 2500
        ' members give ceiling(2.5) = 3 pages and a maximum of 4; the bar shows 1 before
        ' downloading and then 2, 3 and 4 after the pages at offsets 0, 1000 and 2000.
        If TotalItems > 1000 Then

            ' Inizializzo ProgressBar
            ProgressBar_Inizializza(frmMain.pbImport, CInt(1 + Math.Ceiling(TotalItems / 1000)), ProgressBarStyle.Continuous)

            ' Fine Download
            ProgressBarValue += 1
            Call ProgressBar_Updating(frmMain.pbImport, MsgProgressBar, ProgressBarValue)

            For I As Double = 0 To Math.Ceiling(TotalItems / 1000) - 1

                oMemberRequest.Limit = 1000
                oMemberRequest.Offset = I * 1000

                Call PutContactsInListOfString(mailChimp.Members.GetAllAsync(ListID, oMemberRequest).Result, aList)

                ' Fine Download
                ProgressBarValue += 1
                Call ProgressBar_Updating(frmMain.pbImport, MsgProgressBar, ProgressBarValue)
            Next

        Else

            ' With 1000 members or fewer a single request with Limit 1000 covers the whole group,
            ' so the bar has one step, which is filled before that request is made.
            Call ProgressBar_Inizializza(frmMain.pbImport, 1, ProgressBarStyle.Continuous)

            ' Fine Download
            ProgressBarValue += 1
            Call ProgressBar_Updating(frmMain.pbImport, MsgProgressBar, ProgressBarValue)

            oMemberRequest.Limit = 1000
            oMemberRequest.Offset = 0

            Call PutContactsInListOfString(mailChimp.Members.GetAllAsync(ListID, oMemberRequest).Result, aList)

        End If

    End Sub


    ''' <summary>
    ''' Turns each member of a page into one row of 15 "&lt;&gt;"-separated fields: first name, last
    ''' name, email, email client, email type, id, list id, Italian status text, rating,
    ''' status-if-new, tag count, unsubscribe reason, web id, comma-joined tag names and the
    ''' CDTOMMYS merge field. CollectionItem is an Object, so member properties are resolved at run
    ''' time.
    ''' </summary>
    Private Sub PutContactsInListOfString(ByVal CollectionItem As Object, ByRef aList As List(Of String), Optional ByVal GetOnlyEmail As Boolean = False)

        Dim MyRow As String = Nothing
        Dim MyRow_Tags As String = Nothing

        For Each item In CollectionItem

            ' MergeFields is indexed by tag; these rows assume FNAME and LNAME exist on the
            ' member.
            MyRow = item.MergeFields("FNAME")
            MyRow &= "<>" & item.MergeFields("LNAME")
            MyRow &= "<>" & item.EmailAddress
            MyRow &= "<>" & item.EmailClient
            MyRow &= "<>" & item.EmailType
            MyRow &= "<>" & item.Id
            MyRow &= "<>" & item.ListId
            MyRow &= "<>" & GetContactStatusDescription(item.Status)

            MyRow &= "<>" & item.MemberRating
            MyRow &= "<>" & item.StatusIfNew
            MyRow &= "<>" & item.TagsCount
            MyRow &= "<>" & item.UnsubscribeReason
            MyRow &= "<>" & item.WebId

            ' Tags (Categorie)
            MyRow_Tags = Nothing

            ' Tag names are joined with a trailing comma that is trimmed below, so "A,B," becomes
            ' "A,B"; with no tags the text stays Nothing and Right(Nothing, 1) yields "", so
            ' nothing is trimmed and the field is empty.
            For Each oTag In item.Tags
                MyRow_Tags &= oTag.Name & ","
            Next

            If Right(MyRow_Tags, 1) = "," Then
                MyRow_Tags = Left(MyRow_Tags, Len(MyRow_Tags) - 1)
            End If

            MyRow &= "<>" & MyRow_Tags

            ' Merge Field Custom
            MyRow &= "<>" & item.MergeFields(ModMain.MAILCHIMPMERGEFIELDTOMMYS)

            If MyRow <> Nothing Then
                ' A row identical in every field to one already collected is skipped;
                ' List.Contains is a linear search, so each page costs time proportional to the
                ' rows gathered so far.
                If Not aList.Contains(MyRow) Then
                    ' In email-only mode, used by GetContactsEmail, the row is only built for the
                    ' duplicate test, and just the address of a subscribed member is added.
                    If GetOnlyEmail Then
                        ' ATTENZIONE: Se Vero, recupero solo i contatti Iscritti
                        If item.Status = Status.Subscribed Then
                            aList.Add(item.EmailAddress)
                        End If
                    Else
                        aList.Add(MyRow)
                    End If
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Cuts a value to maxDecimals places by truncating toward zero, never rounding. Example:
    ''' 3.14159 with 2 gives factor 100, 314.159 truncated to 314, result 3.14; -2.567 with 1 gives
    ''' -25.67, then -25, result -2.5.
    ''' </summary>
    Public Function TrimDecimals(ByVal value As Double, ByVal maxDecimals As Integer) As Double
        ' The factor is an Integer, so maxDecimals must be 0 to 9: 10^10 exceeds Int32 and
        ' Convert.ToInt32 throws an OverflowException.
        Dim factor As Integer = Convert.ToInt32(Math.Pow(10, maxDecimals))
        Dim a As Double = value * factor
        Dim b As Double = Math.Truncate(a)
        Return b / factor
    End Function


    ''' <summary>
    ''' Adds a contact, or updates the one with the same email, setting names, optional phone,
    ''' birthday, address, one custom merge field and tags, then waits for the reply. Returns True
    ''' only when the server answered with a non-empty member id; offline or on any error it returns
    ''' False, and the Finally block sets the result in every case.
    ''' </summary>
    Public Function NewSubscriber(ByVal ListID As String, ByVal Name As String, ByVal Surname As String, ByVal Phone As String, ByVal Birthday As String, ByVal Address As List(Of String), ByVal Email As String, ByVal CustomMergeFieldTagName As String, ByVal CustomMergeFieldTagValue As String, ByVal ListTags As List(Of String)) As Boolean

        Dim addr1 As String = Nothing
        Dim city As String = Nothing
        Dim [state] As String = Nothing
        Dim zip As String = Nothing
        Dim country As String = Nothing
        Dim ObjAddress As New Dictionary(Of String, Object)

        Dim MyCountAddress As Integer = 0

        Dim bolResult As Boolean = False

        Try
            If IsInternetAvailable() Then

                Dim m As New Member

                m.EmailAddress = Email
                ' StatusIfNew only applies when MailChimp creates the member; an existing contact
                ' keeps its current subscription status.
                m.StatusIfNew = Status.Subscribed

                m.MergeFields.Add("FNAME", Name)
                m.MergeFields.Add("LNAME", Surname)

                ' Comparing a String with Nothing in Visual Basic treats Nothing as "", so an
                ' empty phone or birthday is skipped just like a missing one.
                If Phone <> Nothing Then
                    m.MergeFields.Add("PHONE", Phone)
                End If

                If Birthday <> Nothing Then
                    m.MergeFields.Add("BIRTHDAY", Birthday)
                End If

                ' Address
                If Not IsNothing(Address) Then
                    ' Address items are taken by position: 1 street, 3 city, 4 state, 5 zip, 6
                    ' country. Item 2 is read but not used, addr2 is always sent empty, and
                    ' positions beyond 6 are ignored; a shorter list leaves the missing parts as
                    ' Nothing.
                    For Each s As String In Address
                        MyCountAddress = MyCountAddress + 1
                        If MyCountAddress = 1 Then addr1 = s.ToString()
                        If MyCountAddress = 3 Then city = s.ToString()
                        If MyCountAddress = 4 Then [state] = s.ToString()
                        If MyCountAddress = 5 Then zip = s.ToString()
                        If MyCountAddress = 6 Then country = s.ToString()
                    Next
                    ObjAddress.Add("addr1", addr1)
                    ObjAddress.Add("addr2", "")
                    ObjAddress.Add("city", city)
                    ObjAddress.Add("state", [state])
                    ObjAddress.Add("zip", zip)
                    ObjAddress.Add("country", country)
                    m.MergeFields.Add("ADDRESS", ObjAddress)
                End If

                ' The custom merge field is sent only when a tag name is given; its tag must
                ' already exist on the audience, for instance created with
                ' AddCustomTextMergeField.
                If CustomMergeFieldTagName <> Nothing Then
                    m.MergeFields.Add(CustomMergeFieldTagName, CustomMergeFieldTagValue)
                End If

                ' Tags
                If Not IsNothing(ListTags) Then
                    ' Tags are sent inside the member body, which creates them on the member if
                    ' needed; existing tags not listed here are left in place.
                    For Each oTag In ListTags
                        Dim t As New MemberTag
                        t.Name = oTag.ToString
                        m.Tags.Add(t)
                    Next
                End If

                Dim result As Member = mailChimp.Members.AddOrUpdateAsync(ListID, m).Result
                If result.Id <> Nothing Then
                    bolResult = True
                Else
                    bolResult = False
                End If

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        Finally
            NewSubscriber = bolResult

        End Try

    End Function

    ''' <summary>
    ''' Builds the same member as NewSubscriber, but starts the add-or-update request without
    ''' waiting for it. True therefore means only that the request was started while online; a
    ''' server rejection happens inside the task and never reaches the Catch blocks or the log.
    ''' </summary>
    Public Function NewSubscriber_Async(ByVal ListID As String, ByVal Name As String, ByVal Surname As String, ByVal Phone As String, ByVal Birthday As String, ByVal Address As List(Of String), ByVal Email As String, ByVal CustomMergeFieldTagName As String, ByVal CustomMergeFieldTagValue As String, ByVal ListTags As List(Of String)) As Boolean

        Dim addr1 As String = Nothing
        Dim city As String = Nothing
        Dim [state] As String = Nothing
        Dim zip As String = Nothing
        Dim country As String = Nothing
        Dim ObjAddress As New Dictionary(Of String, Object)

        Dim MyCountAddress As Integer = 0

        Dim bolResult As Boolean = False

        Try
            If IsInternetAvailable() Then

                Dim m As New Member

                m.EmailAddress = Email
                m.StatusIfNew = Status.Subscribed

                m.MergeFields.Add("FNAME", Name)
                m.MergeFields.Add("LNAME", Surname)

                If Phone <> Nothing Then
                    m.MergeFields.Add("PHONE", Phone)
                End If

                If Birthday <> Nothing Then
                    m.MergeFields.Add("BIRTHDAY", Birthday)
                End If

                ' Address
                If Not IsNothing(Address) Then
                    For Each s As String In Address
                        MyCountAddress = MyCountAddress + 1
                        If MyCountAddress = 1 Then addr1 = s.ToString()
                        If MyCountAddress = 3 Then city = s.ToString()
                        If MyCountAddress = 4 Then [state] = s.ToString()
                        If MyCountAddress = 5 Then zip = s.ToString()
                        If MyCountAddress = 6 Then country = s.ToString()
                    Next
                    ObjAddress.Add("addr1", addr1)
                    ObjAddress.Add("addr2", "")
                    ObjAddress.Add("city", city)
                    ObjAddress.Add("state", [state])
                    ObjAddress.Add("zip", zip)
                    ObjAddress.Add("country", country)
                    m.MergeFields.Add("ADDRESS", ObjAddress)
                End If

                If CustomMergeFieldTagName <> Nothing Then
                    m.MergeFields.Add(CustomMergeFieldTagName, CustomMergeFieldTagValue)
                End If

                ' Tags
                If Not IsNothing(ListTags) Then
                    For Each oTag In ListTags
                        Dim t As New MemberTag
                        t.Name = oTag.ToString
                        m.Tags.Add(t)
                    Next
                End If

                ' The returned task is discarded, so this line returns at once and any reply or
                ' failure of the request is not observed.
                mailChimp.Members.AddOrUpdateAsync(ListID, m)
                bolResult = True

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        Finally
            NewSubscriber_Async = bolResult

        End Try

    End Function

    ''' <summary>
    ''' Sends the given status, names and one merge field for an existing email and waits for the
    ''' reply, then adds each tag in ListTags through AddSubscriberTag. Tags are added only when the
    ''' update counted as successful; any exception sets the result to False.
    ''' </summary>
    Public Function UpdateSubscriber(ByVal ListID As String, ByVal Email As String, ByVal MergeFieldTagName As String, ByVal MergeFieldTagValue As String, ByVal pName As String, ByVal pSurname As String, Optional ByVal ListTags As List(Of String) = Nothing, Optional ByVal MemberStatus As Status = Status.Subscribed) As Boolean

        Dim bolResult As Boolean = False

        Try

            Dim m As New Member

            m.EmailAddress = Email
            ' Unlike NewSubscriber, Status is set directly, so an existing member's subscription
            ' status is overwritten with MemberStatus, which defaults to Subscribed.
            m.Status = MemberStatus

            ' ATTENZIONE: Ciò è una pera della documentazione
            ' You can add, change, but you can not remove a property of an existing mailchimp member. You can only add !
            ' Therefore, depending on your needs, you should follow this statement: if you intend to change the value of a property (mergefield), then add an member with the same email and a different value. If you need to clear the value of a property, then add the same email ... but without the property fields. If the member already exists, he will be updated (else added). This will override the old information.

            Dim FirtsHashCode, SecondHashCode As Integer
            ' Success is judged by comparing this hash code, taken from the request object before
            ' its merge fields are filled, with the hash code of the Member returned by the
            ' server.
            FirtsHashCode = m.GetHashCode()

            ' Item assignment adds the key or replaces its value, so the same tag passed twice, or
            ' MergeFieldTagName equal to FNAME or LNAME, keeps only the last value.
            m.MergeFields.Item("FNAME") = pName
            m.MergeFields.Item("LNAME") = pSurname
            m.MergeFields.Item(MergeFieldTagName) = MergeFieldTagValue

            Dim result As Member = mailChimp.Members.AddOrUpdateAsync(ListID, m).Result
            SecondHashCode = result.GetHashCode()

            If FirtsHashCode <> SecondHashCode Then
                bolResult = True
            End If

            If bolResult = True Then
                ' Aggiorno i Tag
                If Not IsNothing(ListTags) Then
                    For Each oTag In ListTags
                        AddSubscriberTag(ListID, Email, oTag.ToString)
                    Next
                End If
            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            bolResult = False

        Catch ex As Exception
            GenerateErrorLog(ex)
            bolResult = False

        Finally
            UpdateSubscriber = bolResult

        End Try

    End Function

    ''' <summary>
    ''' Variant of UpdateSubscriber that starts the update without waiting and adds the tags right
    ''' away. Because nothing is awaited, the member update and the tag requests may be processed in
    ''' any order, and True means only that they were started without a synchronous exception; there
    ''' is no network check here.
    ''' </summary>
    Public Function UpdateSubscriber_Async(ByVal ListID As String, ByVal Email As String, ByVal MergeFieldTagName As String, ByVal MergeFieldTagValue As String, ByVal pName As String, ByVal pSurname As String, Optional ByVal ListTags As List(Of String) = Nothing, Optional ByVal MemberStatus As Status = Status.Subscribed) As Boolean

        Dim bolResult As Boolean = False

        Try

            Dim m As New Member

            m.EmailAddress = Email
            m.Status = MemberStatus

            ' ATTENZIONE: Ciò è una pera della documentazione
            ' You can add, change, but you can not remove a property of an existing mailchimp member. You can only add !
            ' Therefore, depending on your needs, you should follow this statement: if you intend to change the value of a property (mergefield), then add an member with the same email and a different value. If you need to clear the value of a property, then add the same email ... but without the property fields. If the member already exists, he will be updated (else added). This will override the old information.

            Dim FirtsHashCode As Integer
            FirtsHashCode = m.GetHashCode()

            m.MergeFields.Item("FNAME") = pName
            m.MergeFields.Item("LNAME") = pSurname
            m.MergeFields.Item(MergeFieldTagName) = MergeFieldTagValue

            ' The update task is discarded; the tag requests below do not wait for it to finish.
            mailChimp.Members.AddOrUpdateAsync(ListID, m)

            If Not IsNothing(ListTags) Then
                For Each oTag In ListTags
                    AddSubscriberTag(ListID, Email, oTag.ToString)
                Next
            End If

            bolResult = True

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            bolResult = False

        Catch ex As Exception
            GenerateErrorLog(ex)
            bolResult = False

        Finally
            UpdateSubscriber_Async = bolResult

        End Try

    End Function

#Region " SEGMENTI "

    Public Function GetSegmentIdBySegmentNameAsync(ByVal listId, ByVal interestName) As Boolean

        Dim bolResult As Boolean = False

        Return bolResult

    End Function

    ''' <summary>
    ''' Returns the names of the list's saved segments in API order; ids are not included, so
    ''' callers that need an id must look it up separately.
    ''' </summary>
    Public Function GetSegments(ByVal ListID As String) As List(Of String)

        Try

            If IsInternetAvailable() Then

                GetSegments = New List(Of String)

                Dim segments As IEnumerable(Of ListSegment) = mailChimp.ListSegments.GetAllAsync(ListID, Nothing).Result

                For Each oSegment In segments
                    GetSegments.Add(oSegment.Name)
                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetSegments = Nothing

        Catch ex As Exception
            GetSegments = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Reads the tags attached to one member: either bare names, or "Id&lt;&gt;Name" entries when
    ''' ReturnOnlyName is False.
    ''' </summary>
    Public Function GetTags(ByVal ListID As String, ByVal EmailAddress As String, Optional ByVal ReturnOnlyName As Boolean = False) As List(Of String)

        Try
            If IsInternetAvailable() Then

                GetTags = New List(Of String)

                Dim Mytags As System.Collections.Generic.IEnumerable(Of MemberTag) = mailChimp.Members.GetTagsAsync(ListID, EmailAddress).Result

                For Each oTag In Mytags
                    If ReturnOnlyName Then
                        GetTags.Add(oTag.Name)
                    Else
                        GetTags.Add(oTag.Id & "<>" & oTag.Name)
                    End If
                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetTags = Nothing

        Catch ex As Exception
            GetTags = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function

    Public Function GetAllTags(ByVal ListID) As List(Of String)

        Try
            If IsInternetAvailable() Then
                ' The result is exactly that of GetSegments, so callers receive segment names, and
                ' Nothing when GetSegments fails, since it logs and handles its own errors.
                Dim ListTag As New List(Of String)

                'Rimappatura con il metodo Segments che prendi il max dei 5000 
                'Tag. perché dalle API che li crei come tags puoi prenderteli 
                'con la terza istruzione, è il metodo segment che è un po' strano
                'Non mi trovo dalle API completamente a creare, è diversa la cosa
                Return GetSegments(ListID)
            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetAllTags = Nothing

        Catch ex As Exception
            GetAllTags = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function


#End Region

    ''' <summary>
    ''' Starts the removal without waiting, so the method returns before MailChimp processes it and
    ''' server errors are not seen here. The plain delete archives the contact, which keeps it in
    ''' the audience's history; the permanent variant erases it.
    ''' </summary>
    Public Sub RemoveSubscriber(ByVal ListID As String, ByVal Email As String, Optional ByVal RemovePermanent As Boolean = False)

        Try

            If IsInternetAvailable() Then

                If RemovePermanent Then
                    Dim x = mailChimp.Members.PermanentDeleteAsync(ListID, Email)
                Else
                    Dim x = mailChimp.Members.DeleteAsync(ListID, Email)
                End If

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Starts a request that marks the tag inactive for the member, which detaches it; the task is
    ''' not awaited, so the removal may finish after this method returns.
    ''' </summary>
    Public Sub RemoveSubscriberTag(ByVal ListID As String, ByVal Email As String, ByVal TagName As String)

        Try

            If IsInternetAvailable() Then

                Dim mTags As New Tags
                Dim mTag As New Tag
                mTag.Name = TagName
                ' Status "inactive" detaches the tag while "active", used by AddSubscriberTag,
                ' attaches it; the same call serves both.
                mTag.Status = "inactive"
                mTags.MemberTags.Add(mTag)
                Dim x = mailChimp.Members.AddTagsAsync(ListID, Email, mTags, Nothing)

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Attaches one tag to a member by sending it with status "active". On Error Resume Next and
    ''' the discarded task mean failures of any kind are silently ignored, so UpdateSubscriber
    ''' cannot learn whether a tag was added.
    ''' </summary>
    Private Sub AddSubscriberTag(ByVal ListID As String, ByVal Email As String, ByVal TagName As String)

        On Error Resume Next

        Dim mTags As New Tags
        Dim mTag As New Tag
        mTag.Name = TagName
        mTag.Status = "active"
        mTags.MemberTags.Add(mTag)
        Dim x = mailChimp.Members.AddTagsAsync(ListID, Email, mTags, Nothing)

    End Sub

    ''' <summary>
    ''' Creates a required or optional text merge field with the given name and tag on the audience;
    ''' the request is not awaited, so a duplicate tag or other rejection is not reported.
    ''' </summary>
    Public Sub AddCustomTextMergeField(ByVal ListID As String, ByVal MergeFieldName As String, ByVal MergeFieldTagName As String, ByVal IsVisible As Boolean, ByVal IsRequired As Boolean)
        ' This code adds a merge field that will not be displayed on any forms for the list.
        ' It can only be viewed and edited from within the MailChimp application and via the API

        Try

            If IsInternetAvailable() Then

                Dim mf As New MergeField
                mf.Name = MergeFieldName
                mf.Type = "text"
                mf.Tag = MergeFieldTagName
                mf.Required = IsRequired
                If Not IsVisible Then
                    mf.DisplayOrder = 0 ' help the new merge field be invisible, though not always
                End If
                ' The task is discarded; a caller that checks with ExistMergeField right
                ' afterwards may not yet see the new field.
                Dim x = mailChimp.MergeFields.AddAsync(ListID, mf)

            End If


        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Each entry is "MergeId&lt;&gt;Tag&lt;&gt;Name", taken from a single request for the list's
    ''' merge fields.
    ''' </summary>
    Public Function GetMergeFields(ByVal ListID) As List(Of String)

        Try

            If IsInternetAvailable() Then

                GetMergeFields = New List(Of String)

                Dim mergeFields As IEnumerable(Of MergeField) = mailChimp.MergeFields.GetAllAsync(ListID, Nothing).Result

                For Each oMergeField In mergeFields
                    GetMergeFields.Add(oMergeField.MergeId & "<>" & oMergeField.Tag & "<>" & oMergeField.Name)
                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetMergeFields = Nothing

        Catch ex As Exception
            GetMergeFields = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Returns True when a merge field with exactly this tag exists. There is no Try block, so
    ''' request errors propagate to the caller; offline it returns False.
    ''' </summary>
    Public Function ExistMergeField(ByVal ListID As String, ByVal MergeFieldTag As String) As Boolean

        If IsInternetAvailable() Then

            Dim mergeFields As IEnumerable(Of MergeField) = mailChimp.MergeFields.GetAllAsync(ListID, Nothing).Result

            ExistMergeField = False

            For Each oMergeField In mergeFields
                If oMergeField.Tag = MergeFieldTag Then
                    ExistMergeField = True
                    Exit For
                End If
            Next

        End If

    End Function

    ' Funzione che si occupa di validare un indirizzo E-Mail
    Public Function CheckEmail(ByVal str As String) As Boolean

        ' Any runtime error inside the checks moves on to the next statement instead of leaving
        ' the function; the result stays False unless every check passes.
        On Error Resume Next

        Dim P As Object
        CheckEmail = False

        ' Controllo che la stringa che contiene l'e-mail sia diversa da zero
        ' e che sia valorizzata anche la @ e che non sia all'inizio della stringa il che equivarrebbe ad avere nella stringa il solo dominio e non l'utente
        P = InStr(str, "@")
        ' Only the first "@" is located; it must be neither missing (0) nor the last character. A
        ' second "@" later ends up in the domain and fails the character check below.
        If P > 0 And P < Len(str) Then
            Dim s1, s2, c As Object
            ' Separo le due parti: user prima della @ e dominio dopo
            s1 = Left(str, P - 1)
            ' s2 is everything after the first "@"; asking Mid for Len(str) characters simply
            ' returns the rest of the string.
            s2 = Mid(str, P + 1, Len(str))
            ' Si parte con la validazione dell'utente:
            ' Se l'ultimo carattere prima della @ e' uguale a "." allora non è un valido utente email
            If Mid(str, P - 1, 1) = "." Then Exit Function
            ' se l'utente è di lunghezza 0 allora non è un valido utente email
            If Len(s1) = 0 Then Exit Function
            ' Cerchi il punto (.) piu' a destra
            P = InStrRev(s2, ".")
            ' se il dominio di secondo livello è di lunghezza zero, allora non è un valido format per l'e-mail
            If Len(Mid(s2, 1, P)) = 0 Then Exit Function
            ' controllo della lunghezza del dominio di primo livello deve essere compreso tra un minimo di 2 caratteri ed un massimo di 4
            c = Len(s2) - P
            If c <= 1 Or c >= 5 Then Exit Function
            ' controllo sull'utente: sono ammessi (-), (.), (_), 0-9, A-Z e a-z
            P = 0
            ' ASCII codes 45 and 46 are "-" and ".", 48 to 57 digits, 65 to 90 upper-case letters,
            ' 95 "_" and 97 to 122 lower-case letters; any other character, accented letters
            ' included, rejects the address.
            Do Until P = Len(s1)
                P = P + 1
                c = Mid(s1, P, 1)
                ' Effettua la valutazione sul carattere se sia o meno alfanumerco
                If (Asc(c) <> 45) And (Asc(c) <> 46) And (Asc(c) < 48 Or Asc(c) > 57) And (Asc(c) < 65 Or Asc(c) > 90) And (Asc(c) <> 95) And (Asc(c) < 97 Or Asc(c) > 122) Then
                    ' Se il carattere non e' alfanumerico, segnala il programma appropriato e esci dal loop
                    Exit Function
                End If
            Loop
            ' verifica che il dominio sia alfanumerico, con le sole eccezioni di (-), (.) e (_)
            P = 0
            ' The domain is checked with the same character set as the user part, so a second "@"
            ' or a space in the domain rejects the address.
            Do Until P = Len(s2)
                P = P + 1
                c = Mid(s2, P, 1)
                If (Asc(c) <> 45) And (Asc(c) <> 46) And (Asc(c) < 48 Or Asc(c) > 57) And (Asc(c) < 65 Or Asc(c) > 90) And (Asc(c) <> 95) And (Asc(c) < 97 Or Asc(c) > 122) Then
                    Exit Function
                End If
            Loop
            ' Tutti i test sono stati superati e l'e-mail e' valida
            CheckEmail = True
        End If
    End Function


    ' Recupera la lista delle Campagne
    Public Function GetCampaigns() As List(Of String)

        ' Each campaign becomes one row of 22 "<>"-separated fields: id, archive URL, long archive
        ' URL, create time, list id, list active flag, list name, recipient count, send time, from
        ' name, preview text, reply-to, subject, template id, title, raw API status, saved segment
        ' id, segment text, clicks, click rate, opens and open rate.
        Try

            If IsInternetAvailable() Then

                ' The list is created only after the network check passes; offline the function
                ' returns Nothing, just as after an exception.
                GetCampaigns = New List(Of String)

                Dim campaigns As IEnumerable(Of Campaign) = mailChimp.Campaigns.GetAll(Nothing).Result
                Dim ReturnDescr As String = Nothing

                For Each oCampaign In campaigns

                    ReturnDescr = oCampaign.Id
                    ReturnDescr &= "<>" & oCampaign.ArchiveUrl
                    ReturnDescr &= "<>" & oCampaign.LongArchiveUrl
                    ReturnDescr &= "<>" & oCampaign.CreateTime

                    ' Prendo la Lista
                    If Not IsNothing(oCampaign.Recipients) Then
                        ' Indexes 4 to 7 come from Recipients; the placeholders in the other
                        ' branch keep the total field count at 22 whatever is missing.
                        ReturnDescr &= "<>" & oCampaign.Recipients.ListId
                        ReturnDescr &= "<>" & oCampaign.Recipients.ListIsActive
                        ReturnDescr &= "<>" & oCampaign.Recipients.ListName
                        ReturnDescr &= "<>" & oCampaign.Recipients.RecipientCount
                    Else
                        ' Placeholders keep every later field at the same position when
                        ' Recipients is missing; ListIsActive gets False, as its column is Boolean.
                        ReturnDescr &= "<>" & "" & Nothing
                        ReturnDescr &= "<>" & False
                        ReturnDescr &= "<>" & "" & Nothing
                        ReturnDescr &= "<>" & "" & Nothing
                    End If

                    ' Prendo la Data di Invio (E' importante)
                    ReturnDescr &= "<>" & oCampaign.SendTime

                    ' Altri Valori
                    If Not IsNothing(oCampaign.Settings) Then
                        ' Indexes 9 to 14; TemplateId is written as its number, so a campaign
                        ' without a template shows its default value.
                        ReturnDescr &= "<>" & oCampaign.Settings.FromName
                        ReturnDescr &= "<>" & oCampaign.Settings.PreviewText
                        ReturnDescr &= "<>" & oCampaign.Settings.ReplyTo
                        ReturnDescr &= "<>" & oCampaign.Settings.SubjectLine
                        ReturnDescr &= "<>" & oCampaign.Settings.TemplateId
                        ReturnDescr &= "<>" & oCampaign.Settings.Title
                    Else
                        ReturnDescr &= "<>" & "" & Nothing
                        ReturnDescr &= "<>" & "" & Nothing
                        ReturnDescr &= "<>" & "" & Nothing
                        ReturnDescr &= "<>" & "" & Nothing
                        ReturnDescr &= "<>" & "" & Nothing
                        ReturnDescr &= "<>" & "" & Nothing
                    End If

                    ' Prendo il Descr. Status
                    ReturnDescr &= "<>" & oCampaign.Status

                    ' Check Segment Saved
                    If Not IsNothing(oCampaign.Recipients) AndAlso Not IsNothing(oCampaign.Recipients.SegmentOptions) Then
                        ReturnDescr &= "<>" & oCampaign.Recipients.SegmentOptions.SavedSegmentId
                    Else
                        ReturnDescr &= "<>" & "" & Nothing
                    End If

                    ' Check Segment Conditions
                    If Not IsNothing(oCampaign.Recipients) Then
                        ReturnDescr &= "<>" & oCampaign.Recipients.SegmentText
                    Else
                        ReturnDescr &= "<>" & "" & Nothing
                    End If

                    ' Check Report
                    If Not IsNothing(oCampaign.ReportSummary) Then
                        Dim WorkValue As Double
                        Dim WorkPercValue As String
                        ' Clicks
                        WorkValue = oCampaign.ReportSummary.Clicks
                        ReturnDescr &= "<>" & WorkValue
                        ' Perc Clicks
                        WorkValue = oCampaign.ReportSummary.ClickRate * 100
                        ' Rates are fractions multiplied by 100 and rounded to one decimal with
                        ' Math.Round, which rounds halves to even: 0.1234 gives "12.3 %", 0.1225
                        ' gives "12.2 %". The decimal separator follows the current culture when
                        ' the number becomes text.
                        WorkPercValue = Math.Round(WorkValue, 1) & " %"
                        ReturnDescr &= "<>" & WorkPercValue

                        ' Opens
                        WorkValue = oCampaign.ReportSummary.Opens
                        ReturnDescr &= "<>" & WorkValue
                        ' Perc Opens
                        WorkValue = oCampaign.ReportSummary.OpenRate * 100
                        WorkPercValue = Math.Round(WorkValue, 1) & " %"
                        ReturnDescr &= "<>" & WorkPercValue
                    Else
                        ' Campaigns without a report, for instance never sent, get zero counts and
                        ' "0 %" rates so the row keeps its 22 fields.
                        ReturnDescr &= "<>" & 0
                        ReturnDescr &= "<>" & 0 & " %"
                        ReturnDescr &= "<>" & 0
                        ReturnDescr &= "<>" & 0 & " %"
                    End If


                    ' ReturnDescr always contains the separators at this point, so each campaign
                    ' in the response produces a row.
                    If ReturnDescr <> Nothing Then
                        GetCampaigns.Add(ReturnDescr)
                    End If

                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetCampaigns = Nothing

        Catch ex As Exception
            GetCampaigns = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function


    ' Recupera la lista dei Templates
    Public Function GetTemplates() As List(Of String)

        ' Each row has 10 fields: id, name, thumbnail, active flag, category, creator, creation
        ' date, folder id, share URL and responsive flag.
        Try

            If IsInternetAvailable() Then

                GetTemplates = New List(Of String)

                Dim templates As IEnumerable(Of Template) = mailChimp.Templates.GetAllAsync(Nothing).Result

                For Each oTemplate In templates
                    ' Only templates created by the account owner (type User) are returned;
                    ' gallery and base templates are skipped.
                    If oTemplate.Type = TemplateType.User Then
                        GetTemplates.Add(oTemplate.Id & "<>" & oTemplate.Name & "<>" & oTemplate.Thumbnail & "<>" & oTemplate.Active & "<>" & oTemplate.Category & "<>" & oTemplate.CreatedBy & "<>" & oTemplate.DateCreated & "<>" & oTemplate.FolderId & "<>" & oTemplate.ShareUrl & "<>" & oTemplate.Responsive)
                    End If
                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetTemplates = Nothing

        Catch ex As Exception
            GetTemplates = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Creates a new audience named ListName with the permission reminder, contact details and
    ''' campaign defaults of the audience MainListID, and returns its id. A name already in use
    ''' raises an ArgumentException that the general Catch logs; in that case, offline, or on any
    ''' error the Finally block returns Nothing.
    ''' </summary>
    Public Function NewList(ByVal ListName As String, ByVal MainListID As String) As String
        ' Duplica l'audience principale con il nuovo nome passato in ingresso.
        Dim strID As String = Nothing

        Try

            If IsInternetAvailable() Then

                ' Names are compared exactly and case-sensitively by ExistList, so "News" and
                ' "news" count as different audiences.
                If ExistList(ListName) Then
                    Throw New ArgumentException("Audience <" & ListName & "> già esistente. Impossibile procedere.")
                End If

                Dim ListMaster As List = mailChimp.Lists.GetAsync(MainListID).Result
                Dim oNewList As New List
                Dim oContact As New Contact
                Dim oCampaignDefaults As New CampaignDefaults

                ' The master audience's Contact and CampaignDefaults objects are assigned to the
                ' new list as they are; only name and these settings are sent, so members, merge
                ' fields and segments of the master are not copied.
                oContact = ListMaster.Contact
                oCampaignDefaults = ListMaster.CampaignDefaults

                oNewList.Name = ListName
                oNewList.PermissionReminder = ListMaster.PermissionReminder
                oNewList.Contact = oContact
                oNewList.CampaignDefaults = oCampaignDefaults

                ' Sending a list without an id makes AddOrUpdate create a new audience; the id of
                ' the created one is the function result.
                strID = mailChimp.Lists.AddOrUpdateAsync(oNewList).Result.Id

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            NewList = Nothing
            GenerateErrorLog(ex)

        Finally
            ' The Finally block runs last and assigns strID in every path, so the value set in the
            ' Catch above is overwritten by strID, which stays Nothing when creation did not
            ' complete.
            NewList = strID

        End Try

    End Function

    ''' <summary>
    ''' Scans the audiences returned by one request for an exact name match; offline it returns
    ''' False, and request errors propagate to the caller, here NewList's Try block.
    ''' </summary>
    Private Function ExistList(ByVal ListName As String) As Boolean

        If IsInternetAvailable() Then

            Dim Lists As IEnumerable(Of List) = mailChimp.Lists.GetAllAsync(Nothing).Result

            ExistList = False

            For Each oList In Lists
                If oList.Name = ListName Then
                    ExistList = True
                    Exit For
                End If
            Next

        End If

    End Function

    ''' <summary>
    ''' Finds a template by id and returns its thumbnail URL, or Nothing when no template matches,
    ''' when offline or on error; user and gallery templates are all searched.
    ''' </summary>
    Public Function GetTemplatesThumbnail(ByVal IDTemplate As String) As String

        Try

            If IsInternetAvailable() Then

                Dim ListTag As New List(Of String)
                Dim Templates As IEnumerable(Of Template) = mailChimp.Templates.GetAllAsync(Nothing).Result

                ' Cerco il Template per ID
                GetTemplatesThumbnail = Nothing

                For Each oTemplate In Templates
                    ' The numeric template id is converted to text for Trim, so the search
                    ' succeeds for an IDTemplate such as " 123 " with surrounding spaces.
                    If Trim(oTemplate.Id) = Trim(IDTemplate) Then
                        GetTemplatesThumbnail = oTemplate.Thumbnail
                        Exit For
                    End If
                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetTemplatesThumbnail = Nothing

        Catch ex As Exception
            GetTemplatesThumbnail = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct Italian status texts found among the members of one GetAllAsync
    ''' response, in the order each status first appears.
    ''' </summary>
    Public Function GetAllStatus(ByVal ListID) As List(Of String)

        Try

            If IsInternetAvailable() Then

                GetAllStatus = New List(Of String)

                Dim DescrStatus As String
                ' No request object is passed, so only the members in that one response are
                ' examined, not pages beyond it.
                Dim members As IEnumerable(Of Member) = mailChimp.Members.GetAllAsync(ListID, Nothing).Result

                For Each oMember In members
                    'List all Status
                    DescrStatus = GetContactStatusDescription(oMember.Status)

                    ' Contains keeps each status text once; a member with an unmapped status
                    ' contributes Nothing, which is also added once.
                    If Not GetAllStatus.Contains(DescrStatus) Then
                        GetAllStatus.Add(DescrStatus)
                    End If
                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetAllStatus = Nothing

        Catch ex As Exception
            GetAllStatus = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Maps a member status to the Italian text shown in the grid and written into contact rows;
    ''' GetContactStatusID is its inverse.
    ''' </summary>
    Public Function GetContactStatusDescription(ByVal IDStatus As Status) As String

        Select Case IDStatus
            Case Status.Archived
                GetContactStatusDescription = "Archiviato"
            Case Status.Cleaned
                GetContactStatusDescription = "Pulito"
            Case Status.Pending
                GetContactStatusDescription = "In Attesa"
            Case Status.Subscribed
                GetContactStatusDescription = "Iscritto"
            Case Status.Transactional
                GetContactStatusDescription = "Transazionale"
            Case Status.NotSet
                GetContactStatusDescription = "Non Definito"
            Case Status.Unsubscribed
                GetContactStatusDescription = "Non più iscritto"
            Case Else
                GetContactStatusDescription = Nothing
        End Select

    End Function

    ''' <summary>
    ''' The reverse of GetContactStatusDescription for the seven texts; matching is exact and
    ''' case-sensitive.
    ''' </summary>
    Public Function GetContactStatusID(ByVal StatusDescription As String) As Status

        Select Case StatusDescription
            Case "Archiviato"
                GetContactStatusID = Status.Archived
            Case "Pulito"
                GetContactStatusID = Status.Cleaned
            Case "In Attesa"
                GetContactStatusID = Status.Pending
            Case "Iscritto"
                GetContactStatusID = Status.Subscribed
            Case "Transazionale"
                GetContactStatusID = Status.Transactional
            Case "Non Definito"
                GetContactStatusID = Status.NotSet
            Case "Non più iscritto"
                GetContactStatusID = Status.Unsubscribed
            Case Else
                ' Unknown text maps to NotSet, so a round trip is lossy: "iscritto" in lower case
                ' becomes NotSet and then "Non Definito".
                GetContactStatusID = Status.NotSet
        End Select

    End Function

    ''' <summary>
    ''' Converts the raw campaign status returned by the API, trimmed and lower-cased, to the same
    ''' Italian texts produced by GetCampaignStatusDescriptionByID, so GetCampaignRecipients can
    ''' compare the two. Statuses outside these five, such as a new campaign, give Nothing.
    ''' </summary>
    Public Function GetCampaignStatusDescription(ByVal IDStatus As String) As String

        Select Case LCase(Trim(IDStatus))
            Case "paused"
                GetCampaignStatusDescription = "In Pausa"
            Case "save"
                GetCampaignStatusDescription = "Salvata"
            Case "schedule"
                GetCampaignStatusDescription = "Programmata"
            Case "sending"
                GetCampaignStatusDescription = "In Invio"
            Case "sent"
                GetCampaignStatusDescription = "Inviata"
            Case Else
                GetCampaignStatusDescription = Nothing
        End Select

    End Function


    ''' <summary>
    ''' Creates a static segment holding the given addresses and returns its numeric id. It returns
    ''' 0 for an empty address list, when offline, or on error; a ListEmail of Nothing fails on
    ''' Count and is logged, also giving 0.
    ''' </summary>
    Public Function NewSegment(ByVal ListID As String, ByVal SegmentName As String, ByVal ListEmail As List(Of String)) As Integer

        NewSegment = 0

        Try

            If IsInternetAvailable() Then

                Dim myNewSegment As New Segment
                myNewSegment.Name = SegmentName
                If ListEmail.Count > 0 Then
                    myNewSegment.EmailAddresses = ListEmail
                    NewSegment = mailChimp.ListSegments.AddAsync(ListID, myNewSegment).Result.Id
                End If

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Looks up each address as a member with a blocking request, then starts adding that member to
    ''' the segment without waiting. The first lookup that fails, for example for an address not in
    ''' the list, ends the loop, so later addresses are not processed.
    ''' </summary>
    Public Sub AddMembersToSegment(ByVal ListID As String, ByVal SegmentID As String, ByVal ListEmail As List(Of String))

        Try

            If IsInternetAvailable() Then

                Dim myMember As Member

                For Each MemberEmail As String In ListEmail
                    ' Each address costs one blocking lookup; the add request that follows is not
                    ' awaited.
                    myMember = mailChimp.Members.GetAsync(ListID, MemberEmail).Result
                    Dim x = mailChimp.ListSegments.AddMemberAsync(ListID, SegmentID, myMember)
                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Reads the current members of the segment and starts a removal for each one without waiting,
    ''' so the segment may still list members right after this returns.
    ''' </summary>
    Public Sub RemoveMembersFromSegment(ByVal ListID As String, ByVal SegmentID As String)

        Dim myMembers

        Try

            If IsInternetAvailable() Then

                myMembers = mailChimp.ListSegments.GetAllMembersAsync(ListID, SegmentID, Nothing).Result

                If myMembers.Count > 0 Then
                    For Each oMember In myMembers
                        ' myMembers is declared without a type, so Count and EmailAddress are
                        ' resolved at run time.
                        Dim x = mailChimp.ListSegments.DeleteMemberAsync(ListID, SegmentID, oMember.EmailAddress)
                    Next
                End If

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Lists recipients of a campaign as rows
    ''' "Name&lt;&gt;Surname&lt;&gt;Email&lt;&gt;Open&lt;&gt;Status". For campaigns not yet sent,
    ''' the recipients are computed from the audience or saved segment; for sent campaigns they come
    ''' from the email activity report. In this code the name, surname and open fields are always
    ''' empty.
    ''' </summary>
    Public Function GetCampaignRecipients(ByVal CampaignID As String, Optional ByVal LimitPage As Integer = 0, Optional ByVal OffsetPage As Integer = 0) As List(Of String)

        Try

            If IsInternetAvailable() Then

                GetCampaignRecipients = New List(Of String)

                Dim MemberActivities As IEnumerable(Of MemberActivity) = Nothing
                Dim ListStatus As String = Nothing
                Dim oneStatus As String = Nothing
                Dim MyEmailAddress As String = Nothing
                Dim MyName As String = Nothing
                Dim MySurname As String = Nothing
                Dim DescrStatus As String = Nothing
                Dim DescrOpen As String = Nothing

                Dim myqueryableBaseRequest As New QueryableBaseRequest


                ' Controllo lo Stato
                Dim EmailActivities As IEnumerable(Of EmailActivity)
                Dim aListRecepients As List(Of String) = Nothing

                Dim countRecepients As Integer = 0

                ' Controllo lo Stato della Campagna
                ' New, Save, Paused, Schedule, Sending, Sent
                Select Case GetCampaignStatusDescription(mailChimp.Campaigns.GetAsync(CampaignID).Result.Status)

                    ' The Select compares Italian texts: the campaign's API status is translated
                    ' by GetCampaignStatusDescription and matched against the texts of the enum
                    ' values. A status with no text, such as a new campaign, matches no Case and
                    ' the list is returned empty.
                    Case GetCampaignStatusDescriptionByID(CampaignStatus.Save), GetCampaignStatusDescriptionByID(CampaignStatus.Sending), GetCampaignStatusDescriptionByID(CampaignStatus.Paused), GetCampaignStatusDescriptionByID(CampaignStatus.Schedule)

                        ' Prefisso "DELIVERY"
                        ' La loro email è nella lista: mailchimp.Campaigns.GetAsync(CampaignID).Result.Recipients.ListId

                        Dim myListID As String = mailChimp.Campaigns.GetAsync(CampaignID).Result.Recipients.ListId
                        Dim mySegmentID As Integer

                        ' Controllo se Ci sono Segmenti
                        If Not IsNothing(mailChimp.Campaigns.GetAsync(CampaignID).Result.Recipients.SegmentOptions) Then
                            ' Each GetAsync here is a separate request for the same campaign; with
                            ' a saved segment the recipients are its members, otherwise every
                            ' subscribed email of the audience through GetContactsEmail.
                            mySegmentID = mailChimp.Campaigns.GetAsync(CampaignID).Result.Recipients.SegmentOptions.SavedSegmentId
                            aListRecepients = GetSegmentsMembers(myListID, mySegmentID)
                        Else
                            aListRecepients = GetContactsEmail(myListID)
                        End If

                        ' Punk I Destinatari
                        For Each Destinatari In aListRecepients
                            ' For unsent campaigns only the email field is filled; the other four
                            ' fields are empty because their variables are never assigned in this
                            ' branch.
                            GetCampaignRecipients.Add(MyName & "<>" & MySurname & "<>" & Destinatari & "<>" & DescrOpen & "<>" & DescrStatus)
                        Next


                    ' Only sent campaigns have an email activity report, so only they reach the
                    ' report request below.
                    Case GetCampaignStatusDescriptionByID(CampaignStatus.Sent)

                        ' Se sono Arrivato qui vuol dire che SONO SICURAMENTE RIUSCITO AD ARRIVARE FIN QUI E DEVO AVERE INFORMAZIONI IN MERITO

                        If LimitPage <> Nothing And OffsetPage <> Nothing Then
                            ' Paging applies only when both LimitPage and OffsetPage are non-zero;
                            ' a first page requested with LimitPage 100 and OffsetPage 0 therefore
                            ' uses the unpaged call instead.
                            myqueryableBaseRequest.Limit = LimitPage
                            myqueryableBaseRequest.Offset = OffsetPage
                            EmailActivities = mailChimp.Reports.GetEmailActivitiesResponseAsync(CampaignID, myqueryableBaseRequest).Result.EmailActivities
                        Else
                            EmailActivities = mailChimp.Reports.GetEmailActivitiesResponseAsync(CampaignID).Result.EmailActivities
                        End If

                        countRecepients = 0

                        ' Each email activity is one recipient; its actions become the fifth
                        ' field.
                        For Each oEmailActivity In EmailActivities

                            ' Activities
                            MemberActivities = oEmailActivity.Activity

                            ' Settings
                            ListStatus = Nothing
                            For Each oMemberActivity In MemberActivities
                                oneStatus = GetRecipientsStatusDescriptionByID(oMemberActivity.Action.Value)
                                ' Each action text is added once: actions open, open, click give
                                ' "Aperta,Click" after the trailing comma is trimmed below.
                                If InStr(ListStatus, oneStatus) = 0 Then ListStatus = ListStatus & oneStatus & ","
                            Next
                            ' Trattino il carattere di Separazione
                            If Right(ListStatus, 1) = "," Then
                                ListStatus = Left(ListStatus, Len(ListStatus) - 1)
                            End If

                            MyEmailAddress = oEmailActivity.EmailAddress
                            DescrOpen = Nothing

                            ' countRecepients counts the rows added from the report, one per email
                            ' activity.
                            GetCampaignRecipients.Add(MyName & "<>" & MySurname & "<>" & MyEmailAddress & "<>" & DescrOpen & "<>" & ListStatus)
                            countRecepients = countRecepients + 1

                        Next

                End Select

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetCampaignRecipients = Nothing

        Catch ex As Exception
            GetCampaignRecipients = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Returns the campaign's send time, or Nothing, which is Date.MinValue and equal to DATENULL,
    ''' when offline, when the campaign has no send time (reading Value on an empty nullable throws)
    ''' or on any other error.
    ''' </summary>
    Public Function GetCampaignSchedule(ByVal CampaignID) As Date

        GetCampaignSchedule = Nothing

        Try

            If IsInternetAvailable() Then

                GetCampaignSchedule = mailChimp.Campaigns.GetAsync(CampaignID).Result.SendTime.Value

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Starts the deletion without waiting, then polls for up to 10 seconds until the campaign id
    ''' no longer appears among the campaigns. The result is that poll's answer, so True means the
    ''' campaign was seen to disappear rather than that the delete call itself succeeded.
    ''' </summary>
    Public Function RemoveCampaign(ByVal CampaignID As String) As Boolean

        Dim bolResult As Boolean = False

        Try

            If IsInternetAvailable() Then

                ' The delete task is discarded; IsCampaignDeleted below is what observes the
                ' outcome.
                Dim x = mailChimp.Campaigns.DeleteAsync(CampaignID)

                bolResult = IsCampaignDeleted(CampaignID, 10)

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex, True)

        Finally
            RemoveCampaign = bolResult

        End Try

    End Function

    ''' <summary>
    ''' Without a segment, MailChimp replicates the campaign with its own recipients; with a
    ''' segment, a new regular campaign is built from the source's settings and template for pListID
    ''' and that segment. Either way the result is the new id once the copy is seen, or Nothing when
    ''' it does not appear within about 10 seconds, offline or on error.
    ''' </summary>
    Public Function CloneCampaign(ByVal CampaignID As String, ByVal pListID As String, Optional ByVal CampaignCloneName As String = Nothing, Optional ByVal pSegmentId As Integer = 0) As String

        Dim strID As String = Nothing
        Dim CloneName As String = Nothing
        Dim objCampaign As Campaign = Nothing

        Try

            If IsInternetAvailable() Then

                objCampaign = mailChimp.Campaigns.GetAsync(CampaignID).Result

                ' Controllo se Passato il Nome
                CloneName = CampaignCloneName
                If modCommonFunction.IsNullOrWhiteSpaceOrEmpty(CloneName) Then
                    CloneName = "Copia di (" & objCampaign.Settings.Title & ")"
                End If

                ' CloneName, default "Copia di (title)", is used only in the segment path; a
                ' replicated campaign keeps the title MailChimp gives it.
                If pSegmentId = 0 Then
                    strID = mailChimp.Campaigns.ReplicateCampaignAsync(CampaignID).Result.Id
                Else
                    ' This path copies from the source only the sender name, reply-to, subject,
                    ' preview text and template id; a campaign whose content was not built from a
                    ' template gets none of it.
                    strID = NewCampaign(pListID, CloneName, objCampaign.Settings.FromName, objCampaign.Settings.ReplyTo, objCampaign.Settings.SubjectLine, objCampaign.Settings.PreviewText, objCampaign.Settings.TemplateId, pSegmentId)
                End If

                ' WAIT: La chiamata è asynchrona e non si sa quando il server remoto la finirà di lavorare. 
                ' Io non posso proseguire con le azioni senza sapere se è andata bene, ma non c'è un modo per SAPERLO ...
                ' Ecco perché verifico che la Campagna sia effettivamente clonata
                If IsCampaignCloned(strID, 10) = False Then strID = Nothing

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex, True)

        Finally
            CloneCampaign = strID

        End Try

    End Function

    ''' <summary>
    ''' Starts sending without waiting, then polls for up to 5 seconds. True means the campaign's
    ''' status left "save" in that time, which a scheduled or paused status also satisfies; False
    ''' means it stayed in save or a request failed.
    ''' </summary>
    Public Function SendCampaign(ByVal CampaignID As String) As Boolean

        Dim bolResult As Boolean = False

        Try

            If IsInternetAvailable() Then

                ' The send task is discarded; IsCampaignSended is the only check on the outcome.
                Dim x = mailChimp.Campaigns.SendAsync(CampaignID)

                ' Controllo che effettivamente sia stata inviata la richiesta di controllo
                ' WAIT: La chiamata è asynchrona e non si sa quando il server remoto la finirà di lavorare. 
                ' Io non posso proseguire con le azioni senza sapere se è andata bene, ma non c'è un modo per SAPERLO ...
                ' Ecco perché verifico che la Campagna sia effettivamente inviata
                bolResult = IsCampaignSended(CampaignID, 5)

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex, True)

        Finally
            SendCampaign = bolResult

        End Try

    End Function


    ''' <summary>
    ''' Creates a regular campaign for an audience and a saved segment with the given settings and
    ''' template, and returns its id; offline or on error it returns Nothing.
    ''' </summary>
    Public Function NewCampaign(ByVal pListID As String, ByVal pTitle As String, ByVal pFromName As String, ByVal pReplyTo As String, ByVal pSubjectLine As String, ByVal pPreviewText As String, ByVal pTemplateId As Integer, ByVal pSegmentId As Integer) As String

        ' Return value ...
        NewCampaign = Nothing

        Try

            If IsInternetAvailable() Then

                Dim c As New Campaign
                Dim st As New Setting
                Dim r As New Recipient
                Dim so As New SegmentOptions

                c.Type = CampaignType.Regular

                st.Title = pTitle
                st.FromName = pFromName
                st.ReplyTo = pReplyTo
                st.SubjectLine = pSubjectLine
                st.PreviewText = pPreviewText
                st.TemplateId = pTemplateId
                c.Settings = st

                r.ListId = pListID
                ' The segment id is always sent, including 0 when no segment is wanted.
                so.SavedSegmentId = pSegmentId
                r.SegmentOptions = so
                c.Recipients = r

                NewCampaign = mailChimp.Campaigns.AddAsync(c).Result.Id

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Reads the campaign, changes its settings and starts the update without waiting. True means
    ''' only that the update request was started while online. With UpdateOnlyTitle the other
    ''' parameters are ignored.
    ''' </summary>
    Public Function UpdateCampaign(ByVal CampaignID As String, ByVal pTitle As String, ByVal pFromName As String, ByVal pReplyTo As String, ByVal pSubjectLine As String, ByVal pPreviewText As String, Optional ByVal UpdateOnlyTitle As Boolean = False) As Boolean

        Dim bolResult As Boolean = False

        Try

            If IsInternetAvailable() Then

                Dim c As Campaign = mailChimp.Campaigns.GetAsync(CampaignID).Result
                Dim st As Setting = c.Settings
                Dim r As New Recipient
                Dim so As New SegmentOptions

                ' The settings object comes from the current campaign, so fields not changed here
                ' keep their present values in the update.
                If UpdateOnlyTitle Then
                    st.Title = pTitle
                Else
                    st.Title = pTitle
                    st.FromName = pFromName
                    st.ReplyTo = pReplyTo
                    st.SubjectLine = pSubjectLine
                    st.PreviewText = pPreviewText
                End If

                c.Settings = st

                ' The task is discarded, so a rejection by the server, for instance for a campaign
                ' already sent, is not seen here.
                Dim x = mailChimp.Campaigns.UpdateAsync(CampaignID, c)
                bolResult = True

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        Finally
            UpdateCampaign = bolResult

        End Try

    End Function


    ''' <summary>
    ''' Schedules the campaign for the given time and returns True once the request is started;
    ''' whether MailChimp accepted the time is not checked, as the task is not awaited.
    ''' </summary>
    Public Function ScheduleCampaign(ByVal CampaignID As String, ByVal DateAndtime As Date) As Boolean

        Dim bolResult As Boolean = False

        Try

            If IsInternetAvailable() Then

                Dim ScheduleRequest As New CampaignScheduleRequest
                ' The time is converted to UTC and written as "yyyy-MM-dd HH:mm:ss". For a Date of
                ' Local or Unspecified kind, ToUniversalTime treats it as local, so 14:30 on a
                ' machine at UTC+1 is sent as 13:30:00.
                ScheduleRequest.ScheduleTime = DateAndtime.ToUniversalTime.ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss")

                Dim x = mailChimp.Campaigns.ScheduleAsync(CampaignID, ScheduleRequest)
                bolResult = True

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        Finally
            ScheduleCampaign = bolResult

        End Try

    End Function

    ''' <summary>
    ''' Starts the unscheduling request without waiting; True means only that it was started while
    ''' online.
    ''' </summary>
    Public Function UnScheduleCampaign(ByVal CampaignID As String) As Boolean

        Dim bolResult As Boolean = False

        Try

            If IsInternetAvailable() Then

                Dim x = mailChimp.Campaigns.UnscheduleAsync(CampaignID, Nothing)
                bolResult = True

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)

        Catch ex As Exception
            GenerateErrorLog(ex)

        Finally
            UnScheduleCampaign = bolResult

        End Try

    End Function

    ''' <summary>
    ''' Network check used at the start of many methods: the network must be up and a ping to the
    ''' host named by the PingHost application setting must not raise a PingException. Each call
    ''' sends a ping, so a polling loop pings once per attempt; other exceptions, such as for a
    ''' missing setting, propagate to the caller.
    ''' </summary>
    Public Function IsInternetAvailable() As Boolean

        Dim IsAvail As Boolean
        Try
            IsAvail = False
            If My.Computer.Network.IsAvailable Then
                ' The host name comes from the application configuration file, so the check
                ' depends on that key being present and reachable.
                My.Computer.Network.Ping(ConfigurationManager.AppSettings("PingHost"))
                IsAvail = True
            End If
        Catch ex As PingException
            IsAvail = False
        End Try
        IsInternetAvailable = IsAvail

    End Function


    ''' <summary>
    ''' Gives the Italian text for a campaign status, or with GetOriginalLang the English name,
    ''' whose lower-case form matches the raw API status, as IsCampaignSended relies on. New and any
    ''' other value give Nothing.
    ''' </summary>
    Public Function GetCampaignStatusDescriptionByID(ByVal IDStatus As CampaignStatus, Optional ByVal GetOriginalLang As Boolean = False) As String

        GetCampaignStatusDescriptionByID = Nothing
        Select Case IDStatus

            'New = 0
            'Save = 1
            'Paused = 2
            'Schedule = 4
            'Sending = 8
            'Sent = 16

            Case CampaignStatus.Paused
                GetCampaignStatusDescriptionByID = "In Pausa" ' 2
                If GetOriginalLang = True Then GetCampaignStatusDescriptionByID = "Paused"
            Case CampaignStatus.Save
                GetCampaignStatusDescriptionByID = "Salvata" ' 1
                If GetOriginalLang = True Then GetCampaignStatusDescriptionByID = "Save"
            Case CampaignStatus.Schedule
                GetCampaignStatusDescriptionByID = "Programmata" ' 4
                If GetOriginalLang = True Then GetCampaignStatusDescriptionByID = "Schedule"
            Case CampaignStatus.Sending
                GetCampaignStatusDescriptionByID = "In Invio" ' 8
                If GetOriginalLang = True Then GetCampaignStatusDescriptionByID = "Sending"
            Case CampaignStatus.Sent
                GetCampaignStatusDescriptionByID = "Inviata" ' 16
                If GetOriginalLang = True Then GetCampaignStatusDescriptionByID = "Sent"
            Case Else
                GetCampaignStatusDescriptionByID = Nothing
        End Select

    End Function

    ''' <summary>
    ''' Maps an email activity action to the Italian text used in GetCampaignRecipients rows,
    ''' matching on the numeric value of the action as the inline comments mark; unknown actions
    ''' give Nothing.
    ''' </summary>
    Public Function GetRecipientsStatusDescriptionByID(ByVal IDStatus As EmailAction) As String

        GetRecipientsStatusDescriptionByID = Nothing

        Select Case LCase(IDStatus)
            Case 3 ' Bounce
                GetRecipientsStatusDescriptionByID = "Respinta"
            Case 2 ' Click
                GetRecipientsStatusDescriptionByID = "Click"
            Case 0 ' None
                GetRecipientsStatusDescriptionByID = "Nessuna"
            Case 1 ' Open
                GetRecipientsStatusDescriptionByID = "Aperta"
            Case Else
                GetRecipientsStatusDescriptionByID = Nothing
        End Select

    End Function

    ''' <summary>
    ''' Reads the CDTOMMYS merge field of one member. With On Error Resume Next, an unknown email
    ''' makes the member lookup fail and the next line fail in turn, so the result stays Nothing.
    ''' </summary>
    Public Function GetCdAldelixByListAndEmail(ByVal ListId As String, ByVal Email As String) As String
        On Error Resume Next

        GetCdAldelixByListAndEmail = Nothing

        Dim pmember As Member = mailChimp.Members.GetAsync(ListId, Email).Result
        GetCdAldelixByListAndEmail = pmember.MergeFields.Item(MAILCHIMPMERGEFIELDTOMMYS)

    End Function

    ' InfoType indica il Tipo di Info:
    ' 1 per Spediti (Sent)
    ' 2 per Invio Fallito (Bounces)
    ' 3 di Differenza tra Spedita e Invio Fallito
    ' 4 per Opened Raw
    ' 5 per Clicks Raw
    ' 6 per Opened Unique
    ' 7 per Clicks Unique
    Public Function GetCampaignReportInfo(ByVal CampaignID As String, ByVal pInfoType As Integer) As Integer

        ' InfoType values outside 1 to 7 give 0; offline the function also returns 0, as does any
        ' error.
        Try

            If IsInternetAvailable() Then

                ' Each Case reads the report again, so a single call costs one request for types 1
                ' and 4 to 7, three for type 2 and four for type 3.
                Select Case pInfoType
                    Case 1
                        GetCampaignReportInfo = mailChimp.Reports.GetReportAsync(CampaignID).Result.EmailsSent
                    Case 2
                        Dim bouncesH As Integer = mailChimp.Reports.GetReportAsync(CampaignID).Result.Bounces.HardBounces
                        Dim bouncesS As Integer = mailChimp.Reports.GetReportAsync(CampaignID).Result.Bounces.SoftBounces
                        Dim bouncesSE As Integer = mailChimp.Reports.GetReportAsync(CampaignID).Result.Bounces.SyntaxErrors
                        ' Bounces are the sum of hard, soft and syntax-error counts: 20 hard, 15
                        ' soft and 5 syntax errors give 40.
                        GetCampaignReportInfo = bouncesH + bouncesS + bouncesSE
                    Case 3
                        Dim sent As Integer = mailChimp.Reports.GetReportAsync(CampaignID).Result.EmailsSent
                        Dim bouncesH As Integer = mailChimp.Reports.GetReportAsync(CampaignID).Result.Bounces.HardBounces
                        Dim bouncesS As Integer = mailChimp.Reports.GetReportAsync(CampaignID).Result.Bounces.SoftBounces
                        Dim bouncesSE As Integer = mailChimp.Reports.GetReportAsync(CampaignID).Result.Bounces.SyntaxErrors
                        ' Delivered count: with 1000 sent and the 40 bounces above, 1000 - 40 =
                        ' 960.
                        GetCampaignReportInfo = (sent) - (bouncesH + bouncesS + bouncesSE)
                    Case 4
                        GetCampaignReportInfo = mailChimp.Reports.GetReportAsync(CampaignID).Result.Opens.OpensTotal
                    Case 5
                        GetCampaignReportInfo = mailChimp.Reports.GetReportAsync(CampaignID).Result.Clicks.ClicksTotal
                    Case 6
                        GetCampaignReportInfo = mailChimp.Reports.GetReportAsync(CampaignID).Result.Opens.UniqueOpens
                    Case 7
                        GetCampaignReportInfo = mailChimp.Reports.GetReportAsync(CampaignID).Result.Clicks.UniqueClicks
                    Case Else
                        GetCampaignReportInfo = 0
                End Select

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetCampaignReportInfo = 0

        Catch ex As Exception
            GenerateErrorLog(ex)
            GetCampaignReportInfo = 0

        End Try

    End Function


    ''' <summary>
    ''' True when a campaign with exactly this id is among those returned by one GetAll request.
    ''' There is no Try block, so request errors go to the caller; offline it returns False.
    ''' </summary>
    Private Function ExistCampaign(ByVal CampaignID As String) As Boolean

        If IsInternetAvailable() Then

            Dim campaigns As IEnumerable(Of Campaign) = mailChimp.Campaigns.GetAll(Nothing).Result

            ExistCampaign = False

            For Each oCampaign In campaigns
                If oCampaign.Id = CampaignID Then
                    ExistCampaign = True
                    Exit For
                End If
            Next

        End If

    End Function

    ''' <summary>
    ''' Polls once per second, at most SecTimeOut times, until ExistCampaign no longer finds the id.
    ''' Because ExistCampaign returns False when offline, a lost connection is read as deleted on
    ''' the first check.
    ''' </summary>
    Public Function IsCampaignDeleted(ByVal CampaignID As String, ByVal SecTimeOut As Integer) As Boolean

        IsCampaignDeleted = False
        ' A timeout of 0 becomes 1 so at least one check is made; a negative value skips the loop
        ' and returns False.
        If SecTimeOut = Nothing Then SecTimeOut = 1

        ' After a failed check the loop sleeps one second, also after the last attempt, so a
        ' failing poll blocks for about SecTimeOut seconds plus request time.
        For ix As Integer = 1 To SecTimeOut
            If ExistCampaign(CampaignID) = False Then
                IsCampaignDeleted = True
                Exit For
            End If
            System.Threading.Thread.Sleep(1000)
        Next

    End Function

    ''' <summary>
    ''' The mirror of IsCampaignDeleted: True as soon as the id appears; a Nothing id never matches,
    ''' so it waits the full timeout and returns False.
    ''' </summary>
    Public Function IsCampaignCloned(ByVal CampaignID As String, ByVal SecTimeOut As Integer) As Boolean

        IsCampaignCloned = False
        If SecTimeOut = Nothing Then SecTimeOut = 1

        For ix As Integer = 1 To SecTimeOut
            If ExistCampaign(CampaignID) Then
                IsCampaignCloned = True
                Exit For
            End If
            System.Threading.Thread.Sleep(1000)
        Next

    End Function

    ''' <summary>
    ''' Polls the campaign status once per second; any status other than "save", compared in lower
    ''' case, counts as sent. Request errors are not caught here and propagate to SendCampaign.
    ''' </summary>
    Public Function IsCampaignSended(ByVal CampaignID As String, ByVal SecTimeOut As Integer) As Boolean

        IsCampaignSended = False
        If SecTimeOut = Nothing Then SecTimeOut = 1

        For ix As Integer = 1 To SecTimeOut

            ' The English name "Save" from GetCampaignStatusDescriptionByID is lower-cased to
            ' match the raw API status "save".
            If LCase(mailChimp.Campaigns.GetAsync(CampaignID).Result.Status) <> LCase(GetCampaignStatusDescriptionByID(CampaignStatus.Save, True)) Then
                ' campaign is sent now!
                IsCampaignSended = True
                Exit For
            End If

            System.Threading.Thread.Sleep(1000)

        Next

    End Function

    ''' <summary>
    ''' Returns the email of each member of a saved segment from one request, in API order.
    ''' </summary>
    Public Function GetSegmentsMembers(ByVal ListID As String, ByVal SegmentID As Integer) As List(Of String)

        Try

            If IsInternetAvailable() Then

                GetSegmentsMembers = New List(Of String)

                Dim members As IEnumerable(Of Member) = mailChimp.ListSegments.GetAllMembersAsync(ListID, SegmentID, Nothing).Result

                For Each oMember In members
                    GetSegmentsMembers.Add(oMember.EmailAddress)
                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetSegmentsMembers = Nothing

        Catch ex As Exception
            GetSegmentsMembers = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Repeatedly fetches the audience members and starts a delete for each, up to SecTimeOut
    ''' passes one second apart. It stops with True when a fetch returns no members or none with
    ''' Subscribed status, and returns False when the passes run out or a request fails.
    ''' </summary>
    Public Function RemoveAllMembersFromList(ByVal ListID As String, ByVal SecTimeOut As Integer) As Boolean

        Dim bolResult As Boolean = False

        Try

            If IsInternetAvailable() Then

                Dim members
                Dim Email As String = Nothing

                If SecTimeOut = Nothing Then SecTimeOut = 1

                ' Each pass issues deletes for everyone fetched; since they are not awaited, later
                ' passes may fetch members whose delete is still in progress.
                For ix As Integer = 1 To SecTimeOut

                    members = mailChimp.Members.GetAllAsync(ListID, Nothing).Result

                    If members.Count > 0 Then
                        ' Cancello
                        For Each oMember In members
                            Email = oMember.EmailAddress
                            Try
                                ' The inner Try only covers starting the request; failures inside
                                ' the discarded task are never observed.
                                Dim x = mailChimp.Members.DeleteAsync(ListID, Email)
                            Catch ex As Exception
                                ' Non faccio nulla ...
                            End Try
                        Next
                    End If

                    ' The test uses the members fetched at the start of this pass. Example: a
                    ' first pass fetching three subscribed members sets False and sleeps; a later
                    ' pass whose fetch contains only archived members returns True.
                    If members.Count = 0 Then
                        bolResult = True
                        Exit For
                    Else
                        bolResult = True
                        For Each oMember In members
                            If oMember.status = Status.Subscribed Then
                                bolResult = False
                                Exit For
                            End If
                        Next
                        ' Check
                        If bolResult Then
                            Exit For
                        End If
                    End If


                    System.Threading.Thread.Sleep(1000)
                Next

            End If

        Catch ex As Core.MailChimpException
            bolResult = False
            GenerateErrorLog(ex)

        Catch ex As Exception
            bolResult = False
            GenerateErrorLog(ex)

        Finally
            RemoveAllMembersFromList = bolResult

        End Try


    End Function


    ''' <summary>
    ''' Must run after MAILCHIMPAPIKEY is set and before any other method of this module, since
    ''' every request uses the manager created here.
    ''' </summary>
    Public Sub Inizializza_MailChimp()

        ' Sets the protocol for the whole process before the client is built, so its HTTPS
        ' requests use TLS 1.2.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        mailChimp = New MailChimpManager(MAILCHIMPAPIKEY)

    End Sub


    ''' <summary>
    ''' With CheckIfSubscribed, the member must exist and be Subscribed; otherwise existence alone
    ''' is enough. Errors such as an unknown email leave the result False because of On Error Resume
    ''' Next; there is no network check here.
    ''' </summary>
    Public Function ExistContactInList(ByVal ListID As String, ByVal pEmail As String, Optional ByVal CheckIfSubscribed As Boolean = False) As Boolean

        On Error Resume Next

        ExistContactInList = False
        If CheckIfSubscribed Then
            ' Devono essere Iscritti
            ExistContactInList = (mailChimp.Members.GetAsync(ListID, pEmail, Nothing).Result.Status = Status.Subscribed)
        Else
            ' Non Devono essere necessariamente iscritti
            ExistContactInList = mailChimp.Members.ExistsAsync(ListID, pEmail, Nothing, True).Result
        End If

    End Function


    ''' <summary>
    ''' Resets the bar before each download: value to zero, the new step count and the style used by
    ''' ProgressBar_Updating.
    ''' </summary>
    Public Sub ProgressBar_Inizializza(ByRef pbCtl As ProgressBar, ByVal MaxValue As Integer, ByVal pStyle As ProgressBarStyle)

        pbCtl.Value = 0
        pbCtl.Maximum = MaxValue
        pbCtl.Style = pStyle


    End Sub

    ''' <summary>
    ''' Moves the bar to pValue and paints pTextToShow centred over it. pValue must lie between 0
    ''' and the maximum, or the ProgressBar raises an ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub ProgressBar_Updating(ByRef pbCtl As ProgressBar, ByVal pTextToShow As String, ByVal pValue As Integer)

        Dim myPb As ProgressBar = pbCtl
        Dim objText As String
        Dim stepPercents As Double
        Dim fX As Single
        Dim fY As Single

        If Not myPb.Style = ProgressBarStyle.Marquee Then
            ' A Marquee bar has no value, so only the text is drawn for that style.
            myPb.Value = pValue
            stepPercents = myPb.Value / myPb.Maximum * 100
            objText = CInt(stepPercents).ToString + "%"
        End If

        ' The text is drawn directly on the control's surface and is not kept, so the next repaint
        ' of the bar erases it until the following update draws it again.
        Dim g As Graphics = myPb.CreateGraphics()
        Dim s As SizeF = g.MeasureString(pTextToShow, myPb.Font, myPb.Width)

        ' Centring example: a bar 200 wide with text measured 120 wide gives fX = 100 - 60 = 40.
        fX = myPb.Width / 2 - s.Width / 2
        fY = myPb.Height / 2 - s.Height / 2

        g.DrawString(pTextToShow, myPb.Font, Brushes.Black, fX, fY)
        g.Dispose()
        ' DoEvents lets the form repaint and handle input while the caller's long synchronous
        ' download loop keeps the UI thread busy.
        Application.DoEvents()

    End Sub


    ' Recupera la lista delle E-Mail dei Contatti Iscritti
    Public Function GetContactsEmail(ByVal ListID As String) As List(Of String)

        ' Returns the addresses of subscribed members only, gathered in pages of 1000 through
        ' PutContactsInListOfString in email-only mode; offline or on error it returns Nothing.
        Try
            If IsInternetAvailable() Then

                Dim myMemberRequest As New MemberRequest
                Dim I As Long = 0
                Dim TotalSubscribed As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Subscribed).Result

                Dim aList As New List(Of String)

                ' The status filter is applied by the server, and PutContactsInListOfString also
                ' keeps only Subscribed members in this mode.
                myMemberRequest.Status = Status.Subscribed

                ' Above 1000 subscribers the request is repeated with offsets I * 1000; otherwise
                ' one request with Limit 1000 covers them all.
                If TotalSubscribed > 1000 Then

                    For I = 0 To Math.Ceiling(TotalSubscribed / 1000)

                        myMemberRequest.Limit = 1000
                        myMemberRequest.Offset = I * 1000

                        Call PutContactsInListOfString(mailChimp.Members.GetAllAsync(ListID, myMemberRequest).Result, aList, True)

                    Next

                Else

                    myMemberRequest.Limit = 1000
                    myMemberRequest.Offset = 0

                    Call PutContactsInListOfString(mailChimp.Members.GetAllAsync(ListID, myMemberRequest).Result, aList, True)

                End If

                GetContactsEmail = aList

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetContactsEmail = Nothing

        Catch ex As Exception
            GetContactsEmail = Nothing
            GenerateErrorLog(ex)

        End Try

    End Function


    ''' <summary>
    ''' Total of the archived, cleaned, pending, subscribed and unsubscribed counts, one request
    ''' each; for example 10 + 2 + 0 + 100 + 5 gives 117. Offline the result is 0.
    ''' </summary>
    Public Function GetContactsCount(ByVal ListID As String) As Long

        ' Errors do not stop the method: a failed request moves on to the next statement, and a
        ' total that could not be read stays 0.
        On Error Resume Next

        GetContactsCount = Nothing

        If IsInternetAvailable() Then

            Dim TotalArchived As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Archived).Result
            Dim TotalCleaned As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Cleaned).Result
            Dim TotalPending As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Pending).Result
            Dim TotalSubscribed As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Subscribed).Result
            Dim TotalUnsubscribed As Long = ModMain.mailChimp.Members.GetTotalItems(ListID, Status.Unsubscribed).Result

            Return (TotalArchived + TotalCleaned + TotalPending + TotalSubscribed + TotalUnsubscribed)

        End If

    End Function

    ''' <summary>
    ''' Finds the template whose share URL equals pShareLink after trimming both, and returns its
    ''' id; 0 means not found, offline or error.
    ''' </summary>
    Public Function GetTemplatesIDByShareLink(ByVal pShareLink As String) As Integer

        Try

            GetTemplatesIDByShareLink = 0

            If IsInternetAvailable() Then

                Dim ListTag As New List(Of String)
                Dim Templates As IEnumerable(Of Template) = mailChimp.Templates.GetAllAsync(Nothing).Result

                ' Cerco il Template per Link di condivisione

                For Each oTemplate In Templates
                    If Trim(oTemplate.ShareUrl) = Trim(pShareLink) Then
                        GetTemplatesIDByShareLink = oTemplate.Id
                        Exit For
                    End If
                Next

            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
            GetTemplatesIDByShareLink = 0

        Catch ex As Exception
            GetTemplatesIDByShareLink = 0
            GenerateErrorLog(ex)

        End Try

    End Function

    ''' <summary>
    ''' Deletes campaigns whose title ends with the _AUTOCOM suffix and whose title stamp is at
    ''' least MAXDAYSBEFOREDELETECAMPAIGN days old. True means the whole scan ran; an exception on
    ''' any campaign, such as a title whose stamp cannot be read, ends the scan and returns False.
    ''' </summary>
    Public Function RemoveSystemCampaign() As Boolean

        Dim bolResult As Boolean = False
        Dim CampaignDateString As String = Nothing
        Dim CampaignDateTime As Date = Nothing

        Try
            If IsInternetAvailable() Then
                Dim campaigns As IEnumerable(Of Campaign) = mailChimp.Campaigns.GetAll(Nothing).Result
                For Each oCampaign In campaigns
                    ' The title must end exactly with the suffix; the comparison is
                    ' case-sensitive.
                    If Right(oCampaign.Settings.Title, 8) = modMain.AUTOCOMCAMPAIGNSUFFIX Then
                        ' Recupero la Data di Creazione dell'Automatic Feature Campaign
                        ' Tolgo il Suffisso
                        CampaignDateString = Replace(oCampaign.Settings.Title, AUTOCOMCAMPAIGNSUFFIX, Nothing, , , CompareMethod.Binary)
                        ' After removing the suffix, the last 12 characters are taken as the stamp
                        ' and its first 6 read as YYMMDD, the year prefixed with "20". A title
                        ' "Name_YYMMDDxxxxxx_AUTOCOM" thus yields year 20YY, month MM, day DD;
                        ' fewer than 12 characters or non-digit parts make the date conversion
                        ' throw.
                        CampaignDateString = Right(CampaignDateString, 12)
                        CampaignDateString = Left(CampaignDateString, 6)
                        ' 201205 - 12
                        CampaignDateTime = New Date("20" & Left(CampaignDateString, 2), Mid(CampaignDateString, 3, 2), Right(CampaignDateString, 2))
                        ' Ora la Confronto
                        If DateDiff(DateInterval.Day, CampaignDateTime, Today) >= MAXDAYSBEFOREDELETECAMPAIGN Then
                            ' RemoveCampaign blocks for up to 10 seconds per deleted campaign
                            ' while it polls, so a scan that removes many campaigns can take a
                            ' long time.
                            RemoveCampaign(oCampaign.Id)
                        End If
                    End If
                Next
                ' Set only after the loop completes, so a failure on any campaign leaves the
                ' result False.
                bolResult = True
            End If

        Catch ex As Core.MailChimpException
            GenerateErrorLog(ex)
        Catch ex As Exception
            GenerateErrorLog(ex, True)
        Finally
            RemoveSystemCampaign = bolResult
        End Try

    End Function


End Module
