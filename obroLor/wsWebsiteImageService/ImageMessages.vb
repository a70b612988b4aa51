' The message contracts of the wsWebsiteImageService service, written as the service-reference tool writes
' them. The file travels as the streamed body; the names and length go in the headers.
Namespace wsWebsiteImageService
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="DownloadLogoRequest", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class DownloadLogoRequest
        
        ''' <summary>
        ''' The three body members are written, in this Order, as children of a DownloadLogoRequest
        ''' wrapper element in the tempuri.org namespace. DownloadLogo and DownloadEventImage both
        ''' send this same request.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public FileName As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public Key As String
        
        ''' <summary>
        ''' CloudStandIn.Answer looks for the logo folder under this Licence value and serves the
        ''' first file in it. A licence with no folder or no file ends in an exception there, which
        ''' becomes a SOAP fault.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public Licence As String
        
        ''' <summary>
        ''' All three members stay Nothing until they are set.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal FileName As String, ByVal Key As String, ByVal Licence As String)
            MyBase.New
            Me.FileName = FileName
            Me.Key = Key
            Me.Licence = Licence
        End Sub
        
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="RemoteFileInfo", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class RemoteFileInfo
        
        ''' <summary>
        ''' These are headers, not body members, because WCF streams a Stream body only when it is
        ''' the sole body member. Any new field for this message has to be a header as well.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://tempuri.org/")>  _
        Public FileName As String
        
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://tempuri.org/")>  _
        Public Key As String
        
        ''' <summary>
        ''' CloudStandIn.Answer names the upload folder after this header and deletes that folder
        ''' before writing. A second upload for the same value therefore replaces the first file.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://tempuri.org/")>  _
        Public Licence As String
        
        ''' <summary>
        ''' Length is meant to be the byte count of FileByteStream. Nothing here checks that the two
        ''' agree, and an unset value goes out as 0.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="http://tempuri.org/")>  _
        Public Length As Long
        
        ''' <summary>
        ''' On a download the caller owns this stream. They should read it through and close it,
        ''' because in streamed mode it holds the reply open.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public FileByteStream As System.IO.Stream
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal FileName As String, ByVal Key As String, ByVal Licence As String, ByVal Length As Long, ByVal FileByteStream As System.IO.Stream)
            MyBase.New
            Me.FileName = FileName
            Me.Key = Key
            Me.Licence = Licence
            Me.Length = Length
            Me.FileByteStream = FileByteStream
        End Sub
        
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="UploadEventImageResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class UploadEventImageResponse
        
        ''' <summary>
        ''' The upload operations return nothing, so the reply body is this wrapper element with no
        ''' children.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="UploadLogoResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Partial Public Class UploadLogoResponse
        
        Public Sub New()
            MyBase.New
        End Sub
        
    End Class
    
End Namespace
