Imports DalleNix.Validator
Imports DalleNix.wsValidator

Namespace DalleNixTests
    ''' <summary>
    ''' wsValidator against the licence stand-in (App.config: 127.0.0.1:18090), which always
    ''' refuses, and the key file offline. vmLicenceValidator itself reports through
    ''' Dispatcher.Invoke, which Mono does not implement.
    ''' </summary>
    Public Class LicenceTests

        <Fact>
        Public Sub RefusalStaysUnlicensedOffline()
            Dim dir As String = Path.Combine(Path.GetTempPath(), "dallenix-" & Guid.NewGuid.ToString("N"))
            Dim service As New LicenceService.LicenceStandIn(18090)
            service.Start()
            Try
                Dim answer = New ValidatorServiceClient().ValidateLicence("KEY-1", "APP", Environment.MachineName, 1)
                Assert.NotEqual(ReturnState.LicenceOk, answer.State)
            Finally
                service.Stop()
            End Try

            ' next run, no server: the key file alone decides
            Assert.ThrowsAny(Of Exception)(Function() New ValidatorServiceClient().ValidateLicence("KEY-1", "APP", Environment.MachineName, 1))
            Dim offline As New SecurityEncoder With {.FolderName = dir, .SoftwareKey = "KEY-1"}
            offline.DecodeFile()
            Assert.Equal("EVALUATION", offline.ReadSoftwareKey)
            Assert.False(offline.SystemLicensed)
        End Sub
    End Class
End Namespace
