' Imports participant lists from spreadsheets, semicolon-delimited text and an XML format into the
' event held by MyDF, and appends raw tag lines to the event's tag file. The Type flags choose the
' mode. DoOpenFileExecute lets the user pick a file and fills a short preview, and DoImportExecute
' runs the matching import. Contestant imports run on a BackgroundWorker whose DoWork handler
' sends every change to the shared contestant and distance lists through the main form's
' dispatcher, and reports progress and messages back as negative progress codes that
' CSV_ProgressChanged decodes. When a worker ends, CSV_Completed rebuilds the distance, category
' and affiliation lists, recounts contestants per distance, saves and posts a summary, while the
' tag import runs synchronously and reloads the event data.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports System.Xml


Partial Public Class vmImport
    Inherits mBase


#Region "Properties"
    ''' <summary>
    ''' The main window model every import reads and writes: it supplies resource strings, the
    ''' contestant and distance lists, settings, the tag map and the form whose dispatcher runs
    ''' worker-thread changes. Only the constructor sets it, so every method here relies on it being
    ''' non-Nothing.
    ''' </summary>
    Public Property MyDF As vmMainWindow
    Public Event CloseMe()

    ''' <summary>
    ''' Set by DoOpenFileExecute. Every preview and import opens the file again from this path
    ''' rather than keeping a stream open, so changing it between preview and import makes the
    ''' import read the new file.
    ''' </summary>
    Public Property Filename As String
        Get
            Return _Filename
        End Get
        Set(value As String)
            _Filename = value
            OnPropertyChanged("Filename")
        End Set
    End Property

    ''' <summary>
    ''' The four Type flags act as the import mode, but their setters never clear one another, so
    ''' several can be True at once. DoImportExecute then takes the first True flag in the order
    ''' spreadsheet, CSV, XML, tag, and DoOpenFileExecute checks the same order but falls back to
    ''' tag. Turning a contestant flag on shows the contestant preview and hides the tag preview.
    ''' </summary>
    Public Property TypeContestantExcel As Boolean
        Get
            Return _TypeContestantExcel
        End Get
        Set(value As Boolean)

            _TypeContestantExcel = value
            OnPropertyChanged("TypeContestantExcel")
            If value = True Then
                TagListVisbile = Visibility.Hidden
                ContestantListVisbile = Visibility.Visible
            End If
        End Set
    End Property
    Public Property TypeContestantCSV As Boolean
        Get
            Return _TypeContestantCSV
        End Get
        Set(value As Boolean)

            _TypeContestantCSV = value
            OnPropertyChanged("TypeContestantCSV")
            If value = True Then
                TagListVisbile = Visibility.Hidden
                ContestantListVisbile = Visibility.Visible
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other contestant flags, this setter leaves both preview visibilities alone, so
    ''' they keep whatever the previously chosen mode set.
    ''' </summary>
    Public Property TypeContestantXML As Boolean
        Get
            Return _TypeContestantXML
        End Get
        Set(value As Boolean)

            _TypeContestantXML = value
            OnPropertyChanged("TypeContestantXML")
        End Set
    End Property
    ''' <summary>
    ''' Turning tag mode on swaps the previews the other way. Setting any flag to False changes no
    ''' visibility, so the previews follow only the flag most recently turned on.
    ''' </summary>
    Public Property TypeTAG As Boolean
        Get
            Return _TypeTAG
        End Get
        Set(value As Boolean)

            _TypeTAG = value
            OnPropertyChanged("TypeTAG")
            If value = True Then
                TagListVisbile = Visibility.Visible
                ContestantListVisbile = Visibility.Hidden
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filled only by LoadPreviewTAG. ImportTagFile reads the file again and does not use this
    ''' list.
    ''' </summary>
    Public Property TagsList As ObservableCollection(Of mBaseTag)
        Get
            Return _TagsList
        End Get
        Set(value As ObservableCollection(Of mBaseTag))
            _TagsList = value
            OnPropertyChanged("TagsList")
        End Set
    End Property

    ''' <summary>
    ''' Holds the preview rows from the Load* methods. Excel_DoWork also appends each newly added
    ''' contestant here through the dispatcher, so after a spreadsheet import the list holds the
    ''' preview rows plus the new ones.
    ''' </summary>
    Public Property ContestantList As ObservableCollection(Of mContestantObject)
        Get
            Return _ContestantList
        End Get
        Set(value As ObservableCollection(Of mContestantObject))
            _ContestantList = value
            OnPropertyChanged("ContestantList")
        End Set
    End Property

    ''' <summary>
    ''' This visibility pair is switched only by the Type setters. The defaults in the private
    ''' fields match the initial spreadsheet mode.
    ''' </summary>
    Public Property ContestantListVisbile As Visibility
        Get
            Return _ContestantListVisbile
        End Get
        Set(value As Visibility)
            _ContestantListVisbile = value
            OnPropertyChanged("ContestantListVisbile")
        End Set
    End Property

    Public Property TagListVisbile As Visibility
        Get
            Return _TagListVisbile
        End Get
        Set(value As Visibility)
            _TagListVisbile = value
            OnPropertyChanged("TagListVisbile")
        End Set
    End Property

    ''' <summary>
    ''' Each preview method sets this to 2 after loading. The setter also works out ShowCheckPoint
    ''' from TypeTAG at that moment, so the checkpoint-name field appears only when a tab change
    ''' happens while tag mode is on.
    ''' </summary>
    Public Property SelectedTab As Integer
        Get
            Return _SelectedTab
        End Get
        Set(value As Integer)
            _SelectedTab = value
            OnPropertyChanged("SelectedTab")
            If TypeTAG Then
                ShowCheckPoint = Visibility.Visible
            Else
                ShowCheckPoint = Visibility.Collapsed
            End If
        End Set
    End Property


    ''' <summary>
    ''' Newest-first log of the current run. DoImportExecute clears it, every entry is inserted at
    ''' index 0, and CSV_Completed scans it for error states to choose its final message.
    ''' </summary>
    Public Property ImportMessages As ObservableCollection(Of mInfoMessage)
        Get
            Return _ImportMessages
        End Get
        Set(value As ObservableCollection(Of mInfoMessage))
            _ImportMessages = value
            OnPropertyChanged("ImportMessages")
        End Set
    End Property

    ''' <summary>
    ''' The progress total, set from code -98: the line count for CSV and the row count for
    ''' spreadsheets. The XML worker never sends -98, so on that path it keeps its earlier value.
    ''' </summary>
    Public Property NoRecords As Integer
        Get
            Return _NoRecords
        End Get
        Set(value As Integer)
            _NoRecords = value
            OnPropertyChanged("NoRecords")
        End Set
    End Property
    ''' <summary>
    ''' Running count set from code -99. CSV_Completed reads it for the summary and then sets it
    ''' equal to NoRecords.
    ''' </summary>
    Public Property CurrRecord As Integer
        Get
            Return _CurrRecord
        End Get
        Set(value As Integer)
            _CurrRecord = value
            OnPropertyChanged("CurrRecord")
        End Set
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Clears the log and starts at most one import, chosen by the first True flag. The
    ''' spreadsheet, CSV and XML imports return at once and finish on a BackgroundWorker, while the
    ''' tag import finishes before this method returns.
    ''' </summary>
    Public Sub DoImportExecute()
        ImportMessages.Clear()
        If TypeContestantExcel Then
            ImportContestantsExcel()
            Exit Sub
        End If
        If TypeContestantCSV Then
            ImportContestantsCSV()
            Exit Sub
        End If
        If TypeContestantXML Then
            ImportContestantsWWXML()
            Exit Sub
        End If
        If TypeTAG Then
            ImportTagFile()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' The dialog's result is never checked. File.Exists covers a cancel, because a cancelled
    ''' dialog leaves FileName empty and no file exists at an empty path. Filename is replaced and
    ''' the preview loaded only when a real file was chosen.
    ''' </summary>
    Public Sub DoOpenFileExecute()
        Dim ofd As New Microsoft.Win32.OpenFileDialog
        If TypeContestantExcel Then
            ofd.Filter = MyDF.GetResource("filterExcel", "")
            ofd.ShowDialog()
            If File.Exists(ofd.FileName) Then
                Filename = ofd.FileName
                LoadPreviewXLS()
            End If
            Exit Sub
        ElseIf TypeContestantCSV Then
            ofd.Filter = MyDF.GetResource("filterCSV", "")
            ofd.ShowDialog()
            If File.Exists(ofd.FileName) Then
                Filename = ofd.FileName
                LoadPreviewCSV()
            End If
            Exit Sub
        ElseIf TypeContestantXML Then
            ofd.Filter = MyDF.GetResource("filterWegWed", "")
            ofd.ShowDialog()
            If File.Exists(ofd.FileName) Then
                Filename = ofd.FileName
                LoadPreviewWWXML()
            End If
        Else
            'tag file
            ofd.Filter = MyDF.GetResource("filterTAG", "")
            ofd.ShowDialog()
            If File.Exists(ofd.FileName) Then
                Filename = ofd.FileName
                LoadPreviewTAG()
            End If
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Adds one mBaseTag per trimmed line whose first character is not a quote, a slash or a blank,
    ''' until the line budget runs out. A line the mBaseTag constructor rejects is skipped silently.
    ''' A read error just ends the preview with whatever was already added.
    ''' </summary>
    Private Sub LoadPreviewTAG()
        TagsList.Clear()
        Try
            Dim csSR As New StreamReader(Filename)
            Dim sLine As String
            Dim NoLines As Integer = 50   'Only first 50 lines
            Do
                sLine = csSR.ReadLine
                If Mid(sLine, 1, 1) <> "'" And Mid(sLine, 1, 1) <> "/" And Trim(Mid(sLine, 1, 1)) <> "" Then
                    Try
                        TagsList.Add(New mBaseTag(Trim(sLine)))
                    Catch ex As Exception
                    End Try
                End If
                ' Every line read, skipped or not, spends one unit of the budget. The budget
                ' starts at 50 and the loop exits once it drops below zero, which happens after
                ' the 51st line.
                NoLines -= 1
                If NoLines < 0 Then Exit Do
            Loop While sLine IsNot Nothing
            csSR.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Splits each usable line on semicolons using the column layout shared with CSV_DoWork: 0 bib,
    ''' 2 first, 3 middle, 4 last, 5 distance, 6 affiliation, 7 category, 8 phone, 9 email. Here
    ''' every value passes through RemoveCrap, whereas CSV_DoWork takes names and bib as they are.
    ''' </summary>
    Private Sub LoadPreviewCSV()
        ContestantList.Clear()
        Try
            Dim csSR As New StreamReader(Filename, System.Text.Encoding.UTF8)
            Dim sLine As String
            Dim NoLines As Integer = 50   'Only first 50 lines
            Do
                sLine = csSR.ReadLine
                If Mid(sLine, 1, 1) <> "'" And Mid(sLine, 1, 1) <> "/" And Trim(Mid(sLine, 1, 1)) <> "" Then
                    Try
                        Dim Sp() As String = sLine.Split(";"c)
                        Dim csCont As New mContestantObject(MyDF)
                        Try
                            ' A line whose first field is not numeric, such as a header row, fills
                            ' no name fields. It gets one unit of the line budget back, so it does
                            ' not count toward the preview.
                            If IsNumeric(Sp(0)) Then
                                csCont.BibNumber = RemoveCrap(Sp(0))
                                csCont.FirstName = RemoveCrap(Sp(2))
                                csCont.MiddelName = RemoveCrap(Sp(3))
                                csCont.LastName = RemoveCrap(Sp(4))
                                csCont.Distance = RemoveCrap(Sp(5))
                                csCont.Affiliation = RemoveCrap(Sp(6))
                                csCont.Categorie = RemoveCrap(Sp(7))
                            Else
                                NoLines += 1
                            End If
                        Catch ex As Exception
                        End Try
                        ' Phone and email are optional. A line with fewer than ten fields throws
                        ' on the index and keeps the fields already read above.
                        Try
                            csCont.Email = RemoveCrap(Sp(9).ToString)
                            csCont.Phone = RemoveCrap(Sp(8).ToString)
                        Catch ex As Exception

                        End Try
                        ' Only contestants whose bib ended above zero are shown.
                        ' HasDistanceChanged is reset after the Distance assignment, as on every
                        ' path here before a contestant is stored.
                        If csCont.BibNumber > 0 Then
                            csCont.HasDistanceChanged = False
                            ContestantList.Add(csCont)
                        End If

                    Catch ex As Exception

                    End Try
                End If
                NoLines -= 1
                If NoLines < 0 Then Exit Do
            Loop While sLine IsNot Nothing
            csSR.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Switches to the preview tab even when reading failed and the error was shown.
        SelectedTab = 2
    End Sub
    ''' <summary>
    ''' Opens the first sheet through OLE DB and shows contestants from its first five data rows,
    ''' using the same column layout as the CSV preview. HDR=YES makes the first sheet row the
    ''' column names, so data starts on the second row.
    ''' </summary>
    Private Sub LoadPreviewXLS()
        Dim sConnString As String
        ' Chooses the provider properties from the last five characters, in lower case. For a name
        ' like a.xlsx, Len is 6 and Mid from position 2 returns .xlsx. Any other ending, including
        ' .xls, gets the older format properties.
        If Mid(Filename, Len(Filename) - 4).ToLower = ".xlsx" Then
            sConnString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Filename & ";Extended Properties=""Excel 12.0 Xml;HDR=YES;IMEX=1"""
        Else
            sConnString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Filename & ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1"""
        End If
        ' GetExcelSheetNames retries with the Jet provider on its own connection but cannot hand
        ' the working string back. That is why the same fallback is repeated below for the data
        ' connection.
        Dim ss() As String = GetExcelSheetNames(sConnString)
        If ss Is Nothing Then
            MsgBox("Excel doesn't contain a sheet")
            Exit Sub
        End If

        Dim conx As New OleDbConnection(sConnString)
        Try
            conx.Open()
        Catch ex As Exception

        End Try
        ' If the first provider string could not open the file, the code retries with the Jet
        ' provider and the older format properties.
        If conx.State <> ConnectionState.Open Then
            sConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Filename & ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1"""
            conx = New OleDbConnection(sConnString)
            Try
                conx.Open()
            Catch ex As Exception

            End Try
        End If

        If conx.State = ConnectionState.Open Then
            Try
                ' Only the first table name from the schema is queried. The brackets keep names
                ' that contain spaces valid in the SQL text.
                Dim cmd As New OleDbCommand("SELECT * FROM [" & ss(0) & "]", conx)
                Dim da As New OleDbDataAdapter
                da.SelectCommand = cmd
                Dim DataSet1 As New DataSet
                da.Fill(DataSet1, "Deelnemers")

                Dim TempRecnum As Integer
                TempRecnum = 0

                ContestantList.Clear()
                For Each dr As DataRow In DataSet1.Tables(0).Rows
                    Dim csCont As New mContestantObject(MyDF)
                    ' Rows after the fifth are still looped over but ignored. A row that fails
                    ' conversion or has no bib above zero is dropped without a message, and it
                    ' still counts toward the five.
                    If TempRecnum < 5 Then
                        Try
                            '   get values that should be there
                            csCont.BibNumber = RemoveCrap(dr.Item(0).ToString)
                            csCont.FirstName = RemoveCrap(dr.Item(2).ToString)
                            csCont.MiddelName = RemoveCrap(dr.Item(3).ToString)
                            csCont.LastName = RemoveCrap(dr.Item(4).ToString)
                            csCont.Distance = RemoveCrap(dr.Item(5).ToString)
                            csCont.Affiliation = RemoveCrap(dr.Item(6).ToString)
                            csCont.Categorie = RemoveCrap(dr.Item(7).ToString)
                            Try
                                csCont.Email = RemoveCrap(dr.Item(9).ToString)
                                csCont.Phone = RemoveCrap(dr.Item(8).ToString)
                            Catch ex As Exception

                            End Try


                            If csCont.BibNumber > 0 Then
                                csCont.HasDistanceChanged = False
                                ContestantList.Add(csCont)
                            End If

                        Catch ex As Exception

                        End Try
                    End If
                    TempRecnum += 1
                Next

                Try
                    '  Clean Up

                    conx.Close()
                    conx.Dispose()

                    DataSet1.Dispose()
                    da.Dispose()

                Catch ex As Exception

                End Try

            Catch ex As Exception

            End Try

            SelectedTab = 2


        Else
            MsgBox("Unable to open the connection file may be in use or corrupt")
            Exit Sub
        End If
    End Sub

    Private Sub LoadPreviewWWXML()
        ContestantList.Clear()

        Dim RecNum As Integer = 0

        If File.Exists(Filename) Then

            Try
                Dim csXR As Xml.XmlTextReader = New Xml.XmlTextReader(Filename)
                ' With no resolver, external DTDs and entities referenced by the file are not
                ' fetched.
                csXR.XmlResolver = Nothing


                Dim ElementNumber As Integer = 0
                Dim Element As String = ""
                Dim csCont As mContestantObject = Nothing
                ' And evaluates both sides, so Read is called even on the pass where RecNum has
                ' passed 5.
                While (csXR.Read() And RecNum <= 5)
                    Try
                        Select Case csXR.NodeType
                            Case XmlNodeType.Element

                                ElementNumber += 1
                                If csXR.Name = "deelnemer" Then
                                    csCont = New mContestantObject(MyDF)
                                    ' RecNum counts opening deelnemer tags. When the sixth one
                                    ' opens, RecNum becomes 6 and the loop test fails before its
                                    ' closing tag, so at most five records are previewed.
                                    RecNum += 1
                                    Element = "deelnemer"
                                ElseIf csXR.Name = "naam" Then
                                    Element = "naam"
                                ElseIf csXR.Name = "voornaam" Then
                                    Element = "voornaam"
                                ElseIf csXR.Name = "achternaam" Then
                                    Element = "achternaam"
                                ElseIf csXR.Name = "vereniging" Then
                                    Element = "vereniging"
                                ElseIf csXR.Name = "categorie" Then
                                    Element = "categorie"
                                ElseIf csXR.Name = "onderdeel" Then
                                    Element = "onderdeel"
                                ElseIf csXR.Name = "startnummer" Then
                                    Element = "startnummer"
                                ElseIf csXR.Name = "telefoonnummer" Then
                                    Element = "telefoonnummer"
                                ElseIf csXR.Name = "e-mailadres" Then
                                    Element = "e-mailadres"
                                End If
                            Case XmlNodeType.Text
                                ' Both naam and achternaam feed LastName, so whichever text comes
                                ' later in a record wins.
                                If Element = "naam" Then
                                    csCont.LastName = csXR.Value
                                ElseIf Element = "voornaam" Then
                                    csCont.FirstName = csXR.Value
                                ElseIf Element = "achternaam" Then
                                    csCont.LastName = csXR.Value
                                ElseIf Element = "vereniging" Then
                                    csCont.Affiliation = csXR.Value
                                ElseIf Element = "categorie" Then
                                    csCont.Categorie = csXR.Value
                                ElseIf Element = "onderdeel" Then
                                    csCont.Distance = csXR.Value
                                ElseIf Element = "startnummer" Then
                                    ' The startnummer text is assigned as read. If the assignment
                                    ' throws, the Catch below shows a message box and parsing
                                    ' continues with the next node.
                                    csCont.BibNumber = csXR.Value
                                ElseIf Element = "telefoonnummer" Then
                                    csCont.Phone = Trim(csXR.Value)
                                ElseIf Element = "e-mailadres" Then
                                    csCont.Email = Trim(csXR.Value)
                                End If

                            Case XmlNodeType.EndElement
                                If csXR.Name = "deelnemer" Then
                                    If Not csCont Is Nothing Then
                                        ' A record is kept only if it has a non-empty FullName, a
                                        ' bib above zero and a distance. csCont is Nothing only
                                        ' when an end tag comes before any deelnemer start tag.
                                        If csCont.FullName <> "" And csCont.BibNumber > 0 And csCont.Distance <> "" Then
                                            csCont.HasDistanceChanged = False
                                            ContestantList.Add(csCont)
                                        End If
                                    End If
                                End If
                            Case Else
                                Element = ""

                        End Select
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End While
                csXR.Close()
            Catch ex As Exception
            End Try
        End If
        SelectedTab = 2
    End Sub


    ''' <summary>
    ''' Runs after a worker import, from RunWorkerCompleted, and brings the list sources in line
    ''' with MyDF.Contestants. Each distinct distance, category and affiliation value that is not
    ''' blank and not yet listed is added, and then every distance's NoContestants is recounted from
    ''' scratch. The recount also covers changes that CheckAndEditContestants does not count, such
    ''' as an existing contestant whose distance was overwritten.
    ''' </summary>
    Private Sub CheckAndUpdateLists()
        Dim bFound As Boolean = False

        'First Distance
        For Each Item In (From xCont In MyDF.Contestants.Items Select xCont.Distance).Distinct()
            bFound = False
            For Each mDistance In MyDF.Distances.Items
                If mDistance.DistanceName = Item Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound And Trim(Item) <> "" Then
                ' A new distance goes into both the distance objects and the plain name list.
                ' Categories and affiliations have only a name list.
                MyDF.Distances.AddDistance(Item)
                MyDF.ListDistances.Add(Item)
            End If
        Next

        'Then Category
        For Each Item In (From xCont In MyDF.Contestants.Items Select xCont.Categorie).Distinct()
            bFound = False
            For Each sExisting In MyDF.ListCategories
                If sExisting = Item Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound And Trim(Item) <> "" Then
                MyDF.ListCategories.Add(Item)
            End If
        Next

        For Each Item In (From xCont In MyDF.Contestants.Items Select xCont.Affiliation).Distinct()
            bFound = False
            For Each sExisting In MyDF.ListAffiliations
                If sExisting = Item Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound And Trim(Item) <> "" Then
                MyDF.ListAffiliations.Add(Item)
            End If
        Next

        'Update Number of Contestants
        For Each dist In MyDF.Distances.Items
            Dim sDistanceName As String = dist.DistanceName
            Try
                Dim iCount As Integer
                ' Counts contestants by exact name match, so a distance whose name no contestant
                ' uses ends up at zero.
                iCount = (From csCont In MyDF.Contestants.Items Where csCont.Distance = sDistanceName).Count()
                dist.NoContestants = iCount

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Each import creates a new BackgroundWorker. Only the DoWork handler differs between CSV,
    ''' spreadsheet and XML; progress and completion share CSV_ProgressChanged and CSV_Completed.
    ''' WorkerReportsProgress has to be set, or ReportProgress throws.
    ''' </summary>
    Private Sub ImportContestantsCSV()
        Dim bgW As New BackgroundWorker
        AddHandler bgW.DoWork, AddressOf CSV_DoWork
        AddHandler bgW.ProgressChanged, AddressOf CSV_ProgressChanged
        AddHandler bgW.RunWorkerCompleted, AddressOf CSV_Completed
        bgW.WorkerReportsProgress = True
        Try
            bgW.RunWorkerAsync()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ImportContestantsExcel()
        Dim bgW As New System.ComponentModel.BackgroundWorker
        AddHandler bgW.DoWork, AddressOf Excel_DoWork
        AddHandler bgW.ProgressChanged, AddressOf CSV_ProgressChanged
        AddHandler bgW.RunWorkerCompleted, AddressOf CSV_Completed
        bgW.WorkerReportsProgress = True
        Try
            bgW.RunWorkerAsync()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks the file before starting, so a missing file starts no worker and never reaches
    ''' CSV_Completed. The CSV and spreadsheet workers check inside DoWork instead, so they still
    ''' complete and save.
    ''' </summary>
    Private Sub ImportContestantsWWXML()
        If File.Exists(Filename) Then
            Dim bgWorkerXML As New BackgroundWorker
            bgWorkerXML.WorkerReportsProgress = True
            AddHandler bgWorkerXML.DoWork, AddressOf bgwWWXML_DoWork
            AddHandler bgWorkerXML.ProgressChanged, AddressOf CSV_ProgressChanged
            AddHandler bgWorkerXML.RunWorkerCompleted, AddressOf CSV_Completed
            bgWorkerXML.WorkerReportsProgress = True
            Try
                bgWorkerXML.RunWorkerAsync()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Appends every usable line of the chosen file to Tags.txt in the event folder, on the calling
    ''' thread. Lines that contain a semicolon are copied unchanged. Other lines get a semicolon and
    ''' CheckPointName appended only when a name is set and the line is at least 34 characters long.
    ''' For example, with CheckPointName CP1, a 40-character line becomes that line followed by
    ''' ;CP1, while a 20-character line is written as it is.
    ''' </summary>
    Private Sub ImportTagFile()
        Dim RecNum As Integer = 0
        Try
            Dim csSR As New StreamReader(Filename, System.Text.Encoding.UTF8)
            Dim sLine As String
            Dim sTagLines As String = ""
            Do
                sLine = csSR.ReadLine
                ' Lines starting with a quote, a slash or whitespace are skipped and not counted.
                ' RecNum counts every line that passes this test, and each of those lines is
                ' written.
                If Mid(sLine, 1, 1) <> "'" And Mid(sLine, 1, 1) <> "/" And Trim(Mid(sLine, 1, 1)) <> "" Then
                    Try
                        If InStr(sLine, ";", CompareMethod.Text) <> 0 Then
                            sTagLines &= sLine & vbNewLine
                        Else
                            If CheckPointName = "" Then
                                sTagLines &= sLine & vbNewLine
                            Else
                                '  For some weird reason You cannot put the CP yet.
                                If sLine.Length < 34 Then
                                    sTagLines &= sLine & vbNewLine
                                Else
                                    ' The Check point 
                                    sTagLines &= sLine & ";" & CheckPointName & vbNewLine
                                End If

                            End If

                        End If
                    Catch ex As Exception

                    End Try
                    RecNum += 1
                End If
            Loop While sLine IsNot Nothing
            csSR.Close()
            ' All lines are collected first and written in one append, so a read error leaves
            ' Tags.txt untouched. An empty result writes nothing.
            If sTagLines <> "" Then
                ' The True argument opens the file for appending, so importing the same file twice
                ' writes its lines twice.
                Using Sw As New StreamWriter(MyDF.Settings.EventFolder & "\Tags.txt", True)
                    Sw.Write(sTagLines)
                    Sw.Flush()
                    Sw.Close()
                End Using

            End If

        Catch ex As Exception
            ImportMessages.Insert(0, New mInfoMessage(ex.Message, MessageState.CriticalError))
            Exit Sub
        End Try
        ' Reported only when reading and writing the files succeeded.
        ImportMessages.Insert(0, New mInfoMessage("Import completed! " & RecNum & " imported.", MessageState.Info))
        MyDF.ReloadData()
    End Sub


    ''' <summary>
    ''' Returns the table names the provider lists for the workbook, in schema order, or Nothing
    ''' when the schema cannot be read. Connstr is passed ByVal, so the Jet fallback below changes
    ''' only the local copy. With no tables, the result is an empty array rather than Nothing.
    ''' </summary>
    Private Function GetExcelSheetNames(ByVal Connstr As String) As String()
        Dim cnnXL As OleDbConnection = Nothing
        Dim dtSheets As DataTable = Nothing
        Try
            Dim xx As String = Connstr
            cnnXL = New OleDbConnection(xx)
            Try
                cnnXL.Open()
            Catch ex As Exception
                ' The first failure is shown to the user even if the Jet retry then succeeds.
                MsgBox(ex.Message)
            End Try
            If cnnXL.State <> ConnectionState.Open Then
                Connstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Filename & ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1"""
                cnnXL = New OleDbConnection(Connstr)
                Try
                    cnnXL.Open()
                Catch ex As Exception
                End Try
            End If

            ' If neither provider opened the connection, this call throws and the Catch returns
            ' Nothing.
            dtSheets = cnnXL.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)
            If dtSheets Is Nothing Then
                Return Nothing
            End If

            ' Add the sheet name to the string array.
            Dim ss(dtSheets.Rows.Count - 1) As String
            Dim ix As Integer = 0
            For Each dr As DataRow In dtSheets.Rows
                ss(ix) = dr("TABLE_NAME").ToString
                ix += 1
            Next

            Return ss
        Catch ex As Exception
            'Something went wrong, Return nothing 
            Return Nothing
        Finally
            ' Clean up ...
            If Not cnnXL Is Nothing Then
                ' Finally runs on every path, including the Return inside Try, so the connection
                ' and schema table are released before the caller gets the result.
                cnnXL.Close()
                cnnXL.Dispose()
            End If

            If Not dtSheets Is Nothing Then
                dtSheets.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes every double-quote character (start 1 with count -1 means all of them) and then
    ''' trims both ends. For example, an input of " 12 " including its quotes becomes 12.
    ''' </summary>
    Public Function RemoveCrap(ByVal Sin As String)
        Return Trim(Replace(Sin, """", "", 1, -1, CompareMethod.Text))
    End Function


    ''  Here are the old parsers


#Region "Excel, CSV and TSV"

    ''' <summary>
    ''' Runs on the worker thread. It counts the file's lines for NoRecords, maps each usable
    ''' semicolon line to a contestant, and fills blanks with placeholders. It then finds or creates
    ''' the contestant's distance and passes the contestant to CheckAndEditContestants, which either
    ''' adds it or overwrites the contestant that already has the same bib. Every change to a shared
    ''' list goes through the form's dispatcher.
    ''' </summary>
    Private Sub CSV_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim bgWorker As BackgroundWorker = CType(sender, BackgroundWorker)
        bgWorker.ReportProgress(-2, "Starting import.")
        If File.Exists(Filename) Then
            ' When counting fails, NoRecords is sent as 99999.
            Dim iNumRecs As Long = 99999
            Try
                ' The count includes blank, comment and header lines, so CurrRecord can end below
                ' NoRecords. CSV_Completed then sets the two equal.
                iNumRecs = File.ReadAllLines(Filename, System.Text.Encoding.UTF8).Length
            Catch ex As Exception
                bgWorker.ReportProgress(-4, "VMCSVImport:GetRecordCount" & vbNewLine & ex.Message)
            End Try
            bgWorker.ReportProgress(-98, iNumRecs)

            Dim RecNum As Integer = 0
            Try
                Dim csSR As New StreamReader(Filename, System.Text.Encoding.UTF8)
                Dim sLine As String
                Dim sTemp As String
                RecNum = 0
                Do
                    sLine = csSR.ReadLine
                    ' ReadLine returns Nothing at the end of the file, and VB's Trim turns that
                    ' into an empty string. The final pass therefore skips the body, and the Loop
                    ' While test ends the loop.
                    If Trim(sLine) <> "" Then
                        sTemp = ""
                        Try
                            sTemp = Mid(sLine, 1, 1)
                        Catch ex As Exception

                        End Try
                        ' Lines starting with a quote, a hash or a slash are comments. They skip
                        ' the body but are still counted in RecNum below.
                        If sTemp <> "'" And sTemp <> "#" And sTemp <> "/" And sTemp <> "" Then
                            Try
                                '  CSV string is always delimited with ;  
                                Dim Sp() As String = sLine.Split(";"c)
                                Dim csCont As mContestantObject
                                '   these should be numeric, if not crap is in the line.
                                If Not IsNumeric(Sp(0)) Then
                                    ' A non-numeric first field is treated as a header, and the
                                    ' next line is read in its place in the same pass. For
                                    ' example, a header plus three data lines ends with RecNum at
                                    ' 3 while NoRecords is 4.
                                    sLine = csSR.ReadLine
                                    Sp = sLine.Split(";"c)
                                End If
                                csCont = New mContestantObject(MyDF)

                                '   get values that should be there
                                csCont.FirstName = Sp(2)
                                ' Unlike the preview, names and bib are taken without RemoveCrap.
                                ' A line with fewer than eight fields throws here and is reported
                                ' with code -4.
                                csCont.MiddelName = Sp(3)
                                csCont.LastName = Sp(4)
                                csCont.BibNumber = Sp(0)
                                csCont.Affiliation = Sp(6)
                                csCont.Categorie = Sp(7)
                                csCont.Distance = Sp(5)
                                Try
                                    csCont.Email = RemoveCrap(Sp(9))
                                    csCont.Phone = RemoveCrap(Sp(8))
                                Catch ex As Exception
                                End Try
                                ' Field 10, when present, goes to ParseExtraData. If it is absent,
                                ' that is ignored.
                                Try
                                    csCont.ParseExtraData(Sp(10))
                                Catch ex As Exception
                                End Try
                                ' Placeholders keep the later steps working. A nameless row is
                                ' named with the lblEmpty resource plus its bib, and a row with no
                                ' distance gets the lblUnused resource name as its distance.
                                If Trim(csCont.FullName) = "" Then
                                    csCont.FirstName = MyDF.GetResource("lblEmpty", "")
                                    csCont.LastName = csCont.BibNumber.ToString
                                End If
                                If Trim(csCont.Distance) = "" Then
                                    csCont.Distance = MyDF.GetResource("lblUnused", "")
                                End If
                                ' A blank affiliation or category becomes a dash, which
                                ' CheckAndUpdateLists then lists like any other value.
                                If Trim(csCont.Affiliation) = "" Then csCont.Affiliation = "-"
                                If Trim(csCont.Categorie) = "" Then csCont.Categorie = "-"


                                '   We need to pre-check, if distance exists in the list.
                                '   Custom design class mDistances has a (threading) support function "AddDistance(strName)
                                '   check first if a distance in the contestant, exists in the list of distances.

                                Dim i As Integer = 0
                                Dim bFound As Boolean = False
                                ' After this loop, i holds the matched position, or the item count
                                ' when no name matched.
                                For Each csDist In MyDF.Distances.Items
                                    If csDist.DistanceName = csCont.Distance Then
                                        bFound = True
                                        csCont.DistanceIndex = i
                                        Exit For
                                    End If
                                    i += 1
                                Next
                                If bFound = False And Trim(csCont.Distance) <> "" Then
                                    '   Add a distance
                                    Try
                                        Dim xAdd As New Action(Sub()
                                                                   MyDF.Distances.AddDistance(csCont.Distance)
                                                               End Sub)
                                        MyDF.MyForm.Dispatcher.Invoke(xAdd, DispatcherPriority.Normal)
                                    Catch ex As Exception
                                        bgWorker.ReportProgress(-4, "VMCSVImport:AddDistance" & vbNewLine & ex.Message)
                                    End Try
                                    ' After a full loop, i equals the count before the add, so it
                                    ' is the new distance's index as long as AddDistance appends
                                    ' at the end. A new distance gives the contestant only this
                                    ' Finish checkpoint, while the other branch relies on the
                                    ' Distance setter for checkpoints.
                                    csCont.DistanceIndex = i
                                    csCont.CheckPoints.Add(New mCheckpointTimeObject(csCont, "Finish", CheckPointType.Finish))
                                Else
                                    '   The checkpoints were added by setting csCont.Distance above (OnDistanceChanged)

                                    '   First wait for a moment to see, if all distances are loaded to next thing works
                                    '   Do not crash this if the index does not occor, because searching through een list that's not complete anymore.
                                    Try
                                        ' Checks every 50 ms until the list has an item at
                                        ' DistanceIndex. With an index of 3, it waits for at least
                                        ' four distances.
                                        Do Until MyDF.Distances.Items.Count >= csCont.DistanceIndex + 1
                                            Thread.Sleep(50)
                                        Loop
                                    Catch ex As Exception
                                        bgWorker.ReportProgress(-4, "VMCSVImport:ThreadingError" & vbNewLine & ex.Message)
                                    End Try
                                    If MyDF.Distances.Items(csCont.DistanceIndex).Status = DistanceState.Started Or MyDF.Distances.Items(csCont.DistanceIndex).Status = DistanceState.Finished Then
                                        '   Making sure, the contestant gets the gun time is in the distance is Started or Finished
                                        '   I have experienced that when adding the contestan later, the gettime was reset.
                                        csCont.AddGunTime(MyDF.Distances.Items(csCont.DistanceIndex).GunTime)
                                    End If
                                End If
                                ' Reset after every Distance assignment above, as on the other
                                ' import paths, before the contestant reaches the shared list.
                                csCont.HasDistanceChanged = False

                                '   check to see if bib number already exists,
                                '   If So, we update, but keep the CP of the BarCode info.
                                CheckAndEditContestants(csCont, bgWorker)
                            Catch ex As Exception
                                bgWorker.ReportProgress(-4, "VMCSVImport:InnerError on " & RecNum & vbNewLine & vbNewLine & ex.Message)
                            End Try
                        End If

                        ' RecNum goes up for every non-blank line, whether kept or not, and code
                        ' -99 sends it to CurrRecord on the UI side.
                        RecNum += 1
                        bgWorker.ReportProgress(-99, RecNum)

                    End If

                Loop While sLine IsNot Nothing
                csSR.Close()
            Catch ex As Exception
                ' Code -1 is logged at Debug level, so failing to open or read the file does not
                ' make CSV_Completed report errors.
                bgWorker.ReportProgress(-1, "VMCSVImport:OuterError" & vbNewLine & ex.Message)
            End Try
        End If
    End Sub



    ''' <summary>
    ''' As in CSV_DoWork: a distance the event doesn't have is added, and the contestant gets its
    ''' index and a Finish checkpoint. Returns True when the distance was added.
    ''' </summary>
    Private Function AddMissingDistance(ByVal csCont As mContestantObject) As Boolean
        If MyDF.Distances.Items.Any(Function(xDist) xDist.DistanceName = csCont.Distance) Then Return False
        MyDF.MyForm.Dispatcher.Invoke(New Action(Sub() MyDF.Distances.AddDistance(csCont.Distance)), DispatcherPriority.Normal)
        ' Count - 1 is read after the synchronous Invoke, so it is the last item's index. That is
        ' the new distance as long as AddDistance appends.
        csCont.DistanceIndex = MyDF.Distances.Items.Count - 1
        csCont.CheckPoints.Add(New mCheckpointTimeObject(csCont, "Finish", CheckPointType.Finish))
        Return True
    End Function

    Private Sub CheckAndEditContestants(ByVal csNew As mContestantObject, ByVal MyBgw As BackgroundWorker)
        '   This centralises the check is a contestant exists, if so the data may be overwriten with the new data.
        '   Uses a threading support routine in Contestant Manager

        If csNew.BibNumber > 0 Then
            ' ff is a deferred query. Count runs it on the worker thread, and the For Each in the
            ' edit runs it again on the UI thread, so every contestant holding the bib at that
            ' moment is overwritten.
            Dim ff = From xCont In MyDF.Contestants.Items Where xCont.BibNumber = csNew.BibNumber Select xCont


            If ff.Count > 0 Then
                '   Contestant Exists
                Try
                    Dim xEdit As New Action(Sub()
                                                ' Copies the descriptive fields and DistanceIndex
                                                ' but not the bib or the checkpoints. ExtraData is
                                                ' rebuilt from new mKeyPair objects, so the two
                                                ' contestants never share pairs. NoContestants is
                                                ' not touched on this branch; CheckAndUpdateLists
                                                ' recounts it when the import completes.
                                                For Each csEditCont In ff
                                                    csEditCont.Affiliation = csNew.Affiliation
                                                    csEditCont.Categorie = csNew.Categorie
                                                    csEditCont.Distance = csNew.Distance
                                                    csEditCont.DistanceIndex = csNew.DistanceIndex
                                                    csEditCont.FirstName = csNew.FirstName
                                                    csEditCont.LastName = csNew.LastName
                                                    csEditCont.MiddelName = csNew.MiddelName
                                                    csEditCont.Email = csNew.Email
                                                    csEditCont.Phone = csNew.Phone
                                                    csEditCont.ExtraData.Clear()
                                                    For Each kp In csNew.ExtraData
                                                        csEditCont.ExtraData.Add(New mKeyPair(kp.KeyName, kp.KeyValue))
                                                    Next
                                                Next
                                            End Sub)
                    MyDF.MyForm.Dispatcher.Invoke(xEdit, DispatcherPriority.Normal)
                Catch ex As Exception
                    MyBgw.ReportProgress(-1, "VMCSVImport:EditContestant" & vbNewLine & ex.Message)
                End Try

            Else
                'Add Contestant
                Try
                    '   This adds the contestant with threading method
                    Dim xAdd As New Action(Sub()
                                               MyDF.Contestants.Items.Add(csNew)
                                               ' The index passed is Count - 1 after the add, which
                                               ' is the new contestant's position, and TagMap
                                               ' records it under the contestant's bib.
                                               MyDF.TagMap.AddIndex(csNew.BibNumber, MyDF.Contestants.Items.Count - 1)
                                           End Sub)
                    MyDF.MyForm.Dispatcher.Invoke(xAdd, DispatcherPriority.Normal)
                Catch ex As Exception
                    MyBgw.ReportProgress(-1, "VMCSVImport:AddContestant" & vbNewLine & ex.Message)
                End Try

                Try
                    '   This updates the distance counters with threading method
                    Dim xCount As New Action(Sub()
                                                 ' Increments the counter of the distance at
                                                 ' csNew.DistanceIndex, so callers must work out that
                                                 ' index first. A wrong index throws here and is
                                                 ' reported with code -1.
                                                 Dim xCsDist = MyDF.Distances.Items(csNew.DistanceIndex)
                                                 xCsDist.NoContestants += 1

                                             End Sub)
                    MyDF.MyForm.Dispatcher.Invoke(xCount, DispatcherPriority.Normal)
                Catch ex As Exception
                    MyBgw.ReportProgress(-1, "VMCSVImport:UpdateCounter" & vbNewLine & ex.Message)
                End Try
            End If



        Else
            ' A bib of zero or below is reported with code -3, which CSV_Completed counts as an
            ' error.
            MyBgw.ReportProgress(-3, "VMCSVImport:BibError: Bib number was not valid on [" & csNew.FullName & "].")
        End If
    End Sub

    ''' <summary>
    ''' Decodes the negative progress codes used by all three workers, on the UI thread, so it can
    ''' change ImportMessages directly. Codes -99 and -98 carry counts, -4 and -3 are errors that
    ''' are also logged, -1 is debug, and -2 and any other negative code are info. Non-negative
    ''' codes, such as the ones the XML worker sends, match no case and are ignored.
    ''' </summary>
    Private Sub CSV_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Select Case e.ProgressPercentage
            Case -99
                CurrRecord = e.UserState
            Case -98
                NoRecords = e.UserState
            Case -4
                ' The logged level differs from the shown state. Code -4 is shown as CriticalError
                ' but logged as NormalError, and -3 is shown as NormalError but logged as Warning.
                ImportMessages.Insert(0, New mInfoMessage(e.UserState.ToString, MessageState.CriticalError))
                MyDF.LogIt(e.UserState.ToString, "", MessageState.NormalError)
            Case -3
                ImportMessages.Insert(0, New mInfoMessage(e.UserState.ToString, MessageState.NormalError))
                MyDF.LogIt(e.UserState.ToString, "", MessageState.Warning)
            Case -2
                ImportMessages.Insert(0, New mInfoMessage(e.UserState.ToString, MessageState.Info))

            Case -1
                ImportMessages.Insert(0, New mInfoMessage(e.UserState.ToString, MessageState.Debug))
            Case Is < 0

                ImportMessages.Insert(0, New mInfoMessage(e.UserState.ToString, MessageState.Info))
        End Select
    End Sub

    ''' <summary>
    ''' Runs once after each worker import. It rebuilds the lists and counts, saves everything, and
    ''' then writes the summary. Any NormalError or CriticalError entry among this run's messages
    ''' turns the summary into the error version.
    ''' </summary>
    Private Sub CSV_Completed(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        '   Single Thread
        '   Update PullDowns
        CheckAndUpdateLists()

        '   StoreData
        MyDF.SaveAll()
        Dim bClean As Boolean = False
        '   Cleanup
        For Each xItem In ImportMessages
            If xItem.State = MessageState.NormalError Or xItem.State = MessageState.CriticalError Then
                bClean = True
                Exit For
            End If
        Next
        ' Because messages are newest first, the summary goes to the top.
        If bClean Then
            ImportMessages.Insert(0, New mInfoMessage("Import completed with errors!", MessageState.CriticalError))
        Else
            ' CurrRecord is read before it is set to NoRecords below, so the summary shows the
            ' number of records actually processed. In the CSV header case above, it reports 3
            ' imported although the progress total was 4.
            ImportMessages.Insert(0, New mInfoMessage("Import completed! " & CurrRecord & " imported.", MessageState.Info))
        End If
        CurrRecord = NoRecords
    End Sub
#End Region

#Region "XLS"

    ''' <summary>
    ''' Spreadsheet import on the worker thread. It opens the first sheet with the same provider
    ''' fallback as LoadPreviewXLS and treats columns from index 10 on as named extra data. For each
    ''' row, it either updates the contestant that already has that bib, or creates the distance if
    ''' needed and adds the row as a new contestant.
    ''' </summary>
    Private Sub Excel_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim bgWorker As BackgroundWorker = CType(sender, BackgroundWorker)

        Dim IsThere As Boolean = False
        ' Becomes True as soon as an extra column is named BIRTHDAY or BIRTHDATE in any letter
        ' case, and stays True for the rest of the run. It is used only when updating existing
        ' contestants.
        Dim IsBirthDay As Boolean = False
        bgWorker.ReportProgress(-2, "Starting import.")
        If File.Exists(Filename) Then
            Dim sConnString As String
            If Mid(Filename, Len(Filename) - 4).ToLower = ".xlsx" Then
                sConnString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Filename & ";Extended Properties=""Excel 12.0 Xml;HDR=YES;IMEX=1"""
            Else
                sConnString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Filename & ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1"""
            End If
            Dim ss() As String = GetExcelSheetNames(sConnString)
            If ss Is Nothing Then
                bgWorker.ReportProgress(-4, "Unable to access worksheet.")
                Exit Sub
            End If
            bgWorker.ReportProgress(-2, "File seems ok.")
            Dim conx As New OleDbConnection(sConnString)
            Try
                conx.Open()
            Catch ex As Exception

            End Try
            If conx.State <> ConnectionState.Open Then
                sConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Filename & ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1"""
                conx = New OleDbConnection(sConnString)
                Try
                    conx.Open()
                Catch ex As Exception
                End Try
            End If

            If conx.State = ConnectionState.Open Then

                Try
                    Dim cmd As New OleDbCommand("SELECT * FROM [" & ss(0) & "]", conx)
                    Dim da As New OleDbDataAdapter
                    da.SelectCommand = cmd
                    Dim DataSet1 As New DataSet
                    da.Fill(DataSet1, "Deelnemers")
                    Dim RecordNumber As Integer
                    RecordNumber = 0
                    Dim KeyList As New List(Of String)
                    ' RecordNumber counts columns here before being reused for rows. For example,
                    ' a sheet with 12 columns gives KeyList the names of columns 10 and 11.
                    For Each dc As DataColumn In DataSet1.Tables(0).Columns
                        '   Columns after the system columns hold extra data
                        If RecordNumber > 9 Then
                            KeyList.Add(dc.ColumnName)
                            bgWorker.ReportProgress(-2, "Extra data column found [" & dc.ColumnName & "].")
                        End If
                        RecordNumber += 1
                    Next
                    RecordNumber = 0
                    bgWorker.ReportProgress(-2, DataSet1.Tables(0).Rows.Count & " records found.")
                    bgWorker.ReportProgress(-98, DataSet1.Tables(0).Rows.Count)
                    For Each dr As DataRow In DataSet1.Tables(0).Rows
                        ' nSysColum walks the columns in KeyList order starting at 10, so each
                        ' extra value is paired with its own column name.
                        Dim nSysColum As Integer = 10
                        Dim csCont As New mContestantObject(MyDF)

                        Try
                            '   get values that should be there
                            csCont.BibNumber = RemoveCrap(dr.Item(0).ToString)
                            csCont.FirstName = RemoveCrap(dr.Item(2).ToString)
                            csCont.MiddelName = RemoveCrap(dr.Item(3).ToString)
                            csCont.LastName = RemoveCrap(dr.Item(4).ToString)
                            csCont.Distance = RemoveCrap(dr.Item(5).ToString)
                            csCont.Affiliation = RemoveCrap(dr.Item(6).ToString)
                            csCont.Categorie = RemoveCrap(dr.Item(7).ToString)

                            ' A blank affiliation or category becomes a dash, as in the CSV
                            ' import. On this path, names get no placeholders, and the distance
                            ' gets one only for new contestants below.
                            If csCont.Affiliation = "" Then csCont.Affiliation = "-"
                            If csCont.Categorie = "" Then csCont.Categorie = "-"

                            Try
                                csCont.Email = RemoveCrap(dr.Item(9).ToString)
                                csCont.Phone = RemoveCrap(dr.Item(8).ToString)
                            Catch ex As Exception
                            End Try

                            '   Read remaining columns as Extra Data.
                            For Each xItem In KeyList
                                '   Loop through the remaining columns
                                '   System Columns: BibNumber (0/1), FN(2), MN(3), LN(4), Distance(5), Affiliation(6), Categorie(7), Phone(8), Email(9)
                                '   so any column from 10 to ... can be handled as extra data (fields loaded from excel are defined as strings anyway)
                                '   However, we need some kind of naming on the fields, as it is extra data of the contestant

                                '   the xItem = columnName, the data is the .ToString
                                Try
                                    csCont.ExtraData.Add(New mKeyPair(xItem, dr.Item(nSysColum).ToString))
                                Catch ex As Exception
                                End Try
                                '  set IsBirthDay if the value is Birthdate or Birthday so we can calculate the age group at a later stage
                                If xItem.ToUpper = "BIRTHDAY" Or xItem.ToUpper = "BIRTHDATE" Then
                                    IsBirthDay = True
                                End If
                                nSysColum += 1
                            Next

                            ' Rows whose bib is not above zero are skipped without a message but
                            ' are still counted.
                            If csCont.BibNumber > 0 Then
                                Dim i As Integer = 0
                                IsThere = False
                                ' A linear search on the worker thread for the first contestant
                                ' with this bib. i is that contestant's position, and the edit
                                ' lambda captures it and runs on the UI thread.
                                For Each csDist In MyDF.Contestants.Items
                                    If csDist.BibNumber = csCont.BibNumber Then
                                        IsThere = True
                                        Exit For
                                    End If
                                    i += 1
                                Next
                                If IsThere Then
                                    '   We found the Contestant
                                    Try
                                        Dim xEdit As New Action(Sub()
                                                                    csCont.HasDistanceChanged = False
                                                                    ' The age group replaces Categorie on the incoming
                                                                    ' row. SetCat reads the first BIRTHDAY or BIRTHDATE
                                                                    ' key and hands the row's category on as the sex.
                                                                    ' MergeNAW is called with the row only when
                                                                    ' NeedMergeNAW returns True.
                                                                    If IsBirthDay Then
                                                                        '   Calculate the age group
                                                                        csCont.Categorie = SetCat(csCont.ExtraData.First(Function(k) k.KeyName.ToUpper = "BIRTHDAY" Or k.KeyName.ToUpper = "BIRTHDATE").KeyValue, csCont.Categorie)
                                                                    End If

                                                                    If MyDF.Contestants.Items(i).NeedMergeNAW(csCont) Then
                                                                        MyDF.Contestants.Items(i).MergeNAW(csCont)

                                                                    End If
                                                                End Sub)
                                        MyDF.MyForm.Dispatcher.Invoke(xEdit, DispatcherPriority.Normal)
                                    Catch ex As Exception
                                        bgWorker.ReportProgress(-4, "Error in row " & RecordNumber & " - VMExcelImport:UpdateContestant" & vbNewLine & ex.Message)
                                    End Try
                                Else
                                    '   As in CSV_DoWork: setting csCont.Distance above gave a known distance its index and
                                    '   checkpoints; a new distance is added with a Finish checkpoint. Then the contestant
                                    '   goes into the event's contestants and tag map.
                                    If Trim(csCont.Distance) = "" Then csCont.Distance = MyDF.GetResource("lblUnused", "")
                                    ' AndAlso makes the status check run only for a distance that
                                    ' already existed. A distance just added by AddMissingDistance
                                    ' gets no gun time here.
                                    If Not AddMissingDistance(csCont) AndAlso (MyDF.Distances.Items(csCont.DistanceIndex).Status = DistanceState.Started Or MyDF.Distances.Items(csCont.DistanceIndex).Status = DistanceState.Finished) Then
                                        csCont.AddGunTime(MyDF.Distances.Items(csCont.DistanceIndex).GunTime)
                                    End If
                                    csCont.HasDistanceChanged = False
                                    ' After CheckAndEditContestants, the block below also puts the
                                    ' same object into ContestantList, so the import screen lists
                                    ' each newly added row.
                                    CheckAndEditContestants(csCont, bgWorker)
                                    Try
                                        Dim xAdd As New Action(Sub()
                                                                   csCont.HasDistanceChanged = False
                                                                   ContestantList.Add(csCont)
                                                               End Sub)
                                        MyDF.MyForm.Dispatcher.Invoke(xAdd, DispatcherPriority.Normal)
                                    Catch ex As Exception
                                        bgWorker.ReportProgress(-4, "Error in row " & RecordNumber & " - VMExcelImport:AddContestant" & vbNewLine & ex.Message)
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                            bgWorker.ReportProgress(-4, "Error in row " & RecordNumber & " - VMExcelImport:GeneralError" & vbNewLine & ex.Message)
                        End Try
                        ' Row numbers in error messages start at zero, so the first data row is
                        ' reported as row 0.
                        RecordNumber += 1
                        bgWorker.ReportProgress(-99, RecordNumber)
                    Next

                    Try
                        '  Clean Up

                        conx.Close()
                        conx.Dispose()

                        DataSet1.Dispose()
                        da.Dispose()

                    Catch ex As Exception

                    End Try

                Catch ex As Exception
                    ' A failure while reading closes the connection, and code -4 makes
                    ' CSV_Completed report the run as having errors.
                    bgWorker.ReportProgress(-4, "VMExcelImport:ReadError" & vbNewLine & ex.Message)
                    conx.Close()
                End Try

            Else
                bgWorker.ReportProgress(-4, "Unable to open the connection file may be in use or corrupt")
                Exit Sub
            End If

        End If
    End Sub
#End Region

#Region "WWXML"

    ''' <summary>
    ''' Worker-thread version of the XML preview parser, without the five-record limit. Each
    ''' complete deelnemer with a name, a bib above zero and a distance gets its distance created if
    ''' missing, and is then passed to CheckAndEditContestants. The file is decoded as ISO-8859-1
    ''' through the StreamReader, and CloseInput makes csXR.Close close that reader too.
    ''' </summary>
    Private Sub bgwWWXML_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim bgWorker As BackgroundWorker = CType(sender, BackgroundWorker)
        If File.Exists(Filename) Then
            ' Codes 0 to 6 and 13 go through CSV_ProgressChanged without effect; only -99 updates
            ' the display.
            bgWorker.ReportProgress(0, 0)
            bgWorker.ReportProgress(1, 0)
            bgWorker.ReportProgress(2, 0)
            bgWorker.ReportProgress(3, 0)
            bgWorker.ReportProgress(4, "Parsing data.")
            bgWorker.ReportProgress(5, True)
            bgWorker.ReportProgress(6)
            ' Created before parsing so that text met before the first deelnemer has an object to
            ' go into. Each deelnemer start tag replaces it.
            Dim csCont As New mContestantObject(MyDF)
            Try
                Dim RecNum As Integer = 0
                If File.Exists(Filename) Then
                    Try
                        Dim csXR As Xml.XmlReader = Xml.XmlReader.Create(New StreamReader(Filename, Encoding.GetEncoding("iso-8859-1")), New XmlReaderSettings With {.CloseInput = True})
                        Dim ElementNumber As Integer = 0
                        Dim Element As String = ""
                        While csXR.Read()
                            Try
                                Select Case csXR.NodeType
                                    Case XmlNodeType.Element

                                        ElementNumber += 1
                                        If csXR.Name = "deelnemer" Then
                                            csCont = New mContestantObject(MyDF)
                                            RecNum += 1
                                            Element = "deelnemer"
                                        ElseIf csXR.Name = "naam" Then
                                            Element = "naam"
                                        ElseIf csXR.Name = "voornaam" Then
                                            Element = "voornaam"
                                        ElseIf csXR.Name = "achternaam" Then
                                            Element = "achternaam"
                                        ElseIf csXR.Name = "vereniging" Then
                                            Element = "vereniging"
                                        ElseIf csXR.Name = "categorie" Then
                                            Element = "categorie"
                                        ElseIf csXR.Name = "onderdeel" Then
                                            Element = "onderdeel"
                                        ElseIf csXR.Name = "startnummer" Then
                                            Element = "startnummer"
                                        ElseIf csXR.Name = "telefoonnummer" Then
                                            Element = "telefoonnummer"
                                        ElseIf csXR.Name = "e-mailadres" Then
                                            Element = "e-mailadres"
                                        End If
                                    Case XmlNodeType.Text
                                        If Element = "naam" Then
                                            csCont.LastName = csXR.Value
                                        ElseIf Element = "voornaam" Then
                                            csCont.FirstName = csXR.Value
                                        ElseIf Element = "achternaam" Then
                                            csCont.LastName = csXR.Value
                                        ElseIf Element = "vereniging" Then
                                            csCont.Affiliation = csXR.Value
                                        ElseIf Element = "categorie" Then
                                            csCont.Categorie = csXR.Value
                                        ElseIf Element = "onderdeel" Then
                                            csCont.Distance = csXR.Value
                                        ElseIf Element = "startnummer" Then
                                            Try
                                                ' A non-integer startnummer becomes -1, which fails
                                                ' the bib test at the end tag, so that record is
                                                ' dropped without a message.
                                                csCont.BibNumber = CInt(csXR.Value)
                                            Catch ex As Exception
                                                csCont.BibNumber = -1
                                            End Try
                                        ElseIf Element = "telefoonnummer" Then
                                            csCont.Phone = Trim(csXR.Value)

                                        ElseIf Element = "e-mailadres" Then
                                            csCont.Email = Trim(csXR.Value)
                                        End If


                                    Case XmlNodeType.EndElement
                                        If csXR.Name = "deelnemer" Then

                                            '   Create the contestant
                                            If Not csCont Is Nothing Then
                                                If csCont.FullName <> "" And csCont.BibNumber > 0 And csCont.Distance <> "" Then
                                                    csCont.HasDistanceChanged = False
                                                    ' The result is ignored. A new distance gets its
                                                    ' index and Finish checkpoint inside
                                                    ' AddMissingDistance, and a known distance is left
                                                    ' as is. Unlike the other paths, no gun time is
                                                    ' added here.
                                                    AddMissingDistance(csCont)
                                                    '   check to see if bib number already exists,
                                                    '   If So, we update, but keep the CP of the BarCode info.
                                                    CheckAndEditContestants(csCont, bgWorker)
                                                    bgWorker.ReportProgress(13)
                                                    ' RecNum counts deelnemer start tags, so CurrRecord
                                                    ' also includes records dropped for missing data.
                                                    bgWorker.ReportProgress(-99, RecNum)
                                                End If
                                            End If

                                        End If
                                    Case Else
                                        Element = ""

                                End Select
                            Catch ex As Exception
                                ' A failure on one node shows a message box, and parsing continues
                                ' with the next node.
                                MsgBox(ex.Message)
                            End Try
                        End While
                        csXR.Close()
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Builds the birth date from parts. Slashes and dashes become dots, the parts are read as
    ''' year, month and day, and each part minus one is added to the default DateTime, so parts Y,
    ''' M, D give year Y, month M, day D. The string must be year-first. Fewer than three parts, or
    ''' a non-numeric part, throws, and Excel_DoWork reports that row with code -4.
    ''' </summary>
    Private Function SetCat(ByVal sBirthdate As String, ByVal sCat As String) As String
        Dim csBirthdate As DateTime
        Dim sRet As String

        csBirthdate = New DateTime()
        '  Removed the limitation to numeric values (was Cdate)
        Dim SpDate() As String
        SpDate = sBirthdate.Replace("/", ".").Replace("-", ".").Split("."c)
        csBirthdate = csBirthdate.AddYears(CInt(SpDate(0)) - 1)
        csBirthdate = csBirthdate.AddMonths(CInt(SpDate(1)) - 1)
        csBirthdate = csBirthdate.AddDays(CInt(SpDate(2)) - 1)

        sRet = GetAgeGroup(csBirthdate, sCat)
        Return sRet
    End Function

    ''' <summary>
    ''' Returns only the sex code unless the birth year is after 1920 and the computed age is above
    ''' zero; in that case SetAgeCat adds the age band. Age is whole years: the year difference,
    ''' minus one if this year's birthday has not come yet. For example, a year difference of 40
    ''' with the birthday still ahead gives 39.
    ''' </summary>
    Private Function GetAgeGroup(ByVal TheBirthdate As Date, ByVal Sex As String) As String
        Dim BirthdateCode As String
        Dim Age As Integer
        Dim TodayDate As Date

        BirthdateCode = ParseSex(Sex)
        Age = -1
        If TheBirthdate.Year > 1920 Then
            TodayDate = Date.Today
            Age = TodayDate.Year - TheBirthdate.Year

            ' TodayDate.AddYears(-Age) is today moved back Age years. A birth date later than that
            ' means the person has not yet turned Age.
            If TheBirthdate > TodayDate.AddYears(-Age) Then
                Age -= 1
            End If
        End If

        If Age > 0 Then
            BirthdateCode = SetAgeCat(Age, BirthdateCode)
        End If
        Return BirthdateCode
    End Function

    ''' <summary>
    ''' Maps the listed words, compared in upper case, to M or F. Anything else is returned
    ''' unchanged in its original case, and SetAgeCat then places it in the non-F bands.
    ''' </summary>
    Private Function ParseSex(ByVal sIn As String) As String
        Select Case sIn.ToUpper
            Case "MAN"
                Return "M"
            Case "VROUW"
                Return "F"
            Case "ERKEK"
                Return "M"
            Case "KADIN"
                Return "F"
            Case "MEN"
                Return "M"
            Case "WOMEN"
                Return "F"
            Case "MALE"
                Return "M"
            Case "FEMALE"
                Return "F"
            Case Else
                Return sIn
        End Select
    End Function

    ''' <summary>
    ''' Picks a five-year band from 35 upward, prefixed by the code, open-ended at 55 for F and at
    ''' 75 for every other code. Below 35 the result is fixed text: F-35 for F, and M-35 whatever
    ''' the other code is. For example, code M at 52 gives M50-54, and an unmapped code X gives
    ''' X40-44 at 40 but M-35 at 30.
    ''' </summary>
    Private Function SetAgeCat(ByVal Age As Integer, ByVal Sex As String) As String
        Dim sCat As String
        sCat = ""
        If Sex = "F" Then
            Select Case Age
                Case Is > 54
                    sCat = Sex & "55+"
                Case Is > 49
                    sCat = Sex & "50-54"
                Case Is > 44
                    sCat = Sex & "45-49"
                Case Is > 39
                    sCat = Sex & "40-44"
                Case Is > 34
                    sCat = Sex & "35-39"
                Case Else
                    sCat = "F-35"
            End Select
        Else
            Select Case Age
                Case Is > 74
                    sCat = Sex & "75+"
                Case Is > 69
                    sCat = Sex & "70-74"
                Case Is > 64
                    sCat = Sex & "65-69"
                Case Is > 59
                    sCat = Sex & "60-64"
                Case Is > 54
                    sCat = Sex & "55-59"
                Case Is > 49
                    sCat = Sex & "50-54"
                Case Is > 44
                    sCat = Sex & "45-49"
                Case Is > 39
                    sCat = Sex & "40-44"
                Case Is > 34
                    sCat = Sex & "35-39"
                Case Else
                    sCat = "M-35"
            End Select
        End If
        Return sCat

    End Function

#End Region

#Region "Commands"
    Public Property [DoImport] As DoImportCommand
    Public Property [DoOpenFile] As DoOpenFileCommand

    ''' <summary>
    ''' Creates the command objects bound to this instance. The constructor calls it once, so both
    ''' properties are set as soon as construction finishes.
    ''' </summary>
    Private Sub WireUpCommands()
        [DoImport] = New DoImportCommand(Me)
        [DoOpenFile] = New DoOpenFileCommand(Me)
    End Sub
#End Region


#Region "Private Vars"
    Private _Filename As String
    ''' <summary>
    ''' Spreadsheet mode is on by default. The field is set directly, so the setter's visibility
    ''' change does not run, and the two visibility fields below start in the matching state
    ''' instead.
    ''' </summary>
    Private _TypeContestantExcel As Boolean = True
    Private _TypeContestantCSV As Boolean
    Private _TypeContestantXML As Boolean
    Private _TypeTAG As Boolean
    ''' <summary>
    ''' The collections are created once and afterwards only cleared or added to, so the Clear and
    ''' Insert calls find them in place unless a setter replaces them.
    ''' </summary>
    Private _TagsList As New ObservableCollection(Of mBaseTag)
    Private _ContestantList As New ObservableCollection(Of mContestantObject)
    Private _TagListVisbile As Visibility = Visibility.Hidden
    Private _ContestantListVisbile As Visibility = Visibility.Visible
    Private _SelectedTab As Integer = 0
    Private _ImportMessages As New ObservableCollection(Of mInfoMessage)
    Private _NoRecords As Integer
    Private _CurrRecord As Integer
    Private _ShowCheckPoint As Visibility = Visibility.Collapsed
    ''' <summary>
    ''' An empty name means ImportTagFile appends no checkpoint to any line.
    ''' </summary>
    Private _CheckPointName As String = ""


#End Region

#Region "Constructor"
    ''' <summary>
    ''' Every import path dereferences MyDF, so DF must be a working main window model.
    ''' </summary>
    Public Sub New(ByVal DF As vmMainWindow)
        MyBase.New()
        MyDF = DF
        Call WireUpCommands()
    End Sub
#End Region

    ''' <summary>
    ''' Changed only by the SelectedTab setter, and starts collapsed.
    ''' </summary>
    Public Property ShowCheckPoint As Visibility
        Get
            Return _ShowCheckPoint
        End Get
        Set(value As Visibility)
            _ShowCheckPoint = value
            OnPropertyChanged("ShowCheckPoint")
        End Set
    End Property

    ''' <summary>
    ''' ImportTagFile reads this when it runs, so changing it later does not affect lines already
    ''' written.
    ''' </summary>
    Public Property CheckPointName As String
        Get
            Return _CheckPointName
        End Get
        Set(value As String)
            _CheckPointName = value
            OnPropertyChanged("CheckPointName")
        End Set
    End Property

End Class
