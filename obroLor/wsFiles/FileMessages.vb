' The message contracts of the wsFiles service, written as the service-reference tool writes
' them. The file travels as the streamed body; the names and length go in the headers.
Namespace wsFiles
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="DownloadRequest", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class DownloadRequest
        
        ''' <summary>
        ''' In the wrapped body, FileName comes first and RemoteStation second, by Order, both
        ''' inside the DownloadRequest wrapper element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public FileName As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public RemoteStation As String
        
        ''' <summary>
        ''' Leaves both fields as Nothing, so they must be set before the request is sent.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The parameters have the same names as the fields, so the Me. prefix is what makes the
        ''' assignments below reach the fields.
        ''' </summary>
        Public Sub New(ByVal FileName As String, ByVal RemoteStation As String)
            MyBase.New
            Me.FileName = FileName
            Me.RemoteStation = RemoteStation
        End Sub
        
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="RemoteFileInfo", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class RemoteFileInfo
        
        ''' <summary>
        ''' This value is a header, not part of the body. With a Stream in the body, the other
        ''' values must travel as headers, so FileName and Length can be read before the stream is.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://tempuri.org/")>  _
        Public FileName As String
        
        ''' <summary>
        ''' Length is not taken from the stream. The sender sets it, and nothing here checks it
        ''' against the stream's real size.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://tempuri.org/")>  _
        Public Length As Long
        
        ''' <summary>
        ''' This stream is the only body member. The channel reads it when sending, and on a
        ''' download the receiver should read it to the end and then close it.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public FileByteStream As System.IO.Stream
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the stream reference as given, so the caller must keep the stream open until the
        ''' upload has read it.
        ''' </summary>
        Public Sub New(ByVal FileName As String, ByVal Length As Long, ByVal FileByteStream As System.IO.Stream)
            MyBase.New
            Me.FileName = FileName
            Me.Length = Length
            Me.FileByteStream = FileByteStream
        End Sub
        
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="UploadFileResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class UploadFileResponse
        
        ''' <summary>
        ''' Has no members: the reply carries only an empty wrapper, so finishing without an
        ''' exception is the only sign the upload went through.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
    End Class
    
End Namespace
