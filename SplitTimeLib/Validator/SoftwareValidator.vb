Imports System.ComponentModel

Namespace Validator
''' <summary>
''' Holds the inputs and results of a synchronous licence check made through the wsValidator client.
''' Every property setter raises PropertyChanged, so bound views refresh as ValidateLicence fills
''' Validated, LicenceDetails, NewVersionAvailable and NewVersionURL.
''' </summary>
Public Class SoftwareValidator
    Implements INotifyPropertyChanged

#Region "Properties"
    Private _LicenseKey As String = ""
    Public Property LicenseKey() As String
        Get
            Return _LicenseKey
        End Get
        Set(value As String)
            _LicenseKey = value
            OnPropertyChanged("LicenseKey")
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

    ''' <summary>
    ''' Defaults to this machine's name and is sent to the service with the two keys.
    ''' </summary>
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

    ''' <summary>
    ''' Collects error text from ValidateLicence. Each failure appends its message after the earlier
    ''' ones instead of replacing them.
    ''' </summary>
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

    ''' <summary>
    ''' Stays -1 until the caller sets the running build number. It is sent for validation and
    ''' compared with the build that CheckBuild returns.
    ''' </summary>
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

    ''' <summary>
    ''' Stays NotCheked until ValidateLicence runs, and remains NotCheked if the validation call
    ''' fails.
    ''' </summary>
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
#End Region

    ''' <summary>
    ''' Makes three service calls, each in its own Try so a failure in one does not stop the others:
    ''' validation, licence details, then the build check. Exceptions go into DebugData instead of
    ''' propagating, and the value returned is the one stored in Validated.
    ''' </summary>
    Public Function ValidateLicence() As ValidatorResponse
        Dim varSplitTimeValidatorClient As New wsValidator.SplitTimeValidatorClient
        Dim vrResult As ValidatorResponse = ValidatorResponse.NotCheked
        Try

            varSplitTimeValidatorClient.ClientCredentials.Windows.ClientCredential.UserName = "ClientUser"

            varSplitTimeValidatorClient.ClientCredentials.Windows.ClientCredential.Domain = "corp.example"

            varSplitTimeValidatorClient.ClientCredentials.Windows.ClientCredential.Password = "YOUR_PASSWORD"


            ' If this call throws, vrResult keeps NotCheked, and that is what the caller receives.
            vrResult = varSplitTimeValidatorClient.ValidateLicenseV2(_ApplicationKey, _LicenseKey, _ComputerName, MyBuildNo)

        Catch ex As Exception
            DebugData = DebugData & "ERROR Validating License" & vbCrLf & ex.Message & vbCrLf & vbCrLf
        End Try

        ' Set outside the Try so listeners are notified even after a failed call.
        Validated = vrResult

        Try
            LicenceDetails = varSplitTimeValidatorClient.GetDetails(_LicenseKey)

        Catch ex As Exception
            DebugData = DebugData & "ERROR Getting details" & vbCrLf & ex.Message & vbCrLf & vbCrLf
        End Try


        Try
            Dim strCheckResult As String
            strCheckResult = varSplitTimeValidatorClient.CheckBuild(ApplicationKey, MyBuildNo)
            ' An empty or "OK" reply means nothing newer is known; any other reply is read as
            ' "build^url". With MyBuildNo 50, a reply starting "57^" followed by a URL sets both
            ' update properties, while a reply starting "50^" changes nothing.
            If strCheckResult <> "" And strCheckResult.ToUpper <> "OK" Then
                Try
                    'we have something to work with
                    Dim iCompareBuildNo As Integer
                    Dim strURL As String
                    Dim strVersion() As String
                    strVersion = strCheckResult.Split("^"c)
                    ' The text before the caret is converted to Integer implicitly. Non-numeric
                    ' text, or a reply with no caret (so strVersion(1) does not exist), throws
                    ' into the inner Catch.
                    iCompareBuildNo = strVersion(0)
                    strURL = strVersion(1)
                    ' NewVersionAvailable is only ever set to True here, so a later call on the
                    ' same instance keeps an earlier True.
                    If iCompareBuildNo > MyBuildNo And strURL <> "" Then
                        'there is a new version available
                        NewVersionAvailable = True
                        NewVersionURL = strURL

                    End If
                Catch ex As Exception
                    DebugData = DebugData & "ERROR Checking for updates" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                End Try
            End If


        Catch ex As Exception
            DebugData = DebugData & "ERROR Checking for updates" & vbCrLf & ex.Message & vbCrLf & vbCrLf
        End Try


        Return vrResult


    End Function

#Region "INotifyPropertyChanged"
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

End Class
End Namespace
