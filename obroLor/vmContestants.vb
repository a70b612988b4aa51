' Holds the contestant list and the ways it is loaded, searched, recalculated and saved. File work
' runs on BackgroundWorker threads, and every change to bound collections goes through the
' window's Dispatcher with Invoke. LoadContestants reads a semicolon-separated UTF-8 file one line
' at a time. For each row it builds a contestant, registers distances, categories and affiliations
' in the shared lists, and sets completion flags on the main view model. RecaldAfterFileLoad
' re-sorts the times of every contestant that has times. DoSearch turns the three search strings
' and the selected sort into a query over Items, and SaveContestants writes the same column layout
' back to disk.
Imports System.IO
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Text
Imports System.Windows.Threading
Imports DalleNix.Common
Imports System.Collections.Generic
Imports System.Linq.Dynamic

''' <summary>
''' Built around the main view model passed to the constructor, which provides the dispatcher, the
''' shared lookup lists, the distances, the data service, logging and resource strings.
''' </summary>
Public Class vmContestants
    Inherits mBase

    ''' <summary>
    ''' Main window view model. Every member that touches the UI or other view models goes through
    ''' this reference.
    ''' </summary>
    Private MyData As vmMainWindow

    ''' <summary>
    ''' Created once in the constructor and reused for every load, so IsBusy tells whether a load is
    ''' still running. The recalc and save workers are new objects on each call.
    ''' </summary>
    Private bgwLoad As BackgroundWorker
    ''' <summary>
    ''' Both the load and save DoWork handlers read the file name from here rather than from a
    ''' worker argument, so each public entry point sets it before starting its worker.
    ''' </summary>
    Private LoadFilename As String

    ''' <summary>
    ''' A fresh worker per call means a second call does not wait for the first. Its completion only
    ''' sets FLAG_RECALCDONE on the main view model.
    ''' </summary>
    Public Overloads Sub RecaldAfterFileLoad()
        Dim bgwRecalc As New BackgroundWorker

        AddHandler bgwRecalc.DoWork, AddressOf bgwRecalc_DoWork
        AddHandler bgwRecalc.RunWorkerCompleted, AddressOf bgwRecalc_Completed

        Try
            bgwRecalc.RunWorkerAsync()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Items is cleared in place before loading starts, so bindings keep the same collection
    ''' instance. If the loader is still busy, nothing is cleared and no new load is started.
    ''' </summary>
    Public Overloads Sub LoadContestants(ByVal FileName As String)
        If bgwLoad.IsBusy Then
            MyData.LogIt("LoadContestants:Error", "Contestant load already running", MessageState.NormalError)
            Exit Sub
        End If
        HasFinishedLoading = False
        ' bgw_DoWork reads this field once it starts, so it must be assigned before
        ' RunWorkerAsync.
        LoadFilename = FileName
        Items.Clear()
        Try
            If Not bgwLoad.IsBusy Then
                bgwLoad.RunWorkerAsync()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' ExportTotalCount is fixed to the current row count before the worker starts, giving the
    ''' export display its total. ExportCount is then raised from the worker roughly every thousand
    ''' rows.
    ''' </summary>
    Public Sub SaveContestants(ByVal FileName As String)
        LoadFilename = FileName
        ExportCount = 0
        ExportTotalCount = Items.Count

        Dim bgwSave As New BackgroundWorker

        AddHandler bgwSave.DoWork, AddressOf bgwSave_DoWork
        AddHandler bgwSave.ProgressChanged, AddressOf bgwSave_ReportSomething
        AddHandler bgwSave.RunWorkerCompleted, AddressOf bgwSave_Completed
        ' Lets the worker raise ProgressChanged, which is routed to bgwSave_ReportSomething.
        bgwSave.WorkerReportsProgress = True

        Try
            bgwSave.RunWorkerAsync()
        Catch ex As Exception
            MsgBox("unable to save, worker in progress." + vbCrLf + ex.Message)
        End Try

    End Sub

    Public Event DoneLoading()
    Public Property HasFinishedLoading As Boolean = False

    ''' <summary>
    ''' Rows are added only by the load worker, always inside a Dispatcher.Invoke, so the collection
    ''' changes only on the UI thread.
    ''' </summary>
    Private _Items As New ObservableCollection(Of mContestantObject)
    Private _iLoadCounter As Integer = 0

    ''' <summary>
    ''' List with all contestants, all kind of reader/writer methods are called on this object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Items As ObservableCollection(Of mContestantObject)
        Get
            Return _Items
        End Get
        Set(value As ObservableCollection(Of mContestantObject))
            _Items = value
            OnPropertyChanged("Items")
        End Set
    End Property

    ''' <summary>
    ''' Rows read so far. UpdateCounters sets it on the UI thread every 100 non-blank lines and once
    ''' more at the end of a load.
    ''' </summary>
    Public Property iLoadCounter As Integer
        Get
            Return _iLoadCounter
        End Get
        Set(value As Integer)
            _iLoadCounter = value
            OnPropertyChanged("iLoadCounter")
        End Set
    End Property

    ''' <summary>
    ''' Result of DoSearch. The queries are deferred, so each enumeration re-reads Items, and
    ''' setting this property is what prompts bindings to enumerate again.
    ''' </summary>
    Private _SearchQuery As IEnumerable(Of mContestantObject)
    Public Property SearchQuery() As IEnumerable(Of mContestantObject)
        Get
            Return _SearchQuery
        End Get
        Set(value As IEnumerable(Of mContestantObject))
            _SearchQuery = value
            OnPropertyChanged("SearchQuery")
        End Set
    End Property


    Private _SearchForText As String = ""
    ''' <summary>
    ''' This setter, the two below it and the SelectedSortOrder setter all call DoSearch after
    ''' raising their change, so the query is rebuilt on every edit of any filter.
    ''' </summary>
    Public Property SearchForText() As String
        Get
            Return _SearchForText
        End Get
        Set(value As String)
            _SearchForText = value
            OnPropertyChanged("SearchForText")
            DoSearch()
        End Set
    End Property

    Private _SearchForAff As String = ""
    Public Property SearchForAff() As String
        Get
            Return _SearchForAff
        End Get
        Set(value As String)
            _SearchForAff = value
            OnPropertyChanged("SearchForAff")
            DoSearch()
        End Set
    End Property

    Private _SearchForCat As String = ""
    Public Property SearchForCat() As String
        Get
            Return _SearchForCat
        End Get
        Set(value As String)
            _SearchForCat = value
            OnPropertyChanged("SearchForCat")
            DoSearch()
        End Set
    End Property

    Private _SortOrders As ObservableCollection(Of mSortOnObject)
    Public Property SortOrders() As ObservableCollection(Of mSortOnObject)
        Get
            Return _SortOrders
        End Get
        Set(value As ObservableCollection(Of mSortOnObject))
            _SortOrders = value
            OnPropertyChanged("SortOrders")
        End Set
    End Property

    ''' <summary>
    ''' The sixth entry's second string is the value "FastestLap" that DoSearch checks for. The
    ''' other second strings read as Dynamic LINQ ordering clauses, such as more laps first with
    ''' ties broken by LastTime.
    ''' </summary>
    Private Sub SetupSorts()
        SortOrders = New ObservableCollection(Of mSortOnObject)
        SortOrders.Add(New mSortOnObject("On Bib", "BibNumber", False, False))
        SortOrders.Add(New mSortOnObject("On Gun Result", "SortLapcount Descending, LastTime", False, False))
        SortOrders.Add(New mSortOnObject("On Mat Result", "SortLapcount Descending, ResultTimespan, LastTime", False, False))
        SortOrders.Add(New mSortOnObject("On Warnings", "BibNumber", True, False))
        SortOrders.Add(New mSortOnObject("On Missed Checkpoints", "BibNumber", False, True))
        SortOrders.Add(New mSortOnObject("Fastest Lap", "FastestLap", False, False))
        ' Assigns the backing field, not the property, so building the sort list in the
        ' constructor does not run DoSearch against an empty Items.
        _SelectedSortOrder = SortOrders(0)
    End Sub

    Private _SelectedSortOrder As mSortOnObject
    Public Property SelectedSortOrder() As mSortOnObject
        Get
            Return _SelectedSortOrder
        End Get
        Set(value As mSortOnObject)
            _SelectedSortOrder = value
            OnPropertyChanged("SelectedSortOrder")
            DoSearch()
        End Set
    End Property

    Public Sub DoSearch()
        Dim strSQLWHERE As String = ""
        Dim strSQLORDERBY As String = ""
        Dim arrSearchParams As New List(Of String)

        ' Going through the property setter runs DoSearch once from inside this call; this call
        ' then continues and builds the query again from the same inputs.
        If SelectedSortOrder Is Nothing Then
            SelectedSortOrder = New mSortOnObject("On Bib", "BibNumber", False, False)
        End If

        ' Warning mode ignores all three search strings. It lists contestants that have manual
        ' tags or a non-zero low or high lap count, ordered by bib.
        If SelectedSortOrder.IsWarning Then
            SearchQuery = From x In Items
                                  Where x.hasManualTags = True Or x.LowLapCount > 0 Or x.HighLapCount > 0
                                  Order By x.BibNumber
                                  Select x
            Return
        End If

        ' Missed-checkpoint mode likewise ignores the search strings and shows only contestants
        ' with hasMissingLaps, by bib.
        If SelectedSortOrder.IsMissedChed Then
            SearchQuery = From x In Items
                                  Where x.hasMissingLaps = True
                                  Order By x.BibNumber
                                  Select x
            Return
        End If

        If SelectedSortOrder.SearchText = "FastestLap" Then
            ' Sorting descending on the boolean puts contestants that have a fastest lap first,
            ' then orders them by that lap's time ascending.
            strSQLORDERBY = "HasFastestLap DESC, FastestLapTimeSpan"
        Else
            strSQLORDERBY = SelectedSortOrder.SearchText
        End If

        Dim iCounter As Integer = 0
        If SearchForText <> "" Then
            ' Any text containing a dot is treated as a name or distance substring even when it is
            ' numeric. For example, "10.5" finds distances containing "10.5" rather than looking
            ' for bib 10.5.
            If SearchForText.Contains(".") Then
                strSQLWHERE = "(FullName.ToLower().Contains(@" & CStr(iCounter) & ") Or Distance.ToLower().Contains(@" & CStr(iCounter) & "))"
                iCounter += 1
                arrSearchParams.Add(SearchForText.ToLower)
            Else
                ' Plain numeric text is written straight into the expression without a
                ' placeholder. For example, "42" becomes "BibNumber=42", and iCounter stays 0 for
                ' the next clause.
                If IsNumeric(SearchForText) Then
                    strSQLWHERE = "BibNumber=" & SearchForText
                Else
                    ' Both the field and the parameter are lower-cased, which makes the substring
                    ' match case-insensitive.
                    strSQLWHERE = "(FullName.ToLower().Contains(@" & CStr(iCounter) & ") Or Distance.ToLower().Contains(@" & CStr(iCounter) & "))"
                    iCounter += 1
                    arrSearchParams.Add(SearchForText.ToLower)
                End If

            End If

        End If
        ' The placeholder index depends on what came before. For example, text "smith" with
        ' affiliation "club" yields "(FullName... Contains(@0) Or Distance... Contains(@0)) And
        ' Affiliation.ToLower().Contains(@1)" with parameters ["smith", "club"].
        If SearchForAff <> "" Then
            If strSQLWHERE = "" Then
                strSQLWHERE = "Affiliation.ToLower().Contains(@" & CStr(iCounter) & ")"
            Else
                strSQLWHERE = Trim(strSQLWHERE & " And Affiliation.ToLower().Contains(@" & CStr(iCounter) & ")")
            End If
            arrSearchParams.Add(SearchForAff.ToLower)
            iCounter += 1
        End If
        If SearchForCat <> "" Then
            If strSQLWHERE = "" Then
                ' "men" and "male" need exact equality because a substring test would also match
                ' "women" and "female"; for example, "female".Contains("male") is true. Every
                ' other category value uses a substring test.
                If SearchForCat.ToUpper = "MEN" Or SearchForCat.ToUpper = "MALE" Then
                    strSQLWHERE = "Categorie.ToLower()=(@" & CStr(iCounter) & ")"
                Else

                    strSQLWHERE = "Categorie.ToLower().Contains(@" & CStr(iCounter) & ")"
                End If
            Else
                If SearchForCat.ToUpper = "MEN" Or SearchForCat.ToUpper = "MALE" Then
                    strSQLWHERE = Trim(strSQLWHERE & " And Categorie.ToLower()=(@" & CStr(iCounter) & ")")

                Else

                    strSQLWHERE = Trim(strSQLWHERE & " And Categorie.ToLower().Contains(@" & CStr(iCounter) & ")")
                End If
            End If
            ' Lower-cased to match the lower-cased field on the left of both the equality and the
            ' Contains forms.
            arrSearchParams.Add(SearchForCat.ToLower)
            iCounter += 1
        End If

        ' With all three strings empty, strSQLWHERE is still empty, so only the ordering is
        ' applied.
        If SearchForText = "" And SearchForAff = "" And SearchForCat = "" Then
            SearchQuery = Items.AsQueryable.OrderBy(strSQLORDERBY)
        Else
            SearchQuery = Items.AsQueryable.Where(strSQLWHERE, arrSearchParams.ToArray).OrderBy(strSQLORDERBY)
        End If


    End Sub

    ''' <summary>
    ''' Load progress is bound to the UI, so the update is marshalled with Invoke, which blocks the
    ''' worker until the UI thread has applied it. An exception here is ignored and loading carries
    ''' on.
    ''' </summary>
    Private Sub UpdateCounters(ByVal iCounter As Integer)
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                iLoadCounter = iCounter
                                                MyData.LoadingDataObject.NoContestants = iCounter
                                            End Sub, DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collapsed by default. The save worker makes it visible at its first progress report, and
    ''' bgwSave_Completed collapses it again.
    ''' </summary>
    Private _ExportVisibility As Windows.Visibility = Windows.Visibility.Collapsed
    Public Property ExportVisibility() As Windows.Visibility
        Get
            Return _ExportVisibility
        End Get
        Set(value As Windows.Visibility)
            _ExportVisibility = value
            OnPropertyChanged("ExportVisibility")
        End Set
    End Property

    Private _ExportCount As Integer
    Public Property ExportCount() As Integer
        Get
            Return _ExportCount
        End Get
        Set(value As Integer)
            _ExportCount = value
            OnPropertyChanged("ExportCount")
        End Set
    End Property

    Private _ExportTotalCount As Integer
    Public Property ExportTotalCount() As Integer
        Get
            Return _ExportTotalCount
        End Get
        Set(value As Integer)
            _ExportTotalCount = value
            OnPropertyChanged("ExportTotalCount")
        End Set
    End Property

    ''' <summary>
    ''' Same marshalling as UpdateCounters, for the recalculation count.
    ''' </summary>
    Private Sub UpdateRecalcCounter(ByVal iCounter As Integer)
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                MyData.LoadingDataObject.CurrRecalc = iCounter
                                            End Sub, DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Walks Items by index on the worker thread but runs each SortTimesAndRecalc on the UI thread
    ''' through a blocking Invoke. iCounter starts at 0, so the counter is reported at x = 100, 200,
    ''' 300 and so on, then once more with Items.Count after the loop.
    ''' </summary>
    Private Sub bgwRecalc_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim iCounter As Integer

        Try
            For x As Integer = 0 To Items.Count - 1
                ' Contestants with no recorded times are skipped.
                If Items(x).AllTimes.Count > 0 Then
                    Try
                        MyData.MyForm.Dispatcher.Invoke(Sub()
                                                            Items(x).SortTimesAndRecalc()
                                                        End Sub, DispatcherPriority.Normal)
                    Catch ex As Exception
                        MsgBox("Error recalculating results: Dispatcher:" + vbCrLf + ex.Message)
                    End Try
                End If
                If iCounter = 100 Then
                    UpdateRecalcCounter(x)
                    iCounter = 0
                End If
                iCounter += 1
            Next
        Catch ex As Exception
            ' An exception outside the per-item Invoke ends the loop. The final counter update
            ' below still runs.
            MyData.DebugToFile("bgwRecalc_DoWork:Error" + vbCrLf + ex.Message)
        End Try
        UpdateRecalcCounter(Items.Count)


    End Sub

    ''' <summary>
    ''' Nothing else in this class waits for this flag.
    ''' </summary>
    Private Sub bgwRecalc_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)

        MyData.FLAG_RECALCDONE = True
    End Sub

    ''' <summary>
    ''' Raised after bgw_DoWork returns. It replaces the line-based progress count with the actual
    ''' number of contestants added.
    ''' </summary>
    Private Sub bgw_LoadCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        UpdateCounters(Items.Count)

        Dim conts As New List(Of DalleNix.Common.mContestantObject)
        For Each c As mContestantObject In Items
            conts.Add(c.ToLibObject)
        Next
        MyData.FLAG_CONTESTANTSDONE = True
        ' With no contestants loaded, no TagMap.AddIndex call happened in this load, so the
        ' tag-map flag is set here as well.
        If Items.Count = 0 Then
            MyData.FLAG_TAGMAPINDEXERDONE = True
        End If
    End Sub

    Private Sub bgw_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim bgw As BackgroundWorker = sender
        ' Counts every non-blank line, including comment lines and rows that failed, and is used
        ' only for progress. It can therefore end above Items.Count.
        Dim iBib As Integer
        Dim iUpdateCnt As Integer
        Dim iCnt As Integer
        ' Column holding the key#value extra data: 10 in the full layout, or 8 when column 8
        ' already contains '#'. For example, "Ann;;Lee;12;0;Club;F;10K;age#30" has '#' in column
        ' 8, so email and phone are skipped and the extra data is read from column 8.
        Dim iDefault As Integer
        Dim bItemExists As Boolean

        ' These local lists remove exact-case repeats so that a value already seen costs no
        ' dispatcher round trip. The shared UI lists are compared case-insensitively inside the
        ' Invoke calls.
        Dim arrDistances As New List(Of String)
        Dim arrCategories As New List(Of String)
        Dim arrAffiliations As New List(Of String)

        '---- scan for distances ----
        For Each sDistance As mDistanceObject In MyData.Distances.Items
            Dim _Dist As String = sDistance.DistanceName
            ' arrDistances is seeded in the order of MyData.Distances.Items, so a position found
            ' in it later is used directly as an index into that collection.
            If Trim(_Dist) <> "" Then arrDistances.Add(_Dist)
            If Trim(_Dist) <> "" Then
                Try
                    MyData.MyForm.Dispatcher.Invoke(Sub()
                                                        Dim bExists As Boolean = False
                                                        For Each _s As String In MyData.ListDistances
                                                            If _s.ToUpper = _Dist.ToUpper Then
                                                                bExists = True
                                                                Exit For
                                                            End If
                                                        Next
                                                        If Not bExists Then MyData.ListDistances.Add(_Dist)
                                                    End Sub, DispatcherPriority.Normal)
                Catch ex As Exception
                    bgw.ReportProgress(-1, "VMContestant:AddDistances" + vbCrLf + ex.Message)
                End Try
            End If

        Next


        ' If the file does not exist, no rows are read. The counters are still updated and the
        ' completed handler still runs.
        If System.IO.File.Exists(LoadFilename) Then
            Try
                Dim fileReader As System.IO.StreamReader
                fileReader = New System.IO.StreamReader(LoadFilename, System.Text.Encoding.UTF8)
                Dim sLine As String

                Do
                    ' The last ReadLine returns Nothing. Trim(Nothing) gives "" in Visual Basic,
                    ' so that final pass skips the body and the Loop Until test then ends the
                    ' loop.
                    sLine = fileReader.ReadLine()
                    If Trim(sLine) <> "" Then
                        Dim sFirst As String = ""
                        Try
                            sFirst = Mid(sLine, 1, 1)
                        Catch ex As Exception

                        End Try
                        ' Lines whose first character is ', # or / are treated as comments: they
                        ' are counted for progress but produce no contestant.
                        If sFirst <> "'" And sFirst <> "#" And sFirst <> "/" And sFirst <> "" Then
                            Try

                                ' Column layout: 0 first name, 1 middle name, 2 last name, 3 bib,
                                ' 4 lap correction, 5 affiliation, 6 category, 7 distance, 8
                                ' email, 9 phone, 10 extra data, 11 state. There is no escaping,
                                ' so a ';' inside a value shifts every later column.
                                Dim arrContestant() As String = sLine.Split(";")
                                Dim oContestant As New mContestantObject(MyData)

                                ' Assignment stops at the first missing column or non-numeric bib.
                                ' Fields already set are kept, and the rest keep whatever a new
                                ' mContestantObject starts with.
                                Try
                                    oContestant.FirstName = arrContestant(0)
                                    oContestant.MiddelName = arrContestant(1)
                                    oContestant.LastName = arrContestant(2)
                                    oContestant.BibNumber = CInt(arrContestant(3))
                                    oContestant.Affiliation = arrContestant(5)
                                    oContestant.Categorie = arrContestant(6)
                                    oContestant.Distance = arrContestant(7)

                                Catch ex As Exception

                                End Try
                                iDefault = 10

                                If arrContestant.Length > 8 Then
                                    If arrContestant(8).Contains("#") Then
                                        iDefault = 8
                                    Else
                                        Try
                                            oContestant.Email = Trim(arrContestant(8))
                                        Catch ex As Exception
                                            MsgBox("Error reading email" + vbCrLf + ex.Message)
                                        End Try

                                        If arrContestant.Length > 9 Then
                                            Try
                                                oContestant.Phone = Trim(arrContestant(9))
                                            Catch ex As Exception
                                                MsgBox("Error reading phoneno" + vbCrLf + ex.Message)
                                            End Try

                                        End If
                                    End If

                                End If

                                Try
                                    ' State is read only when there are at least 12 columns. The
                                    ' match is case-insensitive, and unrecognised text falls back
                                    ' to Normal.
                                    If arrContestant.Length > 11 Then
                                        Select Case Trim(arrContestant(11)).ToUpper
                                            Case "NORMAL"
                                                oContestant.State = ContestantState.Normal
                                            Case "DNF"
                                                oContestant.State = ContestantState.DNF
                                            Case "DNS"
                                                oContestant.State = ContestantState.DNS
                                            Case "DQ"
                                                oContestant.State = ContestantState.DQ
                                            Case Else
                                                oContestant.State = ContestantState.Normal
                                        End Select
                                    End If
                                Catch ex As Exception

                                End Try

                                If Not arrCategories.Contains(oContestant.Categorie) Then
                                    arrCategories.Add(oContestant.Categorie)
                                    Try
                                        MyData.MyForm.Dispatcher.Invoke(Sub()
                                                                            Dim bExists As Boolean = False
                                                                            For Each _s As String In MyData.ListCategories
                                                                                If _s.ToUpper = oContestant.Categorie.ToUpper Then
                                                                                    bExists = True
                                                                                    Exit For
                                                                                End If
                                                                            Next
                                                                            If Not bExists Then MyData.ListCategories.Add(oContestant.Categorie)
                                                                        End Sub, DispatcherPriority.Normal)
                                    Catch ex As Exception
                                        bgw.ReportProgress(-1, "VMContestant:AddCategory" + vbCrLf + ex.Message)
                                    End Try
                                End If
                                If Not arrAffiliations.Contains(oContestant.Affiliation) Then
                                    arrAffiliations.Add(oContestant.Affiliation)
                                    Try
                                        MyData.MyForm.Dispatcher.Invoke(Sub()
                                                                            Dim bExists As Boolean = False
                                                                            For Each _s As String In MyData.ListAffiliations
                                                                                If _s.ToUpper = oContestant.Affiliation.ToUpper Then
                                                                                    bExists = True
                                                                                    Exit For
                                                                                End If
                                                                            Next
                                                                            If Not bExists Then MyData.ListAffiliations.Add(oContestant.Affiliation)
                                                                        End Sub, DispatcherPriority.Normal)
                                    Catch ex As Exception
                                        bgw.ReportProgress(-1, "VMContestant:AddAffiliation" + vbCrLf + ex.Message)
                                    End Try
                                End If

                                Try
                                    ' Parsed only when the chosen column exists and is not blank;
                                    ' its contents are handed to ParseExtraData unchanged.
                                    If arrContestant.Length > iDefault Then
                                        If Trim(arrContestant(iDefault)) <> "" Then
                                            oContestant.ParseExtraData(arrContestant(iDefault))
                                        End If
                                    End If
                                Catch ex As Exception
                                    MsgBox("Error on extradata" + vbCrLf + ex.Message)
                                End Try

                                ' Blank values get placeholders: an empty name becomes the
                                ' "lblEmpty" resource text followed by the bib number, a blank
                                ' distance becomes "lblUnused", and a blank affiliation or
                                ' category becomes "-".
                                If Trim(oContestant.FullName) = "" Then
                                    oContestant.FirstName = MyData.GetResource("lblEmpty", "")
                                    oContestant.LastName = oContestant.BibNumber.ToString
                                End If
                                If Trim(oContestant.Distance) = "" Then
                                    oContestant.Distance = MyData.GetResource("lblUnused", "")
                                End If
                                If Trim(oContestant.Affiliation) = "" Then
                                    oContestant.Affiliation = "-"
                                End If
                                If Trim(oContestant.Categorie) = "" Then
                                    oContestant.Categorie = "-"
                                End If

                                iCnt = 0
                                bItemExists = False
                                ' Distance names are matched case-sensitively here, and
                                ' DistanceIndex becomes the position of the match.
                                For Each s As String In arrDistances
                                    If s = oContestant.Distance Then
                                        bItemExists = True
                                        oContestant.DistanceIndex = iCnt
                                        Exit For
                                    End If
                                    iCnt += 1
                                Next

                                ' A distance not seen before is appended to both arrDistances and
                                ' MyData.Distances, so iCnt, which counted past every existing
                                ' entry, equals its new index. For example, with three configured
                                ' distances a row with an unknown distance gets DistanceIndex 3.
                                If Not bItemExists And Trim(oContestant.Distance) <> "" Then
                                    arrDistances.Add(oContestant.Distance)
                                    Try

                                        MyData.MyForm.Dispatcher.Invoke(Sub()
                                                                            MyData.Distances.AddDistance(oContestant.Distance)
                                                                            MyData.ListDistances.Add(oContestant.Distance)
                                                                            MyData.Distances.SaveDistances()
                                                                        End Sub, DispatcherPriority.Normal)
                                    Catch ex As Exception
                                        bgw.ReportProgress(-1, "VMContestant:AddDistance" + vbCrLf + ex.Message)
                                    End Try

                                    oContestant.DistanceIndex = iCnt
                                    ' Such a contestant gets only a Finish checkpoint instead of
                                    ' copies of the distance's checkpoint list.
                                    oContestant.CheckPoints.Add(New mCheckpointTimeObject(oContestant, "Finish", CheckPointType.Finish))

                                Else
                                    Try
                                        ' Polls every 50 ms until MyData.Distances.Items has an
                                        ' entry at DistanceIndex, because the lines that follow
                                        ' index that collection directly.
                                        Do While MyData.Distances.Items.Count < oContestant.DistanceIndex + 1
                                            Thread.Sleep(50)
                                        Loop
                                    Catch ex As Exception
                                        bgw.ReportProgress(-1, "VMContestant:ThreadingError" + vbCrLf + ex.Message)
                                    End Try

                                    ' Each checkpoint defined on the distance becomes a time slot
                                    ' on the contestant, with the same name and type.
                                    For Each cp As mCheckpointObject In MyData.Distances.Items(oContestant.DistanceIndex).CheckPoints
                                        oContestant.CheckPoints.Add(New mCheckpointTimeObject(oContestant, cp.CheckpointName, cp.Type))
                                    Next
                                    ' A gun time is added only when the distance is Started or
                                    ' Finished; otherwise the contestant starts without one.
                                    If MyData.Distances.Items(oContestant.DistanceIndex).Status = DistanceState.Started Or MyData.Distances.Items(oContestant.DistanceIndex).Status = DistanceState.Finished Then
                                        oContestant.AddGunTime(MyData.Distances.Items(oContestant.DistanceIndex).GunTime)
                                    End If
                                End If

                                Try
                                    ' Column 4 is applied only when it is numeric; any other value
                                    ' leaves LapCorrection unchanged.
                                    If IsNumeric(arrContestant(4)) Then
                                        oContestant.LapCorrection = CInt(arrContestant(4))
                                    End If
                                Catch ex As Exception

                                End Try

                                Try
                                    ' Runs on the UI thread in this order: a clone goes to the
                                    ' data service, then the row is appended to Items and its bib
                                    ' is mapped to Items.Count - 1. That index is the new row's
                                    ' position, which holds because Items was cleared before the
                                    ' load and only this code appends to it.
                                    MyData.MyForm.Dispatcher.Invoke(Sub()
                                                                        oContestant.HasDistanceChanged = False
                                                                        MyData.DataService.NewAddContestant(oContestant.Clone)

                                                                        Items.Add(oContestant)
                                                                        MyData.TagMap.AddIndex(oContestant.BibNumber, Items.Count - 1)


                                                                    End Sub, DispatcherPriority.Normal)
                                Catch ex As Exception
                                    bgw.ReportProgress(-1, "VMContestant:AddContestant" + vbCrLf + ex.Message)
                                End Try


                                Try
                                    MyData.MyForm.Dispatcher.Invoke(Sub()
                                                                        ' Keeps the per-distance contestant count in step
                                                                        ' with the rows added, counting only rows that
                                                                        ' reached this point.
                                                                        MyData.Distances.Items(oContestant.DistanceIndex).NoContestants += 1
                                                                    End Sub, DispatcherPriority.Normal)
                                Catch ex As Exception
                                    bgw.ReportProgress(-1, "VMContestant:UpdateCounter" + vbCrLf + ex.Message)
                                End Try
                            Catch exInner As Exception
                                bgw.ReportProgress(-1, "VMContestant:InnerError" + vbCrLf + exInner.Message)
                            End Try
                        End If
                        iBib += 1
                        iUpdateCnt += 1
                        If iUpdateCnt = 100 Then
                            UpdateCounters(iBib)
                            iUpdateCnt = 0
                        End If
                    End If
                Loop Until sLine Is Nothing
                fileReader.Close()

                Dim c As Action =
                    Sub()
                        ' Tells the data service that the full set of contestants has been sent,
                        ' on the UI thread and only after the whole file was read.
                        MyData.DataService.NewDoneFullUpdate()
                    End Sub
                MyData.MyForm.Dispatcher.Invoke(c, DispatcherPriority.Normal)
            Catch exOuter As Exception
                bgw.ReportProgress(-1, "VMContestant:OuterError" + vbCrLf + exOuter.Message)
            End Try

        End If

        ' Reports the line count. bgw_LoadCompleted then replaces it with Items.Count.
        UpdateCounters(iBib)


    End Sub

#Region "Save"

    ''' <summary>
    ''' Builds the whole file in memory as one string, starting with five resource-provided header
    ''' lines, then replaces the file on disk in one write.
    ''' </summary>
    Private Sub bgwSave_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim iCnt As Integer = 0
        ' Countdown for export progress. Starting at 1000, the first report happens at row 1000,
        ' and after each reset the next comes 1001 rows later, at 2001, 3002 and so on.
        Dim iNNN As Integer = 1000
        Dim sLine As String

        Dim FileData As String = MyData.GetResource("prmptTXTHeader1", "") + vbCrLf + MyData.GetResource("prmptTXTHeader2", "") + vbCrLf

        FileData += MyData.GetResource("prmptTXTContestants1", "") + vbCrLf + MyData.GetResource("prmptTXTContestants2", "") + vbCrLf + MyData.GetResource("prmptTXTContestants3", "")

        For Each oCont As mContestantObject In Items
            ' Fields are written in the same order as the load columns 0 to 9, so a saved row has
            ' 12 columns, with extra data in column 10 and state in column 11, which is the layout
            ' read with iDefault = 10.
            sLine = oCont.FirstName + ";" + oCont.MiddelName + ";" + oCont.LastName + ";" + CStr(oCont.BibNumber) + ";" + CStr(oCont.LapCorrection) + ";" + oCont.Affiliation + ";" + oCont.Categorie + ";" + oCont.Distance + ";" + oCont.Email + ";" + oCont.Phone + ";"
            Dim i As Integer = 0
            ' Extra data is written as KeyName#KeyValue pairs separated by '^', all in one column.
            For Each kp As mKeyPair In oCont.ExtraData
                If i = 0 Then
                    sLine = sLine + kp.KeyName + "#" + kp.KeyValue
                Else
                    sLine = sLine + "^" + kp.KeyName + "#" + kp.KeyValue
                End If
                i += 1
            Next

            ' State is written as its enum name, such as DNF, which the loader matches
            ' case-insensitively.
            sLine = sLine + ";" + oCont.State.ToString

            FileData = FileData + vbCrLf + sLine
            If iNNN <= 0 Then
                ' ExportVisibility and ExportCount are bound, so they are changed on the UI
                ' thread.
                MyData.MyForm.Dispatcher.Invoke(Sub()
                                                    If ExportVisibility <> Windows.Visibility.Visible Then
                                                        ExportVisibility = Windows.Visibility.Visible
                                                    End If
                                                    ExportCount = iCnt
                                                End Sub, DispatcherPriority.Normal)
                iNNN = 1000
            Else
                iNNN -= 1
            End If
            iCnt += 1
        Next

        ' Final count once all rows are in FileData, even when no periodic report was made.
        MyData.MyForm.Dispatcher.Invoke(Sub()
                                            ExportCount = iCnt
                                        End Sub, DispatcherPriority.Normal)


        Try
            If System.IO.File.Exists(LoadFilename) Then
                ' Removes the previous file before writing; the write below runs only when no file
                ' exists at the path.
                Microsoft.VisualBasic.FileSystem.Kill(LoadFilename)
            End If
        Catch ex As Exception

        End Try
        Try
            If Not System.IO.File.Exists(LoadFilename) Then
                ' Written as UTF-8. The loader's StreamReader also uses UTF-8 and skips the
                ' byte-order mark this writer adds.
                Using _File As New System.IO.StreamWriter(LoadFilename, False, Encoding.UTF8)
                    _File.Write(FileData)
                    _File.Flush()
                    _File.Close()
                End Using
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Logs the progress UserState text under the "lblSaveContestants" resource label.
    ''' </summary>
    Private Sub bgwSave_ReportSomething(ByVal sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        Dim bgw As BackgroundWorker = sender
        MyData.LogIt(MyData.GetResource("lblSaveContestants", ""), CStr(e.UserState), MessageState.Info)
    End Sub

    ''' <summary>
    ''' Runs after the write. It hides the export display, resets the counters to the current list
    ''' size and rebuilds SearchQuery.
    ''' </summary>
    Private Sub bgwSave_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        MyData.LogIt(MyData.GetResource("lblContestantsSaved", ""), CStr(e.UserState), MessageState.Info)
        ExportVisibility = Windows.Visibility.Collapsed
        ExportCount = 0
        ExportTotalCount = Items.Count
        DoSearch()
    End Sub

#End Region

    ''' <summary>
    ''' The sort list is set up before anything can call DoSearch. The load worker and its two
    ''' handlers are wired once here for the life of the object.
    ''' </summary>
    Public Sub New(ByVal DF As vmMainWindow)
        MyData = DF
        SetupSorts()
        bgwLoad = New BackgroundWorker()
        AddHandler bgwLoad.RunWorkerCompleted, AddressOf bgw_LoadCompleted
        AddHandler bgwLoad.DoWork, AddressOf bgw_DoWork
    End Sub

End Class
