Option Strict Off
Option Explicit On
Imports System.IO
Imports System.ComponentModel
Imports DalleNix.Common
Imports DalleNix.wsValidator


Namespace Validator
    ''' <summary>
    ''' Writes and reads a key file holding the machine name, software key, web key and lap-counter
    ''' flag. Callers set FolderName and SoftwareKey, call EncodeFile or DecodeFile, then read
    ''' ComputerName, the Read* properties and SystemLicensed.
    ''' </summary>
    Public Class SecurityEncoder
        ''' <summary>
        ''' Folder of KeyFile.enc. EncodeFile appends a trailing backslash to it, and DecodeFile
        ''' joins it with "\KeyFile.enc" then collapses a doubled backslash, so a folder given with
        ''' or without the backslash works for both.
        ''' </summary>
        Private _FolderName As String = ""
        ''' <summary>
        ''' The key the caller expects; DecodeFile reports the system licensed only when the key
        ''' read from the file equals this one.
        ''' </summary>
        Private _SoftwareKey As String
        ''' <summary>
        ''' Machine name read back from the key file by DecodeFile, to be compared with the current
        ''' machine's name.
        ''' </summary>
        Private _ComputerName As String
        ''' <summary>
        ''' Starts as "EVALUATION" until a decode replaces it; FillUserInfoFromKey clears it to
        ''' empty before parsing.
        ''' </summary>
        Private _ReadSoftwareKey As String = "EVALUATION"
        Private _ReadWebKey As String = ""
        ''' <summary>
        ''' Set only by DecodeFile, and left at its previous value if the key file is missing or its
        ''' end marker cannot be found.
        ''' </summary>
        Private _SystemLicensed As Boolean = False
        ''' <summary>
        ''' Stored in the key file as its fourth field, "1" for True and "0" for False.
        ''' </summary>
        Private _OptionLapcounter As Boolean = False

        Public Property FolderName As String
            Get
                Return _FolderName
            End Get
            Set(value As String)
                _FolderName = value
            End Set
        End Property

        Public Property SoftwareKey As String
            Get
                Return _SoftwareKey
            End Get
            Set(value As String)
                _SoftwareKey = value
            End Set
        End Property

        Public Property ComputerName As String
            Get
                Return _ComputerName
            End Get
            Set(value As String)
                _ComputerName = value
            End Set
        End Property

        Public Property ReadSoftwareKey As String
            Get
                Return _ReadSoftwareKey
            End Get
            Set(value As String)
                _ReadSoftwareKey = value
            End Set
        End Property

        Public Property ReadWebKey As String
            Get
                Return _ReadWebKey
            End Get
            Set(value As String)
                _ReadWebKey = value
            End Set
        End Property

        Public Property SystemLicensed As Boolean
            Get
                Return _SystemLicensed
            End Get
            Set(value As Boolean)
                _SystemLicensed = value
            End Set
        End Property

        Public Property OptionLapcounter As Boolean
            Get
                Return _OptionLapcounter
            End Get
            Set(value As Boolean)
                _OptionLapcounter = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the result of WriteKey, or False when FolderName is empty and nothing is
        ''' written. For machine "PC1", key "ABC", an empty web key and no lap counter, the plain
        ''' text is "PC1,ABC,,0" (10 characters). Each character gets 25 random filler characters
        ''' before it and is shifted up two code points, giving 260 characters. The 5-character end
        ''' marker follows, then filler up to 8096 characters in all.
        ''' </summary>
        Public Function EncodeFile() As Boolean
            Dim sInput As String
            Dim sEncodedString As String = ""
            Dim bReturn As Boolean = False
            '===============================
            'encodes a bunch of data to the keyfile
            If FolderName <> "" Then
                'is the foldername ok?
                If Right(FolderName, 1) <> "\" Then
                    ' This changes the property itself, so later reads of FolderName also see the
                    ' trailing backslash.
                    FolderName = FolderName & "\"
                End If
                'currently simple encoding.
                'computer.name,size key
                'prepend fake data to the decoded string
                'and postpend some more after the
                'string is encoded and save it to a file.
                '
                'if the keyfile currently exists then kill
                'it because we're going to make a new one
                'who knows what was in that dang thing?

                Try
                    ' Attributes are reset to normal first so a read-only or hidden key file can
                    ' still be deleted; any failure while deleting is ignored.
                    If File.Exists(FolderName & "KeyFile.enc") Then
                        SetAttr(FolderName & "KeyFile.enc", vbNormal)
                        Kill(FolderName & "KeyFile.enc")
                    End If
                Catch ex As Exception
                End Try
                Try
                    'put all values together with a sep (,) and send it in.
                    '(computer name first)
                    If _SoftwareKey = "" Then
                        ' An empty key is stored as an evaluation key with no web key, which
                        ' DecodeFile never treats as licensed.
                        _SoftwareKey = "EVALUATION"
                        ReadWebKey = ""
                    End If
                    ' Fields are separated by commas, so a machine name or key that contains a
                    ' comma would shift the fields FillUserInfoFromKey reads back.
                    sInput = System.Environment.MachineName & "," & _SoftwareKey & "," & ReadWebKey & ","
                    If Not _OptionLapcounter Then
                        sInput = sInput & "0"
                    Else
                        sInput = sInput & "1"
                    End If

                    sEncodedString = ""

                    ' Each pass emits 25 filler characters followed by one encoded character;
                    ' DecodeFile depends on exactly this 25-plus-1 layout.
                    While Len(sInput) > 0
                        sEncodedString = sEncodedString & Stuffit(25)
                        sEncodedString = sEncodedString & EncodeChar(Mid(sInput, 1, 1))
                        sInput = Mid(sInput, 2)
                    End While

                Catch ex As Exception
                Finally
                    ' Because this runs in Finally, the file is written even if building the
                    ' string threw, so a partial but marker-terminated string still reaches disk.
                    ' The marker lets DecodeFile drop the padding that follows.
                    sEncodedString = sEncodedString & "#@$*)"
                    ' Padding only fills up to 8096 characters; a longer encoded string is written
                    ' without padding.
                    If Len(sEncodedString) < 8096 Then sEncodedString = sEncodedString & Stuffit(8096 - Len(sEncodedString))
                    bReturn = WriteKey(FolderName & "KeyFile.enc", sEncodedString)
                End Try

            End If
            Return bReturn
            '===============================
        End Function

        ''' <summary>
        ''' Decodes KeyFile.enc into ComputerName, ReadSoftwareKey, ReadWebKey and OptionLapcounter,
        ''' then sets SystemLicensed from them; callers read these properties afterwards.
        ''' </summary>
        Public Function DecodeFile() As Boolean
            Dim sInput As String
            Dim sDecodedString As String
            Dim bReturn As Boolean = False
            '===============================
            'reads data from the keyfile

            sInput = Replace(FolderName & "\KeyFile.enc", "\\", "\", , , vbTextCompare)

            ' With no key file, nothing is changed and SystemLicensed keeps its prior value.
            If File.Exists(sInput) Then
                Try
                    'try to read it sometime whatayagonnado?
                    Dim sr As StreamReader = New StreamReader(sInput)
                    sInput = sr.ReadToEnd()
                    sr.Close()
                    'end of file marker = "#@$*)"
                    'this separates the real data from the junk appended to
                    'the encrypted string.
                    sInput = Mid(sInput, 1, InStr(sInput, "#@$*)", vbTextCompare) - 1)
                    sDecodedString = ""
                    While Len(sInput) > 0
                        ' Skips the 25 filler characters, so in the EncodeFile example the first
                        ' kept character is the 26th, which decodes back to "P".
                        sInput = Mid(sInput, 26)
                        sDecodedString = sDecodedString & DecodeChar(Mid(sInput, 1, 1))
                        sInput = Mid(sInput, 2)
                    End While
                    FillUserInfoFromKey(sDecodedString)
                    'if the computernames match (gotta check that!) and the registration no is not
                    'evaluation then systemlicensed = true
                    If (ComputerName = System.Environment.MachineName) And (ReadSoftwareKey <> "EVALUATION") And (ReadSoftwareKey <> "") And (SoftwareKey = ReadSoftwareKey) Then
                        _SystemLicensed = True
                    Else
                        _SystemLicensed = False
                    End If
                Catch ex As Exception
                    'bugger it.

                End Try
            End If
            Return bReturn
            '===============================
        End Function

        ''' <summary>
        ''' Resets all four outputs first, so fields missing from a short string end up empty or
        ''' False rather than stale. A string with fewer than four comma-separated parts throws at
        ''' the first missing index, and the fields already filled are kept.
        ''' </summary>
        Private Sub FillUserInfoFromKey(ByVal strInput As String)
            Dim aData() As String = strInput.Split(",")

            ComputerName = ""
            ReadSoftwareKey = ""
            ReadWebKey = ""
            OptionLapcounter = False

            Try
                ComputerName = aData(0)
                ReadSoftwareKey = aData(1)
                ReadWebKey = aData(2)
                ' Only the exact text "1" turns the option on.
                If aData(3) = "1" Then
                    OptionLapcounter = True
                End If
            Catch ex As Exception

            End Try

        End Sub
        ''' <summary>
        ''' Creates the file, or overwrites an existing one, with the whole string; any write error
        ''' is swallowed.
        ''' </summary>
        Private Function WriteKey(ByVal strFileName As String, ByVal strKey As String) As Boolean
            Try
                Dim w As StreamWriter
                w = File.CreateText(strFileName)
                w.Write(strKey)
                w.Close()
            Catch ex As System.Exception

            Finally
                WriteKey = True
            End Try

        End Function

        ''' <summary>
        ''' Builds iNoStuffs random characters with codes 33 to 125; Rnd is below 1, so 93*Rnd()+33
        ''' truncates to at most 125. A count of zero or less returns an empty string.
        ''' </summary>
        Private Function Stuffit(ByVal iNoStuffs As Integer) As String
            Dim sStuffString As String = ""

            While Len(sStuffString) < iNoStuffs
                sStuffString = sStuffString & Chr(Int((93 * Rnd()) + 33))
                ' Starts over from empty whenever the end marker appears inside the filler, so the
                ' filler on its own never contains it.
                If InStr(sStuffString, "#@$*)") Then
                    sStuffString = ""
                End If
            End While
            Stuffit = sStuffString
        End Function
        Private Function EncodeChar(ByVal strChar As String) As String
            ' Shifts the code up by 2, and DecodeChar undoes it with -2; for example, "A" (65) is
            ' stored as "C" (67).
            EncodeChar = Chr(Asc(strChar) + 2)
        End Function
        Private Function DecodeChar(ByVal strChar As String) As String
            DecodeChar = Chr(Asc(strChar) - 2)
        End Function

    End Class
    ''' <summary>
    ''' Runs licence validation on a background worker. It asks the web service, caches the answer
    ''' in KeyFile.enc and LicDetails.txt, and falls back to those files when the service call
    ''' fails. Results reach the bindable properties on the dispatcher thread, after which
    ''' StateChanged is raised.
    ''' </summary>
    Public Class vmLicenceValidator
        Inherits Common.mBase
        ''' <summary>
        ''' Raised on the dispatcher after every run, whether the service answered, the key-file
        ''' fallback worked or neither gave a result.
        ''' </summary>
        Public Event StateChanged()
        ''' <summary>
        ''' Dispatcher given to the constructor; property updates from DoWork and the StateChanged
        ''' event are sent through it with a synchronous Invoke.
        ''' </summary>
        Private MyDispatcher As System.Windows.Threading.Dispatcher
        Private bgwValidate As System.ComponentModel.BackgroundWorker
        Private _Licence As String
        Private _ApplicationKey As String
        Private _BuildNo As Integer
        Private _DownloadURL As String
        Private _LicenceInfo As String
        Private _State As ValidatorReturnState
        Private _WarningText As String
        Private _Webkey As String
        Private _KeyFileFolder As String
        ''' <summary>
        ''' Set to True only by a "HasWeb" entry in the service's ExtraLicences; no code here sets
        ''' it back to False.
        ''' </summary>
        Private _hasWebLicense As Boolean = False
        ''' <summary>
        ''' Filled from a "NoWebEvents;n" entry; if n is not numeric, CInt throws inside the
        ''' dispatcher block and a message box shows the error.
        ''' </summary>
        Private _NoWebEvents As Integer = 0
        Private _LicenceType As String
        Private _OptionLapCounter As Boolean = False

        Public Property Licence As String
            Get
                Return _Licence
            End Get
            Set(ByVal value As String)
                _Licence = value
                OnPropertyChanged("Licence")
            End Set
        End Property

        Public Property ApplicationKey As String
            Get
                Return _ApplicationKey
            End Get
            Set(ByVal value As String)
                _ApplicationKey = value
                OnPropertyChanged("ApplicationKey")
            End Set
        End Property

        Public Property BuildNo As Integer
            Get
                Return _BuildNo
            End Get
            Set(ByVal value As Integer)
                _BuildNo = value
                OnPropertyChanged("BuildNo")
            End Set
        End Property

        Public Property DownloadURL As String
            Get
                Return _DownloadURL
            End Get
            Set(ByVal value As String)
                _DownloadURL = value
                OnPropertyChanged("DownloadURL")
            End Set
        End Property

        Public Property LicenceInfo As String
            Get
                Return _LicenceInfo
            End Get
            Set(ByVal value As String)
                _LicenceInfo = value
                OnPropertyChanged("LicenceInfo")
            End Set
        End Property

        Public Property State As ValidatorReturnState
            Get
                Return _State
            End Get
            Set(ByVal value As ValidatorReturnState)
                _State = value
                OnPropertyChanged("State")
            End Set
        End Property

        Public Property WarningText As String
            Get
                Return _WarningText
            End Get
            Set(ByVal value As String)
                _WarningText = value
                OnPropertyChanged("WarningText")
            End Set
        End Property

        Public Property Webkey As String
            Get
                Return _Webkey
            End Get
            Set(ByVal value As String)
                _Webkey = value
                OnPropertyChanged("Webkey")
            End Set
        End Property

        Public Property KeyFileFolder As String
            Get
                Return _KeyFileFolder
            End Get
            Set(ByVal value As String)
                _KeyFileFolder = value
                OnPropertyChanged("KeyFileFolder")
            End Set
        End Property

        Public Property LicenceType As String
            Get
                Return _LicenceType
            End Get
            Set(ByVal value As String)
                _LicenceType = value
                OnPropertyChanged("LicenceType")
            End Set
        End Property

        Public Property hasWebLicense As Boolean
            Get
                Return _hasWebLicense
            End Get
            Set(ByVal value As Boolean)
                _hasWebLicense = value
                OnPropertyChanged("hasWebLicense")
            End Set
        End Property

        Public Property NoWebEvents As Integer
            Get
                Return _NoWebEvents
            End Get
            Set(ByVal value As Integer)
                _NoWebEvents = value
                OnPropertyChanged("NoWebEvents")
            End Set
        End Property

        Public Property OptionLapCounter As Boolean
            Get
                Return _OptionLapCounter
            End Get
            Set(ByVal value As Boolean)
                _OptionLapCounter = value
                OnPropertyChanged("OptionLapCounter")
            End Set
        End Property

        ''' <summary>
        ''' Ignores the call while a validation is already running, so overlapping requests never
        ''' start a second worker run.
        ''' </summary>
        Public Sub StartValidation()

            Try
                If Not bgwValidate.IsBusy Then
                    bgwValidate.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Sets the three inputs, each raising a property-change notification, before starting, so
        ''' the worker reads the new values.
        ''' </summary>
        Public Sub StartValidation(ByVal sLicence As String, ByVal sAppKey As String, ByVal iBuildNo As Integer)
            Licence = sLicence
            ApplicationKey = sAppKey
            BuildNo = iBuildNo
            StartValidation()
        End Sub

        ''' <summary>
        ''' Runs after DoWork ends, even when it threw, and raises StateChanged through the
        ''' dispatcher.
        ''' </summary>
        Private Sub bgwValidate_Completed(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
            Try
                MyDispatcher.Invoke(Sub()
                                        RaiseEvent StateChanged()
                                    End Sub, System.Windows.Threading.DispatcherPriority.Normal)

            Catch ex As Exception

            End Try

        End Sub
        ''' <summary>
        ''' Runs on a worker thread. It first asks the service. On success it writes LicDetails.txt,
        ''' copies the reply into the properties on the dispatcher and writes a fresh key file. On
        ''' failure it decodes the key file and, if that file matches this machine and licence,
        ''' restores the state from it.
        ''' </summary>
        Private Sub bgwValidate_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
            Dim myValidator As New ValidatorServiceClient
            Dim myValReturn As New mValidateReturnObject
            Dim bValidated As Boolean = False
            Dim sEncoder As SecurityEncoder

            sEncoder = New SecurityEncoder
            ' The encoder gets the licence to store on success, and the licence DecodeFile must
            ' match on failure.
            sEncoder.FolderName = KeyFileFolder
            sEncoder.SoftwareKey = Licence
            'interrogate web service
            Try
                ' Any exception here, such as a failed connection, sends the run to the key-file
                ' fallback below.
                myValReturn = myValidator.ValidateLicence(Licence, ApplicationKey, System.Environment.MachineName, BuildNo)
                bValidated = True
            Catch ex As Exception
                ' Appends rather than replaces, so messages from earlier runs build up in
                ' WarningText.
                WarningText = WarningText & "ERROR: " & ex.Message
            End Try

            'add licence info file
            If bValidated Then
                Try

                    'delete existing licence window info file if it exists
                    Try

                        ' The info file is replaced after each successful call, so the fallback
                        ' path shows the latest text from the service.
                        If File.Exists(KeyFileFolder & "\LicDetails.txt") Then
                            Kill(KeyFileFolder & "\LicDetails.txt")

                        End If
                    Catch ex As Exception

                    End Try
                    'create the licence window info file
                    Try
                        Dim w As StreamWriter
                        w = File.CreateText(KeyFileFolder & "\LicDetails.txt")
                        w.Write(myValReturn.LicenceInfo)
                        w.Close()
                    Catch ex As Exception

                    End Try
                    'and encode the file
                    MyDispatcher.Invoke(Sub()
                                            ' Invoke blocks the worker until this block finishes
                                            ' on the dispatcher thread, so
                                            ' sEncoder.OptionLapcounter is already set when the
                                            ' refusal check and EncodeFile run below.
                                            BuildNo = myValReturn.CurrentBuild
                                            DownloadURL = myValReturn.DownloadURL
                                            LicenceInfo = myValReturn.LicenceInfo
                                            State = myValReturn.State
                                            WarningText = myValReturn.WarningText
                                            Webkey = myValReturn.WebKey
                                            Try
                                                ' Each entry is either "Name;Value" or a bare flag.
                                                ' For example, "NoWebEvents;5" sets NoWebEvents to
                                                ' 5, and "HasWeb" sets hasWebLicense. Unknown names
                                                ' are ignored, and a null ExtraLicences throws here
                                                ' and shows the message box.
                                                For Each strLicence As String In myValReturn.ExtraLicences
                                                    If InStr(strLicence, ";", vbTextCompare) Then
                                                        Dim aData() As String = strLicence.Split(";")
                                                        Select Case aData(0)
                                                            Case "NoWebEvents"
                                                                NoWebEvents = CInt(aData(1))
                                                            Case "LicType"
                                                                LicenceType = aData(1)
                                                            Case "LapCounter"
                                                                ' Case-insensitive, so "true", "True" and "TRUE" all
                                                                ' turn it on; any other value turns it off.
                                                                If aData(1).ToUpper = "TRUE" Then
                                                                    OptionLapCounter = True
                                                                Else
                                                                    OptionLapCounter = False
                                                                End If
                                                        End Select
                                                    Else
                                                        Select Case strLicence
                                                            Case "HasWeb"
                                                                hasWebLicense = True
                                                        End Select
                                                    End If

                                                Next
                                                ' Copies the final lap-counter option into the
                                                ' encoder so that it is stored in the key file.
                                                sEncoder.OptionLapcounter = OptionLapCounter
                                            Catch ex As Exception
                                                MsgBox(ex.Message)
                                            End Try
                                        End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                    ' A refusal (Expired, Disabled, NotFound) writes an EVALUATION key file and drops the
                    ' lap-counter option; LicenceOk and Warning keep them.
                    If myValReturn.State <> ReturnState.LicenceOk AndAlso myValReturn.State <> ReturnState.Warning Then
                        sEncoder.SoftwareKey = ""
                        sEncoder.OptionLapcounter = False
                        OptionLapCounter = False
                    End If
                    ' Writes KeyFile.enc after every successful service call, whether the licence
                    ' was accepted or refused.
                    sEncoder.EncodeFile()
                Catch ex As Exception
                    ' Errors in this block are added to the reply's DebugInfo, separated from
                    ' earlier text by a new line.
                    If myValReturn.DebugInfo = "" Then
                        myValReturn.DebugInfo = "Error filling return object:" & vbNewLine & ex.Message
                    Else
                        myValReturn.DebugInfo = myValReturn.DebugInfo & vbNewLine & "Error filling return object:" & vbNewLine & ex.Message
                    End If

                End Try
            Else
                'call web service failed
                'attempt to get details from keyfile.
                sEncoder.DecodeFile()
                ' Requires the key file's machine name to equal this machine and its key to equal
                ' Licence and not be EVALUATION or empty; otherwise the properties keep their
                ' previous values.
                If sEncoder.SystemLicensed Then
                    'worked... cool!
                    'put the custom text with the records into LicenceInfo.
                    Dim sLicInfo As String = ""
                    ' If there is no info file, LicenceInfo ends up as an empty string.
                    If File.Exists(KeyFileFolder & "\LicDetails.txt") Then
                        Dim r As StreamReader
                        r = New StreamReader(KeyFileFolder & "\LicDetails.txt")
                        sLicInfo = r.ReadToEnd
                        r.Close()
                    End If
                    Try
                        MyDispatcher.Invoke(Sub()
                                                ' The reply object is empty here because the service
                                                ' call failed, so this value is replaced by the file
                                                ' text at the end of the block.
                                                LicenceInfo = myValReturn.LicenceInfo
                                                ' State is set to LicenceOk, because the key file
                                                ' does not hold the server's own state.
                                                State = ValidatorReturnState.LicenceOk
                                                Webkey = sEncoder.ReadWebKey
                                                OptionLapCounter = sEncoder.OptionLapcounter
                                                LicenceInfo = sLicInfo
                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                    Catch ex As Exception

                    End Try
                    
                End If
            End If

        End Sub

        ''' <summary>
        ''' Every property update from DoWork, and each StateChanged event, runs on TheDispatcher.
        ''' The worker is created idle, and nothing runs until StartValidation is called.
        ''' </summary>
        Public Sub New(ByVal TheDispatcher As System.Windows.Threading.Dispatcher)
            MyDispatcher = TheDispatcher
            bgwValidate = New System.ComponentModel.BackgroundWorker
            AddHandler bgwValidate.DoWork, AddressOf bgwValidate_DoWork
            AddHandler bgwValidate.RunWorkerCompleted, AddressOf bgwValidate_Completed
        End Sub

    End Class


End Namespace
