' Connects a Jet/Access database with the Outlook calendar through the Outlook COM object model.
' Each public method first calls OpenApplication, which stores the Outlook instance in the shared
' field oApp, and then logs on to the session. Two methods run a saved query, load its rows into a
' DataTable and turn each row into an appointment. The other two scan the default Calendar folder,
' one grouping appointments by BillingInformation and one deleting appointments by subject. Each
' public method sets oApp to Nothing when it finishes, so every call starts again with
' OpenApplication; the private helpers create their own Outlook instance and write to the console.
Imports System.Runtime.InteropServices.Marshal
Imports SmartFilesCommon
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Data.OleDb


Public Class Methods
    Inherits SmartFilesCommon.Base

    Private workingFileName As String
    ''' <summary>
    ''' Shared by all public methods: OpenApplication assigns it, and each public method clears it
    ''' at its end.
    ''' </summary>
    Private WithEvents oApp As Outlook.Application

    Public Overrides Sub OpenApplication()
        ' CreateObject is late-bound, so the object is converted to the typed field on assignment.
        oApp = CreateObject("Outlook.Application")

        If oApp Is Nothing Then
            Console.WriteLine("ERROR: OUTLOOK couldn't be started!")
            Environment.ExitCode = 0
        End If
    End Sub

    ''' <summary>
    ''' Runs the saved query named by strSqlParam against the database file at strMailMergeLocation
    ''' and saves one 15-minute appointment per returned row, taking the subject from column
    ''' TerminText and the start from column Datum.
    ''' </summary>
    Public Sub CreateCalenderItem(ByVal strSqlParam As String, ByVal strMailMergeLocation As String)
        Dim oAppointment As Outlook.AppointmentItem
        Dim adpDatasource As OleDbDataAdapter
        Dim cmdSql As New OleDbCommand
        Dim conDatabase As OleDbConnection
        Dim dtAppointments As DataTable
        Dim drAppointment As DataRow


        ' It may not even be running.
        Me.OpenApplication()

        oApp.Session.Logon()

        ' Jet 4.0 opens .mdb files, and "admin" with an empty password is Jet's default login for
        ' an unsecured database; the path is inserted into the string as given.
        conDatabase = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strMailMergeLocation & ";" & "User Id=admin;Password=;")
        conDatabase.Open()

        cmdSql.Connection = conDatabase
        cmdSql.CommandText = strSqlParam
        ' With StoredProcedure the CommandText is the name of a query saved in the database, not
        ' SQL text.
        cmdSql.CommandType = CommandType.StoredProcedure

        adpDatasource = New OleDb.OleDbDataAdapter(cmdSql)
        dtAppointments = New DataTable
        ' Fill loads every row before the connection closes, so the loop below works on the
        ' in-memory table. A failing query still closes it.
        Try
            adpDatasource.Fill(dtAppointments)
        Finally
            conDatabase.Close()
        End Try

        For Each drAppointment In dtAppointments.Rows
            oAppointment = oApp.CreateItem(Outlook.OlItemType.olAppointmentItem)
            With oAppointment
                .MeetingStatus = Outlook.OlMeetingStatus.olMeetingReceived
                .Subject = drAppointment.Item("TerminText").ToString
                ' CDate throws InvalidCastException when Datum is DBNull or not convertible.
                .Start = CDate(drAppointment.Item("Datum"))
                ' Duration is in minutes, so a row with Datum 9:00 yields an appointment ending at
                ' 9:15.
                .Duration = 15
                .Body = "blablabla"
                .ReminderSet = True
                .BusyStatus = Outlook.OlBusyStatus.olBusy
                ' Close with olSave saves the item and closes it, and the following Save persists
                ' it again.
                .Close(Outlook.OlInspectorClose.olSave)
                .Save()
            End With
        Next

        ' Ends the Outlook process here, so a later call depends on OpenApplication creating a new
        ' instance.
        oApp.Quit()

        oApp = Nothing

    End Sub

    ''' <summary>
    ''' Groups calendar appointments whose BillingInformation contains strKat into one OutlookEntry
    ''' per distinct BillingInformation value, each listing the subjects. For example, with strKat
    ''' "Akte", two items billed "Akte1" and one billed "Akte2" give two entries, the first holding
    ''' two subjects. Contains is case-sensitive, and an empty strKat matches every appointment that
    ''' has BillingInformation.
    ''' </summary>
    Public Function GetCalendarItems(ByVal strKat As String) As List(Of OutlookEntry)
        Dim myCalendar As Outlook.MAPIFolder
        Dim itemsCalendar As Outlook.Items
        Dim item As Object
        Dim bolFound As Boolean
        Dim oAppointment As Outlook.AppointmentItem
        Dim newOutlookEntry As OutlookEntry
        Dim listOutlookEntries As New List(Of OutlookEntry)

        ' It may not even be running.
        Me.OpenApplication()

        ' Get a handle to a Calendar folder.
        oApp.Session.Logon()
        myCalendar = oApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)

        ' Get the Items collection of the Calendar folder.
        itemsCalendar = myCalendar.Items

        For Each item In itemsCalendar
            ' Folder items that are not AppointmentItem objects are skipped.
            oAppointment = TryCast(item, Outlook.AppointmentItem)
            If Not oAppointment Is Nothing Then

                If Not oAppointment.BillingInformation Is Nothing Then
                    If oAppointment.BillingInformation.Contains(strKat) Then

                        ' Reset for each appointment, so only matches among the entries already
                        ' built count.
                        bolFound = False
                        For Each itm As OutlookEntry In listOutlookEntries

                            ' The match is on the whole BillingInformation, unlike the Contains
                            ' filter. Because entries are only added when nothing matched, at most
                            ' one entry matches, and entries keep the order in which their values
                            ' first appear.
                            If itm.Description = oAppointment.BillingInformation Then
                                bolFound = True
                                itm.ListItems.Add(New OutlookItem(oAppointment.Subject))
                            End If

                        Next

                        If bolFound = False Then
                            newOutlookEntry = New OutlookEntry
                            newOutlookEntry.Description = oAppointment.BillingInformation
                            newOutlookEntry.ListItems = New List(Of OutlookItem)
                            newOutlookEntry.ListItems.Add(New OutlookItem(oAppointment.Subject))
                            listOutlookEntries.Add(newOutlookEntry)
                        End If

                    End If  'end check contains

                End If
            End If

        Next
        ' Unlike CreateCalenderItem, Outlook is not quit here; only the reference is dropped.
        oApp = Nothing
        oAppointment = Nothing
        Return listOutlookEntries
    End Function

    ''' <summary>
    ''' Runs the saved query strSqlParam and saves one all-day appointment per row from the columns
    ''' Subject, Body and StartTime. Every new item gets strDesc as BillingInformation, which is the
    ''' value GetCalendarItems filters and groups by.
    ''' </summary>
    Public Sub CreateAnAppointment(ByVal strSqlParam As String, ByVal strMailMergeLocation As String, ByVal strDesc As String)

        ' Any failing statement, such as a missing database, a missing column or an unparsable
        ' StartTime, throws to the caller, which shows it.
        Dim oItem As Outlook.AppointmentItem
        Dim adpDatasource As OleDbDataAdapter
        Dim cmdSql As New OleDbCommand
        Dim conDatabase As OleDbConnection
        Dim dtAppointments As DataTable
        Dim drAppointment As DataRow
        Dim oFolder As Outlook.MAPIFolder
        Dim oItems As Outlook.Items

        ' It may not even be running.
        Me.OpenApplication()

        oApp.Session.Logon()

        conDatabase = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strMailMergeLocation & ";" & "User Id=admin;Password=;")
        conDatabase.Open()

        cmdSql.Connection = conDatabase
        cmdSql.CommandText = strSqlParam
        cmdSql.CommandType = CommandType.StoredProcedure

        adpDatasource = New OleDb.OleDbDataAdapter(cmdSql)
        dtAppointments = New DataTable
        Try
            adpDatasource.Fill(dtAppointments)
        Finally
            conDatabase.Close()
        End Try

        For Each drAppointment In dtAppointments.Rows
            oFolder = oApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
            oItems = oFolder.Items

            ' Create an item.
            oItem = oApp.CreateItem(Outlook.OlItemType.olAppointmentItem)
            ' Give it a subject.
            oItem.Subject = drAppointment.Item("Subject").ToString
            oItem.Body = drAppointment.Item("Body").ToString
            oItem.Sensitivity = Outlook.OlSensitivity.olNormal
            ' The string is converted to a date implicitly, so the accepted format follows the
            ' current culture.
            oItem.Start = drAppointment.Item("StartTime").ToString
            ' The non-empty tag is what lets GetCalendarItems find the item and what DeleteEntry
            ' requires before deleting.
            oItem.BillingInformation = strDesc
            oItem.AllDayEvent = True
            oItem.ReminderSet = False
            oItem.BusyStatus = Outlook.OlBusyStatus.olBusy
            oItem.IsOnlineMeeting = False
            oItem.UnRead = True

            oItem.Close(Outlook.OlInspectorClose.olSave)
            oItem.Save()
        Next

        oApp = Nothing
        oItem = Nothing
    End Sub

    ''' <summary>
    ''' Deletes every default-calendar appointment whose Subject equals itemToDelete.TerminBeschr
    ''' and whose BillingInformation is not Nothing; several appointments with the same subject are
    ''' all removed.
    ''' </summary>
    Public Sub DeleteEntry(ByVal itemToDelete As SmartFilesCommon.OutlookItem)
        Dim myCalendar As Outlook.MAPIFolder
        Dim itemsCalendar As Outlook.Items
        Dim item As Object
        Dim oAppointment As Outlook.AppointmentItem

        OpenApplication()
        ' Get a handle to a Calendar folder.
        oApp.Session.Logon()
        myCalendar = oApp.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)

        ' Get the Items collection of the Calendar folder.
        itemsCalendar = myCalendar.Items

        ' Backwards, since a deleted item shifts the ones after it.
        For i As Integer = itemsCalendar.Count To 1 Step -1
            ' Outlook Items collections are indexed from 1 to Count.
            item = itemsCalendar(i)
            oAppointment = TryCast(item, Outlook.AppointmentItem)
            If Not oAppointment Is Nothing Then

                If Not oAppointment.BillingInformation Is Nothing Then
                    ' Only the subject is compared; BillingInformation is checked for presence but
                    ' not for its value.
                    If itemToDelete.TerminBeschr = oAppointment.Subject Then
                        oAppointment.Delete()
                    End If

                End If
            End If

        Next
        oApp = Nothing
        oAppointment = Nothing
    End Sub



    ''' <summary>
    ''' Uses its own Outlook instance rather than oApp, builds a meeting with one required and one
    ''' optional recipient, and sends it.
    ''' </summary>
    Private Sub CreateAMeetingRequest()
        Dim oOutlookApp As New Outlook.Application
        Dim oAppointment As Outlook.AppointmentItem
        Dim oRecipient As Outlook.Recipient
        Dim oRecipients As Outlook.Recipients

        oAppointment = oOutlookApp.CreateItem(Outlook.OlItemType.olAppointmentItem)

        With oAppointment

            .MeetingStatus = Outlook.OlMeetingStatus.olMeeting
            .Subject = "Created using OOM in VB.NET"
            .Body = "Hello World"
            .Location = "Room 1201"
            .Start = Convert.ToDateTime("05/31/2004 9:00:00 AM")
            .End = Convert.ToDateTime("05/31/2004 1:00:00 PM")
            .ReminderSet = True
            .ReminderMinutesBeforeStart = 5
            .BusyStatus = Outlook.OlBusyStatus.olBusy
            .IsOnlineMeeting = False
            .AllDayEvent = False

            oRecipients = .Recipients
            oRecipient = oRecipients.Add("UserTest1")
            oRecipient.Type = Outlook.OlMeetingRecipientType.olRequired
            oRecipient = oRecipients.Add("UserTest2")
            oRecipient.Type = Outlook.OlMeetingRecipientType.olOptional
            ' Resolves the recipient names against the address book before Send, so the request
            ' goes to resolved entries.
            oRecipients.ResolveAll()
            .Send()

        End With

        ' Release our outlook_object variables from memory.
        oOutlookApp = Nothing
        oAppointment = Nothing
        oRecipients = Nothing
        oRecipient = Nothing

    End Sub

    ''' <summary>
    ''' Prints the inbox's total item count, then the unread count, then sender, subject, received
    ''' time and body of each unread item whose message class is IPM.Note.
    ''' </summary>
    Private Sub RetrieveUnreadMessagesFromTheInbox()

        Dim oOutlookApp As New Outlook.Application
        Dim oFolder As Outlook.MAPIFolder
        Dim oItems As Outlook.Items
        Dim oMailItem As Outlook.MailItem
        Dim oNameSpace As Outlook.NameSpace
        Dim i As Integer

        oNameSpace = oOutlookApp.GetNamespace("MAPI")
        oFolder = oNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        oItems = oFolder.Items
        Console.WriteLine("Total : " & oItems.Count)
        ' Restrict returns a new filtered collection, so the second Count covers unread items only
        ' and the loop indexes into that filtered collection.
        oItems = oItems.Restrict("[Unread] = true")
        Console.WriteLine("Total Unread : " & oItems.Count)

        For i = 1 To oItems.Count
            ' Only items of class IPM.Note are assigned to the MailItem variable; items of other
            ' classes are skipped, so the printed index can have gaps.
            If oItems(i).MessageClass = "IPM.Note" Then
                oMailItem = oItems(i)
                Console.WriteLine(i)
                Console.WriteLine(oMailItem.SenderName)
                Console.WriteLine(oMailItem.Subject)
                Console.WriteLine(oMailItem.ReceivedTime)
                Console.WriteLine(oMailItem.Body)
                Console.WriteLine("---------------------------")
            End If

        Next

        oOutlookApp = Nothing
        oNameSpace = Nothing
        oItems = Nothing
        oMailItem = Nothing

    End Sub

    ''' <summary>
    ''' Walks the default Contacts folder with GetFirst and GetNext, prints a set of fields for each
    ''' contact, and finally prints how many were visited.
    ''' </summary>
    Private Sub RetrieveContacts()

        Dim oOutlookApp As New Outlook.Application
        Dim oFolder As Outlook.MAPIFolder
        Dim oItems As Outlook.Items
        Dim oContact As Outlook.ContactItem
        Dim oNameSpace As Outlook.NameSpace
        Dim i As Int16

        oNameSpace = oOutlookApp.GetNamespace("MAPI")
        oFolder = oNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
        oItems = oFolder.Items
        i = 0

        oContact = oItems.GetFirst()

        ' GetNext returns Nothing after the last item, which ends the loop; an empty folder makes
        ' GetFirst return Nothing and prints a count of 0.
        Do Until oContact Is Nothing
            i = i + 1
            Console.WriteLine(oContact.FullName)
            Console.WriteLine(oContact.Title)
            Console.WriteLine(oContact.Birthday)
            Console.WriteLine(oContact.CompanyName)
            Console.WriteLine(oContact.Department)
            Console.WriteLine(oContact.Body)
            Console.WriteLine(oContact.FileAs)
            Console.WriteLine(oContact.Email1Address)
            Console.WriteLine(oContact.BusinessHomePage)
            Console.WriteLine(oContact.MailingAddress)
            Console.WriteLine(oContact.BusinessAddress)
            Console.WriteLine(oContact.OfficeLocation)
            Console.WriteLine(oContact.Subject)
            Console.WriteLine(oContact.JobTitle)
            oContact = oItems.GetNext
        Loop


        Console.WriteLine(i)

        oOutlookApp = Nothing
        oItems = Nothing
        oContact = Nothing

    End Sub
End Class
