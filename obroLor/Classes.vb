' Runs extra setup after the application is installed and defines a message record for the main
' window's message list. The installer's AfterInstall handler opens port 9090 through a firewall
' helper, reserves an HTTP URL on that port with netsh, and silently launches the Access database
' engine setup that sits next to the assembly. Each step catches its own exceptions, so one
' failure does not stop the later steps. InfoMessageObject holds a subject, body and severity, and
' raises change notifications for data binding. Its icon and tooltip are derived from the
' severity, and its time text is fixed when the object is created.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports Microsoft.Win32

'------------- 2017/04/25 Install access database engine

<RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' AfterInstall is raised by the base Installer only after the install phase has run, so
        ' the handler never runs during a rollback or uninstall.
        AddHandler Me.AfterInstall, AddressOf Installer1_AfterInstall
    End Sub

    ''' <summary>
    ''' The order is firewall, then URL reservation, then database engine.
    ''' </summary>
    Private Sub Installer1_AfterInstall(sender As Object, e As System.Configuration.Install.InstallEventArgs)
        OpenFirewall()
        SetUrlacl()
        InstallDatabaseEngine()
    End Sub


    Private Sub RemoveUrlacl()
        Dim args As String = "http delete urlacl url=http://+:9090/pelviRiaWiz"
        Try
            Dim p As System.Diagnostics.Process = New System.Diagnostics.Process
            p.StartInfo.FileName = "netsh.exe"
            p.StartInfo.Arguments = args
            p.StartInfo.UseShellExecute = False
            p.StartInfo.RedirectStandardOutput = True
            p.Start()
        Catch ex As Exception

        End Try
    End Sub


    Private Sub SetUrlacl()
        ' The "+" wildcard matches any host name, and the SDDL grants generic execute to S-1-1-0
        ' (Everyone), so a process under any account may listen on this prefix without
        ' administrator rights.
        Dim args As String = "http add urlacl url=http://+:9090/pelviRiaWiz sddl=D:(A;;GX;;;S-1-1-0)"
        Try
            Dim p As System.Diagnostics.Process = New System.Diagnostics.Process
            p.StartInfo.FileName = "netsh.exe"
            p.StartInfo.Arguments = args
            p.StartInfo.UseShellExecute = False
            p.StartInfo.RedirectStandardOutput = True
            ' Start returns as soon as netsh is launched, and the empty Catch below hides a
            ' failure to launch it.
            p.Start()
        Catch ex As Exception

        End Try
    End Sub


    Private Sub OpenFirewall()
        Try
            Dim MyFW As New FWSetupAction.Firewall
            MyFW.openFirewall()
        Catch ex As Exception
            ' The user is told to open the port by hand, and installation still goes on to the
            ' next step.
            MsgBox("OpenFirewall failed, please open port 9090 on your firewall manually." + vbCrLf + ex.Message, MsgBoxStyle.OkOnly, "Error")
        End Try
    End Sub

#Region "Installer for access database engine"

    Private Sub InstallDatabaseEngine()
        Try
            Dim currentLocation As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim fileName As String
            Dim filePath As String

            ' The bitness of the running process, not of the operating system, picks the setup
            ' file, so a 32-bit process on 64-bit Windows gets AccessDatabaseEngine.exe.
            If (Environment.Is64BitProcess) Then
                fileName = "AccessDatabaseEngine_x64.exe"
            Else
                fileName = "AccessDatabaseEngine.exe"
            End If
            ' This takes the folder of the assembly. For "C:\App\obroLor.exe" the last backslash
            ' is at index 6, and Substring(0, 6) gives "C:\App". With no backslash, place is -1,
            ' Substring throws, and the outer Catch reports it.
            Dim place As Integer = currentLocation.LastIndexOf("\"c)
            filePath = currentLocation.Substring(0, place)

            Dim p As Process = New Process()
            Try
                p.StartInfo.FileName = filePath + "\" + fileName
                ' The /quiet argument runs setup without its UI, and the process is not awaited,
                ' so the installer finishes while the engine setup may still be running.
                p.StartInfo.Arguments = "/quiet"
                p.Start()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Error")
            End Try
        Catch ex As Exception
            MsgBox("Failed to install the AccessDatabaseEngine, please install manually form the pelviRia Wiz installation folder." _
                + vbCrLf + ex.Message, MsgBoxStyle.OkOnly, "Error")
        End Try

    End Sub

#End Region


End Class

Public Class InfoMessageObject
    Inherits mBase

    ' MessageObject define a class to store message information
    ' MyDF is the parent message stack bar in vmMain

    Public Const IconInfo As String = "/obroLor;component/Images/OrbBlue.png"
    Public Const IconWarning As String = "/obroLor;component/Images/OrbYellow.png"
    Public Const IconError As String = "/obroLor;component/Images/OrbRed.png"

    Public Property MyParent As vmMainWindow
    Public Property Subject As String
        Set(value As String)
            _Subject = value
            OnPropertyChanged("Subject")
        End Set
        Get
            Return _Subject
        End Get
    End Property
    Public Property Body As String
        Set(value As String)
            _Body = value
            OnPropertyChanged("Body")
        End Set
        Get
            Return _Body
        End Get
    End Property
    ''' <summary>
    ''' Icon and IconToolTip are computed from Severity, so their notifications are raised here too.
    ''' Without them, bound views would keep the old orb and text.
    ''' </summary>
    Public Property Severity As MessageState
        Set(value As MessageState)
            _Severity = value
            OnPropertyChanged("Severity")
            OnPropertyChanged("Icon")
            OnPropertyChanged("IconToolTip")
        End Set
        Get
            Return _Severity
        End Get
    End Property
    Public ReadOnly Property Icon As String
        Get
            Dim ico As String
            ' Both error levels map to the red orb. Anything other than Warning, including Info,
            ' gets the blue one.
            Select Case Severity
                Case MessageState.CriticalError
                    ico = IconError
                Case MessageState.NormalError
                    ico = IconError
                Case MessageState.Warning
                    ico = IconWarning
                Case Else
                    ico = IconInfo
            End Select
            Return ico
        End Get
    End Property

    Public Property Timestamp As Date
        Set(value As Date)
            _Timestamp = value
        End Set
        Get
            Return _Timestamp
        End Get
    End Property
    ''' <summary>
    ''' The text is computed once, during field initialization, from the time the object was
    ''' created.
    ''' </summary>
    Public ReadOnly Property TimeStampString As String
        Get
            Return _TimeStampString
        End Get
    End Property
    Public ReadOnly Property IconToolTip As String
        Get
            Dim tt As String
            Select Case Severity
                Case MessageState.CriticalError
                    tt = "This is an error and may have an effect on the function of pelviRia Wiz."
                Case MessageState.NormalError
                    tt = "This is an error and may have an effect on the function of pelviRia Wiz."
                Case MessageState.Warning
                    tt = "This is a warning, something has gone wrong, but it has been correct or doesn't affect the function of pelviRia Wiz too much."
                Case Else
                    tt = "This is an informational message and can be ignored."
            End Select
            Return tt
        End Get
    End Property

    Private Function FormatTime() As String
        ' Only the hour is not padded. For 9:05:07 with 42 ms this gives "9:05:07.042".
        Return Timestamp.Hour & ":" & Make2(Timestamp.Minute) & ":" & Make2(Timestamp.Second) & "." & Timestamp.Millisecond.ToString("000")
    End Function
    ''' <summary>
    ''' Callers pass Integer values, which are converted to String implicitly. For example, 7
    ''' becomes "7" and then "07", while 42 stays "42".
    ''' </summary>
    Private Function Make2(sIn As String) As String
        Dim result As String = sIn
        If Len(result) < 2 Then result = "0" & result
        Return result
    End Function
    ''' <summary>
    ''' Must stay above _TimeStampString, because field initializers run in order and FormatTime
    ''' reads Timestamp. Swapped, the string would format the default Date as 0:00:00.000.
    ''' </summary>
    Private _Timestamp As Date = Now
    Private _TimeStampString As String = FormatTime()
    Private _Subject As String = ""
    Private _Body As String = ""
    Private _Severity As MessageState = MessageState.Info


    ''' <summary>
    ''' This constructor leaves the field defaults in place: empty subject and body, Info severity,
    ''' and the creation time.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Values go through the property setters, so each one raises PropertyChanged, and setting
    ''' Severity also refreshes Icon and IconToolTip.
    ''' </summary>
    Public Sub New(sSubject As String, sBody As String, Sev As MessageState, MyDF As vmMainWindow)
        MyParent = MyDF
        Subject = sSubject
        Body = sBody
        Severity = Sev
    End Sub

End Class
