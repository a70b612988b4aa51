Option Strict On
Option Explicit On


Namespace wsSMSTR
    
    ''' <summary>
    ''' Client contract for a SOAP SMS service. The endpoint entry in the application configuration
    ''' must use the ConfigurationName given here, or the client cannot be created from config.
    ''' Every operation comes as a pair: a blocking form and a Task-returning Async form. WCF treats
    ''' the two as one operation because their Action strings match, so if an Action is edited it
    ''' must be changed in both.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="https://asistan.iletisimmerkezi.mobi/", ConfigurationName:="wsSMSTR.AsistanWSSoap")>  _
    Public Interface AsistanWSSoap
        
        ''' <summary>
        ''' Credentials are plain parameters on every call. This contract keeps no session, so each
        ''' operation must be given UserName, Password and UserCode again.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/CheckUserAccount", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function CheckUserAccount(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' ReplyAction "*" accepts a reply with any action, so responses are not checked against a
        ''' specific reply action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/CheckUserAccount", ReplyAction:="*")>  _
        Function CheckUserAccountAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' Every argument is a String, including SendDate, ValidityPeriod and AccountID. Formatting
        ''' is up to the caller, and the contract does no validation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/SendSms", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function SendSms(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal GsmNumbers As String, ByVal ParametersForGsmNumbers As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' The Async form takes the same twelve strings in the same order as SendSms. WCF requires
        ''' both halves of a pair to have matching parameters, so a parameter added to one must be
        ''' added to the other. Awaiting the Task gives the same reply node that the blocking call
        ''' returns.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/SendSms", ReplyAction:="*")>  _
        Function SendSmsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal GsmNumbers As String, ByVal ParametersForGsmNumbers As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' Differs from SendSms only in the extra IsUtf8Allowed argument. That flag is a String as
        ''' well, not a Boolean.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/SendUnicodeSms", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function SendUnicodeSms(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal IsUtf8Allowed As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal GsmNumbers As String, ByVal ParametersForGsmNumbers As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' IsUtf8Allowed comes eighth, between ValidityPeriod and Originator. Code moved over from
        ''' SendSms therefore has to shift the later arguments by one slot, not append the flag at
        ''' the end. Passing positionally without that shift still compiles, because every parameter
        ''' is a String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/SendUnicodeSms", ReplyAction:="*")>  _
        Function SendUnicodeSmsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal IsUtf8Allowed As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal GsmNumbers As String, ByVal ParametersForGsmNumbers As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' Same shape as SendSms, with TCKNumbers and ParametersForTCKNumbers taking the place of
        ''' the GSM arguments.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/SendTCKSms", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function SendTCKSms(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal TCKNumbers As String, ByVal ParametersForTCKNumbers As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' TCKNumbers and ParametersForTCKNumbers occupy the last two slots that GsmNumbers and
        ''' ParametersForGsmNumbers hold in SendSms. A call switched from one operation to the other
        ''' can keep its earlier arguments unchanged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/SendTCKSms", ReplyAction:="*")>  _
        Function SendTCKSmsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal SendDate As String, ByVal ValidityPeriod As String, ByVal Originator As String, ByVal Title As String, ByVal TemplateText As String, ByVal TCKNumbers As String, ByVal ParametersForTCKNumbers As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' The Confirm, Abort and report operations identify their target by a TransactionID string
        ''' alone, besides the credentials.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/ConfirmSmsTransaction", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ConfirmSmsTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' The reply comes back as an untyped XmlNode. Reading the result means walking the
        ''' returned XML, because the contract declares no reply type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/ConfirmSmsTransaction", ReplyAction:="*")>  _
        Function ConfirmSmsTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' This operation has the same four string parameters as ConfirmSmsTransaction and differs
        ''' only in its Action. Calling the wrong one of the two still compiles, so the choice
        ''' between the SMS and TCK forms rests on the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/ConfirmTCKSmsTransaction", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ConfirmTCKSmsTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' Like the other Async forms, this one returns before the exchange completes. A failure of
        ''' the call surfaces when the Task is awaited, not when the method is invoked.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/ConfirmTCKSmsTransaction", ReplyAction:="*")>  _
        Function ConfirmTCKSmsTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' Abort has exactly the shape of Confirm, a TransactionID plus credentials. Swapping
        ''' Confirm for Abort in calling code changes only the Action sent, and nothing in the
        ''' signatures guards against it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/AbortSmsTransaction", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function AbortSmsTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' Pairs with AbortSmsTransaction through the shared Action string, and awaiting it yields
        ''' the same XmlNode reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/AbortSmsTransaction", ReplyAction:="*")>  _
        Function AbortSmsTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' This is the TCK counterpart of AbortSmsTransaction. SupportFaults set to true means
        ''' fault details for this operation are also handled by the XmlSerializer, as for every
        ''' blocking form here.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/AbortTCKSmsTransaction", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function AbortTCKSmsTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' Takes the same four strings as AbortTCKSmsTransaction and completes with its XmlNode
        ''' reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/AbortTCKSmsTransaction", ReplyAction:="*")>  _
        Function AbortTCKSmsTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' A summary report is requested by TransactionID alone. The contract has no paging or
        ''' filtering arguments here, so whatever the service returns arrives as one XmlNode.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetSmsReportSummary", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetSmsReportSummary(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This is the asynchronous pair of GetSmsReportSummary, with the same credentials and
        ''' TransactionID order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetSmsReportSummary", ReplyAction:="*")>  _
        Function GetSmsReportSummaryAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' Date1 and Date2 are strings whose format is up to the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetSmsReportSummaryByDate", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetSmsReportSummaryByDate(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal Date1 As String, ByVal Date2 As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' Date1 comes before Date2 in this form as in the blocking form. Both are passed through
        ''' unparsed, so the Async caller must format them exactly as a synchronous caller would.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetSmsReportSummaryByDate", ReplyAction:="*")>  _
        Function GetSmsReportSummaryByDateAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal Date1 As String, ByVal Date2 As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' This is the TCK report summary. It has the same four-argument shape as
        ''' GetSmsReportSummary, so only the Action string tells the two apart.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetTCKSmsReportSummary", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetTCKSmsReportSummary(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This is the asynchronous pair of GetTCKSmsReportSummary, and it returns the same untyped
        ''' XmlNode.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetTCKSmsReportSummary", ReplyAction:="*")>  _
        Function GetTCKSmsReportSummaryAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' The details report mirrors the summary operation's arguments. The difference between
        ''' summary and details lies only in the Action sent and in the XML that comes back.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetSmsReportDetails", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetSmsReportDetails(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This is the asynchronous pair of GetSmsReportDetails, with parameters identical to the
        ''' blocking form.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetSmsReportDetails", ReplyAction:="*")>  _
        Function GetSmsReportDetailsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' Status is a free string filter passed through as given.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetSmsReportDetailsByDates", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetSmsReportDetailsByDates(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal Date1 As String, ByVal Date2 As String, ByVal Status As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' Status is the sixth argument, after both dates. It keeps that position in this Async
        ''' form, as the pairing with the blocking form requires.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetSmsReportDetailsByDates", ReplyAction:="*")>  _
        Function GetSmsReportDetailsByDatesAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal Date1 As String, ByVal Date2 As String, ByVal Status As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' This is the TCK details report. Like the other TCK report calls, it is selected only by
        ''' its Action and takes one TransactionID.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetTCKSmsReportDetails", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetTCKSmsReportDetails(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This is the asynchronous pair of GetTCKSmsReportDetails.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetTCKSmsReportDetails", ReplyAction:="*")>  _
        Function GetTCKSmsReportDetailsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' Argument names are kept exactly as they stand, because the XmlSerializer maps each one
        ''' to the element of the same name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetInteractiveSMS", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetInteractiveSMS(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal AccountID As String, ByVal MSISDN As String, ByVal BaslangicTarihi As String, ByVal BitisTarihi As String, ByVal OkunduMu As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' The eight parameters appear in the same order and spelling as in GetInteractiveSMS.
        ''' Renaming one here alone would break the pairing with the blocking form, as well as the
        ''' element name sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetInteractiveSMS", ReplyAction:="*")>  _
        Function GetInteractiveSMSAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal AccountID As String, ByVal MSISDN As String, ByVal BaslangicTarihi As String, ByVal BitisTarihi As String, ByVal OkunduMu As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' TcknNumbers is one string, like the recipient lists in the send operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/MsisdnSearchWithTckn", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function MsisdnSearchWithTckn(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal Title As String, ByVal TcknNumbers As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This is the asynchronous pair of MsisdnSearchWithTckn. Like the send operations, it
        ''' carries ApiKey, AccountID and Title ahead of the numbers string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/MsisdnSearchWithTckn", ReplyAction:="*")>  _
        Function MsisdnSearchWithTcknAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal ApiKey As String, ByVal AccountID As String, ByVal Title As String, ByVal TcknNumbers As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' The MSISDN search follows the same transaction pattern as the SMS operations. It has its
        ''' own Confirm, Abort and two report operations, each keyed by a TransactionID string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/ConfirmMsisdnSearchWithTcknTransaction", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ConfirmMsisdnSearchWithTcknTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This is the asynchronous pair of ConfirmMsisdnSearchWithTcknTransaction.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/ConfirmMsisdnSearchWithTcknTransaction", ReplyAction:="*")>  _
        Function ConfirmMsisdnSearchWithTcknTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' This aborts an MSISDN search transaction. Its signature equals that of the Confirm
        ''' operation above, so the Action string is the only thing that distinguishes them.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/AbortMsisdnSearchWithTcknTransaction", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function AbortMsisdnSearchWithTcknTransaction(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This is the asynchronous pair of AbortMsisdnSearchWithTcknTransaction.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/AbortMsisdnSearchWithTcknTransaction", ReplyAction:="*")>  _
        Function AbortMsisdnSearchWithTcknTransactionAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' This is the summary report for an MSISDN search. It takes the same TransactionID-only
        ''' argument list as the SMS summary reports.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetMsisdnSearchWithTcknReportSummary", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetMsisdnSearchWithTcknReportSummary(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This is the asynchronous pair of GetMsisdnSearchWithTcknReportSummary.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetMsisdnSearchWithTcknReportSummary", ReplyAction:="*")>  _
        Function GetMsisdnSearchWithTcknReportSummaryAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' This is the details report for an MSISDN search. Its reply is an XmlNode that the caller
        ''' has to interpret.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetMsisdnSearchWithTcknReportDetails", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetMsisdnSearchWithTcknReportDetails(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Xml.XmlNode
        
        ''' <summary>
        ''' This is the asynchronous pair of GetMsisdnSearchWithTcknReportDetails.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetMsisdnSearchWithTcknReportDetails", ReplyAction:="*")>  _
        Function GetMsisdnSearchWithTcknReportDetailsAsync(ByVal UserName As String, ByVal Password As String, ByVal UserCode As String, ByVal TransactionID As String) As System.Threading.Tasks.Task(Of System.Xml.XmlNode)
        
        ''' <summary>
        ''' GetToken is the only operation here that returns a String rather than an XmlNode, and it
        ''' takes only Username and Password.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetToken", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function GetToken(ByVal Username As String, ByVal Password As String) As String
        
        ''' <summary>
        ''' This is the only Async form here whose Task yields a String. Its first parameter is
        ''' spelled Username, not UserName as elsewhere, and since parameter names map to element
        ''' names that spelling must be kept.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="https://asistan.iletisimmerkezi.mobi/GetToken", ReplyAction:="*")>  _
        Function GetTokenAsync(ByVal Username As String, ByVal Password As String) As System.Threading.Tasks.Task(Of String)
        
    End Interface
    
End Namespace
