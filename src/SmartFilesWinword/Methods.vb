' Builds a Word document from the working template by driving Word through late-bound COM
' automation. Each entry point starts Word, creates a document from the file GetWorkingFile
' returns, attaches any .dot downloads and runs their macros. Depending on the entry point it then
' runs a mail merge, protects the document for form fields, or fills bookmarks from a DAO
' database. The shared state is oApp (the running Word instance), workingFileName and
' myboolVisible, which the parameterised OpenFile sets before OpenApplication reads it. Verbinden
' and DokumentschutzSetzen act on whatever document is active, so they must run after OpenFile
' while Word is still open.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports SmartFilesCommon
Imports Microsoft.VisualBasic
Imports Solrivex.Common
Imports dao

Public Class Methods
    Inherits SmartFilesCommon.Base

    ''' <summary>
    ''' Caption for the message boxes shown by the bookmark replacement routines.
    ''' </summary>
    Private Const gc_WINDOW_HEADER As String = "SmartFiles ©2007"
    ''' <summary>
    ''' Serves both as the template the new document is created from and as the SaveAs target, so
    ''' saving overwrites that template file with the generated document.
    ''' </summary>
    Private workingFileName As String

    ''' <summary>
    ''' Set only by the parameterised OpenFile, so the parameterless OpenFile and ReplaceBookmarks
    ''' reuse the last value, which is False until that overload has run.
    ''' </summary>
    Private myboolVisible As Boolean

    Private inputDataSourceFile As String
    ''' <summary>
    ''' Replaced by a fresh engine on every sfOpenDatabase call.
    ''' </summary>
    Private DBEngine As dao.DBEngine
    ''' <summary>
    ''' Declared as Object, so every Word member is resolved at run time; it stays Nothing until
    ''' OpenApplication runs.
    ''' </summary>
    Private WithEvents oApp As Object

    ''' <summary>
    ''' Starts a new Word instance on every call and replaces any earlier reference in oApp. The
    ''' window is shown and activated first to bring Word to the front, then set to myboolVisible.
    ''' If creation yields Nothing, it writes the message, sets the exit code and returns with oApp
    ''' still Nothing.
    ''' </summary>
    Public Overrides Sub OpenApplication()
        oApp = CreateObject("Word.Application")

        If oApp Is Nothing Then
            System.Console.WriteLine("ERROR: WINWORD couldn't be started!")
            System.Environment.ExitCode = 0
            Return
        Else
            oApp.Visible = True
            oApp.Activate()
            oApp.Visible = myboolVisible
        End If
    End Sub

    Public Sub OpenFileAndProtect(ByVal strSqlParam As String, ByVal strMailMergeLocation As String, ByVal boolVisible As Boolean)
        ' Word keeps running for the protection; without a window the protected document is saved
        ' and Word quit afterwards, as OpenFile does.
        OpenFile(strSqlParam, strMailMergeLocation, True)
        DokumentschutzSetzen()
        ' OpenFile has already saved an unprotected copy, so this second SaveAs writes the
        ' protected version; when visible, the protected document stays open unsaved in Word.
        If Not boolVisible Then
            oApp.ActiveDocument.SaveAs(workingFileName)
            oApp.Quit(False)
        End If
    End Sub

    Public Sub OpenSeriendruckFileAndProtect(ByVal strSqlParam As String, ByVal strMailMergeLocation As String, ByVal boolVisible As Boolean, _
                ByVal strDocName As String)
        ' Word keeps running for the merge; without a window it is quit afterwards, as OpenFile does.
        OpenFile(strSqlParam, strMailMergeLocation, True)
        ' Verbinden closes the window named strDocName, so the protection lands on whichever
        ' document Word makes active afterwards.
        Verbinden(strDocName)
        DokumentschutzSetzen()
        ' Quit(False) discards unsaved changes, so when no window is wanted, the merged result is
        ' not kept.
        If Not boolVisible Then oApp.Quit(False)
    End Sub

    Public Sub OpenSeriendruckFile(ByVal strSqlParam As String, ByVal strMailMergeLocation As String, ByVal boolVisible As Boolean, _
            ByVal strDocName As String)
        ' OpenFile is always called with True so that Word stays open for the merge; the caller's
        ' flag only decides afterwards whether Word quits.
        OpenFile(strSqlParam, strMailMergeLocation, True)
        Verbinden(strDocName)
        If Not boolVisible Then oApp.Quit(False)
    End Sub

    Public Sub DokumentschutzSetzen()
        ' Only form fields stay editable; NoReset keeps the values already in those fields when
        ' protection is applied.
        oApp.ActiveDocument.Protect(Type:=WdProtectionType.wdAllowOnlyFormFields, NoReset:=True, Password:="")
    End Sub

    ''' <summary>
    ''' Merges the active document into a new document without blank lines, then closes, without
    ''' saving, the window whose name is strDocName. That name must match an open window, or the
    ''' Windows lookup raises.
    ''' </summary>
    Public Sub Verbinden(ByVal strDocName As String)
        With oApp.ActiveDocument.MailMerge
            .Destination = WdMailMergeDestination.wdSendToNewDocument
            .SuppressBlankLines = True
            With .DataSource
                .FirstRecord = 1
                .LastRecord = -16
            End With
            .Execute(Pause:=False)
        End With

        oApp.Windows(strDocName).Activate()
        oApp.ActiveWindow.Close(False)
    End Sub

#Region "OpenFiles"
    ''' <summary>
    ''' Creates the document and runs template macros but neither merges nor saves, leaving Word
    ''' open with the last myboolVisible.
    ''' </summary>
    Public Overloads Sub OpenFile()
        Dim c As File
        Dim MacroArray As New System.Collections.Generic.List(Of String)
        Dim strMacroName As String

        Try
            workingFileName = GetWorkingFile()
            OpenApplication()
            oApp.Documents.Add(Template:=workingFileName, NewTemplate:=False)
            ' Only the first entry of DocumentInformation.Documents is read. Every download ending
            ' in ".dot" is attached in turn, so with several, the last one remains the attached
            ' template.
            For Each c In DocumentInformation.Documents(0).AdditionalDownloads
                If Microsoft.VisualBasic.Right(c.DestinationFileName, 4) = ".dot" Then
                    With oApp.ActiveDocument
                        ' Keeps the attached template from overwriting the document's own styles
                        ' when it is reopened.
                        .UpdateStylesOnOpen = False
                        .AttachedTemplate = c.DestinationFileName
                    End With
                    If (Not String.IsNullOrEmpty(c.ExecuteMacro)) Then
                        MacroArray.Add(c.ExecuteMacro)
                    End If
                End If
            Next

            ' Macros aufrufen 
            For Each strMacroName In MacroArray
                ' Macros run only after all templates are attached, so a macro can use any of
                ' them; a missing macro name raises and ends up in the wrapped exception.
                oApp.Run(strMacroName)
            Next
        Catch ex As Exception
            ' Wraps any failure, keeping the original as the inner exception.
            Throw New SolrivexCommonException("Fehler bei OpenFile!", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Order matters: template, attachments, merge, macros, save, then the optional quit. The
    ''' macros therefore see the merged data source, and the save captures their changes.
    ''' </summary>
    Public Overloads Sub OpenFile(ByVal strSqlParam As String, ByVal strMailMergeLocation As String, ByVal boolVisible As Boolean)
        Dim c As File
        Dim MacroArray As New System.Collections.Generic.List(Of String)
        Dim strMacroName As String

        Try
            workingFileName = GetWorkingFile()
            myboolVisible = boolVisible

            OpenApplication()
            oApp.Documents.Add(Template:=workingFileName, NewTemplate:=False)
            For Each c In DocumentInformation.Documents(0).AdditionalDownloads
                If Microsoft.VisualBasic.Right(c.DestinationFileName, 4) = ".dot" Then
                    With oApp.ActiveDocument
                        .UpdateStylesOnOpen = False
                        .AttachedTemplate = c.DestinationFileName
                    End With
                    If (Not String.IsNullOrEmpty(c.ExecuteMacro)) Then
                        MacroArray.Add(c.ExecuteMacro)
                    End If
                End If
            Next

            ' Nothing also compares equal to "" in Visual Basic, so both empty and missing SQL
            ' skip the merge.
            If strSqlParam <> "" Then
                WordMailMerge(strSqlParam, strMailMergeLocation)
            End If

            ' Macros aufrufen 
            For Each strMacroName In MacroArray
                oApp.Run(strMacroName)
            Next

            ' Saves in both visible and hidden mode, overwriting the working file before Word may
            ' quit.
            oApp.ActiveDocument.SaveAs(workingFileName)
            If Not boolVisible Then
                oApp.Quit(False)
            End If

        Catch ex As Exception
            Throw New SolrivexCommonException("Fehler bei OpenFile!", ex)
        End Try
    End Sub
#End Region

#Region "WordMailMerge"
    ''' <summary>
    ''' Binds the active document to strMailMergeLocation through the Jet OLE DB provider, with
    ''' strSqlParam as the query. The same path is used for Name and for the connection string's
    ''' Data Source. The guard repeats the caller's check, so an empty SQL string does nothing here.
    ''' </summary>
    Private Sub WordMailMerge(ByVal strSqlParam As String, ByVal strMailMergeLocation As String)
        Try
            If strSqlParam <> "" Then
                oApp.ActiveDocument.MailMerge.OpenDataSource(Name:=strMailMergeLocation, ConfirmConversions:=False, ReadOnly:=False, _
                            LinkToSource:=True, AddToRecentFiles:=False, PasswordDocument:="", PasswordTemplate:="", _
                            WritePasswordDocument:="", WritePasswordTemplate:="", Revert:=False, Format:=0, _
                            Connection:="Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" & strMailMergeLocation & ";Mode=Read;Jet OLEDB:Engine Type=5;", _
                            SQLStatement:=strSqlParam, SQLStatement1:="", SubType:=1)
                oApp.ActiveDocument.MailMerge.ViewMailMergeFieldCodes = 9999998
            End If
        Catch ex As Exception
            Throw New SolrivexCommonException("Fehler bei WordMailMerge", ex)
        End Try
    End Sub
#End Region
#Region "ReplaceBookmarks"
    ''' <summary>
    ''' The bookmark count is read once, and bookmarks are visited by index from 1 to that count.
    ''' Names containing "qxtb" anywhere go to the table fill with a header row, and names
    ''' containing "qry" go to the fill without a header. Of the remaining names, those starting
    ''' with "tm" are skipped and all others get a single value. For example, "tmKunde_qxtb" still
    ''' counts as qxtb, because that test comes first.
    ''' </summary>
    Public Sub ReplaceBookmarks(ByVal strDBLocation As String)
        Dim strBookmark As String
        Dim lngAnzahlTextmarken, X As Integer

        ' With Resume Next at L0, each failing statement is reported in a message box and
        ' execution continues with the next one, so one bad bookmark does not stop the loop.
        On Error GoTo L0

        workingFileName = GetWorkingFile()

        OpenApplication()
        ' Forces the window visible regardless of myboolVisible.
        oApp.Visible = True
        oApp.Documents.Add(Template:=workingFileName, NewTemplate:=False)
        lngAnzahlTextmarken = oApp.ActiveDocument.Bookmarks.Count

        For X = 1 To lngAnzahlTextmarken
            strBookmark = oApp.ActiveDocument.Bookmarks(X).Name.ToString
            'associierte Textmarke
            If Not (InStr(strBookmark, "qxtb") = 0) Then
                'qxtb-Kennung innerhalb des Namens
                sfReplace(strBookmark, True, strDBLocation)
            Else
                'Kein Präfix oder Suffix
                If Not (InStr(strBookmark, "qry") = 0) Then
                    'qry-Kennung innerhalb des Namens
                    sfReplace(strBookmark, False, strDBLocation)
                Else
                    If Not Microsoft.VisualBasic.Left(strBookmark, 2) = "tm" Then
                        'einfache Textmarke --> Vorfeldnamen mit Werten ersetzen
                        sfReplaceSimpleBookmark(strBookmark, strDBLocation)
                    End If
                End If
            End If
        Next

        ' Moves the cursor to the start of the document before the save.
        oApp.Selection.HomeKey(Unit:=WdUnits.wdStory)
        oApp.ActiveDocument.SaveAs(workingFileName)

        Dim db As dao.Database
        db = sfOpenDatabase(strDBLocation)

        db.Close()
        Exit Sub
L0:
        MsgBox("Fehler in cmd_wahlkundmachung_Click: " & CStr(Err.Number) & " " & Err.Description & " " & Err.Erl)
        Resume Next


    End Sub
    ''' <summary>
    ''' The caller owns the returned Database and must close it; the database is opened in the
    ''' engine's first workspace.
    ''' </summary>
    Private Function sfOpenDatabase(ByVal strDBLocation As String) As Database
        Dim db As Database
        Dim defaultWorkspace As Workspace

        DBEngine = Nothing
        DBEngine = New DBEngineClass

        With DBEngine
            defaultWorkspace = .Workspaces(0)
            db = defaultWorkspace.OpenDatabase(strDBLocation)
        End With

        sfOpenDatabase = db
    End Function
    ' Textmarken, die per ersetzungsregel ersetzt werden sollen
    Private Sub sfReplace(ByVal strBookmark As String, ByVal boolQXTB As Boolean, ByVal strDBLocation As String)
        Dim db As dao.Database
        Dim rs As dao.Recordset
        Dim rs_abfrage As dao.Recordset
        Dim qdef As dao.QueryDef
        Dim strFeld As String
        Dim strAbfrage As String

        Dim X, Y, intIndexZeilen, intCountFelder, intSpaltenMax, intZeilenMax, intAnzahlDatensaetze, intAnzahlFelder As Integer

        ' Any error jumps to L0, which shows it, closes the database and ends the sub.
        On Error GoTo L0
        ' Tests the selection where the previous step left it, before jumping to the bookmark. If
        ' that spot is in a table, the whole table is selected and deleted, then the cursor
        ' returns to the bookmark.
        If oApp.Selection.Information(WdInformation.wdWithInTable) Then
            oApp.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:=strBookmark)
            oApp.Selection.Tables(1).Select()
            oApp.Selection.Delete(Unit:=WdUnits.wdCharacter, Count:=1)
            oApp.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:=strBookmark)
        End If

        db = sfOpenDatabase(strDBLocation)

        ' The lookup row is keyed by bookmark name; single quotes are doubled so a quote in the
        ' name cannot end the SQL literal.
        rs_abfrage = db.OpenRecordset("SELECT * FROM tbl_textmarken_ersetzung WHERE textmarke='" & Replace(strBookmark, "'", "''") & "';")
        If rs_abfrage.EOF = False Then
            strAbfrage = rs_abfrage.Fields("abfrage").Value.ToString

            ' The "abfrage" column names a saved query whose recordset supplies the table
            ' contents.
            qdef = db.QueryDefs(rs_abfrage.Fields("abfrage"))
            rs = qdef.OpenRecordset()
            qdef.Close()
            rs_abfrage.Close()

            ' An empty result leaves the table unfilled, without a message.
            If Not rs.EOF Then
                ' Interner Index der Textmarke
                oApp.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:=strBookmark)

                If oApp.Selection.Information(WdInformation.wdWithInTable) = True Then
                    intIndexZeilen = 1
                    intSpaltenMax = 1
                    intZeilenMax = 1

                    oApp.Selection.Tables(1).Select()
                    intSpaltenMax = oApp.Selection.Tables(1).Columns.Count
                    intZeilenMax = oApp.Selection.Tables(1).Rows.Count

                    oApp.Selection.Delete(Unit:=WdUnits.wdCharacter, Count:=1)
                    oApp.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:=strBookmark)

                    ' DAO's RecordCount counts only visited records until the last one is reached,
                    ' so the cursor goes to the end and back first.
                    rs.MoveLast()
                    intAnzahlDatensaetze = rs.RecordCount
                    rs.MoveFirst()

                    ' Rowindex bestimmen 
                    oApp.Selection.Tables(1).Cell(2, 1).Select()

                    ' Anzahl der Rowindizes, mit der Kopfzeile bei qxtb
                    For Y = intZeilenMax + 1 To intAnzahlDatensaetze + If(boolQXTB, 1, 0)
                        ' Adds rows until there is one per record, plus one for the header row in
                        ' qxtb mode. Example: a 2-row table, 5 records and qxtb give Y from 3 to
                        ' 6, so 4 inserts make 6 rows. A table that already has enough rows is
                        ' left as is.
                        oApp.Selection.InsertRows(1)
                    Next
                    Y = 1
                    intAnzahlFelder = rs.Fields.Count
                    oApp.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:=strBookmark)
                    ' Adds columns until there is one per field: a 1-column table and 4 fields
                    ' give 3 inserts.
                    For Y = intSpaltenMax + 1 To intAnzahlFelder
                        oApp.Selection.Tables(1).Cell(1, 2).Select()
                        oApp.Selection.SelectColumn()
                        oApp.Selection.InsertColumns()
                    Next
                    intCountFelder = 1
                    oApp.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:=strBookmark)

                    'Kopfzeile
                    If boolQXTB Then
                        ' The header row holds the field names, and data starts in row 2; without
                        ' qxtb, data starts in row 1.
                        For X = 0 To rs.Fields.Count - 1

                            oApp.Selection.Tables(1).Cell(intIndexZeilen, intCountFelder).Select()
                            oApp.Selection.Text = rs.Fields(X).Name
                            intCountFelder += 1
                        Next
                        intIndexZeilen += 1
                        intCountFelder = 1
                    End If


                    ' Iteration über Datensätze der Tabelle 
                    Do Until rs.EOF = True
                        For X = 0 To rs.Fields.Count - 1
                            oApp.Selection.Tables(1).Cell(intIndexZeilen, intCountFelder).Select()
                            ' Values that CheckIfValueFilled rejects are written as empty cells.
                            If CheckValue.CheckIfValueFilled(rs.Fields(X).Value.ToString) Then
                                strFeld = rs.Fields(X).Value.ToString
                            Else
                                strFeld = ""
                            End If
                            oApp.Selection.Text = strFeld
                            intCountFelder += 1
                        Next
                        intCountFelder = 1
                        intIndexZeilen += 1
                        rs.MoveNext()
                    Loop
                    rs.Close()

                Else
                    'Textmarke außerhalb einer Tabelle --> Fehlermeldung 
                    MsgBox("Dokument fehlerhaft! Markierung befindet sich in keiner Tabelle!", MsgBoxStyle.Critical, gc_WINDOW_HEADER)
                End If
            End If
        Else
            MsgBox("Für die Textmarke '" & strBookmark & "'konnte keine Ersetzung gefunden werden!", MsgBoxStyle.Critical, gc_WINDOW_HEADER)
        End If

        db.Close()
        Exit Sub

L0:
        MsgBox("Fehler in cmd_wahlkundmachung_Click: " & CStr(Err.Number) & " " & Err.Description & " " & Err.Erl)
        If db IsNot Nothing Then db.Close()
    End Sub

    ' Textmarken, in denen nur einfache Felder ersetzt werden 
    Private Sub sfReplaceSimpleBookmark(ByVal strBookmark As String, ByVal strDBLocation As String)
        Dim db As dao.Database
        Dim rs As dao.Recordset
        Dim rs_feld As dao.Recordset
        Dim strFeldInhalt As String
        Dim strSQL As String


        On Error GoTo L0

        db = sfOpenDatabase(strDBLocation)

        rs_feld = db.OpenRecordset("SELECT * FROM tbl_textmarken_ersetzung WHERE textmarke='" & Replace(strBookmark, "'", "''") & "';")

        If rs_feld.EOF = False Then

            oApp.Selection.GoTo(What:=WdGoToItem.wdGoToBookmark, Name:=strBookmark)
            strSQL = "SELECT DISTINCTROW "
            strSQL &= rs_feld.Fields("feld").Value.ToString & " FROM " & rs_feld.Fields("tabelle").Value.ToString
            strSQL = strSQL & IIf(CheckValue.CheckIfValueFilled(rs_feld.Fields("bedingung").Value.ToString), " WHERE " & _
                                  rs_feld.Fields("bedingung").Value.ToString, ";")

            rs = db.OpenRecordset(strSQL)
            strFeldInhalt = ""

            If Not rs.EOF = True Then
                ' Only the first field of the first row is used; an empty result leaves the
                ' bookmark as it was.
                strFeldInhalt = rs.Fields(0).Value.ToString

                ' Ergebnis einsetzen 

                oApp.Selection.TypeText(Text:=strFeldInhalt)
                ' Selects back over the typed text, e.g. 6 characters for "Muster", so that the
                ' bookmark re-added under the same name spans the inserted value.
                oApp.Selection.MoveLeft(Unit:=WdUnits.wdCharacter, Count:=Len(strFeldInhalt), Extend:=WdMovementType.wdExtend)
                With oApp.ActiveDocument.Bookmarks
                    .Add(Range:=oApp.Selection.Range, Name:=strBookmark)
                    .DefaultSorting = WdBookmarkSortBy.wdSortByName
                    .ShowHidden = False
                End With
            End If
        Else
            MsgBox("Für die Textmarke '" & strBookmark & "'konnte keine Ersetzung gefunden werden!", MsgBoxStyle.Critical, gc_WINDOW_HEADER)
        End If

        db.Close()
        Exit Sub
L0:
        MsgBox("Fehler in cmd_wahlkundmachung_Click: " & CStr(Err.Number) & " " & Err.Description & " " & Err.Erl)
        If db IsNot Nothing Then db.Close()

    End Sub
#End Region

End Class
