' Commands acting on a single contestant. Each holds the mContestantObject it works on, and
' through its MyData reaches the event-wide settings, distances, contestant list and data service.
' Several commands write the whole contestant list to Contestants.txt in Settings.EventFolder.
' State changes do so only when autosave is on and no load or recalculation is in progress. Saving
' a contestant first works out its start data from the chosen distance, then re-sorts times,
' optionally pushes the update, and writes the file, in that order.
Imports SplittimeWisG4.LinkEnums


Partial Public Class mContestantObject
    Inherits mBase


    Public Class DoUpdateToWebCommand : Inherits mBaseCommand

        Public Property MyData As mContestantObject
        Public Sub New(ByVal sVM As mContestantObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Dim b As Boolean = True
            ' An event id of zero or below disables the web update; any positive id enables it.
            If MyData.MyData.Settings.XMLSelectedEventID <= 0 Then
                b = False
            End If
            Return b
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Skipped while data is loading, so loading does not trigger web updates even though
            ' the command is enabled.
            If Not MyData.MyData.FLAG_ISLOADING Then
                MyData.UpdateDCC(True, True, True)
            End If
        End Sub
    End Class
    Public Class DoSetStateCommand : Inherits mBaseCommand

        Public Property MyData As mContestantObject
        Public Sub New(ByVal sVM As mContestantObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' The parameter must be one of the exact strings "Normal", "DQ", "DNS" or "DNF". Any
            ' other value, including Nothing (which CStr turns into an empty string), leaves State
            ' unchanged, but the save below can still run.
            Select Case CStr(parameter)
                Case "Normal"
                    MyData.State = ContestantState.Normal
                Case "DQ"
                    MyData.State = ContestantState.DQ
                Case "DNS"
                    MyData.State = ContestantState.DNS
                Case "DNF"
                    MyData.State = ContestantState.DNF
            End Select

            ' And is not short-circuiting, so all three flags are read every time. The save needs
            ' no load, no recalculation and autosave switched on.
            If Not MyData.MyData.FLAG_ISLOADING And Not MyData.FLAG_RECALC And MyData.MyData.Settings.AutoSaveCont Then
                MyData.MyData.Contestants.SaveContestants(MyData.MyData.Settings.EventFolder & "\Contestants.txt")
            End If
        End Sub
    End Class
    Public Class DoFixTooSlowCommand : Inherits mBaseCommand

        Public Property MyData As mContestantObject
        Public Sub New(ByVal sVM As mContestantObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Dim b As Boolean = False
            ' The null check guards the State reads, so with no selected checkpoint the command is
            ' disabled rather than throwing.
            If MyData.SelectedCheckPoint IsNot Nothing Then
                ' Fixing is enabled for a time marked LapTooSlow and also for one marked Passed.
                If MyData.SelectedCheckPoint.State = ResultState.LapTooSlow Or MyData.SelectedCheckPoint.State = ResultState.Passed Then
                    b = True
                End If
            End If
            Return b
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.FixTooSlow()
        End Sub
    End Class
    Public Class DoCopyFromAllTimesCommand : Inherits mBaseCommand

        Public Property MyData As mContestantObject
        Public Sub New(ByVal sVM As mContestantObject)
            MyData = sVM
        End Sub


        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.SelectedTag Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Any exception from setting the clipboard is discarded, so a failed copy leaves the
            ' clipboard unchanged and nothing is reported.
            Try
                System.Windows.Clipboard.SetText(MyData.SelectedTag.OriginalTag)
            Catch ex As Exception

            End Try


        End Sub
    End Class
    Public Class DoSaveContestantCommand : Inherits mBaseCommand

        Public Property MyData As mContestantObject
        Public Sub New(ByVal sVM As mContestantObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function


        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Start data is re-derived only when the distance changed; otherwise the existing gun
            ' and start times are kept.
            If MyData.HasDistanceChanged Then
                Dim i As Integer
                ' i counts positions in Distances.Items, so DistanceIndex becomes the matched
                ' distance's index. Example: with distances 5K and 10K, choosing 10K gives
                ' DistanceIndex = 1. If no name matches, DistanceIndex and the start flags stay as
                ' they were.
                For Each d As mDistanceObject In MyData.MyData.Distances.Items
                    If d.DistanceName = MyData.Distance Then
                        MyData.DistanceIndex = i
                        ' Only a distance that is Started or Finished has a usable GunTime. Any
                        ' other status clears both HasStarted and HasGunTime.
                        If d.Status = DistanceState.Started Or d.Status = DistanceState.Finished Then
                            MyData.HasGunTime = True
                            MyData.GunStartTime = d.GunTime

                            ' When the first checkpoint is not a Start type, there is no separate
                            ' start read, so the gun time becomes the contestant's start time.
                            If d.CheckPoints(0).Type <> CheckPointType.Start Then
                                MyData.StartTime = d.GunTime
                                MyData.HasStarted = True
                            End If
                        Else
                            MyData.HasStarted = False
                            MyData.HasGunTime = False
                        End If
                        Exit For
                    End If
                    i += 1
                Next
            End If
            ' Runs whether or not the distance changed, so times are always re-sorted and
            ' recalculated before the data service update and the file save.
            MyData.SortTimesAndRecalc()
            If MyData.MyData.Settings.XMLEnable Then
                MyData.MyData.DataService.NewUpdateContestant(MyData, False)
            End If

            ' Unlike DoSetStateCommand, this save does not depend on autosave or the loading
            ' flags.
            MyData.MyData.Contestants.SaveContestants(MyData.MyData.Settings.EventFolder & "\Contestants.txt")
        End Sub
    End Class
    Public Class DoAddTimeCommand : Inherits mBaseCommand
        Public Property MyData As mContestantObject
        Public Sub New(ByVal sVM As mContestantObject)
            MyData = sVM
        End Sub


        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            ' Enabled only after the contestant has started, since the added read is measured from
            ' the start.
            Return MyData.HasStarted
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            Dim i As Integer = 0
            Dim numsecs As Integer
            Dim qw As String
            qw = InputBox("Enter no of minutes after the start you wish to add a tag read.", "Add minutes", "0")
            ' Non-numeric input or an empty entry at either prompt ends the command without adding
            ' a read. IsNumeric accepts decimals, which CInt rounds to the nearest even integer
            ' (2.5 becomes 2, 3.5 becomes 4). A value too large for Integer makes CInt throw an
            ' OverflowException.
            If IsNumeric(qw) Then
                i = CInt(qw)
                qw = InputBox("Enter no of seconds after the start you wish to add a tag read.", "Add seconds", "0")
                If IsNumeric(qw) Then
                    numsecs = CInt(qw)
                    ' Example: entering 12 and then 30 calls CalcTag(12, 30, ""), a read 12
                    ' minutes 30 seconds after the start.
                    MyData.CalcTag(i, numsecs, "")
                End If
            End If
        End Sub
    End Class
    Public Class DoCloseCommand : Inherits mBaseCommand
        Public Property MyData As mContestantObject
        Public Sub New(ByVal sVM As mContestantObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Always enabled; it only calls DoExandCollapseExecute on the contestant.
            MyData.DoExandCollapseExecute()
        End Sub
    End Class
End Class
