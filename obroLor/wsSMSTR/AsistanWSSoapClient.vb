' The client proxy for wsSMSTR.AsistanWSSoap, written as the service-reference tool writes it: each operation
' passes straight through to the channel. Its binding and address come from the endpoint named
' for wsSMSTR.AsistanWSSoap in App.config.
Namespace wsSMSTR
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class AsistanWSSoapClient
        Inherits System.ServiceModel.ClientBase(Of AsistanWSSoap)
        Implements AsistanWSSoap
        
        ''' <summary>
        ''' Uses the one config endpoint whose contract is AsistanWSSoap. ClientBase throws
        ''' InvalidOperationException if there is no such endpoint or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The name picks one endpoint element when the config holds several for this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The address must parse as an absolute URI. Only the address is overridden; the binding
        ''' still comes from the named endpoint.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Works like the string form, but with an EndpointAddress the caller has built.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' No config is read, so the binding must match what the service's endpoint speaks.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Results here are raw XmlNode values, not typed objects, so the caller reads the elements
        ''' it needs. A change in the reply's XML therefore shows up in the caller, not in this
        ''' proxy. The three credential strings go with every call, because the proxy stores nothing
        ''' between calls.
        ''' </summary>
        Public Function CheckUserAccount(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String) As System.Xml.XmlNode Implements AsistanWSSoap.CheckUserAccount
            Return MyBase.Channel.CheckUserAccount(UserName, Password, UserCode)
        End Function
        
        ''' <summary>
        ''' The XmlNode becomes the task's result; communication errors fault the task instead.
        ''' </summary>
        Public Function CheckUserAccountAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.CheckUserAccountAsync
            Return MyBase.Channel.CheckUserAccountAsync(UserName, Password, UserCode)
        End Function
        
        ''' <summary>
        ''' All twelve arguments are String and go out in this order, so two swapped arguments still
        ''' compile and are sent as they stand. SendDate and ValidityPeriod are text too, so their
        ''' format is left to the service.
        ''' </summary>
        Public Function SendSms(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal GsmNumbers As String, ByVal ParametersForGsmNumbers As String) As System.Xml.XmlNode Implements AsistanWSSoap.SendSms
            Return MyBase.Channel.SendSms(UserName, Password, UserCode, ApiKey, AccountID, SendDate, ValidityPeriod, Originator, Title, TemplateText, GsmNumbers, ParametersForGsmNumbers)
        End Function
        
        ''' <summary>
        ''' Takes the same twelve strings as SendSms, passed unchanged to the channel.
        ''' </summary>
        Public Function SendSmsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal GsmNumbers As String, ByVal ParametersForGsmNumbers As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.SendSmsAsync
            Return MyBase.Channel.SendSmsAsync(UserName, Password, UserCode, ApiKey, AccountID, SendDate, ValidityPeriod, Originator, Title, TemplateText, GsmNumbers, ParametersForGsmNumbers)
        End Function
        
        ''' <summary>
        ''' Uses the same list as SendSms, with IsUtf8Allowed inserted after ValidityPeriod. A call
        ''' moved over from SendSms must therefore shift every later argument by one place.
        ''' IsUtf8Allowed is a String, not a Boolean.
        ''' </summary>
        Public Function SendUnicodeSms(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal IsUtf8Allowed As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal GsmNumbers As String, ByVal ParametersForGsmNumbers As String) As System.Xml.XmlNode Implements AsistanWSSoap.SendUnicodeSms
            Return MyBase.Channel.SendUnicodeSms(UserName, Password, UserCode, ApiKey, AccountID, SendDate, ValidityPeriod, IsUtf8Allowed, Originator, Title, TemplateText, GsmNumbers, ParametersForGsmNumbers)
        End Function
        
        ''' <summary>
        ''' Takes thirteen strings in the same order as SendUnicodeSms.
        ''' </summary>
        Public Function SendUnicodeSmsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal IsUtf8Allowed As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal GsmNumbers As String, ByVal ParametersForGsmNumbers As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.SendUnicodeSmsAsync
            Return MyBase.Channel.SendUnicodeSmsAsync(UserName, Password, UserCode, ApiKey, AccountID, SendDate, ValidityPeriod, IsUtf8Allowed, Originator, Title, TemplateText, GsmNumbers, ParametersForGsmNumbers)
        End Function
        
        ''' <summary>
        ''' Uses the same order as SendSms, except that TCKNumbers and ParametersForTCKNumbers stand
        ''' where GsmNumbers and ParametersForGsmNumbers do. The proxy does not look inside either.
        ''' </summary>
        Public Function SendTCKSms(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal TCKNumbers As String, ByVal ParametersForTCKNumbers As String) As System.Xml.XmlNode Implements AsistanWSSoap.SendTCKSms
            Return MyBase.Channel.SendTCKSms(UserName, Password, UserCode, ApiKey, AccountID, SendDate, ValidityPeriod, Originator, Title, TemplateText, TCKNumbers, ParametersForTCKNumbers)
        End Function
        
        ''' <summary>
        ''' The task completes once the reply is read, and its XmlNode is the same one the
        ''' synchronous call would return.
        ''' </summary>
        Public Function SendTCKSmsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal TCKNumbers As String, ByVal ParametersForTCKNumbers As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.SendTCKSmsAsync
            Return MyBase.Channel.SendTCKSmsAsync(UserName, Password, UserCode, ApiKey, AccountID, SendDate, ValidityPeriod, Originator, Title, TemplateText, TCKNumbers, ParametersForTCKNumbers)
        End Function
        
        ''' <summary>
        ''' Takes a TransactionID string from the caller. The proxy keeps no record of earlier
        ''' sends, so matching the id to the right send, and choosing the plain or the TCK form of
        ''' confirm, is up to the caller.
        ''' </summary>
        Public Function ConfirmSmsTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.ConfirmSmsTransaction
            Return MyBase.Channel.ConfirmSmsTransaction(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Awaiting yields the XmlNode; the request carries the same four strings as the
        ''' synchronous form.
        ''' </summary>
        Public Function ConfirmSmsTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.ConfirmSmsTransactionAsync
            Return MyBase.Channel.ConfirmSmsTransactionAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' The TCK counterpart of ConfirmSmsTransaction, taking the same four strings.
        ''' </summary>
        Public Function ConfirmTCKSmsTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.ConfirmTCKSmsTransaction
            Return MyBase.Channel.ConfirmTCKSmsTransaction(UserName, Password, UserCode, TransactionID)
        End Function
        
        Public Function ConfirmTCKSmsTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.ConfirmTCKSmsTransactionAsync
            Return MyBase.Channel.ConfirmTCKSmsTransactionAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Has the same four-string shape as the confirm calls. Whether confirm or abort is sent
        ''' for a TransactionID is the caller's choice alone.
        ''' </summary>
        Public Function AbortSmsTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.AbortSmsTransaction
            Return MyBase.Channel.AbortSmsTransaction(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Lets the caller abort without blocking its thread; the result is read from the task.
        ''' </summary>
        Public Function AbortSmsTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.AbortSmsTransactionAsync
            Return MyBase.Channel.AbortSmsTransactionAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' The TCK counterpart of AbortSmsTransaction, taking the same four strings.
        ''' </summary>
        Public Function AbortTCKSmsTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.AbortTCKSmsTransaction
            Return MyBase.Channel.AbortTCKSmsTransaction(UserName, Password, UserCode, TransactionID)
        End Function
        
        Public Function AbortTCKSmsTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.AbortTCKSmsTransactionAsync
            Return MyBase.Channel.AbortTCKSmsTransactionAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Looks up by TransactionID, whereas GetSmsReportSummaryByDate takes a date range instead.
        ''' </summary>
        Public Function GetSmsReportSummary(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.GetSmsReportSummary
            Return MyBase.Channel.GetSmsReportSummary(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' The reply XmlNode arrives as the task's result.
        ''' </summary>
        Public Function GetSmsReportSummaryAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.GetSmsReportSummaryAsync
            Return MyBase.Channel.GetSmsReportSummaryAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Date1 and Date2 are strings passed as written. No date parsing or ordering check happens
        ''' here, so the service alone decides what it accepts.
        ''' </summary>
        Public Function GetSmsReportSummaryByDate(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal Date1 As String, ByVal Date2 As String) As System.Xml.XmlNode Implements AsistanWSSoap.GetSmsReportSummaryByDate
            Return MyBase.Channel.GetSmsReportSummaryByDate(UserName, Password, UserCode, Date1, Date2)
        End Function
        
        ''' <summary>
        ''' Date1 and Date2 travel as given, as in the synchronous form.
        ''' </summary>
        Public Function GetSmsReportSummaryByDateAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal Date1 As String, ByVal Date2 As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.GetSmsReportSummaryByDateAsync
            Return MyBase.Channel.GetSmsReportSummaryByDateAsync(UserName, Password, UserCode, Date1, Date2)
        End Function
        
        ''' <summary>
        ''' The TCK counterpart of GetSmsReportSummary, keyed by TransactionID.
        ''' </summary>
        Public Function GetTCKSmsReportSummary(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.GetTCKSmsReportSummary
            Return MyBase.Channel.GetTCKSmsReportSummary(UserName, Password, UserCode, TransactionID)
        End Function
        
        Public Function GetTCKSmsReportSummaryAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.GetTCKSmsReportSummaryAsync
            Return MyBase.Channel.GetTCKSmsReportSummaryAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Has the same four-string shape as GetSmsReportSummary, with its own XmlNode reply.
        ''' </summary>
        Public Function GetSmsReportDetails(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.GetSmsReportDetails
            Return MyBase.Channel.GetSmsReportDetails(UserName, Password, UserCode, TransactionID)
        End Function
        
        Public Function GetSmsReportDetailsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.GetSmsReportDetailsAsync
            Return MyBase.Channel.GetSmsReportDetailsAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Adds a Status string after the date pair, so the trailing arguments go Date1, Date2,
        ''' Status. Each is sent unparsed.
        ''' </summary>
        Public Function GetSmsReportDetailsByDates(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal Date1 As String, ByVal Date2 As String, ByVal Status As String) As System.Xml.XmlNode Implements AsistanWSSoap.GetSmsReportDetailsByDates
            Return MyBase.Channel.GetSmsReportDetailsByDates(UserName, Password, UserCode, Date1, Date2, Status)
        End Function
        
        ''' <summary>
        ''' Takes the same three trailing strings, Date1, Date2 and Status, in that order.
        ''' </summary>
        Public Function GetSmsReportDetailsByDatesAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal Date1 As String, ByVal Date2 As String, ByVal Status As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.GetSmsReportDetailsByDatesAsync
            Return MyBase.Channel.GetSmsReportDetailsByDatesAsync(UserName, Password, UserCode, Date1, Date2, Status)
        End Function
        
        ''' <summary>
        ''' The TCK counterpart of GetSmsReportDetails, taking the same four strings.
        ''' </summary>
        Public Function GetTCKSmsReportDetails(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.GetTCKSmsReportDetails
            Return MyBase.Channel.GetTCKSmsReportDetails(UserName, Password, UserCode, TransactionID)
        End Function
        
        Public Function GetTCKSmsReportDetailsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.GetTCKSmsReportDetailsAsync
            Return MyBase.Channel.GetTCKSmsReportDetailsAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Takes eight strings: AccountID, MSISDN, BaslangicTarihi, BitisTarihi and OkunduMu follow
        ''' the credentials in this order and reach the service without conversion.
        ''' </summary>
        Public Function GetInteractiveSMS(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal AccountID As String, ByVal MSISDN As String, ByVal BaslangicTarihi As String, ByVal BitisTarihi As String, ByVal OkunduMu As String) As System.Xml.XmlNode Implements AsistanWSSoap.GetInteractiveSMS
            Return MyBase.Channel.GetInteractiveSMS(UserName, Password, UserCode, AccountID, MSISDN, BaslangicTarihi, BitisTarihi, OkunduMu)
        End Function
        
        ''' <summary>
        ''' Takes the eight strings in the synchronous order; the result comes through the task.
        ''' </summary>
        Public Function GetInteractiveSMSAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal AccountID As String, ByVal MSISDN As String, ByVal BaslangicTarihi As String, ByVal BitisTarihi As String, ByVal OkunduMu As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.GetInteractiveSMSAsync
            Return MyBase.Channel.GetInteractiveSMSAsync(UserName, Password, UserCode, AccountID, MSISDN, BaslangicTarihi, BitisTarihi, OkunduMu)
        End Function
        
        ''' <summary>
        ''' Takes seven strings and no template or recipient-parameter arguments. TcknNumbers is a
        ''' single string, so any list inside it is formatted by the caller.
        ''' </summary>
        Public Function MsisdnSearchWithTckn(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal Title As String, ByVal TcknNumbers As String) As System.Xml.XmlNode Implements AsistanWSSoap.MsisdnSearchWithTckn
            Return MyBase.Channel.MsisdnSearchWithTckn(UserName, Password, UserCode, ApiKey, AccountID, Title, TcknNumbers)
        End Function
        
        ''' <summary>
        ''' Takes the same seven strings as the synchronous form; errors surface when the task is
        ''' awaited.
        ''' </summary>
        Public Function MsisdnSearchWithTcknAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal Title As String, ByVal TcknNumbers As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.MsisdnSearchWithTcknAsync
            Return MyBase.Channel.MsisdnSearchWithTcknAsync(UserName, Password, UserCode, ApiKey, AccountID, Title, TcknNumbers)
        End Function
        
        ''' <summary>
        ''' Has the same four-string shape as ConfirmSmsTransaction. The proxy does not check which
        ''' operation a TransactionID belongs to.
        ''' </summary>
        Public Function ConfirmMsisdnSearchWithTcknTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.ConfirmMsisdnSearchWithTcknTransaction
            Return MyBase.Channel.ConfirmMsisdnSearchWithTcknTransaction(UserName, Password, UserCode, TransactionID)
        End Function
        
        Public Function ConfirmMsisdnSearchWithTcknTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.ConfirmMsisdnSearchWithTcknTransactionAsync
            Return MyBase.Channel.ConfirmMsisdnSearchWithTcknTransactionAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' The counterpart of ConfirmMsisdnSearchWithTcknTransaction, taking the same arguments.
        ''' </summary>
        Public Function AbortMsisdnSearchWithTcknTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.AbortMsisdnSearchWithTcknTransaction
            Return MyBase.Channel.AbortMsisdnSearchWithTcknTransaction(UserName, Password, UserCode, TransactionID)
        End Function
        
        Public Function AbortMsisdnSearchWithTcknTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.AbortMsisdnSearchWithTcknTransactionAsync
            Return MyBase.Channel.AbortMsisdnSearchWithTcknTransactionAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Returns a summary for one TransactionID, in the same XmlNode form as the other report
        ''' calls.
        ''' </summary>
        Public Function GetMsisdnSearchWithTcknReportSummary(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.GetMsisdnSearchWithTcknReportSummary
            Return MyBase.Channel.GetMsisdnSearchWithTcknReportSummary(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' As with the other report calls, the XmlNode is the task's result.
        ''' </summary>
        Public Function GetMsisdnSearchWithTcknReportSummaryAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.GetMsisdnSearchWithTcknReportSummaryAsync
            Return MyBase.Channel.GetMsisdnSearchWithTcknReportSummaryAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Takes the same arguments as the summary call above.
        ''' </summary>
        Public Function GetMsisdnSearchWithTcknReportDetails(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode Implements AsistanWSSoap.GetMsisdnSearchWithTcknReportDetails
            Return MyBase.Channel.GetMsisdnSearchWithTcknReportDetails(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' Takes the same four strings as the synchronous details call.
        ''' </summary>
        Public Function GetMsisdnSearchWithTcknReportDetailsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode) Implements AsistanWSSoap.GetMsisdnSearchWithTcknReportDetailsAsync
            Return MyBase.Channel.GetMsisdnSearchWithTcknReportDetailsAsync(UserName, Password, UserCode, TransactionID)
        End Function
        
        ''' <summary>
        ''' The only operation here that returns a plain String and takes no UserCode. None of the
        ''' operations in this proxy takes the token as an argument.
        ''' </summary>
        Public Function GetToken(ByVal Username As String, ByVal Password As String) As String Implements AsistanWSSoap.GetToken
            Return MyBase.Channel.GetToken(Username, Password)
        End Function
        
        ''' <summary>
        ''' The String becomes the task's result.
        ''' </summary>
        Public Function GetTokenAsync(ByVal Username As String, ByVal Password As String) As System.Threading.Tasks.Task(Of String) Implements AsistanWSSoap.GetTokenAsync
            Return MyBase.Channel.GetTokenAsync(Username, Password)
        End Function
        
    End Class
End Namespace
