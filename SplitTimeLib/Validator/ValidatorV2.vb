Option Strict On
Option Explicit On

Imports System.ComponentModel


Namespace Validator
    ''' <summary>
    ''' Validator class used to validate the licence to run a piece of software.
    ''' </summary>
    Public Class ValidatorV2
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Runs the licence check off the caller's thread; its handlers are attached in the
        ''' constructor, and the result comes back through ReportProgress rather than the completion
        ''' event.
        ''' </summary>
        Private bgwValidate As New BackgroundWorker
        ''' <summary>
        ''' Raised from the progress handler only after the properties have been updated from the
        ''' response, so listeners can read them inside their handler.
        ''' </summary>
        Public Event ValidationDone()


        Private _NewVersionURL As String = ""
        Private _NewVersionAvailable As Boolean = False

        Private _LicenceDetails As String = ""
        ''' <summary>
        ''' Defaults to this machine's name and is sent to the service together with both keys.
        ''' </summary>
        Private _ComputerName As String = System.Environment.MachineName
        Private _ApplicationKey As String = ""
        Private _LicenceKey As String = ""

        ''' <summary>
        ''' Stays NotCheked until a response is reported and mapped in the progress handler.
        ''' </summary>
        Private _LicenceState As ValidatorResponse = ValidatorResponse.NotCheked
        ''' <summary>
        ''' Sent to the service and compared with the build number it returns; a higher returned
        ''' build flags a newer version.
        ''' </summary>
        Private _BuildNo As Integer = 1
        Private _KeyFileFolder As String = ""
        Private _Warningtext As String

        ''' <summary>
        ''' Licence key from encoder
        ''' </summary>
        Public Property LicenceKey() As String
            Get
                Return _LicenceKey
            End Get
            Set(ByVal Value As String)
                _LicenceKey = Value
                OnPropertyChanged("LicenceKey")
            End Set
        End Property

        ''' <summary>
        ''' Application key
        ''' </summary>
        Public Property ApplicationKey() As String
            Get
                Return _ApplicationKey
            End Get
            Set(ByVal Value As String)
                _ApplicationKey = Value
                OnPropertyChanged("ApplicationKey")
            End Set
        End Property

        ''' <summary>
        ''' Buildno used to check if a newer version is available
        ''' </summary>
        Public Property BuildNo() As Integer
            Get
                Return _BuildNo
            End Get
            Set(ByVal Value As Integer)
                _BuildNo = Value
                OnPropertyChanged("BuildNo")
            End Set
        End Property

        ''' <summary>
        ''' Computername to be validated
        ''' </summary>
        Public Property ComputerName() As String
            Get
                Return _ComputerName
            End Get
            Set(ByVal Value As String)
                _ComputerName = Value
                OnPropertyChanged("ComputerName")
            End Set
        End Property

        ''' <summary>
        ''' Details about the customer, numbers, version etc
        ''' </summary>
        Public Property LicenceDetails() As String
            Get
                Return _LicenceDetails
            End Get
            Set(ByVal Value As String)
                _LicenceDetails = Value
                OnPropertyChanged("LicenceDetails")
            End Set
        End Property

        ''' <summary>
        ''' LicenceState as read when it has finished processing
        ''' </summary>
        Public Property LicenceState() As ValidatorResponse
            Get
                Return _LicenceState
            End Get
            Set(ByVal Value As ValidatorResponse)
                _LicenceState = Value
                OnPropertyChanged("LicenceState")
            End Set
        End Property

        ''' <summary>
        ''' True if a newer version of the software is available
        ''' </summary>
        Public Property NewVersionAvailable() As Boolean
            Get
                Return _NewVersionAvailable
            End Get
            Set(ByVal Value As Boolean)
                _NewVersionAvailable = Value
                OnPropertyChanged("NewVersionAvailable")
            End Set
        End Property

        ''' <summary>
        ''' url to download installable file for latest version
        ''' </summary>
        Public Property NewVersionURL() As String
            Get
                Return _NewVersionURL
            End Get
            Set(ByVal Value As String)
                _NewVersionURL = Value
                OnPropertyChanged("NewVersionURL")
            End Set
        End Property

        ''' <summary>
        ''' folder where keyfile holding the licence key for performance without internet is kept for all users
        ''' </summary>
        Public Property KeyFileFolder() As String
            Get
                Return _KeyFileFolder
            End Get
            Set(ByVal Value As String)
                _KeyFileFolder = Value
                OnPropertyChanged("KeyFileFolder")
            End Set
        End Property

        ''' <summary>
        ''' Warning text returned by the licence service
        ''' </summary>
        Public Property Warningtext() As String
            Get
                Return _Warningtext
            End Get
            Set(ByVal Value As String)
                _Warningtext = Value
                OnPropertyChanged("Warningtext")
            End Set
        End Property


        ''' <summary>
        ''' Starts one background check; a call while a check is running is ignored, not queued, so
        ''' it produces no extra ValidationDone.
        ''' </summary>
        Public Sub StartValidation()
            If bgwValidate.IsBusy = False Then
                bgwValidate.RunWorkerAsync()
            End If
        End Sub

        ''' <summary>
        ''' Runs on a worker thread: calls the service, falls back to or rewrites the key file, then
        ''' hands the response to the progress handler.
        ''' </summary>
        Private Sub bgwValidate_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
            Dim xVal As New wsAmazon.ValidatorClient
            Dim xResponse As New wsAmazon.mLicenceResponse
            Dim xBackRoundW As BackgroundWorker = CType(sender, BackgroundWorker)
            Dim bCallFailed As Boolean = False

            Try
                ' Any exception from the call, such as no network, is caught and marks the call
                ' failed; the response object created above is then kept and adjusted.
                xResponse = xVal.ValidateLicence(_ApplicationKey, _LicenceKey, _ComputerName, BuildNo)

            Catch ex As System.Exception
                bCallFailed = True
            End Try

            'offline: only then the key file decides
            If bCallFailed Then
                ' With a key folder set, a key file that decodes under the current LicenceKey as
                ' licensed turns the offline result into LicenceOk; otherwise the state is left as
                ' the response object holds it.
                If KeyFileFolder <> "" Then
                    Dim xSecure As New SecurityEncoder
                    xSecure.SoftwareKey = LicenceKey
                    xSecure.FolderName = Me.KeyFileFolder
                    xSecure.DecodeFile()
                    If xSecure.SystemLicensed = True Then
                        xResponse.LicenceState = wsAmazon.LicenceStateList.LicenceOk
                    End If

                Else
                    ' Without a key folder there is no offline fallback, so the result is
                    ' LicenceNotOk with a warning text.
                    xResponse.LicenceState = wsAmazon.LicenceStateList.LicenceNotOk
                    xResponse.WarningText = "Unable to validate licence, you are basically screwed."
                End If
            ElseIf xResponse.LicenceState <> wsAmazon.LicenceStateList.LicenceWarning Then
                If KeyFileFolder <> "" Then
                    Dim xSecure As New SecurityEncoder
                    xSecure.SoftwareKey = LicenceKey
                    xSecure.FolderName = Me.KeyFileFolder
                    'a refusal writes an EVALUATION key file, so no licensed key file is left behind
                    If xResponse.LicenceState <> wsAmazon.LicenceStateList.LicenceOk Then xSecure.SoftwareKey = ""
                    ' Writes the file with the key chosen above: the licence key after LicenceOk,
                    ' an empty key after any other state.
                    xSecure.EncodeFile()
                End If
            End If
            ' The progress value 4 is not read by the handler; the response travels in UserState,
            ' and BackgroundWorker raises ProgressChanged through the synchronization context
            ' captured when the worker started.
            xBackRoundW.ReportProgress(4, xResponse)
        End Sub

        ''' <summary>
        ''' Left empty: all result handling is done in the progress handler.
        ''' </summary>
        Private Sub bgwValidate_WorkCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        End Sub

        Private Sub bgwValidate_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
            ' TryCast yields Nothing for any other UserState, in which case no property changes
            ' but ValidationDone is still raised.
            Dim xResponse As wsAmazon.mLicenceResponse = TryCast(e.UserState, wsAmazon.mLicenceResponse)
            If Not xResponse Is Nothing Then
                ' Customer name and address are joined with a line break and trimmed, so empty
                ' parts leave no stray whitespace at the ends.
                Me.LicenceDetails = Trim(xResponse.CustName & vbCrLf & xResponse.CustAddess)
                ' Example: with BuildNo 12 and a returned build of 15, NewVersionAvailable becomes
                ' True and the download URL is stored; a returned 12 or lower leaves both as they
                ' were and never resets them to False.
                If xResponse.BuildNo > Me.BuildNo Then
                    Me.NewVersionAvailable = True
                    Me.NewVersionURL = xResponse.DownLoadURL
                End If
                Me.Warningtext = xResponse.WarningText
                ' Disabled, expired and not-ok service states all map to Hacked; a state outside
                ' these six leaves LicenceState unchanged.
                Select Case xResponse.LicenceState
                    Case wsAmazon.LicenceStateList.NotChecked
                        Me.LicenceState = ValidatorResponse.NotCheked
                    Case wsAmazon.LicenceStateList.LicenceDisabled
                        Me.LicenceState = ValidatorResponse.Hacked
                    Case wsAmazon.LicenceStateList.LicenceExpired
                        Me.LicenceState = ValidatorResponse.Hacked
                    Case wsAmazon.LicenceStateList.LicenceNotOk
                        Me.LicenceState = ValidatorResponse.Hacked
                    Case wsAmazon.LicenceStateList.LicenceOk
                        Me.LicenceState = ValidatorResponse.ValidationOk
                    Case wsAmazon.LicenceStateList.LicenceWarning
                        Me.LicenceState = ValidatorResponse.InstallWarning
                End Select
            End If

            ' Raised after every progress report, whether or not a response could be read from it.
            RaiseEvent ValidationDone()
        End Sub


        ''' <summary>
        ''' Each property setter raises this with its own name through OnPropertyChanged.
        ''' </summary>
        Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Public Sub OnPropertyChanged(ByVal PropertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End Sub

        ''' <summary>
        ''' Progress reporting must be on because DoWork returns its result through ReportProgress,
        ''' which throws when it is off; cancellation is off, so a started check cannot be stopped.
        ''' </summary>
        Public Sub New()
            bgwValidate.WorkerReportsProgress = True
            bgwValidate.WorkerSupportsCancellation = False
            AddHandler bgwValidate.DoWork, AddressOf bgwValidate_DoWork
            AddHandler bgwValidate.RunWorkerCompleted, AddressOf bgwValidate_WorkCompleted
            AddHandler bgwValidate.ProgressChanged, AddressOf bgwValidate_ProgressChanged
        End Sub

    End Class
End Namespace
