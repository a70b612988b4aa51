' The client proxy for wsWebsiteImageService.IMyImageFileService, written as the service-reference tool writes it: each operation
' passes straight through to the channel. Its binding and address come from the endpoint named
' for wsWebsiteImageService.IMyImageFileService in App.config.
Namespace wsWebsiteImageService
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class MyImageFileServiceClient
        Inherits System.ServiceModel.ClientBase(Of IMyImageFileService)
        Implements IMyImageFileService
        
        ''' <summary>
        ''' Takes its binding and address from the App.config endpoint for IMyImageFileService.
        ''' ClientBase throws if the config has no endpoint or several endpoints for that contract;
        ''' in that case use a constructor that takes an endpoint name.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' remoteAddress replaces only the address of the named endpoint; its binding still comes
        ''' from the config.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no App.config entry. The binding passed here decides whether file bodies are
        ''' streamed or buffered, and how large a message may be received.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Both downloads take the same DownloadLogoRequest. The caller owns the returned
        ''' FileByteStream and should read it through and close it so the channel is released.
        ''' </summary>
        Public Function DownloadEventImage(ByVal request As DownloadLogoRequest) As RemoteFileInfo Implements IMyImageFileService.DownloadEventImage
            Return MyBase.Channel.DownloadEventImage(request)
        End Function
        
        Public Function DownloadEventImageAsync(ByVal request As DownloadLogoRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo) Implements IMyImageFileService.DownloadEventImageAsync
            Return MyBase.Channel.DownloadEventImageAsync(request)
        End Function
        
        ''' <summary>
        ''' The channel reads the request's FileByteStream from its current position while it writes
        ''' the message. The stream must stay open until this call returns.
        ''' </summary>
        Public Function UploadEventImage(ByVal request As RemoteFileInfo) As UploadEventImageResponse Implements IMyImageFileService.UploadEventImage
            Return MyBase.Channel.UploadEventImage(request)
        End Function
        
        Public Function UploadEventImageAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of UploadEventImageResponse) Implements IMyImageFileService.UploadEventImageAsync
            Return MyBase.Channel.UploadEventImageAsync(request)
        End Function
        
        ''' <summary>
        ''' Against CloudStandIn, the reply carries the stored file name and byte count in its
        ''' headers and the bytes in the body. A licence with no logo comes back as a SOAP fault,
        ''' which WCF raises as a FaultException.
        ''' </summary>
        Public Function DownloadLogo(ByVal request As DownloadLogoRequest) As RemoteFileInfo Implements IMyImageFileService.DownloadLogo
            Return MyBase.Channel.DownloadLogo(request)
        End Function
        
        Public Function DownloadLogoAsync(ByVal request As DownloadLogoRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo) Implements IMyImageFileService.DownloadLogoAsync
            Return MyBase.Channel.DownloadLogoAsync(request)
        End Function
        
        Public Function UploadLogo(ByVal request As RemoteFileInfo) As UploadLogoResponse Implements IMyImageFileService.UploadLogo
            Return MyBase.Channel.UploadLogo(request)
        End Function
        
        Public Function UploadLogoAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of UploadLogoResponse) Implements IMyImageFileService.UploadLogoAsync
            Return MyBase.Channel.UploadLogoAsync(request)
        End Function
        
        ''' <summary>
        ''' The unwrapped form: the headers and the stream are put into a RemoteFileInfo request.
        ''' </summary>
        Public Function UploadEventImage(ByVal FileName As String, ByVal Key As String, ByVal Licence As String, ByVal Length As Long, ByVal FileByteStream As System.IO.Stream) As UploadEventImageResponse
            ' The unwrapped overloads build the RemoteFileInfo that the wrapped form takes. Length
            ' is copied as given, not measured from the stream.
            Dim inValue As RemoteFileInfo = New RemoteFileInfo()
            inValue.FileName = FileName
            inValue.Key = Key
            inValue.Licence = Licence
            inValue.Length = Length
            inValue.FileByteStream = FileByteStream
            ' The call goes through the interface and lands in the Implements method above, so
            ' both forms share one path to the channel.
            Return CType(Me, IMyImageFileService).UploadEventImage(inValue)
        End Function
        
        ''' <summary>
        ''' The unwrapped form: the headers and the stream are put into a RemoteFileInfo request.
        ''' </summary>
        Public Function UploadEventImageAsync(ByVal FileName As String, ByVal Key As String, ByVal Licence As String, ByVal Length As Long, ByVal FileByteStream As System.IO.Stream) As System.Threading.Tasks.Task(Of UploadEventImageResponse)
            Dim inValue As RemoteFileInfo = New RemoteFileInfo()
            inValue.FileName = FileName
            inValue.Key = Key
            inValue.Licence = Licence
            inValue.Length = Length
            inValue.FileByteStream = FileByteStream
            ' The stream is read while the task runs, so disposing FileByteStream before the
            ' returned task completes breaks the upload.
            Return CType(Me, IMyImageFileService).UploadEventImageAsync(inValue)
        End Function
        
        ''' <summary>
        ''' The unwrapped form: the headers and the stream are put into a RemoteFileInfo request.
        ''' </summary>
        Public Function UploadLogo(ByVal FileName As String, ByVal Key As String, ByVal Licence As String, ByVal Length As Long, ByVal FileByteStream As System.IO.Stream) As UploadLogoResponse
            Dim inValue As RemoteFileInfo = New RemoteFileInfo()
            inValue.FileName = FileName
            inValue.Key = Key
            inValue.Licence = Licence
            inValue.Length = Length
            inValue.FileByteStream = FileByteStream
            ' Under CloudStandIn, Licence names the logo folder. Only the text after the last
            ' slash or backslash of FileName is kept as the stored file name.
            Return CType(Me, IMyImageFileService).UploadLogo(inValue)
        End Function
        
        ''' <summary>
        ''' The unwrapped form: the headers and the stream are put into a RemoteFileInfo request.
        ''' </summary>
        Public Function UploadLogoAsync(ByVal FileName As String, ByVal Key As String, ByVal Licence As String, ByVal Length As Long, ByVal FileByteStream As System.IO.Stream) As System.Threading.Tasks.Task(Of UploadLogoResponse)
            Dim inValue As RemoteFileInfo = New RemoteFileInfo()
            inValue.FileName = FileName
            inValue.Key = Key
            inValue.Licence = Licence
            inValue.Length = Length
            inValue.FileByteStream = FileByteStream
            ' Nothing here awaits the task. The caller has to await it, or a failed upload goes
            ' unnoticed.
            Return CType(Me, IMyImageFileService).UploadLogoAsync(inValue)
        End Function
        
    End Class
End Namespace
