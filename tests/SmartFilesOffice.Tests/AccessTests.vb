''' <summary>
''' Checks that SetzePfade relinks only the dao_links row whose SourceTableName equals the given CSV
''' name, pointing its Connect text at the folder holding the database. It also checks that Access
''' is reported as quit both after success and when the database file is missing.
''' </summary>
Public Class AccessTests

    <Fact>
    Public Sub SetzePfadeRelinksOnlyTheMatchingCsvTableToTheDatabaseFolder()
        Using f As New Fixture()
            Dim db = f.Database("SmartFiles.mdb",
                "CREATE TABLE dao_links (Name TEXT, Connect TEXT, SourceTableName TEXT)",
                "INSERT INTO dao_links VALUES ('personen', 'Text;DATABASE=C:\alt\daten', 'personen.csv'), ('orte', 'Text;DATABASE=C:\alt', 'orte.csv')",
                "CREATE TABLE lokal (id INTEGER)")
            Dim windowsPath = db.Replace("/", "\")

            Dim output = Fixture.Run(Sub() Call New SmartFilesAccess.Methods().SetzePfade("personen.csv", windowsPath))

            ' The expected Connect is the database's folder in backslash form with a trailing
            ' backslash; the 'orte' row, linked to another file, must keep its old value.
            Assert.Equal("Text;DATABASE=" & f.Folder.Replace("/", "\") & "\", f.Query(db, "SELECT Connect FROM dao_links WHERE Name = 'personen'"))
            Assert.Equal("Text;DATABASE=C:\alt", f.Query(db, "SELECT Connect FROM dao_links WHERE Name = 'orte'"))
            Assert.Contains("Tabelle personen neu verknüpft", output)
            Assert.EndsWith("Access: beendet" & Environment.NewLine, output)

            ' a database that is not there is reported, and Access quit all the same
            Dim missing = f.Folder.Replace("/", "\") & "\fehlt.mdb"
            output = Fixture.Run(Sub() Assert.Throws(Of FileNotFoundException)(Sub() Call New SmartFilesAccess.Methods().SetzePfade("personen.csv", missing)))
            Assert.Contains("Access: beendet", output)
        End Using
    End Sub
End Class
