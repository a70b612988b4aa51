Imports SplitTimeLib.Validator

Namespace SplitTimeLibTests
    ''' <summary>
    ''' The three validators against the licence stand-in (App.config points their endpoints at
    ''' 127.0.0.1:18091), which always refuses, and against nothing listening there.
    ''' </summary>
    Public Class ValidatorTests

        ''' <summary>
        ''' Expected outcomes when refused or unreachable: Software gives CustomerNotFound or
        ''' NotCheked, Threaded gives CustomerNotFound or GeneralError, and V2 gives Hacked in both
        ''' cases.
        ''' </summary>
        <Theory>
        <InlineData("Software", True, ValidatorResponse.CustomerNotFound)>
        <InlineData("Software", False, ValidatorResponse.NotCheked)>
        <InlineData("Threaded", True, ValidatorResponse.CustomerNotFound)>
        <InlineData("Threaded", False, ValidatorResponse.GeneralError)>
        <InlineData("V2", True, ValidatorResponse.Hacked)>
        <InlineData("V2", False, ValidatorResponse.Hacked)>
        Public Sub ValidatorEndsUnlicensed(ByVal kind As String, ByVal serviceUp As Boolean, ByVal expected As ValidatorResponse)
            Dim service As New LicenceService.LicenceStandIn(18091)
            If serviceUp Then service.Start()
            Try
                Assert.Equal(expected, Validate(kind))
                Assert.Equal(If(serviceUp, 1, 0), Math.Sign(service.RequestCount))
            Finally
                service.Stop()
            End Try
        End Sub

        ''' <summary>
        ''' A V2 refusal must turn a key file that was licensed into one that reads back unlicensed.
        ''' </summary>
        <Fact>
        Public Sub V2RefusalOutweighsLicensedKeyFile()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "splittime-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(dir)
            Dim licensed As New SecurityEncoder With {.FolderName = dir, .SoftwareKey = "KEY-1"}
            licensed.EncodeFile()
            ' The key file is written and read back first, to prove it starts out licensed before
            ' V2 runs.
            licensed.DecodeFile()
            Assert.True(licensed.SystemLicensed)
            Dim service As New LicenceService.LicenceStandIn(18091)
            service.Start()
            Try
                Assert.Equal(ValidatorResponse.Hacked, Validate("V2", dir))
            Finally
                service.Stop()
            End Try
            Dim after As New SecurityEncoder With {.FolderName = dir, .SoftwareKey = "KEY-1"}
            ' A fresh encoder reads the file from disk, so this checks what V2 left in the folder
            ' and not any state held in memory.
            after.DecodeFile()
            Assert.False(after.SystemLicensed)
            Directory.Delete(dir, True)
        End Sub

        ''' <summary>
        ''' Software answers synchronously. Threaded is polled until Validated leaves NotCheked. V2
        ''' is awaited through its ValidationDone event. keyFolder is passed only to V2.
        ''' </summary>
        Private Shared Function Validate(ByVal kind As String, Optional ByVal keyFolder As String = "") As ValidatorResponse
            Select Case kind
                Case "Software"
                    Return New SoftwareValidator With {.LicenseKey = "KEY-1", .ApplicationKey = "APP"}.ValidateLicence()
                Case "Threaded"
                    Dim v As New ThreadedValidator With {.LicenceKey = "KEY-1", .ApplicationKey = "APP"}
                    v.StartValidation()
                    ' The wait is 15 s, longer than WaitFor's default, to give the threaded call
                    ' time to fail when nothing is listening.
                    Assert.True(UiThread.WaitFor(Function() v.Validated <> ValidatorResponse.NotCheked, 15000))
                    Return v.Validated
                Case Else
                    Dim v As New ValidatorV2 With {.LicenceKey = "KEY-1", .ApplicationKey = "APP", .KeyFileFolder = keyFolder}
                    Dim done As New ManualResetEventSlim(False)
                    AddHandler v.ValidationDone, Sub() done.Set()
                    v.StartValidation()
                    Assert.True(done.Wait(15000))
                    Return v.LicenceState
            End Select
        End Function

    End Class
End Namespace
