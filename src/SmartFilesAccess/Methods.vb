Public Class Methods
    Public Sub SetzePfade(ByVal strCSVFileName As String, ByVal strMDBFileName As String)
        '----------------------------------------------------------------------------
        'Modul           : SetzePfade
        'Funktion        : Ersetzt Dateipfad zu den CSV-Textdateien in SmartFiles.mdb
        '                  durch Unterverzeichnis data des Programm-Root- Verzeichnisses
        ' Parameter      : strCSVFileName: Name der CSV-Datei; strMDBFileName: Name der
        '                                  MDB-Datei, auf die die vorhandenen Tabellen
        '                                  verlinkt werden    
        '----------------------------------------------------------------------------
        ' Any error quits Access and goes on to the caller.
        On Error GoTo L0

        Dim strAccessDatabase As String
        Dim strCSVFilePath As String
        Dim strMDBFilePath As String

        'Zeiger auf aktuelle Datenbank initialisieren           
        Dim objAccess As Object
        objAccess = CreateObject("Access.Application")
        objAccess.OpenCurrentDatabase(strMDBFileName)
        Dim dbs As dao.Database
        dbs = objAccess.CurrentDb

        Dim lngDatabase As Integer

        'Tabellendefinitionen abarbeiten
        ' Index 0 und 1 sind MSysObjects und MSysACEs
        ' beide mit negativen Attributes
        '----------------------------------------------------------------------------
        Dim strTableName As String

        Dim tdf As dao.TableDef
        Dim ch As String
        Dim ch2 As String

        ch2 = ""

        For lngDatabase = 2 To dbs.TableDefs.Count - 1
            If dbs.TableDefs(lngDatabase).Connect <> "" Then
                strAccessDatabase = dbs.TableDefs(lngDatabase).Connect
                strMDBFilePath = Right(strAccessDatabase, Len(strAccessDatabase) - InStr(1, strAccessDatabase, ":") + 2)
                Exit For
            End If
        Next

        strTableName = dbs.Name
        lngDatabase = Len(strTableName)

        'Programm-Root Verzeichnis ermitteln
        '----------------------------------------------------------------------------
        While ch2 <> "\"
            lngDatabase = lngDatabase - 1
            ch2 = Mid(strTableName, lngDatabase, 1)
        End While

        strAccessDatabase = Left(strTableName, lngDatabase)

        'CSV Dateipfade ersetzen
        '----------------------------------------------------------------------------
        dbs = objAccess.CurrentDb

        For Each tdf In dbs.TableDefs
            If (tdf.Attributes And dao.TableDefAttributeEnum.dbSystemObject) = 0 Then
                ' Only linked tables whose source name matches exactly are relinked.
                If (tdf.Attributes And dao.TableDefAttributeEnum.dbAttachedTable) Then
                    If tdf.SourceTableName = strCSVFileName Then
                        'Alten Tabellen-Link durch Programm-Root-Verzeichnis\data\*.csv ersetzen
                        strCSVFilePath = tdf.Connect
                        ' Takes the path from one character before the first colon, e.g.
                        ' "Text;DATABASE=C:\old" gives "C:\old".
                        ch = Right(strCSVFilePath, Len(strCSVFilePath) _
                                            - InStr(1, strCSVFilePath, ":") + 2)
                        ch = ch + "\"

                        ' The +1 cancels the backslash added to ch, so for a Connect of 20
                        ' characters and ch "C:\old\" the Left(20 - 7 + 1) call keeps
                        ' "Text;DATABASE=" and the new folder follows it.
                        tdf.Connect = Left(tdf.Connect, Len(tdf.Connect) - Len(ch) + 1) + strAccessDatabase
                        tdf.RefreshLink()
                    End If
                End If
            End If
        Next tdf
        objAccess.CurrentDb.Close()
        objAccess.Quit()
        Exit Sub

L0:
        Dim errorToThrow As Exception = Err.GetException()
        If objAccess IsNot Nothing Then objAccess.Quit()
        Throw errorToThrow
    End Sub

End Class
