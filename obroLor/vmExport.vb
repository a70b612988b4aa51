' Exports the parent window's current contestant search results to a delimited text file on a
' background thread. DoExportExecute takes the query from MyParent.Contestants.SearchQuery and
' starts ExportThreadProc. ExportThreadProc builds a header, adds one line per contestant from
' GenerateLine, and saves the text in the event folder. The Export* flags choose which contestants
' are written and which columns appear, so GenerateHeader and GenerateLine must add columns in the
' same order. ExportIsRunning blocks a second start until EndOfThread clears it on the UI thread.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Partial Public Class vmExport
	Inherits mBase

	Private Property MyParent As vmMainWindow
	Private _q As IEnumerable(Of mContestantObject)

	''' <summary>
	''' State filters read by GenerateLine: disqualified contestants are written by default, while
	''' those with no gun time or no start time are left out unless the matching flag is set.
	''' </summary>
	Private _ExportDQ As Boolean = True
	Private _ExportDNF As Boolean = False
	Private _ExportDNS As Boolean = False

	''' <summary>
	''' Column switches; each true flag adds one column to the header and to every line, at the same
	''' position in both.
	''' </summary>
	Private _ExportExtraData As Boolean = False
	Private _ExportCheckpoints As Boolean = True
	Private _ExportResult As Boolean = True
	Private _ExportGunTime As Boolean = True
	Private _ExportAvgSpeed As Boolean = False
	Private _ExportTotalDistance As Boolean = False
	Private _ExportLapCorrection As Boolean = False
	Private _ExportLapCount As Boolean = False
	Private _ExportCategory As Boolean = True
	Private _ExportAffiliation As Boolean = True
	Private _ExportDistance As Boolean = True

	''' <summary>
	''' Each setter stores the value and then calls OnPropertyChanged with the property's own name
	''' as a string, so renaming a property means changing that string too.
	''' </summary>
	Public Property ExportDNS As Boolean
		Get
			Return _ExportDNS
		End Get
		Set(value As Boolean)
			_ExportDNS = value
			OnPropertyChanged("ExportDNS")
		End Set
	End Property

	Public Property ExportDNF As Boolean
		Get
			Return _ExportDNF
		End Get
		Set(value As Boolean)
			_ExportDNF = value
			OnPropertyChanged("ExportDNF")
		End Set
	End Property

	Public Property ExportDQ As Boolean
		Get
			Return _ExportDQ
		End Get
		Set(value As Boolean)
			_ExportDQ = value
			OnPropertyChanged("ExportDQ")
		End Set
	End Property

	Public Property ExportExtraData As Boolean
		Get
			Return _ExportExtraData
		End Get
		Set(value As Boolean)
			_ExportExtraData = value
			OnPropertyChanged("ExportExtraData")
		End Set
	End Property

	Public Property ExportCheckpoints As Boolean
		Get
			Return _ExportCheckpoints
		End Get
		Set(value As Boolean)
			_ExportCheckpoints = value
			OnPropertyChanged("ExportCheckpoints")
		End Set
	End Property

	Public Property ExportResult As Boolean
		Get
			Return _ExportResult
		End Get
		Set(value As Boolean)
			_ExportResult = value
			OnPropertyChanged("ExportResult")
		End Set
	End Property

	Public Property ExportGunTime As Boolean
		Get
			Return _ExportGunTime
		End Get
		Set(value As Boolean)
			_ExportGunTime = value
			OnPropertyChanged("ExportGunTime")
		End Set
	End Property

	Public Property ExportAvgSpeed As Boolean
		Get
			Return _ExportAvgSpeed
		End Get
		Set(value As Boolean)
			_ExportAvgSpeed = value
			OnPropertyChanged("ExportAvgSpeed")
		End Set
	End Property

	Public Property ExportTotalDistance As Boolean
		Get
			Return _ExportTotalDistance
		End Get
		Set(value As Boolean)
			_ExportTotalDistance = value
			OnPropertyChanged("ExportTotalDistance")
		End Set
	End Property

	Public Property ExportLapCorrection As Boolean
		Get
			Return _ExportLapCorrection
		End Get
		Set(value As Boolean)
			_ExportLapCorrection = value
			OnPropertyChanged("ExportLapCorrection")
		End Set
	End Property

	Public Property ExportLapCount As Boolean
		Get
			Return _ExportLapCount
		End Get
		Set(value As Boolean)
			_ExportLapCount = value
			OnPropertyChanged("ExportLapCount")
		End Set
	End Property

	Public Property ExportCategory As Boolean
		Get
			Return _ExportCategory
		End Get
		Set(value As Boolean)
			_ExportCategory = value
			OnPropertyChanged("ExportCategory")
		End Set
	End Property

	Public Property ExportAffiliation As Boolean
		Get
			Return _ExportAffiliation
		End Get
		Set(value As Boolean)
			_ExportAffiliation = value
			OnPropertyChanged("ExportAffiliation")
		End Set
	End Property

	Public Property ExportDistance As Boolean
		Get
			Return _ExportDistance
		End Get
		Set(value As Boolean)
			_ExportDistance = value
			OnPropertyChanged("ExportDistance")
		End Set
	End Property

	''' <summary>
	''' Limits how many contestants from the query are processed; 0 means no limit, because
	''' ExportThreadProc turns it into -1.
	''' </summary>
	Private _TopN As Integer = 0
	''' <summary>
	''' Appended to the fixed name QuickExport, so each export replaces the previous file that has
	''' the same extension.
	''' </summary>
	Private _FileExtension As String = ".csv"

	Public Property TopN As Integer
		Get
			Return _TopN
		End Get
		Set(value As Integer)
			_TopN = value
			OnPropertyChanged("TopN")
		End Set
	End Property

	Public Property FileExtension As String
		Get
			Return _FileExtension
		End Get
		Set(value As String)
			_FileExtension = value
			OnPropertyChanged("FileExtension")
		End Set
	End Property

	Private _ExportCount As Integer
	Private _TotalContestants As Integer
	''' <summary>
	''' Set before the worker starts and cleared only in EndOfThread, so DoExportExecute refuses a
	''' second export until the first one has saved.
	''' </summary>
	Private _ExportIsRunning As Boolean = False

	Public Property TotalContestants As Integer
		Get
			Return _TotalContestants
		End Get
		Set(value As Integer)
			_TotalContestants = value
			OnPropertyChanged("TotalContestants")
		End Set
	End Property

	Public Property ExportCount As Integer
		Get
			Return _ExportCount
		End Get
		Set(value As Integer)
			_ExportCount = value
			OnPropertyChanged("ExportCount")
		End Set
	End Property

	Public Property ExportIsRunning As Boolean
		Get
			Return _ExportIsRunning
		End Get
		Set(value As Boolean)
			_ExportIsRunning = value
			OnPropertyChanged("ExportIsRunning")

		End Set
	End Property
	Private _Delimiter As String = ";"
	Public Property Delimiter As String
		Get
			Return _Delimiter
		End Get
		Set(value As String)
			_Delimiter = value
			OnPropertyChanged("Delimiter")
		End Set
	End Property
	''' <summary>
	''' Holds the same reference as the parent's SearchQuery; it is counted and enumerated later on
	''' the worker thread, outside that lock.
	''' </summary>
	Private Property q As IEnumerable(Of mContestantObject)
		Get
			Return _q
		End Get
		Set(value As IEnumerable(Of mContestantObject))
			_q = value
		End Set
	End Property

	Public Sub DoExportExecute()
		If ExportIsRunning = False Then

			ExportCount = 0
			ExportIsRunning = True

			Try
				' The lock is held only while the reference is copied.
				SyncLock MyParent.Contestants.SearchQuery
					q = MyParent.Contestants.SearchQuery
				End SyncLock
			Catch ex As Exception
			End Try

			' Counts the whole query even when TopN is smaller, so ExportCount can finish below
			' this total.
			TotalContestants = q.Count
			Try
				Dim t As New System.Threading.Thread(AddressOf ExportThreadProc)
				t.Start()
			Catch ex As Exception
				MsgBox("Unable to start export thread:" & vbCrLf & ex.Message)

			End Try
		Else
			MsgBox("Export is already running, please be patient!")
		End If
	End Sub

	''' <summary>
	''' Builds the whole file in memory and saves it once; with an empty query no file is touched,
	''' but EndOfThread still runs.
	''' </summary>
	Private Sub ExportThreadProc()

		Dim StartTime As DateTime = DateAndTime.Now
		Dim SaveFile As String = MyParent.Settings.EventFolder & "\QuickExport" & FileExtension
		' Progress goes to the UI once every 1000 contestants and once more at the end, which
		' keeps dispatcher calls few.
		Dim CountBuffer As Integer = 1000
		If Not q Is Nothing Then
			If q.Count > 0 Then
				Dim res As String = ""
				Dim DataLine As String

				Dim con As String = GenerateHeader()

				Dim ExportLine As Integer = 0

				Try
					Dim SearchCount As Integer = TopN

					' With TopN = 3 the counter goes 3, 2, 1 as lines are built and reaches 0
					' after the third, leaving with ExportLine = 3; starting from -1 it only goes
					' lower, so every contestant is processed.
					If SearchCount = 0 Then
						SearchCount = -1
					End If

					For Each c In q
						SyncLock c
							If SearchCount < 0 Or SearchCount > 0 Then
								' The place is the position in the query and includes contestants
								' that GenerateLine filters out, so a skipped DNS still uses a
								' place number; TopN counts skipped ones too.
								DataLine = GenerateLine(c, ExportLine + 1)
								res &= DataLine
							End If
							SearchCount -= 1
							' Exit For skips the increment after the lock, so it is done here.
							If SearchCount = 0 Then
								ExportLine += 1
								Exit For
							End If
						End SyncLock
						ExportLine += 1
						CountBuffer -= 1
						If CountBuffer <= 0 Then
							UpdateExportCounter(ExportLine)
							CountBuffer = 1000
						End If

					Next

					UpdateExportCounter(ExportLine)
				Catch ex As Exception
					MsgBox("Error Exporting:" & vbCrLf & ex.Message)
				End Try

				' Reached even after an error in the loop, so the lines built before the error are
				' still saved.
				SaveToFile(SaveFile, con + res)
			End If
		End If
		EndOfThread()
	End Sub

	''' <summary>
	''' Returns one delimited line ending in vbCrLf, or an empty string when the contestant is
	''' filtered out, so the caller can append the result unconditionally.
	''' </summary>
	Private Function GenerateLine(cs As mContestantObject, Place As String) As String
		Dim Res As String = ""

		Dim Export As Boolean = True

		' DQ is tested first and the later checks exclude it, so a disqualified contestant with
		' zero gun time is still written when ExportDQ is true.
		If cs.State = ContestantState.DQ And Not ExportDQ Then
			Export = False
		ElseIf cs.GunResultTimespan.Ticks = 0 And Not ExportDNF And Not cs.State = ContestantState.DQ Then
			Export = False
		ElseIf ExportDNS = False And cs.CheckPoints(0).CheckpointName = "Start" And cs.CheckPoints(0).ResultTimespan.Ticks = 0 And Not cs.State = ContestantState.DQ Then
			Export = False
		End If

		' Labels replace the numeric place: for example, the seventh contestant in state DNF gets
		' DNF instead of 7 in the first column.
		Select Case cs.State
			Case ContestantState.DQ
				Place = "DQ"
			Case ContestantState.DNF
				Place = "DNF"
			Case ContestantState.DNS
				Place = "DNS"
		End Select


		If Export Then
			Res = Place & Delimiter & cs.BibNumber & Delimiter & cs.FullName

			If ExportDistance Then
				Res &= Delimiter & cs.Distance
			End If
			If ExportAffiliation Then
				Res &= Delimiter & cs.Affiliation
			End If
			If ExportCategory Then
				Res &= Delimiter & cs.Categorie
			End If
			If ExportLapCount Then
				Res &= Delimiter & cs.LapCount
			End If
			If ExportLapCorrection Then
				Res &= Delimiter & cs.LapCorrection
			End If
			If ExportTotalDistance Then
				Res &= Delimiter & cs.TotalDistance
			End If
			If ExportAvgSpeed Then
				Res &= Delimiter & cs.AvtSpeed
			End If
			If ExportGunTime Then
				Res &= Delimiter & cs.GunResult
			End If
			If ExportResult Then
				Res &= Delimiter & cs.Result
			End If

			Res &= Delimiter & cs.FastestLap

			If ExportExtraData Then
				For Each e In cs.ExtraData
					Res &= Delimiter & e.KeyValue
				Next
			End If

			If ExportCheckpoints Then
				Try
					For Each checkpoint In cs.CheckPoints
						' A checkpoint with no time still adds an empty field, which keeps the
						' later checkpoint columns aligned with the header.
						If checkpoint.ResultTimespan.Ticks > 0 Then
							Res &= Delimiter & checkpoint.Result
						Else
							Res &= Delimiter
						End If
					Next
				Catch ex As Exception

				End Try
			End If

			If Not Res = "" Then
				Res &= vbCrLf
			End If
		End If


		Return Res
	End Function

	''' <summary>
	''' Extra data and checkpoint column names come only from the first contestant, so they match
	''' other contestants' values only when these have the same entries in the same order. With the
	''' default flags and ";", the header starts
	''' Pl;Bib;Name;Distance;Affiliation;Category;GunTime;Result;FLap.
	''' </summary>
	Private Function GenerateHeader() As String
		Dim Res As String = "Pl" & Delimiter & "Bib" & Delimiter & "Name"

		If ExportDistance Then
			Res &= Delimiter & "Distance"
		End If
		If ExportAffiliation Then
			Res &= Delimiter & "Affiliation"
		End If
		If ExportCategory Then
			Res &= Delimiter & "Category"
		End If
		If ExportLapCount Then
			Res &= Delimiter & "LapCount"
		End If
		If ExportLapCorrection Then
			Res &= Delimiter & "LapCorrection"
		End If
		If ExportTotalDistance Then
			Res &= Delimiter & "TotalDistance"
		End If
		If ExportAvgSpeed Then
			Res &= Delimiter & "AvgSpeed"
		End If
		If ExportGunTime Then
			Res &= Delimiter & "GunTime"
		End If
		If ExportResult Then
			Res &= Delimiter & "Result"
		End If

		Res &= Delimiter & "FLap"

		If ExportExtraData Then
			For Each E In q(0).ExtraData
				Res &= Delimiter & E.KeyName
			Next
		End If

		If ExportCheckpoints Then
			Try
				For Each checkpoint In q(0).CheckPoints
					Res &= Delimiter & checkpoint.CheckpointName
				Next
			Catch ex As Exception

			End Try
		End If

		Return Res & vbCrLf
	End Function

	Private Sub UpdateExportCounter(i As Integer)
		' Dispatcher.Invoke is synchronous, so the worker waits until the UI thread has set
		' ExportCount.
		Dim UIDelegate As New Action(Sub() ExportCount = i)

		My.Application.Dispatcher.Invoke(UIDelegate, Threading.DispatcherPriority.Normal)
	End Sub
	''' <summary>
	''' On the UI thread, clears the running flag, hides the parent's export panel and asks WPF to
	''' re-query CanExecute, so controls bound to the commands can reflect that an export may start
	''' again.
	''' </summary>
	Private Sub EndOfThread()
		Dim UIDelegate As New Action(Sub()
										 ExportIsRunning = False
										 MyParent.ExportPanelVisibility = Visibility.Collapsed
										 CommandManager.InvalidateRequerySuggested()
									 End Sub)

		My.Application.Dispatcher.Invoke(UIDelegate, Threading.DispatcherPriority.Normal)
	End Sub

	Private Sub SaveToFile(sFile As String, sSave As String)
		Try
			' If the old file cannot be deleted, the check below skips writing, and a message
			' reports it.
			If File.Exists(sFile) Then
				Kill(sFile)
			End If
		Catch ex As Exception
			MsgBox("Unable to save file to disk" & vbCrLf & ex.Message)
		End Try

		' Writing happens only when the old file is gone, so a file that could not be deleted
		' stays unchanged.
		If Not (File.Exists(sFile)) Then


			Try

				' Encoding.UTF8 writes a byte order mark, and WriteLine adds one more line break
				' after text that already ends in vbCrLf.
				Using sr As New System.IO.StreamWriter(sFile, False, System.Text.Encoding.UTF8)
					sr.WriteLine(sSave)

					sr.Flush()
					sr.Close()
				End Using
			Catch ex As Exception
				MsgBox("Unable to save file to disk" & vbCrLf & ex.Message)
			End Try
		End If

	End Sub

	Public Property DoExport As DoExportCommand
	Public Property DoRollup As DoRollupCommand


	Private Sub WireupCommands()
		DoExport = New DoExportCommand(Me)
		DoRollup = New DoRollupCommand(Me)
	End Sub

	''' <summary>
	''' MyParent must be set before any export, because DoExportExecute and the worker read the
	''' query, settings and panel visibility from it.
	''' </summary>
	Public Sub New(DF As vmMainWindow)
		MyParent = DF
		WireupCommands()
	End Sub
End Class
