Imports Solrivex.Common

Public Class WordTests

    ''' <summary>
    ''' An additional download carrying only a destination name and a macro name.
    ''' </summary>
    Private Shared Function Dot(name As String, macro As String) As SmartFilesCommon.File
        Return New SmartFilesCommon.File With {.DestinationFileName = name, .ExecuteMacro = macro}
    End Function

    <Fact>
    Public Sub OpenFileAttachesTheDotTemplatesAndRunsTheirMacrosInOrder()
        Using f As New Fixture()
            f.Write("brief.doc", "Sehr geehrte Damen und Herren")
            Dim word As New SmartFilesWinword.Methods()
            ' Templates in this order: kopf.dot runs Kopf, bild.DOT has an upper-case extension,
            ' fuss.dot has no macro, and logo.dot runs Logo.
            word.Initialize(f.Document("brief.doc", Dot("kopf.dot", "Kopf"), Dot("bild.DOT", "Bild"), Dot("fuss.dot", ""), Dot("logo.dot", "Logo")), "")

            Dim output = Fixture.Run(Sub() word.OpenFile())

            ' Expected: fuss.dot is attached though it has no macro, and bild.DOT is neither
            ' attached nor run, so the extension check is case-sensitive. The macros run only
            ' after the last template is attached, Kopf before Logo.
            Assert.Contains("Dokument1 aus " & Path.Combine(f.Folder, "brief.doc"), output)
            Assert.Contains("Vorlage fuss.dot an Dokument1", output)
            Assert.DoesNotContain("bild.DOT", output)
            Assert.Matches("(?s)Vorlage logo.dot.*Makro Kopf ausgeführt.*Makro Logo ausgeführt", output)
            Assert.DoesNotContain("Makro Bild", output)
        End Using
    End Sub

    <Fact>
    Public Sub OpenFileAndProtectSavesTheWorkingFileAndProtectsIt()
        Using f As New Fixture()
            f.Write("brief.doc", "Hallo «Name»")
            Dim db = f.Database("daten.mdb", "CREATE TABLE personen (Name TEXT)")
            Dim word As New SmartFilesWinword.Methods()
            word.Initialize(f.Document("brief.doc"), "")

            ' The last argument True leaves Word running; the next test shows False quitting it
            ' after the save.
            Dim output = Fixture.Run(Sub() word.OpenFileAndProtect("SELECT * FROM personen", db, True))

            Assert.Contains("Datenquelle " & db & " (SELECT * FROM personen)", output)
            Assert.Contains("gespeichert als " & Path.Combine(f.Folder, "brief.doc"), output)
            Assert.Contains("brief.doc geschützt (wdAllowOnlyFormFields)", output)
            ' Protecting does not merge: the saved file still holds the «Name» field, plus a final
            ' line feed.
            Assert.Equal("Hallo «Name»" & vbLf, f.Read("brief.doc"))
        End Using
    End Sub

    <Fact>
    Public Sub OpenFileWithoutWindowSavesAndQuits()
        Using f As New Fixture()
            f.Write("brief.doc", "Text")
            Dim word As New SmartFilesWinword.Methods()
            word.Initialize(f.Document("brief.doc"), "")

            ' An empty query and database mean no data source is attached.
            Dim output = Fixture.Run(Sub() word.OpenFile("", "", False))

            Assert.DoesNotContain("Datenquelle", output)
            Assert.Matches("(?s)gespeichert als .*Word: beendet", output)

            ' protection and merge need Word still running; it is quit after them
            f.Write("brief.doc", "Hallo «Name»")
            Dim db = f.Database("daten.mdb", "CREATE TABLE personen (Name TEXT)", "INSERT INTO personen VALUES ('Anna')")
            ' The same instance is called again after Word was quit, so each method is expected to
            ' start Word itself.
            output = Fixture.Run(Sub() word.OpenFileAndProtect("SELECT * FROM personen", db, False))
            Assert.Matches("(?s)brief.doc geschützt.*gespeichert als .*brief.doc.*Word: beendet", output)
            output = Fixture.Run(Sub() word.OpenSeriendruckFile("SELECT * FROM personen", db, False, "brief.doc"))
            ' One record ('Anna') is merged, then the window named by the last argument is closed
            ' before Word quits.
            Assert.Matches("(?s)mit 1 Datensätzen erstellt.*Fenster brief.doc geschlossen.*Word: beendet", output)
            output = Fixture.Run(Sub() word.OpenSeriendruckFileAndProtect("SELECT * FROM personen", db, False, "brief.doc"))
            ' The merged document gets a numbered name, so the number is matched with \d+ rather
            ' than fixed.
            Assert.Matches("(?s)Serienbrief\d+ geschützt.*Word: beendet", output)
        End Using
    End Sub

    <Fact>
    Public Sub OpenSeriendruckFileMergesOneCopyPerRecordAndClosesTheNamedWindow()
        Using f As New Fixture()
            f.Write("brief.doc", "Hallo «Name» aus «Ort»")
            Dim db = f.Database("daten.mdb", "CREATE TABLE personen (Name TEXT, Ort TEXT)",
                                "INSERT INTO personen VALUES ('Anna', 'Wien'), ('Bernd', 'Graz'), ('Cora', 'Linz')")
            Dim word As New SmartFilesWinword.Methods()
            word.Initialize(f.Document("brief.doc"), "")

            ' Linz is filtered out, so 2 of 3 rows merge; closing the brief.doc window leaves the
            ' merged result alone, hence one document holding two filled lines.
            Dim output = Fixture.Run(Sub() word.OpenSeriendruckFile("SELECT * FROM personen WHERE Ort <> 'Linz'", db, True, "brief.doc"))

            Assert.Contains("mit 2 Datensätzen erstellt", output)
            Assert.Contains("Fenster brief.doc geschlossen", output)
            ' Fixture.App reads the driven application through reflection to inspect the merged
            ' result.
            Assert.Equal("Hallo Anna aus Wien" & vbLf & "Hallo Bernd aus Graz" & vbLf, Fixture.App(word).ActiveDocument.Content.Text)
            Assert.Equal(1, Fixture.App(word).Documents.Count)
        End Using
    End Sub

    <Fact>
    Public Sub OpenSeriendruckFileAndProtectProtectsTheMergedDocument()
        Using f As New Fixture()
            f.Write("brief.doc", "Hallo «Name»")
            Dim db = f.Database("daten.mdb", "CREATE TABLE personen (Name TEXT)", "INSERT INTO personen VALUES ('Anna')")
            Dim word As New SmartFilesWinword.Methods()
            word.Initialize(f.Document("brief.doc"), "")

            Dim output = Fixture.Run(Sub() word.OpenSeriendruckFileAndProtect("SELECT * FROM personen", db, True, "brief.doc"))

            Assert.Matches("Word: Serienbrief\d+ geschützt", output)
            ' The merged document, not brief.doc, is the active one after protection.
            Assert.Equal("Hallo Anna" & vbLf, Fixture.App(word).ActiveDocument.Content.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceBookmarksFillsSimpleBookmarksAndTablesFromTheDatabase()
        Using f As New Fixture()
            ' Rows written between pipes are table rows: the qryListe table starts with two rows
            ' of two cells, qxtbKopf with four rows of three, qxtbKurz with two rows of three, and
            ' qryFehlt with one cell.
            f.Write("wahl.doc", String.Join(vbLf, "Gemeinde: {gemeinde}", "Ohne: {fehlt}",
                                            "|{qryListe}|x|", "| | |", "Kopf:",
                                            "|{qxtbKopf}| | |", "| | | |", "| | | |", "| | | |",
                                            "Kurz:", "|{qxtbKurz}| | |", "| | | |", "Fehlt:", "|{qryFehlt}|"))
            ' Mapping rows: gemeinde takes field name from gemeinden where id = 2, giving Wien;
            ' the other four name a query, v_liste three times and v_fehlt, which is never
            ' created. No row exists for {fehlt}.
            Dim db = f.Database("daten.mdb",
                "CREATE TABLE tbl_textmarken_ersetzung (textmarke TEXT, abfrage TEXT, feld TEXT, tabelle TEXT, bedingung TEXT)",
                "INSERT INTO tbl_textmarken_ersetzung VALUES ('gemeinde', NULL, 'name', 'gemeinden', 'id = 2'), ('qryListe', 'v_liste', NULL, NULL, NULL), ('qxtbKopf', 'v_liste', NULL, NULL, NULL), ('qxtbKurz', 'v_liste', NULL, NULL, NULL), ('qryFehlt', 'v_fehlt', NULL, NULL, NULL)",
                "CREATE TABLE gemeinden (id INTEGER, name TEXT)",
                "INSERT INTO gemeinden VALUES (1, 'Graz'), (2, 'Wien')",
                "CREATE TABLE personen (name TEXT, ort TEXT, plz TEXT)",
                "INSERT INTO personen VALUES ('Anna', 'Wien', '1010'), ('Bernd', 'Graz', '8010'), ('Cora', 'Linz', '4020')",
                "CREATE VIEW v_liste AS SELECT name, ort, plz FROM personen ORDER BY name")
            Dim word As New SmartFilesWinword.Methods()
            word.Initialize(f.Document("wahl.doc"), "")
            Dim boxes As New List(Of String)

            Fixture.Run(Sub() word.ReplaceBookmarks(db), boxes)

            ' Expected: an unmapped bookmark becomes empty, and qryListe gets data rows only,
            ' growing to 3 rows of 3 cells and overwriting the x. Both qxtb tables start with a
            ' header row of column names, so Kurz grows from two rows to four, and a missing query
            ' leaves the cell empty.
            Assert.Equal(String.Join(vbLf, "Gemeinde: Wien", "Ohne: ",
                                     "|Anna|Wien|1010|", "|Bernd|Graz|8010|", "|Cora|Linz|4020|", "Kopf:",
                                     "|name|ort|plz|", "|Anna|Wien|1010|", "|Bernd|Graz|8010|", "|Cora|Linz|4020|",
                                     "Kurz:", "|name|ort|plz|", "|Anna|Wien|1010|", "|Bernd|Graz|8010|", "|Cora|Linz|4020|",
                                     "Fehlt:", "||") & vbLf, f.Read("wahl.doc"))
            ' Two message boxes are expected; Run closes them and keeps their captions.
            Assert.Equal(2, boxes.Count)
            Assert.Equal("SmartFiles ©2007", boxes(0))
        End Using
    End Sub

    <Fact>
    Public Sub OpenFileFailsWhenTheWorkingFileIsMissing()
        Using f As New Fixture()
            Dim word As New SmartFilesWinword.Methods()
            word.Initialize(f.Document("fehlt.doc"), "")

            ' The not-found message sits two InnerException levels below the
            ' SolrivexCommonException that OpenFile throws.
            Dim ex = Assert.Throws(Of SolrivexCommonException)(Sub() word.OpenFile())

            Assert.Contains("fehlt.doc' konnte nicht gefunden werden", ex.InnerException.InnerException.Message)
        End Using
    End Sub
End Class
