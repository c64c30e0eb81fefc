''' <summary>
''' Checks the Excel methods through their console log: OpenFile makes Excel visible and opens the
''' working file, and OpenUTF8File turns semicolon-separated text into a tab-separated .xls that is
''' saved, closed and reopened.
''' </summary>
Public Class ExcelTests

    <Fact>
    Public Sub OpenFileOpensTheWorkingFileVisibly()
        Using f As New Fixture()
            f.Write("liste.xls", "a" & vbTab & "b")
            Dim excel As New SmartFilesExcel.Methods()
            excel.Initialize(f.Document("liste.xls"), "")

            Dim output = Fixture.Run(Sub() excel.OpenFile())

            Assert.Matches("(?s)Excel: sichtbar.*Excel: liste.xls geöffnet \(1 Zeilen\)", output)
        End Using
    End Sub

    <Fact>
    Public Sub OpenUTF8FileSavesTheSplitFieldsAsAWorkbookAndReopensIt()
        Using f As New Fixture()
            ' The quoted field keeps its semicolon as the single value a;b, and Anna;; yields two
            ' empty fields, so the reopened file reports 3 lines.
            Dim csv = f.Write("daten.csv", "Name;Ort;Notiz" & vbLf & "Jürgen;Wien;""a;b""" & vbLf & "Anna;;")
            Dim xls = Path.Combine(f.Folder, "daten.xls")

            Dim output = Fixture.Run(Sub() Call New SmartFilesExcel.Methods().OpenUTF8File(xls, csv))

            Assert.Equal("Name" & vbTab & "Ort" & vbTab & "Notiz" & vbLf & "Jürgen" & vbTab & "Wien" & vbTab & "a;b" & vbLf & "Anna" & vbTab & vbTab & vbLf, f.Read("daten.xls"))
            Assert.Matches("(?s)gespeichert als .*daten.xls.*Excel: daten.xls geschlossen.*daten.xls geöffnet \(3 Zeilen\)", output)
        End Using
    End Sub
End Class
