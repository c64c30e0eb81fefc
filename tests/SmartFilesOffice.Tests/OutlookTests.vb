Imports Microsoft.Office.Interop
Imports SmartFilesCommon

Public Class OutlookTests
    Implements IDisposable

    Private ReadOnly f As New Fixture()

    Public Sub New()
        ' xUnit builds a new instance per test, so the variable points at a new folder and the six
        ' appointments below are saved again for each test; Dispose clears it.
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_FOLDER", f.Folder)
        ' Seed data: 'Akte 12' bills Sitzung and Frist, 'Akte 7' bills Termin, a second Sitzung
        ' and Privat have no billing text, and Urlaub is billed 'Sonstiges'.
        Fixture.Run(Sub()
                        Save("Sitzung", "Akte 12")
                        Save("Termin", "Akte 7")
                        Save("Frist", "Akte 12")
                        Save("Privat", Nothing)
                        Save("Sitzung", Nothing)
                        Save("Urlaub", "Sonstiges")
                    End Sub)
    End Sub

    Private Shared Sub Save(subject As String, billing As String)
        Dim item As Outlook.AppointmentItem = New Outlook.Application().CreateItem(Outlook.OlItemType.olAppointmentItem)
        item.Subject = subject
        item.BillingInformation = billing
        item.Save()
    End Sub

    Private Shared Function Subjects() As String()
        ' Subjects in calendar order, for checking what a delete left.
        Return New Outlook.Application().Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar).Items.Cast(Of Outlook.AppointmentItem)().Select(Function(i) i.Subject).ToArray()
    End Function

    <Fact>
    Public Sub GetCalendarItemsGroupsByTheExactBillingTextContainingTheCategory()
        ' Expected: billing texts containing 'Akte', matched case-sensitively as the 'akte' call
        ' shows, form one group each in first-seen order; other items are left out.
        Dim entries = New SmartFilesOutlook.Methods().GetCalendarItems("Akte")

        Assert.Equal({"Akte 12", "Akte 7"}, entries.Select(Function(e) e.Description).ToArray())
        Assert.Equal({"Sitzung", "Frist"}, entries(0).ListItems.Select(Function(i) i.TerminBeschr).ToArray())
        Assert.Equal({"Termin"}, entries(1).ListItems.Select(Function(i) i.TerminBeschr).ToArray())
        Assert.Empty(New SmartFilesOutlook.Methods().GetCalendarItems("akte"))
    End Sub

    <Fact>
    Public Sub DeleteEntryRemovesOnlyBilledAppointmentsWithThatSubject()
        ' two of them side by side: the second moves into the place of the first when it is deleted
        Fixture.Run(Sub()
                        Save("Sitzung", "Akte 9")
                        Save("Sitzung", "Akte 9")
                    End Sub)
        ' Three Sitzung items now carry billing text and all must go, including the adjacent pair;
        ' the unbilled Sitzung keeps its place.
        Dim output = Fixture.Run(Sub() Call New SmartFilesOutlook.Methods().DeleteEntry(New OutlookItem("Sitzung")))

        Assert.Equal({"Termin", "Frist", "Privat", "Sitzung", "Urlaub"}, Subjects())
        Assert.Contains("Termin 'Sitzung' gelöscht", output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_FOLDER", Nothing)
        f.Dispose()
    End Sub
End Class
