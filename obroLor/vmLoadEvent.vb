' Builds the list of event folders offered for loading, then fills in line counts for each folder
' in the background. The constructor calls LoadDataFromDisk. It adds one mEventsOnDisk per
' subdirectory of the configured base folder to EventList, puts the same path in MyList, and
' starts a BackgroundWorker. The worker reads three text files in each folder from MyList and
' writes the counts back onto the matching EventList entry through the main form's dispatcher.
' LoadData hands off to the main window's reload and raises CloseMe.
Imports System.IO
Imports DalleNix
Imports DalleNix.Connector
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class vmLoadEvent
    Inherits mBase

#Region "Refs"
    ''' <summary>
    ''' Main window view model that supplies the base folder, the form whose dispatcher receives the
    ''' counts, and the reload used by LoadData. The constructor sets it before LoadDataFromDisk
    ''' reads it.
    ''' </summary>
    Public MyData As vmMainWindow
#End Region

#Region "Events from this Class"
    Public Event CloseMe()
#End Region

#Region "Data"

    ''' <summary>
    ''' Folder paths in the same order as EventList. The worker iterates this plain list off the UI
    ''' thread and pairs each path with an EventList entry by position.
    ''' </summary>
    Private MyList As New List(Of String)
#End Region

#Region "Command Properties"
    Private _EventList As New ObservableCollection(Of mEventsOnDisk)
    Public Property EventList As ObservableCollection(Of mEventsOnDisk)
        Get
            Return _EventList
        End Get
        Set(value As ObservableCollection(Of mEventsOnDisk))
            _EventList = value
            MyBase.OnPropertyChanged("EventList")
        End Set
    End Property

    Private _SelectedEvent As mEventsOnDisk
    Public Property SelectedEvent As mEventsOnDisk
        Get
            Return _SelectedEvent
        End Get
        Set(value As mEventsOnDisk)
            _SelectedEvent = value
            MyBase.OnPropertyChanged("SelectedEvent")
        End Set
    End Property

#End Region

#Region "Load Data"

    Private Sub LoadDataFromDisk()
        Dim strFilePath As String
        ' Both lists are cleared together so their indexes stay aligned for the worker.
        EventList.Clear()
        MyList.Clear()
        ' If the base folder is missing, both lists stay empty and the worker still starts, but it
        ' has nothing to count.
        If System.IO.Directory.Exists(MyData.Settings.BaseFolder) Then
            Dim d() = System.IO.Directory.GetDirectories(MyData.Settings.BaseFolder)
            For Each strFilePath In d
                ' The display name is the last path segment, e.g. a folder path ending in \Race1
                ' is shown as Race1.
                EventList.Add(New mEventsOnDisk(Me, System.IO.Path.GetFileName(strFilePath), strFilePath))
                MyList.Add(strFilePath)
            Next
        End If

        'Do background
        Dim bgw As New System.ComponentModel.BackgroundWorker
        AddHandler bgw.DoWork, AddressOf bgw_DoWork


        Try
            ' An exception from starting the worker is ignored, and the counts are then never
            ' filled in.
            bgw.RunWorkerAsync()

        Catch ex As Exception

        End Try

    End Sub

    Public Sub LoadData()
        MyData.ReloadData()
        RaiseEvent CloseMe()
    End Sub
#End Region

#Region "Worker to load tagmap and so"
    ''' <summary>
    ''' For each folder it counts lines in three files. In TagMap.txt, lines starting with a digit
    ''' go to TagMap. In EventData.txt, lines that are not blank and do not start with ', # or / go
    ''' to Distances, and the same rule on Contestants.txt goes to Contestants. A missing file
    ''' leaves its count at 0, and a read error keeps the count reached so far.
    ''' </summary>
    Private Sub bgw_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' Position in EventList that matches the current MyList entry. It advances once per folder
        ' even when the UI update fails, so later folders stay paired with the right entry.
        Dim mv As Integer

        For Each s As String In MyList
            Dim mx, my, mz As Integer
            mx = 0 : my = 0 : mz = 0
            If File.Exists(s & "\TagMap.txt") Then
                Try
                    Dim sr As StreamReader = New StreamReader(s & "\TagMap.txt")
                    Dim line As String
                    Do
                        line = sr.ReadLine()
                        ' Example: the lines "12 A", "x" and "7" give mx = 2.
                        If IsNumeric(Mid(line, 1, 1)) Then
                            mx += 1
                        End If
                    Loop Until line Is Nothing
                    sr.Close()
                Catch ex As Exception
                End Try
            End If
            If File.Exists(s & "\EventData.txt") Then
                Try
                    Dim sr As StreamReader = New StreamReader(s & "\EventData.txt")
                    Dim line As String
                    Do
                        line = sr.ReadLine()
                        ' Reset for each line; if Mid throws, the empty value makes the test below
                        ' skip the line.
                        Dim first As String = ""
                        Try
                            first = Mid(line, 1, 1)
                        Catch ex As Exception
                        End Try
                        ' Example: the lines "500m", "# note", "" and "Lap" give my = 2.
                        If first <> "'" And
                            first <> "#" And
                            first <> "/" And
                            first <> "" Then
                            my += 1
                        End If
                    Loop Until line Is Nothing
                    sr.Close()
                Catch ex As Exception
                End Try
            End If
            If File.Exists(s & "\Contestants.txt") Then
                Try
                    Dim sr As StreamReader = New StreamReader(s & "\Contestants.txt")
                    Dim line As String
                    Do
                        line = sr.ReadLine()
                        Dim first As String = ""
                        Try
                            first = Mid(line, 1, 1)
                        Catch ex As Exception
                        End Try
                        If first <> "'" And
                            first <> "#" And
                            first <> "/" And
                            first <> "" Then
                            mz += 1
                        End If
                    Loop Until line Is Nothing
                    sr.Close()
                Catch ex As Exception
                End Try
            End If

            Try
                ' Invoke runs synchronously on the form's UI thread, so the entry is updated
                ' before the next folder is counted.
                MyData.MyForm.Dispatcher.Invoke(New System.Action(Sub()
                                                                      EventList(mv).TagMap = mx
                                                                      EventList(mv).Distances = my
                                                                      EventList(mv).Contestants = mz
                                                                  End Sub), System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As Exception
            End Try
            mv += 1
        Next
    End Sub

#End Region

#Region " Constructors and Destructors "
    Public Sub New(ByVal DF As vmMainWindow)
        MyData = DF
        LoadDataFromDisk()
    End Sub

#End Region


End Class
