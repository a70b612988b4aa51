' Backs the main tag map editing window, which keeps a list of start numbers paired with tag IDs.
' It loads the list from TagMap.txt in the background at startup, then changes it from two
' sources: tags read by a serial-port scanner, and values typed by the user through the command
' methods. Both routes act on the current OpMode (search, append or edit) and work on TheTagMap
' and SelectedTag. Selecting an entry copies its values into UserStartNo and UserTagID, which the
' manual commands then read. Edits set HasChanged, and SaveTagMap writes the list back in the same
' "StartNo,Tag" line format that the loaders parse.
Imports Microsoft.Win32
Partial Class vmMainWindow
    Inherits mBase

    ''' <summary>
    ''' Build number that FormHeader includes in the window title.
    ''' </summary>
    Public Const iBuildNo As Integer = 155

#Region "Members"
    ''' <summary>
    ''' The window that owns this view model; it is used for resource lookups and for its
    ''' Dispatcher.
    ''' </summary>
    Private MyForm As MainWindow
    ''' <summary>
    ''' Raised from the SelectedTag setter whenever a non-null entry is selected, so the view can
    ''' scroll to that entry.
    ''' </summary>
    Public Event ScrollIntoView(ByVal ItemToShow As mEditTagMapObject)

    ''' <summary>
    ''' Serial-port scanner; each tag it reads arrives through evtComDataRec.
    ''' </summary>
    Private TagScanner As SplitTimeLib.Comport.ComportConnector

    ''' <summary>
    ''' Pack URIs of the images in this assembly that OpMode assigns to ModeImage for each mode.
    ''' </summary>
    Private Const cModeSearchImage As String = "/TagMapManager;component/Images/Search.png"
    Private Const cModeAppendImage As String = "/TagMapManager;component/Images/Add2.png"
    Private Const cModeEditImage As String = "/TagMapManager;component/Images/Edit2.png"
#End Region

#Region "Propertys"
#Region "Properties"
    
    Private _Settings As mSettings
    Public Property Settings() As mSettings
        Get
            Return _Settings
        End Get
        Set(value As mSettings)
            _Settings = value
            OnPropertyChanged("Settings")
        End Set
    End Property

    Private _DisplayMessage As String
    Public Property DisplayMessage() As String
        Get
            Return _DisplayMessage
        End Get
        Set(value As String)
            ' MessageTag is toggled to "False" and back to "True" around the change, so a binding
            ' on it sees a transition on every assignment, even when the same message is set
            ' twice.
            MessageTag = "False"
            _DisplayMessage = value
            OnPropertyChanged("DisplayMessage")
            MessageTag = "True"
        End Set
    End Property

    Private _MessageTag As String
    Public Property MessageTag() As String
        Get
            Return _MessageTag
        End Get
        Set(value As String)
            _MessageTag = value
            OnPropertyChanged("MessageTag")
        End Set
    End Property


    Private _SelectedComport As String
    Public Property SelectedComport() As String
        Get
            Return _SelectedComport
        End Get
        Set(value As String)
            _SelectedComport = value
            OnPropertyChanged("SelectedComport")
        End Set
    End Property


    Private _TagMapFolder As String = ""
    Public Property TagMapFolder() As String
        Get
            Return _TagMapFolder
        End Get
        Set(value As String)
            _TagMapFolder = value
            OnPropertyChanged("TagMapFolder")
        End Set
    End Property

    Private _TheTagMap As New ObjectModel.ObservableCollection(Of mEditTagMapObject)
    Public Property TheTagMap() As ObjectModel.ObservableCollection(Of mEditTagMapObject)
        Get
            Return _TheTagMap
        End Get
        Set(value As ObjectModel.ObservableCollection(Of mEditTagMapObject))
            _TheTagMap = value
            OnPropertyChanged("TheTagMap")
        End Set
    End Property

    Private _SelectedTag As mEditTagMapObject
    Public Property SelectedTag() As mEditTagMapObject
        Get
            Return _SelectedTag
        End Get
        Set(value As mEditTagMapObject)
            ' The selection is pushed into the manual entry fields, so a later DoActionExecute
            ' works on the selected entry's values; clearing the selection resets them to start
            ' number 1 and an empty tag.
            _SelectedTag = value
            OnPropertyChanged("SelectedTag")
            If _SelectedTag IsNot Nothing Then
                UserStartNo = _SelectedTag.StartNo
                UserTagID = _SelectedTag.TAG
                RaiseEvent ScrollIntoView(_SelectedTag)
            Else
                UserStartNo = 1
                UserTagID = ""
            End If
        End Set
    End Property

    Private _ModeAddBlurr As Integer = 0
    Public Property ModeAddBlurr() As Integer
        Get
            Return _ModeAddBlurr
        End Get
        Set(value As Integer)
            _ModeAddBlurr = value
            OnPropertyChanged("ModeAddBlurr")
        End Set
    End Property

    Private _ModeEditBlurr As Integer = 0
    Public Property ModeEditBlurr() As Integer
        Get
            Return _ModeEditBlurr
        End Get
        Set(value As Integer)
            _ModeEditBlurr = value
            OnPropertyChanged("ModeEditBlurr")
        End Set
    End Property

    Private _ModeSearchBlurr As Integer = 20
    Public Property ModeSearchBlurr() As Integer
        Get
            Return _ModeSearchBlurr
        End Get
        Set(value As Integer)
            _ModeSearchBlurr = value
            OnPropertyChanged("ModeSearchBlurr")
        End Set
    End Property

    Private _OpMode As EditTagMapMode = EditTagMapMode.ModeSearch
    Public Property OpMode() As EditTagMapMode
        Get
            Return _OpMode
        End Get
        Set(value As EditTagMapMode)
            _OpMode = value
            OnPropertyChanged("OpMode")
            ' Exactly one of the three Blurr values is 20 (the active mode) and the others are 0;
            ' an unknown mode sets all three to 0 and shows the search image.
            Select Case value
                Case EditTagMapMode.ModeAppend
                    ModeAddBlurr = 20
                    ModeEditBlurr = 0
                    ModeSearchBlurr = 0
                    ModeImage = cModeAppendImage
                    ModeText = GetResource("lblModeAppend")
                Case EditTagMapMode.ModeEdit
                    ModeAddBlurr = 0
                    ModeEditBlurr = 20
                    ModeSearchBlurr = 0
                    ModeImage = cModeEditImage
                    ModeText = GetResource("lblModeEdit")
                Case EditTagMapMode.ModeSearch
                    ModeAddBlurr = 0
                    ModeEditBlurr = 0
                    ModeSearchBlurr = 20
                    ModeImage = cModeSearchImage
                    ModeText = GetResource("lblModeSearch")
                Case Else
                    ModeAddBlurr = 0
                    ModeEditBlurr = 0
                    ModeSearchBlurr = 0
                    ModeImage = cModeSearchImage
                    ModeText = GetResource("Search")
            End Select
        End Set
    End Property

    Private _UserStartNo As Integer
    Public Property UserStartNo() As Integer
        Get
            Return _UserStartNo
        End Get
        Set(value As Integer)
            _UserStartNo = value
            OnPropertyChanged("UserStartNo")
        End Set
    End Property
    Private _UserTagID As String
    Public Property UserTagID() As String
        Get
            Return _UserTagID
        End Get
        Set(value As String)
            _UserTagID = value
            OnPropertyChanged("UserTagID")
        End Set
    End Property

    ''' <summary>
    ''' For example, this evaluates to "Tag Manager - Build 155.".
    ''' </summary>
    Private _FormHeader As String = "Tag Manager - Build " & iBuildNo & "."
    Public Property FormHeader() As String
        Get
            Return _FormHeader
        End Get
        Set(value As String)
            _FormHeader = value
            OnPropertyChanged("FormHeader")
        End Set
    End Property

    ''' <summary>
    ''' True until the background load of TagMap.txt has completed.
    ''' </summary>
    Public Property isLoading As Boolean = True

    Private _HasChanged As Boolean = False
    Public Property HasChanged() As Boolean
        Get
            Return _HasChanged
        End Get
        Set(value As Boolean)
            _HasChanged = value
            OnPropertyChanged("HasChanged")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns the window resource for the key as a string, or "" when the key is not found,
    ''' because ToString on a missing resource throws and the exception is swallowed.
    ''' </summary>
    Private Function GetResource(ByVal ResourceKey As String) As Object
        Dim iResString As String = ""
        Try
            iResString = MyForm.TryFindResource(ResourceKey).ToString
        Catch ex As Exception

        End Try
        Return iResString
    End Function

    ''' <summary>
    ''' Returns the last entry whose tag equals Tag, or Nothing when no entry matches, because the
    ''' function's return value is never assigned in that case.
    ''' </summary>
    Private Function SearchAnRescue(ByVal Tag As String) As mEditTagMapObject
        For Each iTagItem As mEditTagMapObject In TheTagMap
            If iTagItem.TAG = Tag Then
                SearchAnRescue = iTagItem
            End If
        Next
    End Function

#End Region

    ''' <summary>
    ''' Dispatcher.Invoke runs the handling synchronously on the window's UI thread, whatever thread
    ''' raises DataReceived, so the bound collection and properties are only changed there; any
    ''' exception is swallowed.
    ''' </summary>
    Private Sub evtComDataRec(ByVal ComData As String)
        Dim iComData As String = ComData

        Try
            MyForm.Dispatcher.Invoke(Sub()
                                         dispComDataRec(iComData)
                                     End Sub,
                                     Windows.Threading.DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Routes one scanned tag by the current mode: search selects the entry, append adds it, and
    ''' edit replaces the selected entry's tag.
    ''' </summary>
    Private Sub dispComDataRec(ByVal ComData As String)
        Select Case OpMode
            Case EditTagMapMode.ModeSearch
                SearchTag(ComData)
            Case EditTagMapMode.ModeAppend
                Dim iPresent As Boolean = False
                ' Tracks the highest start number seen; the new tag gets that value plus one. For
                ' start numbers 3, 7 and 5 the new entry gets 8, and on an empty map it gets 1.
                Dim iNumCounter As Integer = 0
                For Each TagMapItem As mEditTagMapObject In TheTagMap
                    If iNumCounter < TagMapItem.StartNo Then
                        iNumCounter = TagMapItem.StartNo
                    End If
                    ' A tag that is already in the map stops the scan with a warning and nothing
                    ' is added; the loop exits early in that case, but by then no new entry will
                    ' be built.
                    If TagMapItem.TAG = ComData Then
                        MsgBox(GetResource("errInTagFile") & " [" & TagMapItem.StartNo & "].", vbExclamation, "Waring!")
                        iPresent = True
                        Exit For
                    End If
                Next
                If Not iPresent Then
                    iNumCounter += 1
                    Dim iTMO As New mEditTagMapObject(ComData, iNumCounter, GetResource("lblTagAdded"))
                    TheTagMap.Add(iTMO)
                    SelectedTag = iTMO
                    HasChanged = True
                End If
            Case EditTagMapMode.ModeEdit
                ' The scanned tag is rejected if any entry, including the selected one, already
                ' carries it; otherwise it replaces the selected entry's tag and marks the note.
                If SelectedTag IsNot Nothing Then
                    Dim iHasMatch As mEditTagMapObject = SearchAnRescue(ComData)
                    If iHasMatch Is Nothing Then
                        SelectedTag.TAG = ComData
                        SelectedTag.Note = GetResource("lblTagChanged")
                        HasChanged = True
                    Else
                        MsgBox(GetResource("errEditTagInFile") & " [" & iHasMatch.StartNo & "].", vbExclamation, "Waring!")
                    End If
                Else
                    ' With nothing selected, a scan in edit mode behaves like a search.
                    SearchTag(ComData)
                End If

        End Select
    End Sub


    ''' <summary>
    ''' Selects the last entry whose tag matches. When nothing matches, a non-silent call shows a
    ''' message and keeps the current selection, while a silent call clears the selection.
    ''' </summary>
    Private Sub SearchTag(ByVal Tag As String, Optional BeSilent As Boolean = False)
        Dim iPresent As Boolean = False
        For Each TagMapItem As mEditTagMapObject In TheTagMap
            If TagMapItem.TAG = Tag Then
                SelectedTag = TagMapItem
                iPresent = True
            End If
        Next
        If Not iPresent Then
            If Not BeSilent Then
                MsgBox("Tag [" & Tag & "] not found.")
            Else
                SelectedTag = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and only reads the file; each parsed entry is handed to
    ''' ReportProgress, so TheTagMap itself is filled in bgwLoading_ProgressChanged.
    ''' </summary>
    Private Sub bgwLoading_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim iWorker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Dim iCounter As Integer

        If System.IO.File.Exists(TagMapFolder & "\TagMap.txt") Then
            Dim objReader As System.IO.StreamReader
            Dim sLine As String
            Try
                objReader = New System.IO.StreamReader(TagMapFolder & "\TagMap.txt")
                Do
                    sLine = objReader.ReadLine()
                    ' Only lines whose first character is a digit are parsed, which skips the
                    ' "'Startnumber,Tag" header that SaveTagMap writes.
                    If IsNumeric(Mid(sLine, 1, 1)) Then
                        Try
                            ' For a line such as "12,ABC" this gives start number 12 and tag
                            ' "ABC"; fields after the second are ignored, and a line without a
                            ' comma or with a non-numeric start fails only that line.
                            Dim SplitText() As String = sLine.Split(CType(",", Char()))

                            Dim iStartNo As String = SplitText(0)
                            Dim iTag As String = SplitText(1)


                            iCounter += 1
                            iWorker.ReportProgress(iCounter, New mEditTagMapObject(iTag, CInt(iStartNo)))
                        Catch ex As Exception
                            MsgBox("Error loading tagmap item" & vbCrLf & ex.Message)
                        End Try
                    End If
                Loop Until sLine Is Nothing
                objReader.Close()
            Catch Ex As Exception
                MsgBox("Error loading tagmap " & vbCrLf & Ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Marks the startup load as finished, whether or not the file existed or loaded without
    ''' errors.
    ''' </summary>
    Private Sub bgwLoading_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        isLoading = False
    End Sub

    ''' <summary>
    ''' Adds each entry reported by bgwLoading_DoWork, so the bound collection is not changed inside
    ''' DoWork; failures are ignored.
    ''' </summary>
    Private Sub bgwLoading_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        Try
            TheTagMap.Add(CType(e.UserState, mEditTagMapObject))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Parses the file with the same line rules as the background loader, but synchronously.
    ''' Entries are appended to the current map without any duplicate check, and bad lines or read
    ''' errors are silently skipped.
    ''' </summary>
    Private Sub OpenTagMap(ByVal FileName As String)
        If System.IO.File.Exists(FileName) Then
            Dim objReader As System.IO.StreamReader
            Dim sLine As String
            Dim iCounter As Integer
            Try
                objReader = New System.IO.StreamReader(FileName)
                Do
                    sLine = objReader.ReadLine()
                    If IsNumeric(Mid(sLine, 1, 1)) Then
                        Try
                            Dim SplitText() As String = sLine.Split(CType(",", Char()))

                            Dim iStartNo As String = SplitText(0)
                            Dim iTag As String = SplitText(1)

                            TheTagMap.Add(New mEditTagMapObject(SplitText(1), CInt(SplitText(0))))
                            iCounter += 1
                        Catch ex As Exception

                        End Try
                    End If
                Loop Until sLine Is Nothing
                objReader.Close()
            Catch Ex As Exception
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Builds the whole file text first: a header line starting with an apostrophe, then one
    ''' "StartNo,TAG" line per entry in collection order, joined with CRLF.
    ''' </summary>
    Private Sub SaveTagMap(ByVal FileName As String, ByVal Append As Boolean)
        Dim sLine As String
        sLine = "'" & "Startnumber" & "," & "Tag"
        For Each iTMO As mEditTagMapObject In TheTagMap
            sLine = sLine & vbCrLf & iTMO.StartNo & "," & iTMO.TAG
        Next

        ' The existing file is deleted first so that the write replaces it; if the delete fails,
        ' the file still exists and the write below is skipped.
        If System.IO.File.Exists(FileName) = True Then
            Try
                Kill(FileName)
            Catch ex As Exception
            End Try
        End If

        If Not System.IO.File.Exists(FileName) Then
            Try
                Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(FileName, Append)
                    sw.WriteLine(sLine)
                    sw.Flush()
                    sw.Close()
                End Using
            Catch ex As Exception
            End Try
        End If

        ' This message is set after both steps, whether or not the write took place.
        DisplayMessage = GetResource("lblFileSavedAs") & " [" & FileName & "]."
    End Sub


#Region "Commands"
    ''' <summary>
    ''' Command objects bound by the view; each is created in the constructor with a reference to
    ''' this view model.
    ''' </summary>
    Public Property ModeAppend As ModeAppendCommand
    Public Property ModeSearch As ModeSearchCommand
    Public Property ModeChange As ModeChangeCommand
    Public Property DoSave As DoSaveCommand
    Public Property DoConnect As DoConnectCommand
    Public Property DoAction As DoActionCommand
    Public Property DoDeleteOne As DoDeleteOneCommand
    Public Property DoClear As DoClearCommand
    Public Property DoSaveAs As DoSaveAsCommand
    Public Property DoOpen As DoOpenCommand

#Region "Sub"

    ''' <summary>
    ''' OpenFileDialog from Microsoft.Win32 leaves FileName empty when the dialog is cancelled, and
    ''' that is the only check made here.
    ''' </summary>
    Public Sub DoOpenExecute()

        Dim MyOpenDialog As New OpenFileDialog

        MyOpenDialog.Filter = "TagMap files|*.txt|All Files|*.*"
        MyOpenDialog.ShowDialog()

        If Not MyOpenDialog.FileName = "" Then
            OpenTagMap(MyOpenDialog.FileName)
            ' The opened entries are merged into the current map and not yet saved, so the map
            ' counts as changed.
            HasChanged = True
        End If

    End Sub

    ''' <summary>
    ''' Asks for confirmation, then clears the selection, resets the entry fields and empties the
    ''' map.
    ''' </summary>
    Public Sub DoClearExecute()
        If MsgBox(GetResource("lblClearAreYouSure"), vbYesNo + vbQuestion, "Clear all?") = MsgBoxResult.Yes Then
            SelectedTag = Nothing
            UserStartNo = 1
            UserTagID = ""
            TheTagMap.Clear()
            HasChanged = True
            DisplayMessage = GetResource("lblTagmapCleared")
        End If

    End Sub

    ''' <summary>
    ''' Removes the selected entry and marks the map as changed; any exception is shown to the user.
    ''' </summary>
    Public Sub DoDeleteOneExecute()
        Try
            TheTagMap.Remove(SelectedTag)
            HasChanged = True

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the typed UserStartNo and UserTagID according to OpMode; all exceptions are
    ''' swallowed, and problems are reported through DisplayMessage rather than message boxes.
    ''' </summary>
    Public Sub DoActionExecute()
        Try
            Select Case OpMode
                Case EditTagMapMode.ModeAppend
                    Dim iPresent As Boolean = False
                    Dim iNumCounter As Integer = 0
                    ' Append rejects the typed values if either the tag or the start number is
                    ' already used, checking the tag first on each entry; the typed start number
                    ' is used as it stands.
                    For Each TagMapItem As mEditTagMapObject In TheTagMap
                        If iNumCounter < TagMapItem.StartNo Then
                            iNumCounter = TagMapItem.StartNo
                        End If
                        If TagMapItem.TAG = UserTagID Then
                            iPresent = True
                            DisplayMessage = GetResource("errEditTagInFile") & " [" & TagMapItem.StartNo & "]."
                            Exit For
                        End If
                        If TagMapItem.StartNo = UserStartNo Then
                            iPresent = True
                            DisplayMessage = GetResource("errStartNoInFile") & " [" & TagMapItem.TAG & "]."
                            Exit For
                        End If
                    Next
                    If Not iPresent Then
                        iNumCounter += 1
                        Dim iTMO As New mEditTagMapObject(UserTagID, UserStartNo, GetResource("lblTagAdded"))
                        TheTagMap.Add(iTMO)
                        SelectedTag = iTMO
                        HasChanged = True
                    End If
                Case EditTagMapMode.ModeEdit
                    ' Edit compares the typed values with the selected entry and handles three
                    ' cases: only the tag changed, only the start number changed, or both changed.
                    If SelectedTag IsNot Nothing Then
                        ' Same start number: the selected entry simply takes the typed tag, with
                        ' no check whether another entry already uses it.
                        If SelectedTag.StartNo = UserStartNo Then
                            If SelectedTag.TAG <> UserTagID Then
                                SelectedTag.TAG = UserTagID
                                HasChanged = True
                            End If
                        Else
                            ' Same tag: the new start number is applied only if no entry already
                            ' has it.
                            If SelectedTag.TAG = UserTagID Then
                                Dim iSNPresent As Boolean = False
                                For Each TagMapItem As mEditTagMapObject In TheTagMap
                                    If TagMapItem.StartNo = UserStartNo Then
                                        iSNPresent = True
                                        DisplayMessage = GetResource("errEditStartNoInFile") & " [" & TagMapItem.TAG & "]."
                                        Exit For
                                    End If
                                Next
                                If Not iSNPresent Then
                                    SelectedTag.StartNo = UserStartNo
                                    SelectedTag.Note = GetResource("lblNoteStartNoChanged")
                                    HasChanged = True
                                End If
                            Else
                                ' Both values differ: a new entry is added, not an edit of the
                                ' selection, provided neither the start number nor the tag is
                                ' already used.
                                Dim iSNPresent As Boolean = False
                                For Each TagMapItem As mEditTagMapObject In TheTagMap
                                    If TagMapItem.StartNo = UserStartNo Then
                                        iSNPresent = True
                                        DisplayMessage = GetResource("errEditStartNoInFile") & " [" & TagMapItem.TAG & "]."
                                        Exit For
                                    End If
                                Next
                                If Not iSNPresent Then
                                    For Each TagMapItem As mEditTagMapObject In TheTagMap
                                        If TagMapItem.TAG = UserTagID Then
                                            iSNPresent = True
                                            DisplayMessage = GetResource("errEditTagInFile") & " [" & TagMapItem.StartNo & "]."
                                            Exit For
                                        End If
                                    Next
                                    If Not iSNPresent Then
                                        TheTagMap.Add(New mEditTagMapObject(UserTagID, UserStartNo, GetResource("lblTagAdded")))
                                        HasChanged = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                Case EditTagMapMode.ModeSearch
                    ' A typed tag takes precedence; the start number is searched only when the tag
                    ' is empty and the number is above 0. In either case, the last match wins.
                    If UserTagID <> "" Then
                        For Each iTMO As mEditTagMapObject In TheTagMap
                            If iTMO.TAG = UserTagID Then
                                SelectedTag = iTMO
                            End If
                        Next
                    Else
                        If UserStartNo > 0 Then
                            For Each iTMO As mEditTagMapObject In TheTagMap
                                If iTMO.StartNo = UserStartNo Then
                                    SelectedTag = iTMO
                                End If
                            Next
                        End If
                    End If
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the port chosen in SelectedComport; the message is set only after Connect returns.
    ''' </summary>
    Public Sub DoConnectExecute()
        TagScanner.Comport = SelectedComport
        TagScanner.Connect()
        DisplayMessage = GetResource("lblConnected")
    End Sub
    Public Sub ModeAppendExecute()
        OpMode = EditTagMapMode.ModeAppend
    End Sub
    Public Sub ModeSearchExecute()
        OpMode = EditTagMapMode.ModeSearch
    End Sub
    Public Sub ModeChangeExecute()
        OpMode = EditTagMapMode.ModeEdit
    End Sub
    ''' <summary>
    ''' Writes to the chosen file only if the dialog returned a name; SaveTagMap replaces any
    ''' existing file.
    ''' </summary>
    Public Sub DoSaveAsExecute()
        Dim MySaveDialog As New SaveFileDialog

        MySaveDialog.DefaultExt = "*.txt"
        MySaveDialog.Filter = "TagMap files|*.txt|All Files|*.*"
        MySaveDialog.ShowDialog()

        If Not MySaveDialog.FileName = "" Then

            SaveTagMap(MySaveDialog.FileName, False)

        End If

    End Sub

    ''' <summary>
    ''' Saves to TagMap.txt in TagMapFolder, the same file the startup loader reads.
    ''' </summary>
    Public Sub DoSaveExecute()
        SaveTagMap(TagMapFolder & "\" & "TagMap.txt", False)
    End Sub

#End Region

#End Region

    Private _ModeImage As String = cModeSearchImage
    Public Property ModeImage() As String
        Get
            Return _ModeImage
        End Get
        Set(ByVal value As String)
            _ModeImage = value
            OnPropertyChanged("ModeImage")
        End Set
    End Property

    ''' <summary>
    ''' Starts as "Search", matching the default OpMode until a mode is set and the text is read
    ''' from resources.
    ''' </summary>
    Private _ModeText As String = "Search"
    Public Property ModeText() As String
        Get
            Return _ModeText
        End Get
        Set(ByVal value As String)
            _ModeText = value
            OnPropertyChanged("ModeText")
        End Set
    End Property


#Region "Initialization"
    ''' <summary>
    ''' Wires the commands, the settings and the scanner handler before starting the background
    ''' load. Because RunWorkerAsync returns at once, the map fills in after construction while
    ''' isLoading stays True.
    ''' </summary>
    Public Sub New(ByVal DF As MainWindow)
        MyForm = DF

        ModeAppend = New ModeAppendCommand(Me)
        ModeSearch = New ModeSearchCommand(Me)
        ModeChange = New ModeChangeCommand(Me)
        DoSave = New DoSaveCommand(Me)
        DoConnect = New DoConnectCommand(Me)
        DoAction = New DoActionCommand(Me)
        DoDeleteOne = New DoDeleteOneCommand(Me)
        DoClear = New DoClearCommand(Me)
        DoSaveAs = New DoSaveAsCommand(Me)
        DoOpen = New DoOpenCommand(Me)
        Settings = New mSettings(Me)

        ' The DataReceived handler is attached here, but no port is opened until DoConnectExecute
        ' runs.
        TagScanner = New SplitTimeLib.Comport.ComportConnector()
        AddHandler TagScanner.DataReceived, AddressOf evtComDataRec

        'Use a backgroundworker to load the tagmap-file.

        Dim bgwLoading As New System.ComponentModel.BackgroundWorker
        ' Must be enabled before RunWorkerAsync, otherwise the ReportProgress calls in
        ' bgwLoading_DoWork would throw and no entries would be added.
        bgwLoading.WorkerReportsProgress = True

        AddHandler bgwLoading.DoWork, AddressOf bgwLoading_DoWork
        AddHandler bgwLoading.ProgressChanged, AddressOf bgwLoading_ProgressChanged
        AddHandler bgwLoading.RunWorkerCompleted, AddressOf bgwLoading_RunWorkerCompleted

        bgwLoading.RunWorkerAsync()

    End Sub

#End Region

End Class
