' Loads a chip-to-bib map from TagMap.txt in the event folder on a background worker, and marshals
' each entry onto the UI thread so that Items and the data service's chip codes grow together.
' When loading completes, a TagID-keyed dictionary is built for FindStartNo and FLAG_TAGMAPDONE is
' set. A second worker applies (bib, contestant index) messages queued by AddIndex, and a 100 ms
' one-shot timer reruns it until FLAG_CONTESTANTSDONE is set and the queue is empty; it then sets
' FLAG_TAGMAPINDEXERDONE. mTagMapObject holds one row, with -1 meaning unset.
Imports System.ComponentModel
Imports System.Windows.Threading

Public Class vmTagMap
    Inherits mBase

    ''' <summary>
    ''' Supplies the form dispatcher, settings, data service, logging and the completion flags that
    ''' the load and indexer set or check.
    ''' </summary>
    Private MyData As vmMainWindow

    Private bgwLoad As BackgroundWorker
    Private bgwIndexer As BackgroundWorker
    Private tmrIndexer As DispatcherTimer
    ''' <summary>
    ''' Keyed by chip TagID, built in bgw_LoadCompleted and extended by AddEntry, so FindStartNo
    ''' needs the load to have finished first.
    ''' </summary>
    Dim tagMapDictionary As Dictionary(Of Int64, mTagMapObject)
    ''' <summary>
    ''' Running total of applied index messages, added in batches by UpdateIndexerCounter and reset
    ''' by LoadTagMap; the iIndexCounter setter raises no change notification.
    ''' </summary>
    Private _iIndexCounter As Integer
    ''' <summary>
    ''' Filled by AddIndex and drained by bgwIndexer_DoWork; both sides lock on the list itself.
    ''' </summary>
    Private IndexWorkList As New List(Of mTagMapIndexMessage)
    ''' <summary>
    ''' Holds Items entries whose bib was already in the indexer's bib lookup; if it is non-empty
    ''' when indexing finishes, CheckForBadIndexes runs.
    ''' </summary>
    Private FailedIndexes As New List(Of mTagMapObject)

    Private _Items As New List(Of mTagMapObject)
    ''' <summary>
    ''' Only replacing the whole list raises PropertyChanged; Add and Clear on this plain List do
    ''' not.
    ''' </summary>
    Public Property Items As List(Of mTagMapObject)
        Get
            Return _Items
        End Get
        Set(value As List(Of mTagMapObject))
            _Items = value
            OnPropertyChanged("Items")
        End Set
    End Property


    Private _iLoadCounter As Integer = 0
    Public Property iLoadCounter As Integer
        Get
            Return _iLoadCounter
        End Get
        Set(value As Integer)
            _iLoadCounter = value
            OnPropertyChanged("iLoadCounter")
        End Set
    End Property

    Public Property iIndexCounter As Integer
        Get
            Return _iIndexCounter
        End Get
        Set(value As Integer)
            _iIndexCounter = value
        End Set
    End Property

    Public Sub AddIndex(BibNo As Integer, Index As Integer)
        SyncLock IndexWorkList
            IndexWorkList.Add(New mTagMapIndexMessage(BibNo, Index))
        End SyncLock

        Try
            ' If the worker is already running, the new message is still handled, because DoWork
            ' rereads the queue count after each batch and the completion handler restarts the
            ' timer while messages remain.
            If Not bgwIndexer.IsBusy Then
                bgwIndexer.RunWorkerAsync()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Clears Items, the counter, FailedIndexes and the data service's chip codes before starting,
    ''' so a reload does not duplicate entries; a second call during a load is logged and ignored.
    ''' </summary>
    Public Sub LoadTagMap()
        If bgwLoad.IsBusy Then
            MyData.LogIt("LoadTagMap:Error", "Tagmap load already running", MessageState.NormalError)
            Exit Sub
        End If
        Items.Clear()
        iIndexCounter = 0
        FailedIndexes.Clear()
        MyData.DataService.ClearChipCodeDict()
        Try
            bgwLoad.RunWorkerAsync()
        Catch ex As Exception
            MyData.LogIt("LoadTagMap:Error", ex.Message, MessageState.NormalError)
        End Try


    End Sub

    ''' <summary>
    ''' Returns an empty list or a list holding one clone, so callers can change the result without
    ''' touching the map.
    ''' </summary>
    Public Function FindStartNo(TagID As Int64) As List(Of mTagMapObject)
        Dim returnList As New List(Of mTagMapObject)

        Dim selectedItem As mTagMapObject
        tagMapDictionary.TryGetValue(TagID, selectedItem)
        If selectedItem IsNot Nothing Then
            returnList.Add(selectedItem.Clone)
        End If

        Return returnList

    End Function

    ''' <summary>
    ''' Dispatcher.Invoke blocks the load worker until the UI thread has set both counters.
    ''' </summary>
    Private Sub UpdateLoadCounter(iCounter As Integer)
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                iLoadCounter = iCounter
                                                MyData.LoadingDataObject.NoTagMap = iCounter
                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)

        Catch ex As Exception
            MsgBox("UpdateLoadCounter:Error" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Takes a delta, not a total: 250 messages give calls with 100, 100 and then the final 50, so
    ''' iIndexCounter ends at 250.
    ''' </summary>
    Private Sub UpdateIndexerCounter(iCounter As Integer)
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                iIndexCounter += iCounter
                                                MyData.LoadingDataObject.CurrIndexer = iIndexCounter
                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)

        Catch ex As Exception
            MsgBox("UpdateLoadCounter:Error" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the contestant index of the item at position ContIndex on the UI thread; an
    ''' out-of-range position throws inside Invoke and is logged.
    ''' </summary>
    Private Sub UpdateIndex(ContIndex As Integer, Index As Integer)

        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                Items(ContIndex).ContestantIndex = Index
                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)

        Catch ex As Exception
            MyData.LogIt("Dispatcher error indexing tagmap item " & ContIndex, ex.Message, MessageState.NormalError)
        End Try

    End Sub
    ''' <summary>
    ''' Called by the load worker for each accepted line; the tag is trimmed for both Items and the
    ''' chip-code store, and a failure is logged with the bib.
    ''' </summary>
    Private Sub AddTagToMap(BibNo As Integer, Tag As String)
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                Items.Add(New mTagMapObject(BibNo, Trim(Tag)))
                                                MyData.DataService.NewAddChipCode(Trim(Tag), BibNo)
                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)

        Catch ex As Exception
            MyData.LogIt("AddTagToMap:Error" & BibNo, ex.Message, MessageState.NormalError)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a bib for a chip on the UI thread (enter bib for an unknown tag): FindStartNo finds it
    ''' from now on, and TagMap.txt is saved so the entry stays after a reload.
    ''' </summary>
    Public Sub AddEntry(BibNo As Integer, Tag As String)
        Dim NewItem As New mTagMapObject(BibNo, Trim(Tag))
        Items.Add(NewItem)
        ' The indexer assignment replaces any existing entry for the same TagID instead of
        ' throwing, unlike the Add in bgw_LoadCompleted.
        tagMapDictionary(NewItem.TagID) = NewItem
        MyData.DataService.NewAddChipCode(Trim(Tag), BibNo)
        SaveTagMap()
    End Sub

    ''' <summary>
    ''' Rewrites the whole file from Items after deleting the old one.
    ''' </summary>
    Sub SaveTagMap()
        If IO.File.Exists(MyData.Settings.EventFolder & "\TagMap.txt") Then
            'File Exists
            Try
                Kill(MyData.Settings.EventFolder & "\TagMap.txt")
            Catch ex As Exception
                'Ignore
            End Try
        End If

        'Now we can create it afresh
        Dim sTagMapString As String
        ' The header starts with an apostrophe and is followed by a blank line; the loader only
        ' accepts lines whose first character is a digit, so it skips both.
        sTagMapString = "'" & MyData.GetResource("lblBib", "") & "," & MyData.GetResource("lblTag", "") & vbNewLine
        For Each TagItem In Items
            ' TagIDString writes the tag as 12-digit lowercase hex, which ConvertHextToInt parses
            ' back on reload.
            sTagMapString &= vbNewLine & TagItem.BibNumber & "," & TagItem.TagIDString
        Next

        Try
            Dim filename As String = MyData.Settings.EventFolder & "\TagMap.txt"
            Using writer As IO.StreamWriter = New IO.StreamWriter(filename)
                writer.Write(sTagMapString)
                writer.Flush()
                writer.Close()
            End Using
        Catch ex As Exception
            MsgBox("Unable to save tagmap!" & vbNewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Entries left at -1 are duplicate bibs that the indexer could not store. If bib 12 has tags A
    ''' and B and A got index 5, B copies 5. When no indexed entry with that bib exists, First
    ''' throws and the catch leaves the entry at -1.
    ''' </summary>
    Private Sub CheckForBadIndexes()

        For Each mItem In (From x In Items Where x.ContestantIndex = -1 Select x)
            'Ok we have a bad one
            Dim WuRaMa = mItem.BibNumber
            Try
                Dim MyCont As mTagMapObject = (From x In Items Where x.BibNumber = WuRaMa And x.ContestantIndex > -1).First
                If MyCont IsNot Nothing Then
                    mItem.ContestantIndex = MyCont.ContestantIndex
                Else
                    MsgBox("Warning tagmap corruption!")
                End If

            Catch ex As Exception

            End Try

        Next
        FailedIndexes.Clear()


    End Sub

    ''' <summary>
    ''' Finishes only when contestants are done and the queue is empty; otherwise the timer reruns
    ''' the worker after 100 ms, so this handler keeps polling until FLAG_CONTESTANTSDONE is set.
    ''' </summary>
    Private Sub bgwIndexer_LoadCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        If MyData.FLAG_CONTESTANTSDONE And IndexWorkList.Count = 0 Then
            If FailedIndexes.Count > 0 Then
                CheckForBadIndexes()
            End If
            MyData.FLAG_TAGMAPINDEXERDONE = True
        Else

            If Not tmrIndexer.IsEnabled Then
                tmrIndexer.Start()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds a bib lookup once per run, then takes batches from the queue under the lock and
    ''' applies them outside it, so AddIndex is not blocked while indexes are set.
    ''' </summary>
    Private Sub bgwIndexer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim iWorkCount As Integer = IndexWorkList.Count
        Dim CurrentWork As New List(Of mTagMapIndexMessage)
        Dim counter As Integer
        Dim processed As Integer
        Dim updateCounter As Integer
        Dim BibDictionary As New Dictionary(Of Integer, mTagMapObject)

        For Each TagMapItem In Items
            Try
                ' A duplicate bib makes Add throw; the first entry keeps the lookup slot and the
                ' duplicate is recorded in FailedIndexes.
                BibDictionary.Add(TagMapItem.BibNumber, TagMapItem)
            Catch ex As Exception
                FailedIndexes.Add(New mTagMapObject(TagMapItem.BibNumber, counter.ToString))
            End Try
            counter += 1
        Next
        counter = 0

        ' iWorkCount is reread after each batch, so messages queued during processing are handled
        ' in the same run.
        While iWorkCount > 0
            SyncLock IndexWorkList
                For Each WorkItem In IndexWorkList
                    CurrentWork.Add(New mTagMapIndexMessage(WorkItem.BibNo, WorkItem.Index))
                Next
                IndexWorkList.Clear()
            End SyncLock

            For Each WorkItem In CurrentWork
                counter = 0
                Dim BibNo As Integer = WorkItem.BibNo
                Dim Index As Integer = WorkItem.Index
                Try
                    Dim selectedItem As mTagMapObject
                    ' An unknown bib leaves selectedItem as Nothing; the message is counted but
                    ' changes nothing.
                    BibDictionary.TryGetValue(BibNo, selectedItem)
                    If selectedItem IsNot Nothing Then
                        ' Set directly on the worker thread, not through the dispatcher, so
                        ' PropertyChanged is raised from that thread.
                        selectedItem.ContestantIndex = Index
                    End If
                Catch ex As Exception

                End Try
                processed += 1
                updateCounter += 1
                ' Progress is pushed to the UI every 100 messages, and the remainder is pushed
                ' after the loop.
                If updateCounter = 100 Then
                    UpdateIndexerCounter(updateCounter)
                    updateCounter = 0
                End If
            Next
            CurrentWork.Clear()
            iWorkCount = IndexWorkList.Count
        End While
        UpdateIndexerCounter(updateCounter)

    End Sub

    Private Sub evttmrIndexer_Tick(sender As Object, e As EventArgs)
        Try
            ' The timer is stopped first, so each unfinished completion schedules exactly one
            ' rerun; if the worker is busy, its own completion restarts the timer.
            tmrIndexer.Stop()
            Try
                If Not bgwIndexer.IsBusy Then
                    bgwIndexer.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
        Catch ex As Exception
            MyData.LogIt("evttmrIndexer_Tick:Error", ex.Message, MessageState.NormalError)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the TagID lookup from Items; a duplicate TagID throws on Add and is skipped, so the
    ''' first entry wins for FindStartNo.
    ''' </summary>
    Private Sub bgw_LoadCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        tagMapDictionary = New Dictionary(Of Int64, mTagMapObject)
        For Each TagMapItem In Items
            Try
                tagMapDictionary.Add(TagMapItem.TagID, TagMapItem)
            Catch ex As Exception

            End Try

        Next
        MyData.LoadingDataObject.NoIndexer = Items.Count
        ' Set only after the dictionary exists, so code waiting on this flag can call FindStartNo.
        MyData.FLAG_TAGMAPDONE = True
    End Sub

    ''' <summary>
    ''' Reads the file line by line and expects "bib,tag" lines; the final Nothing returned by
    ''' ReadLine ends the loop.
    ''' </summary>
    Private Sub bgw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim TagCount As Integer
        Dim counter As Integer
        'Check to see if file exists!
        If IO.File.Exists(MyData.Settings.EventFolder & "\TagMap.txt") Then

            Try
                Dim sr As New IO.StreamReader(MyData.Settings.EventFolder & "\TagMap.txt")
                Dim line As String

                Do
                    line = sr.ReadLine()

                    If IsNumeric(Mid(line, 1, 1)) Then
                        'Possibly a valid line
                        Try
                            Dim ParsedLine = line.Split(",")
                            Dim BibNo As String = ParsedLine(0)
                            Dim TagID As String = ParsedLine(1)

                            ' The bib string is converted to Integer implicitly:
                            ' "101,00000abc1234" adds bib 101, while a non-numeric bib or a
                            ' missing comma throws, is logged and skips that line.
                            AddTagToMap(ParsedLine(0), ParsedLine(1))
                            TagCount += 1
                            ' counter counts lines read, not entries, and is only tested on lines
                            ' that start with a digit.
                            If counter = 100 Then
                                UpdateLoadCounter(TagCount)
                                counter = 0
                            End If


                        Catch ex As Exception
                            MyData.LogIt("Error loading tagmap item", ex.Message, MessageState.NormalError)

                        End Try
                    End If

                    counter += 1
                Loop Until line Is Nothing
                sr.Close()


            Catch ex As Exception
                MyData.LogIt("Error loading tagmap ", ex.Message, MessageState.NormalError)
            End Try


        End If
        ' Reports the final total, which is 0 when the file is missing.
        UpdateLoadCounter(TagCount)

    End Sub

    Public Sub New(MyDF As vmMainWindow)
        MyData = MyDF

        tmrIndexer = New DispatcherTimer()
        ' The TimeSpan arguments are days, hours, minutes, seconds and milliseconds, so the
        ' interval is 100 ms.
        tmrIndexer.Interval = New TimeSpan(0, 0, 0, 0, 100)
        AddHandler tmrIndexer.Tick, AddressOf evttmrIndexer_Tick

        bgwIndexer = New BackgroundWorker
        bgwIndexer.WorkerReportsProgress = False

        AddHandler bgwIndexer.RunWorkerCompleted, AddressOf bgwIndexer_LoadCompleted
        AddHandler bgwIndexer.DoWork, AddressOf bgwIndexer_DoWork

        bgwLoad = New BackgroundWorker
        bgwLoad.WorkerReportsProgress = False
        AddHandler bgwLoad.RunWorkerCompleted, AddressOf bgw_LoadCompleted
        AddHandler bgwLoad.DoWork, AddressOf bgw_DoWork

    End Sub
End Class

''' <summary>
''' One map row: bib, chip number and contestant index, each -1 until set.
''' </summary>
Public Class mTagMapObject
    Inherits mBase

    Private _BibNumber As Integer = -1
    Private _TagID As Int64 = -1
    Private _ContestantIndex As Integer = -1

    Public Property BibNumber As Integer
        Get
            Return _BibNumber
        End Get
        Set(value As Integer)
            _BibNumber = value
            OnPropertyChanged("BibNumber")
        End Set
    End Property

    ''' <summary>
    ''' Holds -1 when the tag text given to the constructor is not valid hex.
    ''' </summary>
    Public Property TagID As Int64
        Get
            Return _TagID
        End Get
        Set(value As Int64)
            _TagID = value
            OnPropertyChanged("TagID")
        End Set
    End Property

    Public ReadOnly Property TagIDString As String
        Get
            ' For example, TagID 0xABC1234 gives "abc1234", which is padded to "00000abc1234";
            ' longer values are not truncated.
            Return FormatTag(TagID.ToString("X").ToLower)
        End Get

    End Property

    Public Property ContestantIndex As Integer
        Get
            Return _ContestantIndex
        End Get
        Set(value As Integer)
            _ContestantIndex = value
            OnPropertyChanged("ContestantIndex")
        End Set
    End Property

    Private Function FormatTag(sIn As String) As String
        Dim sReturn = sIn
        ' Left-pads with zeros to at least 12 characters.
        While Len(sReturn) < 12
            sReturn = "0" & sReturn
        End While
        Return sReturn
    End Function

    Private Function ConvertHextToInt(sIn As String) As Int64
        Dim iReturn As Int64 = -1
        Try
            ' Parses base 16; invalid text throws, the exception is swallowed and -1 is returned.
            iReturn = Convert.ToInt64(sIn, 16)
        Catch ex As Exception

        End Try

        Return iReturn

    End Function

    ''' <summary>
    ''' Copies the three values into a new object, which raises its own change notifications as each
    ''' property is set.
    ''' </summary>
    Public Function Clone() As mTagMapObject
        Dim newMap As New mTagMapObject With {
            .BibNumber = BibNumber,
            .TagID = TagID,
            .ContestantIndex = ContestantIndex
        }

        Return newMap
    End Function

    Public Sub New()

    End Sub

    Public Sub New(iBibNumber As Integer, sTag As String)
        _BibNumber = iBibNumber
        ' Assigns the backing fields directly, so no PropertyChanged is raised, and
        ' ContestantIndex stays -1 until the indexer sets it.
        _TagID = ConvertHextToInt(sTag)
    End Sub

    Public Overrides Function ToString() As String
        ' Produces bib, 12-digit tag and contestant index, separated by commas.
        Return _BibNumber & "," & TagIDString & "," & ContestantIndex
    End Function
End Class
