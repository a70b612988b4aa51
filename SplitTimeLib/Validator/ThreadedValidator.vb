Imports System.ComponentModel
Imports System.IO

Namespace Validator
''' <summary>
''' Runs the same validation, details and build checks on a BackgroundWorker, with a fallback to the
''' SecurityEncoder key file when the service cannot be reached, and raises ValidationDone when the
''' work ends. The worker never sets properties directly. It sends each result through
''' ReportProgress with a code: 1 details, 2 new-version flag, 3 URL, 4 validation result, 99 error
''' text. bgwValidate_ProgressChanged then assigns the value, so PropertyChanged fires on the
''' starting thread when that thread has a synchronization context. Set the keys, MyBuildNo and
''' KeyFileFolder before StartValidation, because DoWork reads them from the worker thread.
''' </summary>
Public Class ThreadedValidator
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Configured and wired up in the constructor.
    ''' </summary>
    Private bgwValidate As New BackgroundWorker

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region "Properties"
    ''' <summary>
    ''' Sent to the service and also given to SecurityEncoder as SoftwareKey, so the key file only
    ''' matches this licence key.
    ''' </summary>
    Private _LicenceKey As String = ""
    Public Property LicenceKey() As String
        Get
            Return _LicenceKey
        End Get
        Set(value As String)
            _LicenceKey = value
            OnPropertyChanged("LicenceKey")
        End Set
    End Property

    Private _ApplicationKey As String = ""
    Public Property ApplicationKey() As String
        Get
            Return _ApplicationKey
        End Get
        Set(value As String)
            _ApplicationKey = value
            OnPropertyChanged("ApplicationKey")
        End Set
    End Property

    Private _ComputerName As String = Environment.MachineName
    Public Property ComputerName() As String
        Get
            Return _ComputerName
        End Get
        Set(value As String)
            _ComputerName = value
            OnPropertyChanged("ComputerName")
        End Set
    End Property

    Private _DebugData As String = ""
    Public Property DebugData() As String
        Get
            Return _DebugData
        End Get
        Set(value As String)
            _DebugData = value
            OnPropertyChanged("DebugData")
        End Set
    End Property

    Private _MyBuildNo As Integer = -1
    Public Property MyBuildNo() As Integer
        Get
            Return _MyBuildNo
        End Get
        Set(value As Integer)
            _MyBuildNo = value
            OnPropertyChanged("MyBuildNo")
        End Set
    End Property

    Private _LicenceDetails As String = ""
    Public Property LicenceDetails() As String
        Get
            Return _LicenceDetails
        End Get
        Set(value As String)
            _LicenceDetails = value
            OnPropertyChanged("LicenceDetails")
        End Set
    End Property

    Private _Validated As ValidatorResponse = ValidatorResponse.NotCheked
    Public Property Validated() As ValidatorResponse
        Get
            Return _Validated
        End Get
        Set(value As ValidatorResponse)
            _Validated = value
            OnPropertyChanged("Validated")
        End Set
    End Property

    Private _NewVersionAvailable As Boolean = False
    Public Property NewVersionAvailable() As Boolean
        Get
            Return _NewVersionAvailable
        End Get
        Set(value As Boolean)
            _NewVersionAvailable = value
            OnPropertyChanged("NewVersionAvailable")
        End Set
    End Property

    Private _NewVersionURL As String = ""
    Public Property NewVersionURL() As String
        Get
            Return _NewVersionURL
        End Get
        Set(value As String)
            _NewVersionURL = value
            OnPropertyChanged("NewVersionURL")
        End Set
    End Property

    ''' <summary>
    ''' Unlike most properties, this and EnableDebugLog raise no PropertyChanged. Logging happens
    ''' only when both are set and the folder exists.
    ''' </summary>
    Private _DebugLogFolder As String
    Public Property DebugLogFolder() As String
        Get
            Return _DebugLogFolder
        End Get
        Set(value As String)
            _DebugLogFolder = value
        End Set
    End Property

    Private _EnableDebugLog As Boolean = False
    Public Property EnableDebugLog() As Boolean
        Get
            Return _EnableDebugLog
        End Get
        Set(value As Boolean)
            _EnableDebugLog = value
        End Set
    End Property

    ''' <summary>
    ''' Folder holding KeyFile.enc. An empty value disables both the offline fallback and the
    ''' rewrite of the file after a successful online check.
    ''' </summary>
    Private _KeyFileFolder As String = ""
    Public Property KeyFileFolder() As String
        Get
            Return _KeyFileFolder
        End Get
        Set(value As String)
            _KeyFileFolder = value
            OnPropertyChanged("KeyFileFolder")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Raised from the RunWorkerCompleted handler, which also runs when DoWork ends with an
    ''' exception.
    ''' </summary>
    Public Event ValidationDone()


    ''' <summary>
    ''' A call made while the worker is still running is ignored, which avoids the
    ''' InvalidOperationException that RunWorkerAsync throws when the worker is busy.
    ''' </summary>
    Public Sub StartValidation()

        If bgwValidate.IsBusy = False Then
            bgwValidate.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to DebugValidator.txt. Write errors are swallowed so that logging
    ''' cannot stop validation.
    ''' </summary>
    Private Sub LogIt(ByVal strMessage As String)
        If EnableDebugLog = True Then
            If Directory.Exists(DebugLogFolder) = True Then
                Try
                    Dim sw As New System.IO.StreamWriter(DebugLogFolder & "\DebugValidator.txt", True)
                    sw.WriteLine(Now.ToLongTimeString & vbTab & strMessage)
                    sw.Flush()
                    sw.Close()
                Catch ex As Exception

                End Try

            End If


        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. Order: online validation; then either the key-file check
    ''' (service unreachable) or a key-file rewrite (validated); then the result under code 4; then
    ''' the optional details and build check.
    ''' </summary>
    Private Sub bgwValidate_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim varSplitTimeValidatorClient As New wsValidator.SplitTimeValidatorClient
        Dim vrResult As ValidatorResponse = ValidatorResponse.NotCheked
        Dim me1 As BackgroundWorker = CType(sender, BackgroundWorker)
        LogIt("Starting validation")

        Try
            LogIt("Trying Webservice")
            varSplitTimeValidatorClient.ClientCredentials.Windows.ClientCredential.UserName = "ClientUser"

            varSplitTimeValidatorClient.ClientCredentials.Windows.ClientCredential.Domain = "corp.example"

            varSplitTimeValidatorClient.ClientCredentials.Windows.ClientCredential.Password = "YOUR_PASSWORD"

            ' If this throws, vrResult stays NotCheked, which selects the offline branch below.
            vrResult = varSplitTimeValidatorClient.ValidateLicenseV2(_ApplicationKey, _LicenceKey, _ComputerName, MyBuildNo)
            LogIt("Webservice response is [" & vrResult & "]")
        Catch ex As Exception
            LogIt("Unable to contact webservice (no internet?)" & vbCrLf & ex.Message)
            me1.ReportProgress(99, "ERROR Validating License" & vbCrLf & ex.Message & vbCrLf & vbCrLf)

        End Try

        'If we are offline try local file
        If vrResult = ValidatorResponse.NotCheked Then
            LogIt("Checking local keyfile")
            ' Without a folder the result becomes GeneralError. With a folder but a failed decode,
            ' it stays NotCheked.
            If KeyFileFolder <> "" Then
                LogIt("Keyfolder is [" & KeyFileFolder & "]")
                Dim seDecoder As New SecurityEncoder
                seDecoder.SoftwareKey = LicenceKey
                seDecoder.FolderName = KeyFileFolder
                LogIt("Generating One-Time Key.")
                LogIt("Key is [" & System.Guid.NewGuid.ToString & "].")
                LogIt("Decoding...")
                ' Its return value is not used; the outcome is read from SystemLicensed.
                seDecoder.DecodeFile()
                If seDecoder.SystemLicensed = True Then
                    LogIt("Validation Ok, software is validated.")
                    vrResult = ValidatorResponse.ValidationOk
                Else
                    LogIt("Decoding FAILED.")
                End If
            Else
                LogIt("Unable to find keyfile, valdiation FAILED.")
                vrResult = ValidatorResponse.GeneralError
            End If
        ElseIf vrResult = ValidatorResponse.ValidationOk Then
            LogIt("Validation Ok, software is validated.")
            'SAVE local folder if the system is happy
            If KeyFileFolder <> "" Then
                Dim seEncoder As New SecurityEncoder
                seEncoder.SoftwareKey = LicenceKey
                seEncoder.FolderName = KeyFileFolder
                ' Rewrites the key file after each successful online check, so a later offline run
                ' has a current copy.
                seEncoder.EncodeFile()
            End If
        End If

        ' ProgressChanged stores this ValidatorResponse in Validated.
        me1.ReportProgress(percentProgress:=4, userState:=vrResult)

        LogIt("------- Optional services ------")
        LogIt("Getting licence details.")

        Try
            ' Uses the same client even if validation threw. An unreachable service makes this
            ' throw too, and the error is reported under code 99.
            Dim strDetails As String = varSplitTimeValidatorClient.GetDetails(_LicenceKey)
            me1.ReportProgress(1, strDetails)
            LogIt("Licence details:" & vbCrLf & strDetails)
        Catch ex As Exception
            LogIt("Unable to get licence detailes (no internet?)." & vbCrLf & ex.Message)
            me1.ReportProgress(99, "ERROR Validating License Details" & vbCrLf & ex.Message & vbCrLf & vbCrLf)
        End Try


        Try
            Dim strCheckResult As String
            strCheckResult = varSplitTimeValidatorClient.CheckBuild(ApplicationKey, MyBuildNo)
            ' Same "build^url" reply format and parsing rules as in SoftwareValidator.
            If strCheckResult <> "" And strCheckResult.ToUpper <> "OK" Then
                Try
                    'we have something to work with
                    Dim iCompareBuildNo As Integer
                    Dim strURL As String
                    Dim strVersion() As String
                    strVersion = strCheckResult.Split("^"c)
                    iCompareBuildNo = strVersion(0)
                    strURL = strVersion(1)
                    If iCompareBuildNo > MyBuildNo And strURL <> "" Then
                        'there is a new version available
                        me1.ReportProgress(2, True)
                        me1.ReportProgress(3, strURL)
                        LogIt("There is a new version available at" & vbCrLf & "[" & strURL & "]")
                    Else
                        LogIt("Version is up to date.")
                    End If
                Catch ex As Exception
                    LogIt("Unable to check for updates (no internet?)." & vbCrLf & ex.Message)
                    me1.ReportProgress(99, "ERROR Checking for updates" & vbCrLf & ex.Message & vbCrLf & vbCrLf)
                End Try
            End If


        Catch ex As Exception
            LogIt("Unable to check for updates (no internet?)." & vbCrLf & ex.Message)

            me1.ReportProgress(99, "ERROR Checking for updates" & vbCrLf & ex.Message & vbCrLf & vbCrLf)

        End Try
        LogIt("Validation check has finished." & vbCrLf & "***********************************")

    End Sub

    Private Sub bgwValidate_WorkCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        RaiseEvent ValidationDone()
    End Sub

    ''' <summary>
    ''' Runs on the context that started the worker. UserState is tried as a String, a Boolean and a
    ''' ValidatorResponse in turn, and any conversion that fails just keeps its default. The
    ''' progress code then decides which of the three values is used.
    ''' </summary>
    Private Sub bgwValidate_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)

        Dim strInfo As String = ""
        Dim bInfo As Boolean
        Dim iInfo As ValidatorResponse = ValidatorResponse.ValidationOk

        Try
            strInfo = e.UserState
        Catch ex As Exception

        End Try
        Try
            bInfo = e.UserState
        Catch ex As Exception

        End Try
        Try
            iInfo = e.UserState
        Catch ex As Exception
        End Try


        Select Case e.ProgressPercentage
            Case 1
                LicenceDetails = strInfo
            Case 2
                NewVersionAvailable = bInfo
            Case 3
                NewVersionURL = strInfo
            Case 4
                Validated = iInfo
            Case 99
                ' Error texts are appended in the order they arrive.
                DebugData = DebugData & strInfo
        End Select
    End Sub

    ''' <summary>
    ''' Handlers are attached here rather than through WithEvents. WorkerReportsProgress must be
    ''' True, or the first ReportProgress in DoWork would throw.
    ''' </summary>
    Public Sub New()
        bgwValidate.WorkerReportsProgress = True
        bgwValidate.WorkerSupportsCancellation = False

        AddHandler bgwValidate.DoWork, AddressOf bgwValidate_DoWork
        AddHandler bgwValidate.RunWorkerCompleted, AddressOf bgwValidate_WorkCompleted
        AddHandler bgwValidate.ProgressChanged, AddressOf bgwValidate_ProgressChanged

    End Sub

#Region "INotifyPropertyChanged"
    ''' <summary>
    ''' Called by the setters, and runs on whichever thread sets the property.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub


#End Region

End Class
End Namespace
