Option Explicit On
Option Infer On

Imports System.Windows

Partial Class vmMainWindow

#Region "commands"

    ''' <summary>
    ''' Each command class here keeps the vmMainWindow it was built with in MyData and forwards
    ''' Execute to one method on it; CanExecute is its only gate.
    ''' </summary>
    Public Class DoShowLogsCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        ''' <summary>
        ''' Always enabled, so the logs can be opened even while an event is loading.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.ShowLogs()
        End Sub
    End Class

    Public Class DoSetToLiveviewFilterCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        ''' <summary>
        ''' Always enabled, like DoClearLiveviewFilter below, so the filter can be set or cleared at
        ''' any time.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SetToLiveviewFilter()
        End Sub
    End Class

    ''' <summary>
    ''' Counterpart of DoSetToLiveviewFilterCommand; calls ClearLiveviewFilter.
    ''' </summary>
    Public Class DoClearLiveviewFilterCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.ClearLiveviewFilter()
        End Sub
    End Class

    ''' <summary>
    ''' Opens or closes the live view filter panel.
    ''' </summary>
    Public Class DoSetLiveViewFilterCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        ''' <summary>
        ''' Not the same as DoSetToLiveviewFilterCommand: this one calls SetLiveViewFilter, while
        ''' that one calls SetToLiveviewFilter.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SetLiveViewFilter()
        End Sub
    End Class

    Public Class DoOpenRemoteManagementCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Always enabled; remote management does not wait for loading.
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoOpenRemoteMan()
        End Sub
    End Class

    Public Class DoShowUnknowntagsCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Always enabled. DoEnterBibCommand acts on the tag selected in the window this opens
            ' (frmUnknownTags).
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.ShowUnknwonTags()
        End Sub
    End Class

    ''' <summary>
    ''' Writes all contestants to an XML file the user picks.
    ''' </summary>
    Public Class DoTestXMLCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Disabled while FLAG_ISLOADING is True, like the other commands that read or write
            ' event data.
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.ExportContestantsToXML()
        End Sub
    End Class

    Public Class DoVodofoneExportCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Gated on FLAG_ISLOADING like the other exports, but not on ExportIsWorking, since it
            ' does not use bgwExport.
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.QuickVodefoneExport()
        End Sub
    End Class

    Public Class DoDownloadXLSCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Always enabled: the download does not depend on the loaded event, unlike
            ' DoImportCommand.
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DownloadImportXLS()
        End Sub
    End Class

    ''' <summary>
    ''' Reloads the event from its files (the reload that DistanceCheckpointHaveChanged offers).
    ''' </summary>
    Public Class DoRefreshCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Disabled while FLAG_ISLOADING is set, so ReloadData is not started while loading is
            ' under way.
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.ReloadData()
        End Sub
    End Class

    ''' <summary>
    ''' Adds the unknown tag selected in frmUnknownTags to the tag map.
    ''' </summary>
    Public Class DoEnterBibCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Both TagHandler and its SelectedUnknownTag must exist; AndAlso stops before
            ' SelectedUnknownTag is read when TagHandler is Nothing.
            Return MyData.TagHandler IsNot Nothing AndAlso MyData.TagHandler.SelectedUnknownTag IsNot Nothing
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoAddBiBToUnKnownTag()
        End Sub
    End Class

    ''' <summary>
    ''' One settings window at a time; a second click brings the open one to the front.
    ''' </summary>
    Public Class DoOpenSettingsCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' A new window is made when none was ever made or the last one is no longer loaded,
            ' since a closed WPF window cannot be shown again. OrElse keeps IsLoaded from being
            ' read on Nothing.
            If MyData.frmSettings Is Nothing OrElse Not MyData.frmSettings.IsLoaded Then
                MyData.frmSettings = New vSettings2
                ' Same DataContext as vSettings2.SetData sets: the shared Settings object itself,
                ' so edits apply to it directly.
                MyData.frmSettings.DataContext = MyData.Settings
                ' Owning the window keeps it above the main window and closes it together with the
                ' main window.
                MyData.frmSettings.Owner = MyData.MyForm
                ' Show is not modal and leaves the main window usable, which is why the check
                ' above limits it to one instance.
                MyData.frmSettings.Show()
            Else
                MyData.frmSettings.Activate()
            End If
        End Sub
    End Class

    Public Class DoImportCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Disabled during loading.
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoImportExecute()
        End Sub
    End Class

    ''' <summary>
    ''' As at first run: a new event folder under the base folder becomes the event, then it is
    ''' loaded.
    ''' </summary>
    Public Class DoNewEventCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' ShowDialog blocks until the dialog closes, so its MyData is read only after the user
            ' has finished.
            Dim NewEvent As New frmNewEvent
            NewEvent.BaseFolder = MyData.Settings.BaseFolder
            NewEvent.Owner = MyData.MyForm
            NewEvent.ShowDialog()
            ' When the dialog closed without data or without creating an event, the current event
            ' stays loaded and nothing is saved.
            If Not NewEvent.MyData Is Nothing Then
                If NewEvent.MyData.NewEventHasBeenCreated Then
                    ' The statistics are saved while Distances still holds the current event,
                    ' before EventFolder changes and ReloadData replaces it.
                    MyData.Distances.SaveStatData()
                    ' Example: BaseFolder "C:\Races" and event name "Spring10k" give the folder
                    ' "C:\Races\Spring10k".
                    MyData.Settings.EventFolder = MyData.Settings.BaseFolder & "\" & NewEvent.MyData.EventName
                    MyData.ReloadData()
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The event list window; its entries' DoLoad sets the event folder and reloads.
    ''' </summary>
    Public Class DoOpenEventCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Modal; the folder change and reload are done by the list entries' DoLoad, so nothing
            ' follows the dialog here.
            Dim SelectEvent As New frmSelectEvent
            SelectEvent.SetDataContext(MyData)
            SelectEvent.Owner = MyData.MyForm
            SelectEvent.ShowDialog()
        End Sub
    End Class

    ''' <summary>
    ''' Opens the reader form with the type chooser; picking a type replaces it with a new reader.
    ''' </summary>
    Public Class DoNewiPicoCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            Dim frmPelviria As New frmNewiPicoForm
            ' The type chooser receives the event folder, the view model and the form itself, so
            ' it can replace itself on this same form with the new reader.
            frmPelviria.InitData(MyData, New mNewiPicoSelectType(MyData.Settings.EventFolder, MyData, frmPelviria))
            frmPelviria.Owner = MyData.MyForm
            ' Show is not modal and there is no single-instance check as for settings, so several
            ' reader forms can be open at once; Focus brings the new one forward.
            frmPelviria.Show()
            frmPelviria.Focus()
        End Sub
    End Class

    Public Class DoAddClockCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Always enabled.
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoAddExternalClock()
        End Sub
    End Class

    Public Class DoMakePPLCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Disabled while an event is loading.
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoCreatePPLFile()
        End Sub
    End Class

    ''' <summary>
    ''' Opens the download address the licence validator reported with a newer build.
    ''' </summary>
    Public Class DoDownloadNewVersionCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' AndAlso keeps the DownloadURL from being read when Settings is Nothing; an empty
            ' DownloadURL disables the command.
            Return MyData.Settings IsNot Nothing AndAlso MyData.Settings.Validator.DownloadURL <> ""
        End Function
        Public Overrides Sub Execute(parameter As Object)
            Try
                ' Process.Start with an address opens it in the shell's default handler; any
                ' failure is shown as a message instead of being thrown.
                Process.Start(MyData.Settings.Validator.DownloadURL)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub
    End Class

    Public Class DoShowContestantsCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Always enabled, like the tag map and distances windows below, so these can be opened
            ' during loading.
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoShowContestantsExecute()
        End Sub
    End Class

    Public Class DoShowTagMapCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoShowTagMapExecute()
        End Sub
    End Class

    Public Class DoShowDistancesCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoShowDistancesExecute()
        End Sub
    End Class

    Public Class DoExportStatsCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Disabled during loading.
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DebugExportStats()
        End Sub
    End Class

    ''' <summary>
    ''' The three exports run on bgwExport, one at a time; isQuickExport and isTopNExport pick
    ''' what bgwExport_DoWork writes.
    ''' </summary>
    Public Class DoQuickExportCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Both flags are checked (And evaluates both). ExportIsWorking is set before the
            ' worker starts, so the three export commands cannot start bgwExport twice;
            ' RunWorkerAsync throws on a worker that is still busy.
            Return Not MyData.ExportIsWorking And Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' The flags are set before RunWorkerAsync because bgwExport_DoWork reads them on the
            ' worker thread. Quick export uses isQuickExport True and isTopNExport False.
            MyData.ExportIsWorking = True
            MyData.isQuickExport = True
            MyData.isTopNExport = False
            MyData.bgwExport.RunWorkerAsync()
        End Sub
    End Class

    Public Class DoQuickExportTopNCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.ExportIsWorking And Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Top-N export: both isQuickExport and isTopNExport are True.
            MyData.ExportIsWorking = True
            MyData.isQuickExport = True
            MyData.isTopNExport = True
            MyData.bgwExport.RunWorkerAsync()
        End Sub
    End Class

    Public Class DoQuickResultCommand1
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.ExportIsWorking And Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.ExportIsWorking = True
            ' Both flags False selects the third export in bgwExport_DoWork.
            MyData.isQuickExport = False
            MyData.isTopNExport = False
            MyData.bgwExport.RunWorkerAsync()
        End Sub
    End Class

    ''' <summary>
    ''' Steps SortOrder On Bib, On Result (winner first), On Warnings and back, and sorts the
    ''' contestants list the same way.
    ''' </summary>
    Public Class DoSetOrderWinnerCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            Dim sSort As String
            ' The order cycles OnBib to OnResult to OnWarnings, and any other value goes back to
            ' OnBib. For example, OnResult becomes OnWarnings with the text "On Warnings".
            Select Case MyData.SortOrder
                Case enumSortOrderType.OnBib
                    MyData.SortOrder = enumSortOrderType.OnResult
                    sSort = "On Gun Result"
                Case enumSortOrderType.OnResult
                    MyData.SortOrder = enumSortOrderType.OnWarnings
                    sSort = "On Warnings"
                Case Else
                    MyData.SortOrder = enumSortOrderType.OnBib
                    sSort = "On Bib"
            End Select
            ' The list entry is found by DisplayText, so these strings must match the entries in
            ' SortOrders exactly. If none matches, SortOrder has still changed but
            ' SelectedSortOrder is left as it was.
            For Each so As mSortOnObject In MyData.Contestants.SortOrders
                If so.DisplayText = sSort Then
                    MyData.Contestants.SelectedSortOrder = so
                    Exit For
                End If
            Next
        End Sub
    End Class

    Public Class DoTestCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Disabled during loading.
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoTestExecute()
        End Sub
    End Class

    ''' <summary>
    ''' Sets every contestant in the current search result to DQ, then saves the contestants.
    ''' </summary>
    Public Class DoDQTheLotCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Disabled during loading and when there is no contestants list.
            Return Not MyData.FLAG_ISLOADING And MyData.Contestants IsNot Nothing
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Without a search result there is nothing to mark, and no save happens.
            If MyData.Contestants.SearchQuery Is Nothing Then Exit Sub
            ' The query is copied to a list first, so the loop walks a fixed set even if setting
            ' State changes what the query yields.
            For Each Contestant As mContestantObject In MyData.Contestants.SearchQuery.ToList
                Contestant.State = ContestantState.DQ
            Next
            ' Saved once, after every state is set, to Contestants.txt in the current event
            ' folder.
            MyData.Contestants.SaveContestants(MyData.Settings.EventFolder & "\Contestants.txt")
        End Sub
    End Class

    Public Class DoExportToUNLCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Disabled during loading.
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoExportUNLExecute()
        End Sub
    End Class

    ''' <summary>
    ''' The distances are read after the view model was built, so its distance list is refreshed
    ''' before the window opens.
    ''' </summary>
    Public Class DoShowPostProcessingCommand
        Inherits mBaseCommand
        Public Property MyData() As vmMainWindow
        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.FLAG_ISLOADING
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' The distance list is refreshed on each open, so it reflects the current distances at
            ' that moment.
            MyData.PostProcessing.SetDistances()
            Dim frmPost As New frmPostProcess
            frmPost.DataContext = MyData.PostProcessing
            frmPost.Owner = MyData.MyForm
            ' Not modal and not limited to one instance; every window opened this way shares the
            ' same PostProcessing object as its DataContext.
            frmPost.Show()
        End Sub
    End Class

#End Region

End Class
