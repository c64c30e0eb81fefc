Imports System.Windows.Forms
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Files, databases, console output and message boxes of a test's own.</summary>
Public NotInheritable Class Fixture
    Implements IDisposable

    ''' <summary>
    ''' A GUID-named temp folder per instance keeps tests from sharing files; Dispose removes it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "sfoffice-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Function Write(name As String, text As String) As String
        Dim file = Path.Combine(Folder, name)
        System.IO.File.WriteAllText(file, text)
        Return file
    End Function

    Public Function Read(name As String) As String
        Return System.IO.File.ReadAllText(Path.Combine(Folder, name))
    End Function

    ''' <summary>Makes an SQLite database (what the DAO stand-in reads) and runs the statements.</summary>
    Public Function Database(name As String, ParamArray sql() As String) As String
        Dim file = Path.Combine(Folder, name)
        ' SQLite creates the file on first open, so the returned path works as a fresh database;
        ' the statements run in order on one connection.
        Using connection As New SqliteConnection("Data Source=" & file & ";Version=3")
            connection.Open()
            For Each statement In sql
                Using command As New SqliteCommand(statement, connection)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return file
    End Function

    Public Function Query(file As String, sql As String) As String
        Using connection As New SqliteConnection("Data Source=" & file & ";Version=3")
            connection.Open()
            Using command As New SqliteCommand(sql, connection)
                ' ExecuteScalar yields the first column of the first row; Convert.ToString turns a
                ' missing row or NULL into an empty string.
                Return Convert.ToString(command.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>A document to work on: Documents(0) is the working file, then the additional downloads.</summary>
    Public Function Document(workingFile As String, ParamArray additional() As SmartFilesCommon.File) As SmartFilesCommon.DocumentInformation
        ' The working file becomes Documents(0) with the fixture folder as its third constructor
        ' argument; the extra files are attached to it in the order given.
        Dim main As New SmartFilesCommon.File(workingFile, "", Folder)
        main.DestinationFileName = workingFile
        For Each f In additional
            main.AdditionalDownloads.Add(f)
        Next
        Return New SmartFilesCommon.DocumentInformation(New SmartFilesCommon.InputFile(), New List(Of SmartFilesCommon.File) From {main})
    End Function

    ''' <summary>Runs the action with the console captured; message boxes are closed and their captions kept.</summary>
    Public Shared Function Run(action As Action, Optional boxes As List(Of String) = Nothing) As String
        Dim output As New StringWriter()
        Dim before = Console.Out
        ' A WinForms timer only ticks while messages are pumped, which a modal message box inside
        ' the action does; each tick then closes every open form and records its caption if a list
        ' was passed.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' ToList copies the collection first because closing a form
                                   ' changes Application.OpenForms.
                                   For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If boxes IsNot Nothing Then boxes.Add(form.Text)
                                       form.Close()
                                   Next
                               End Sub
        timer.Start()
        Console.SetOut(output)
        Try
            action()
        Finally
            ' Done in Finally so that a throwing action still restores the console and stops the
            ' timer for later tests.
            Console.SetOut(before)
            timer.Stop()
        End Try
        Return output.ToString()
    End Function

    ''' <summary>The Office application that a part's Methods drives.</summary>
    Public Shared Function App(methods As Object) As Object
        ' Throws NullReferenceException when the type has no private instance field of that name.
        Return methods.GetType().GetField("_oApp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(methods)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' A file still held open makes deletion fail; that is ignored, leaving the folder
            ' behind rather than failing the test.
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
