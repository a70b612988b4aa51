''' <summary>
''' The tool's settings. The tag map it edits is the one of obroLor's current event: obroLor keeps
''' TagMap.txt in its event folder, and that folder is the EventFolder line (Key,Value) of
''' %ProgramData%\obroLor\Settings.txt. A missing file or line leaves TagMapFolder as it was.
''' </summary>
Public Class mSettings
    Inherits mBase

    Private Const ApplicationName As String = "obroLor"
    Private MyData As vmMainWindow

    Public Sub New(DF As vmMainWindow)
        MyData = DF
        LoadSettings()
    End Sub

    Public Sub LoadSettings()
        Try
            Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "Settings.txt"
            Dim objReader As New System.IO.StreamReader(sFile, System.Text.Encoding.UTF8)
            Dim sLine As String
            Do
                sLine = objReader.ReadLine()
                ' Same reading as obroLor: comment lines (' or /) and blank lines are skipped, and
                ' only the second comma-separated piece is the value.
                If Mid(sLine, 1, 1) <> "'" And Mid(sLine, 1, 1) <> "/" And Trim(Mid(sLine, 1, 1)) <> "" Then
                    Dim Splits As String() = sLine.Split(",")
                    If Splits(0) = "EventFolder" Then
                        MyData.TagMapFolder = Trim(Splits(1))
                    End If
                End If
            Loop Until sLine Is Nothing
            objReader.Close()
        Catch ex As Exception

        End Try
    End Sub

End Class
