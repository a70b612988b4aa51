Imports System.IO
Imports System.Windows
Imports OxyPlot

Partial Class mDistanceObject

#Region "Command classes"

    ''' <summary>
    ''' Each command class has the same shape: the constructor stores the distance in MyData, and
    ''' Execute changes that one object. Unless a class overrides CanExecute with a test, it returns
    ''' True, so the command is always enabled.
    ''' </summary>
    Public Class DoExpandCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Only the CollapseButtonState value changes here; DoCollapseCommand below sets it
            ' back to Collapsed.
            MyData.CollapseButtonState = CollpaseState.ViewExpanded
        End Sub
    End Class

    Public Class DoCollapseCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.CollapseButtonState = CollpaseState.Collapsed
        End Sub
    End Class

    Public Class DoSetStateIdleCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            ' The status commands assign Status without checking the current value, so a distance
            ' can move from any state to any other, for example from Finished back to Inactive.
            MyData.Status = DistanceState.Inactive
        End Sub
    End Class

    ''' <summary>
    ''' A distance that is ReadyToStart takes the next start tag as its gun time (vmTagHandler).
    ''' </summary>
    Public Class DoSetStateReadyCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.Status = DistanceState.ReadyToStart
        End Sub
    End Class

    Public Class DoSetStateActiveCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Started is set directly here, with no gun time taken from a start tag as in the
            ' ReadyToStart path.
            MyData.Status = DistanceState.Started
        End Sub
    End Class

    Public Class DoSetStateFinishedCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.Status = DistanceState.Finished
        End Sub
    End Class

    ''' <summary>
    ''' Takes the start time picked from the start times list (the parameter) and shows the button
    ''' that applies it.
    ''' </summary>
    Public Class DoSetSelectedTimeCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Only an mBaseTag parameter replaces the selection. Any other parameter, including
            ' Nothing, keeps the earlier SelectedStartTime, so the flag on the next line can stay
            ' True from a previous pick.
            If TypeOf parameter Is mBaseTag Then MyData.SelectedStartTime = CType(parameter, mBaseTag)
            MyData.TimeBeenSelected = MyData.SelectedStartTime IsNot Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Applies the selected start time as the gun time of the distance and its contestants.
    ''' </summary>
    Public Class DoSetStartTimeCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            ' The button is enabled only while a start time is held, which
            ' DoSetSelectedTimeCommand provides.
            Return MyData.SelectedStartTime IsNot Nothing
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            ' The start time is applied first, and only then is TimeBeenSelected cleared to hide
            ' the button. SelectedStartTime itself is not cleared, so CanExecute stays True
            ' afterwards.
            MyData.SetStartTimeManually()
            MyData.TimeBeenSelected = False
        End Sub
    End Class

    Public Class DoEditCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            ' A new edit window is created on every Execute and opened with Show rather than
            ' ShowDialog. Several windows for the same distance can therefore be open at once,
            ' each owned by the main form reached through MyData.MyData.MyForm.
            Dim frmEdit As New frmEditDistance
            frmEdit.MyData = MyData
            frmEdit.Owner = MyData.MyData.MyForm
            frmEdit.Show()
        End Sub
    End Class

    ''' <summary>
    ''' A distance has at most one Start, first in its list; it is wired like the loaded ones.
    ''' </summary>
    Public Class DoAddStartCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            ' Once any checkpoint of type Start exists, the command is disabled. This test is what
            ' keeps the distance to a single Start.
            Return Not MyData.CheckPoints.Any(Function(c) c.Type = CheckPointType.Start)
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            Dim newcpo As New mCheckpointObject("Start", CheckPointType.Start)
            ' The RemoveMe and SaveDistances handlers let the new checkpoint remove itself from
            ' this distance and ask for a save, just like checkpoints that were loaded.
            AddHandler newcpo.RemoveMe, AddressOf MyData.evtRemoveCheckPoint
            AddHandler newcpo.SaveDistances, AddressOf MyData.evtSaveDistances
            MyData.CheckPoints.Insert(0, newcpo)
            ' The warning is shown and the distances are saved right after the insert, so the new
            ' Start is stored at once.
            MyData.WarningVisibility = Visibility.Visible
            MyData.evtSaveDistances()
        End Sub
    End Class

    ''' <summary>
    ''' The new checkpoint goes before Finish, named as the old "Lap n" checkpoints were, with the
    ''' first n not in use.
    ''' </summary>
    Public Class DoAddCheckPointCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            ' The insert position is the end of the list, or one before it if the last item is a
            ' Finish. With [Start, Lap 1, Finish], Count is 3 and the last item is Finish, so iPos
            ' becomes 2 and the new lap goes before Finish. An empty list gives iPos 0.
            Dim iPos As Integer = MyData.CheckPoints.Count
            If iPos > 0 AndAlso MyData.CheckPoints(iPos - 1).Type = CheckPointType.Finish Then iPos -= 1
            Dim iLaps As Integer = 1
            ' The search stops at the lowest free number. With "Lap 1" and "Lap 3" present, iLaps
            ' stops at 2 and the name is "Lap 2". Names are compared as exact strings, so a name
            ' such as "lap 2" does not count as taken.
            While MyData.CheckPoints.Any(Function(c) c.CheckpointName = "Lap " & CStr(iLaps))
                iLaps += 1
            End While
            Dim newcpo As New mCheckpointObject("Lap " & CStr(iLaps), CheckPointType.CheckPoint)
            AddHandler newcpo.RemoveMe, AddressOf MyData.evtRemoveCheckPoint
            AddHandler newcpo.SaveDistances, AddressOf MyData.evtSaveDistances
            ' The new checkpoint gets the same handlers as a Start, then is inserted at iPos and
            ' saved right away.
            MyData.CheckPoints.Insert(iPos, newcpo)
            MyData.WarningVisibility = Visibility.Visible
            MyData.evtSaveDistances()
        End Sub
    End Class

    Public Class DoGeneratePlotCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            ' All the plotting work happens in GeneratePlot. DoCopy2ClipCommand stays disabled
            ' until MyPlotView exists.
            MyData.GeneratePlot()
        End Sub
    End Class

    ''' <summary>
    ''' Copies the chart GeneratePlot built to the clipboard as an image, the same 600 by 400 PNG
    ''' that ExportGraph writes.
    ''' </summary>
    Public Class DoCopy2ClipCommand : Inherits mBaseCommand
        Public Property MyData As mDistanceObject
        Public Sub New(ByVal sVM As mDistanceObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return MyData.MyPlotView IsNot Nothing
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            Try
                Using ms As New MemoryStream
                    ' The chart is rendered into memory at 600 by 400 pixels, with a white
                    ' background and 96 dpi.
                    OxyPlot.Wpf.PngExporter.Export(MyData.MyPlotView, ms, 600, 400, OxyColors.White, 96)
                    ' The stream is rewound so that the BitmapImage reads the PNG from its first
                    ' byte; at the end position it would find no data.
                    ms.Position = 0
                    Dim bmp As New System.Windows.Media.Imaging.BitmapImage
                    bmp.BeginInit()
                    ' With OnLoad, the image is fully decoded during EndInit. That lets the Using
                    ' block dispose the stream while the clipboard image stays usable.
                    bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                    bmp.StreamSource = ms
                    bmp.EndInit()
                    System.Windows.Clipboard.SetImage(bmp)
                End Using
            Catch ex As Exception
                ' Any failure in rendering, decoding or clipboard access is shown to the user as a
                ' message, and nothing is copied.
                MsgBox(ex.Message)
            End Try
        End Sub
    End Class

#End Region

End Class
