' Declares the WCF service contract a client uses to move files to and from a remote file service:
' downloading through a request object, uploading a RemoteFileInfo, listing file names by web key
' and remote station string, and deleting a file. Each operation has a blocking form and a
' Task-returning Async form sharing one Action and ReplyAction, which is what pairs them as one
' operation.
Namespace wsFiles
    
    ''' <summary>
    ''' Endpoints in configuration must name wsFiles.IMyDoorControlFileService as their contract for
    ''' WCF to bind them to this interface.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="wsFiles.IMyDoorControlFileService")>  _
    Public Interface IMyDoorControlFileService
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDoorControlFileService/DownloadFile", ReplyAction:="http://tempuri.org/IMyDoorControlFileService/DownloadFileResponse")>  _
        Function DownloadFile(ByVal request As DownloadRequest) As RemoteFileInfo
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDoorControlFileService/DownloadFile", ReplyAction:="http://tempuri.org/IMyDoorControlFileService/DownloadFileResponse")>  _
        Function DownloadFileAsync(ByVal request As DownloadRequest) As System.Threading.Tasks.Task(Of RemoteFileInfo)
        
        ''' <summary>
        ''' Upload sends the same RemoteFileInfo type that DownloadFile returns, so a downloaded
        ''' file object already has the shape the upload expects.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDoorControlFileService/UploadFile", ReplyAction:="http://tempuri.org/IMyDoorControlFileService/UploadFileResponse")>  _
        Function UploadFile(ByVal request As RemoteFileInfo) As UploadFileResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDoorControlFileService/UploadFile", ReplyAction:="http://tempuri.org/IMyDoorControlFileService/UploadFileResponse")>  _
        Function UploadFileAsync(ByVal request As RemoteFileInfo) As System.Threading.Tasks.Task(Of UploadFileResponse)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDoorControlFileService/GetFileNames", ReplyAction:="http://tempuri.org/IMyDoorControlFileService/GetFileNamesResponse")>  _
        Function GetFileNames(ByVal Webkey As String, ByVal RemoteStation As String) As String()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDoorControlFileService/GetFileNames", ReplyAction:="http://tempuri.org/IMyDoorControlFileService/GetFileNamesResponse")>  _
        Function GetFileNamesAsync(ByVal Webkey As String, ByVal RemoteStation As String) As System.Threading.Tasks.Task(Of String())
        
        ''' <summary>
        ''' A Sub without IsOneWay, so the call still waits for an empty reply and receives any
        ''' service fault.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDoorControlFileService/DeleteFile", ReplyAction:="http://tempuri.org/IMyDoorControlFileService/DeleteFileResponse")>  _
        Sub DeleteFile(ByVal Webkey As String, ByVal Filename As String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDoorControlFileService/DeleteFile", ReplyAction:="http://tempuri.org/IMyDoorControlFileService/DeleteFileResponse")>  _
        Function DeleteFileAsync(ByVal Webkey As String, ByVal Filename As String) As System.Threading.Tasks.Task
    End Interface
    
End Namespace
