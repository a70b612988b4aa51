' Backs the new-event dialog. It checks the typed event name against the base folder and loads an
' optional tag map text file. On the create command it builds the event folder with TagMap.txt and
' Contestants.txt. The EventName setter and DoSelectTagMapExecute both set GridVisibility, so
' whichever runs last decides whether the grid shows. isTagMapOk fills MyTagMap, and
' DoCreateEventCommandExecute later reads it to list one contestant per distinct bib. The
' constructor must receive the form, since name checks, resource lookups and closing all go
' through MyForm.
Imports DalleNix
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Partial Public Class vmNewEvent
    Inherits mBase

    ''' <summary>
    ''' Supplies BaseFolder, resource lookup and CloseMe. It is set only in the constructor and used
    ''' by every path that touches the disk or the text resources.
    ''' </summary>
    Private MyForm As frmNewEvent
    Private _NewEventHasBeenCreated As Boolean
    ''' <summary>
    ''' Holds the entries parsed from the selected tag map file. isTagMapOk clears and refills it,
    ''' and DoCreateEventCommandExecute reads it. If no map is ever parsed it stays empty, and the
    ''' contestant file then gets headers only.
    ''' </summary>
    Private MyTagMap As New List(Of mTagMapObject)
    Private _EventName, _TagMapName As String
    Private _NoTags, _FirstTag, _LastTag As Integer
    ''' <summary>
    ''' The grid starts visible and the name error hidden, before any name has been checked.
    ''' </summary>
    Private _GridVisibility As Visibility = Visibility.Visible
    Private _NameErrorVisibility As Visibility = Visibility.Collapsed
    Private _NameError, _TagMapOk As Boolean
    Private _TagMap, _NameErrorText As String


    Public Property EventName() As String
        Get
            Return _EventName
        End Get
        Set(ByVal value As String)
            _EventName = value
            OnPropertyChanged("EventName")
            ' Checks run in order: empty name, then illegal characters, then an existing folder of
            ' that name. The first failure sets its message and hides the grid. Example: if
            ' BaseFolder C:\Events holds a folder Race, typing Race passes FilenameIsOK but gives
            ' errEventExists.
            If _EventName = "" Then
                NameErrorText = GetResource("prmptPleaseEnterEventName")
                NameError = True
                NameErrorVisibility = Visibility.Visible
                GridVisibility = Visibility.Collapsed
                Exit Property
            End If
            If FilenameIsOK(_EventName) Then
                NameError = False
                ' The error is hidden before the folder check so that a valid new name clears an
                ' earlier message. The check below shows it again if the folder already exists.
                NameErrorVisibility = Visibility.Collapsed
                If Directory.Exists(MyForm.BaseFolder + "\" + _EventName) Then
                    NameErrorText = GetResource("errEventExists")
                    NameError = True
                    NameErrorVisibility = Visibility.Visible
                    GridVisibility = Visibility.Collapsed
                    Exit Property
                End If
                GridVisibility = Visibility.Visible
            Else
                NameErrorText = GetResource("errIllegalChar")
                NameError = True
                NameErrorVisibility = Visibility.Visible
                GridVisibility = Visibility.Collapsed
            End If
        End Set
    End Property

    Public Property TagMapName() As String
        Get
            Return _TagMapName
        End Get
        Set(ByVal value As String)
            _TagMapName = value
            OnPropertyChanged("TagMapName")
        End Set
    End Property

    Public Property NoTags() As Integer
        Get
            Return _NoTags
        End Get
        Set(ByVal value As Integer)
            _NoTags = value
            OnPropertyChanged("NoTags")
        End Set
    End Property

    Public Property FirstTag() As Integer
        Get
            Return _FirstTag
        End Get
        Set(ByVal value As Integer)
            _FirstTag = value
            OnPropertyChanged("FirstTag")
        End Set
    End Property

    Public Property LastTag() As Integer
        Get
            Return _LastTag
        End Get
        Set(ByVal value As Integer)
            _LastTag = value
            OnPropertyChanged("LastTag")
        End Set
    End Property


    Public Property GridVisibility() As Visibility
        Get
            Return _GridVisibility
        End Get
        Set(ByVal value As Visibility)
            _GridVisibility = value
            OnPropertyChanged("GridVisibility")
        End Set
    End Property

    Public Property NameErrorVisibility() As Visibility
        Get
            Return _NameErrorVisibility
        End Get
        Set(ByVal value As Visibility)
            _NameErrorVisibility = value
            OnPropertyChanged("NameErrorVisibility")
        End Set
    End Property

    Public Property NameError() As Boolean
        Get
            Return _NameError
        End Get
        Set(ByVal value As Boolean)
            _NameError = value
            OnPropertyChanged("NameError")
        End Set
    End Property

    Public Property TagMapOk() As Boolean
        Get
            Return _TagMapOk
        End Get
        Set(ByVal value As Boolean)
            _TagMapOk = value
            OnPropertyChanged("TagMapOk")
        End Set
    End Property

    Public Property TagMap() As String
        Get
            Return _TagMap
        End Get
        Set(ByVal value As String)
            _TagMap = value
            OnPropertyChanged("TagMap")
        End Set
    End Property

    Public Property NameErrorText() As String
        Get
            Return _NameErrorText
        End Get
        Set(ByVal value As String)
            _NameErrorText = value
            OnPropertyChanged("NameErrorText")
        End Set
    End Property

    ''' <summary>
    ''' Set only by DoCreateEventCommandExecute after the files are written. Unlike the other
    ''' properties, it raises no PropertyChanged.
    ''' </summary>
    Public Property NewEventHasBeenCreated() As Boolean
        Get
            Return _NewEventHasBeenCreated
        End Get
        Set(ByVal value As Boolean)
            _NewEventHasBeenCreated = value
        End Set
    End Property

    ''' <summary>
    ''' Every prompt, error text, file filter and file header in this class comes through here. A
    ''' key that the form's lookup cannot find yields DefaultValue, which is empty unless given.
    ''' </summary>
    Public Function GetResource(Name As String, Optional DefaultValue As String = "") As String
        Dim Temp = DefaultValue
        Dim FoundValue As String = MyForm.TryFindResource(Name)
        If FoundValue IsNot Nothing Then
            Temp = FoundValue
        End If
        Return Temp
    End Function

    ''' <summary>
    ''' Returns False when the file-name part is empty, differs from the whole name (the name
    ''' holds folder parts), or holds any character from GetInvalidFileNameChars. If GetFileName
    ''' throws, the name stays empty and the result is False.
    ''' </summary>
    Private Function FilenameIsOK(ByVal fileNameAndPath As String) As Boolean
        Dim fileNameOnly As String = ""
        Try
            fileNameOnly = Path.GetFileName(fileNameAndPath)
        Catch ex As Exception

        End Try
        If fileNameOnly = "" OrElse fileNameOnly <> fileNameAndPath Then
            Return False
        End If
        Dim invalidChars() As Char = Path.GetInvalidFileNameChars()
        For Each c As Char In invalidChars
            If fileNameOnly.Contains(c) Then
                Return False ' If a character in filename is not valid, leave loop and return false
            End If
        Next c
        Return True
    End Function

    ''' <summary>
    ''' TagMapOk is reset first, so cancelling the dialog leaves an empty FileName and hides the
    ''' grid, while TagMap keeps its earlier value. TagMap and TagMapName are set before parsing, so
    ''' they hold the chosen file whether or not it parses.
    ''' </summary>
    Public Sub DoSelectTagMapExecute()
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        TagMapOk = False
        dlg.DefaultExt = "txt"
        Dim Filter As String = GetResource("filterTagMap")
        dlg.Filter = Filter
        dlg.ShowDialog()

        If File.Exists(dlg.FileName) Then
            TagMap = dlg.FileName
            TagMapName = Path.GetFileName(TagMap)
            TagMapOk = isTagMapOk(dlg.FileName)
        End If
        ' The grid shows only after a map parses, replacing whatever the EventName setter last
        ' decided.
        If TagMapOk Then
            GridVisibility = Visibility.Visible
        Else
            GridVisibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Reads the file line by line and keeps only lines whose first character is a digit, splitting
    ''' them on commas into tag number and text. Bib counts the fully parsed lines and becomes
    ''' NoTags, and a line that fails to parse is skipped. The result is True only if the file opens
    ''' and at least one line parsed, because CInt of the empty LastEntry throws and the catch
    ''' leaves Temp False.
    ''' </summary>
    Private Function isTagMapOk(ByVal FileName As String) As Boolean
        Dim Temp As Boolean = False
        Dim TagMapList As New List(Of mTagMapObject)
        ' Cleared before the file check, so a missing or failing file still discards the previous
        ' map's entries.
        MyTagMap.Clear()
        Dim Bib As Integer
        If File.Exists(FileName) Then
            Try
                Dim LastEntry As String = ""

                Dim R As New StreamReader(FileName)

                Dim line As String
                Do
                    ' read the next line
                    line = R.ReadLine()
                    ' A header line like the one DoCreateEventCommandExecute writes starts with an
                    ' apostrophe and is skipped. At end of file ReadLine returns Nothing, Mid$
                    ' yields no digit, and the loop condition then stops the loop.
                    If IsNumeric(Mid$(line, 1, 1)) Then
                        Try
                            Dim s() As String = line.Split(CChar(","))
                            If Bib = 0 Then FirstTag = CInt(s(0))
                            MyTagMap.Add(New mTagMapObject(CInt(s(0)), s(1)))
                            LastEntry = s(0)
                            Bib = Bib + 1
                        Catch ex As Exception

                        End Try
                    End If
                Loop Until line Is Nothing

                R.Close()
                ' LastTag is the last parsed line in file order, not the largest number.
                LastTag = CInt(LastEntry)
                NoTags = Bib
                Temp = True
            Catch ex As Exception

            End Try
        End If

        Return Temp
    End Function

    ' Define DoCreateEvent command
#If False Then ' Repeat of the fuller copy in vmNewEvent.Commands.vb (with its CanExecute checks), which is the one built.
    Public Class DoCreateEventCommand
        Implements ICommand

        Private _TargetViewModel As vmNewEvent

        Public Sub New(ByVal targetViewModel As vmNewEvent)
            _TargetViewModel = targetViewModel
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True ' Assumes command is always executable, but can toggle this by adding logic returning true / false
        End Function

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            _TargetViewModel.DoCreateEventCommandExecute()
        End Sub

    End Class
#End If

    ''' <summary>
    ''' Creates BaseFolder\EventName and fills it. CreateDirectory sits outside the Try, so a
    ''' failure there goes to the caller instead of showing a message. Any error inside the Try
    ''' shows ex.Message and keeps the form open, because CloseMe is not reached.
    ''' </summary>
    Public Sub DoCreateEventCommandExecute()
        Dim FolderName As String
        FolderName = MyForm.BaseFolder + "\" + EventName
        Directory.CreateDirectory(FolderName)
        If Directory.Exists(FolderName) Then
            Try
                ' With no map chosen, TagMap.txt gets only a header line starting with an
                ' apostrophe, which isTagMapOk skips when reading. Otherwise the chosen file is
                ' copied into the folder.
                If TagMap = "" Then
                    Dim Head As String = "'" + GetResource("lblBib") + "," + GetResource("lblTag") + vbCrLf
                    Dim fn As String = FolderName + "\TagMap.txt"
                    Try
                        Using sw As StreamWriter = New StreamWriter(fn)
                            sw.Write(Head)
                            sw.Flush()
                            sw.Close()
                        End Using
                    Catch ex As Exception

                    End Try
                Else
                    FileCopy(TagMap, FolderName + "\TagMap.txt")
                End If

                Dim RaceFileHead As String = GetResource("prmptTXTHeader1") & vbCrLf & GetResource("prmptTXTHeader2") & vbCrLf
                Dim Participants = RaceFileHead & GetResource("prmptTXTContestants1") & vbCrLf & GetResource("prmptTXTContestants2") & vbCrLf & GetResource("prmptTXTContestants3") & vbCrLf
                Dim Bib As Integer = 0
                Dim BibNo As New List(Of Integer)
                ' Writes one contestant line per distinct bib number, keeping the first occurrence
                ' in map order. Example: entries with bibs 12, 12 and 30 give two lines, for 12
                ' and 30. Each line carries the bib in its third and fourth semicolon-separated
                ' fields.
                For Each TM In MyTagMap
                    Dim Present As Boolean = False
                    For Each N In BibNo
                        If N = TM.BibNumber Then
                            Present = True
                            Exit For
                        End If
                    Next
                    If Not Present Then
                        Participants &= vbCrLf & GetResource("lblContestant") & ";;" & TM.BibNumber & ";" & TM.BibNumber & ";;-;-;" & GetResource("lblUnused") & ";"
                        BibNo.Add(TM.BibNumber)
                    End If

                    Bib += 1
                Next
                ' An existing Contestants.txt is never overwritten, and the event is still marked
                ' as created.
                If Not File.Exists(FolderName + "\Contestants.txt") Then
                    Using sr As New System.IO.StreamWriter(FolderName + "\Contestants.txt", False, System.Text.Encoding.UTF8)
                        ' Write to the file.
                        sr.WriteLine(Participants)
                        ' Flush the stream.
                        sr.Flush()
                        ' Close the writer.
                        sr.Close()
                    End Using
                End If
                NewEventHasBeenCreated = True
                MyForm.CloseMe()
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If


    End Sub

#Region "Commands in VB are clumsy - need to create a command for each function"
    Private _DoSelectTagMap As DoSelectTagMapCommand
    Public Property DoSelectTagMap() As DoSelectTagMapCommand
        Get
            Return _DoSelectTagMap
        End Get
        Set(ByVal value As DoSelectTagMapCommand)
            _DoSelectTagMap = value
        End Set
    End Property

    Private _DoCreateEvent As DoCreateEventCommand
    Public Property DoCreateEvent() As DoCreateEventCommand
        Get
            Return _DoCreateEvent
        End Get
        Set(ByVal value As DoCreateEventCommand)
            _DoCreateEvent = value
        End Set
    End Property

    Private Sub WireUpCommands()
        DoSelectTagMap = New DoSelectTagMapCommand(Me)
        DoCreateEvent = New DoCreateEventCommand(Me)
    End Sub

    ' Define Select Tag Map command
#If False Then ' Repeat of the fuller copy in vmNewEvent.Commands.vb (with its CanExecute checks), which is the one built.
    Public Class DoSelectTagMapCommand
        Implements ICommand

        Private _TargetViewModel As vmNewEvent

        Public Sub New(ByVal targetViewModel As vmNewEvent)
            _TargetViewModel = targetViewModel
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True ' Assumes command is always executable, but can toggle this by adding logic returning true / false
        End Function

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            _TargetViewModel.DoSelectTagMapExecute()
        End Sub

    End Class
#End If


#End Region

    ''' <summary>
    ''' Stores the form before wiring the commands. The command objects receive this instance and
    ''' call back into it.
    ''' </summary>
    Public Sub New(ByVal DF As frmNewEvent)
        MyForm = DF
        WireUpCommands()
    End Sub
End Class
