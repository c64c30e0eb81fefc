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

        Dim lngIndex As Integer

        'Tabellendefinitionen abarbeiten
        ' Index 0 und 1 sind MSysObjects und MSysACEs
        ' beide mit negativen Attributes
        '----------------------------------------------------------------------------
        Dim strDatabaseName As String

        Dim tdf As dao.TableDef
        Dim strOldFolder As String
        Dim strChar As String

        strChar = ""

        For lngIndex = 2 To dbs.TableDefs.Count - 1
            If dbs.TableDefs(lngIndex).Connect <> "" Then
                strAccessDatabase = dbs.TableDefs(lngIndex).Connect
                strMDBFilePath = Right(strAccessDatabase, Len(strAccessDatabase) - InStr(1, strAccessDatabase, ":") + 2)
                Exit For
            End If
        Next

        strDatabaseName = dbs.Name
        lngIndex = Len(strDatabaseName)

        'Programm-Root Verzeichnis ermitteln
        '----------------------------------------------------------------------------
        While strChar <> "\"
            lngIndex = lngIndex - 1
            strChar = Mid(strDatabaseName, lngIndex, 1)
        End While

        strAccessDatabase = Left(strDatabaseName, lngIndex)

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
                        strOldFolder = Right(strCSVFilePath, Len(strCSVFilePath) _
                                            - InStr(1, strCSVFilePath, ":") + 2)
                        strOldFolder = strOldFolder + "\"

                        ' The +1 cancels the backslash added to strOldFolder, so for a Connect of 20
                        ' characters and strOldFolder "C:\old\" the Left(20 - 7 + 1) call keeps
                        ' "Text;DATABASE=" and the new folder follows it.
                        tdf.Connect = Left(tdf.Connect, Len(tdf.Connect) - Len(strOldFolder) + 1) + strAccessDatabase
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
