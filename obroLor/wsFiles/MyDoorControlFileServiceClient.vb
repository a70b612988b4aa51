' The client proxy for wsFiles.IMyDoorControlFileService, written as the service-reference tool writes it: each operation
' passes straight through to the channel. Its binding and address come from the endpoint named
' for wsFiles.IMyDoorControlFileService in App.config.
Namespace wsFiles
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class MyDoorControlFileServiceClient
        Inherits System.ServiceModel.ClientBase(Of IMyDoorControlFileService)
        Implements IMyDoorControlFileService
        
        ''' <summary>
        ''' Uses the one config endpoint whose contract is IMyDoorControlFileService. ClientBase
        ''' throws if there is no such endpoint or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The address string overrides the config's address; the named endpoint still supplies the
        ''' binding.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Bypasses the config, so the binding the caller supplies decides the transfer mode and
        ''' the message-size limits for the file transfers.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' The returned RemoteFileInfo holds the file in FileByteStream, and the caller should
        ''' close that stream when done. Length in the header gives the byte count the sender
        ''' reported.
        ''' </summary>
        Public Function DownloadFile(ByVal request As DownloadRequest) As RemoteFileInfo Implements IMyDoorControlFileService.DownloadFile
            Return MyBase.Channel.DownloadFile(request)
        End Function
        
        Public Function DownloadFileAsync(ByVal request As DownloadRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo) Implements IMyDoorControlFileService.DownloadFileAsync
            Return MyBase.Channel.DownloadFileAsync(request)
        End Function
        
        ''' <summary>
        ''' The channel reads the request's stream as the message is sent. The UploadFileResponse
        ''' that comes back is empty.
        ''' </summary>
        Public Function UploadFile(ByVal request As RemoteFileInfo) As UploadFileResponse Implements IMyDoorControlFileService.UploadFile
            Return MyBase.Channel.UploadFile(request)
        End Function
        
        Public Function UploadFileAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of UploadFileResponse) Implements IMyDoorControlFileService.UploadFileAsync
            Return MyBase.Channel.UploadFileAsync(request)
        End Function
        
        ''' <summary>
        ''' Returns the names as a string array. Webkey and RemoteStation go as plain arguments, not
        ''' inside a message contract as in the file calls.
        ''' </summary>
        Public Function GetFileNames(ByVal Webkey As String, ByVal RemoteStation As String) As String() Implements IMyDoorControlFileService.GetFileNames
            Return MyBase.Channel.GetFileNames(Webkey, RemoteStation)
        End Function
        
        Public Function GetFileNamesAsync(ByVal Webkey As String, ByVal RemoteStation As String) As System.Threading.Tasks.Task(Of String()) Implements IMyDoorControlFileService.GetFileNamesAsync
            Return MyBase.Channel.GetFileNamesAsync(Webkey, RemoteStation)
        End Function
        
        ''' <summary>
        ''' Returns no value. Filename goes out exactly as given, for example a name that
        ''' GetFileNames returned.
        ''' </summary>
        Public Sub DeleteFile(ByVal Webkey As String, ByVal Filename As String) Implements IMyDoorControlFileService.DeleteFile
            MyBase.Channel.DeleteFile(Webkey, Filename)
        End Sub
        
        ''' <summary>
        ''' The task has no result; awaiting it only brings out an error.
        ''' </summary>
        Public Function DeleteFileAsync(ByVal Webkey As String, ByVal Filename As String) As System.Threading.Tasks.Task Implements IMyDoorControlFileService.DeleteFileAsync
            Return MyBase.Channel.DeleteFileAsync(Webkey, Filename)
        End Function
        
    End Class
End Namespace
