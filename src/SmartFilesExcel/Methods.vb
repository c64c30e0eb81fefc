''' <summary>
''' Automates Excel through late-bound COM: OpenApplication starts a visible instance in oApp, which
''' both open methods then use without another null check. OpenUTF8File imports a
''' semicolon-delimited text file, saves it under a new name, closes it and reopens the saved copy.
''' </summary>
Public Class Methods
    Inherits SmartFilesCommon.Base

    Dim workingFileName As String
    Dim inputDataSourceFile As String
    Dim WithEvents oApp As Object

    Public Overrides Sub OpenApplication()
        oApp = CreateObject("Excel.Application")
        If oApp Is Nothing Then
            Console.WriteLine("ERROR: EXCEL couldn't be started!")
            Environment.ExitCode = 0
            Exit Sub
        End If
        oApp.Visible = True
    End Sub

    Public Sub OpenFile()
        OpenApplication()

        workingFileName = GetWorkingFile()

        oApp.Workbooks.Open(Filename:=workingFileName)

        oApp = Nothing
    End Sub

    Public Sub OpenUTF8File(saveAsFilename As String, workingFile As String)
        workingFileName = workingFile

        OpenApplication()

        ' Only the Other flag is on, so semicolons alone split columns.
        oApp.Workbooks.OpenText( _
            Filename:=workingFileName, _
            Origin:=-535, _
            StartRow:=1, _
            DataType:=1, _
            TextQualifier:=1, _
            ConsecutiveDelimiter:=False, _
            TAB:=False, _
            Semicolon:=False, _
            Comma:=False, _
            Space:=False, _
            Other:=True, _
            OtherChar:=";", _
            TrailingMinusNumbers:=True)

        ' Alerts are off so SaveAs does not stop on a prompt, such as an existing target file.
        oApp.Application.DisplayAlerts = False

        oApp.ActiveWorkbook.SaveAs( _
            Filename:=saveAsFilename, _
            FileFormat:=-4143, _
            CreateBackup:=False)

        oApp.Application.DisplayAlerts = True

        ' False closes the imported window without saving it again.
        oApp.ActiveWindow.Close(False)

        oApp.Workbooks.Open(Filename:=saveAsFilename, Origin:=2)
    End Sub


End Class
