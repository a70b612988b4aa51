' Queues SMS messages and sends them one by one from a background thread through a SOAP proxy,
' logging each outcome. SendSMS adds to MyWorkLoad and starts threadSendSMS when no live thread
' exists. The thread drains the queue in batches and, through HasMoreWork, clears MyWorkThread
' under MyWorkLock once it finds the queue empty. Because both places take the same lock, a
' message queued just as the thread finishes is either seen by HasMoreWork or makes SendSMS start
' a new thread.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Public Class vmSMSGateway
    Inherits mBase

    ''' <summary>
    ''' These values are shared across all instances and passed with every SendSms call, with the
    ''' first three also passed to ConfirmSmsTransaction.
    ''' </summary>
    Public Shared SmsAsistUsername As String = "<SMS_USERNAME>"
    Public Shared SmsAsistPassword As String = "<SMS_PASSWORD>"
    Public Shared SmsAsistUserCode As String = "<SMS_USER_CODE>"
    Public Shared SmsAsistApiKey As String = "<SMS_API_KEY>"
    Public Shared SmsAsistAccountID As String = "<SMS_ACCOUNT_ID>"
    Public Shared SmsAsistOriginator As String = "RaceInfo"

    Private MyWorkLoad As New BlockingCollection(Of mSMSMessage)
    Private MyWorkThread As Threading.Thread
    Private MyWorkLock As New Object
    ''' <summary>
    ''' The item is queued before the lock is taken, so it is already counted when HasMoreWork next
    ''' checks.
    ''' </summary>
    Public Sub SendSMS(ByVal GSMNumber As String, ByVal Message As String)
        Dim csMsg As New mSMSMessage(Message, GSMNumber)
        Me.MyWorkLoad.TryAdd(csMsg)
        SyncLock MyWorkLock
            If MyWorkThread Is Nothing Then
                MyWorkThread = New Threading.Thread(AddressOf threadSendSMS)
                MyWorkThread.Start()
            Else
                If MyWorkThread.IsAlive = False Then
                    MyWorkThread = Nothing
                    MyWorkThread = New Threading.Thread(AddressOf threadSendSMS)
                    MyWorkThread.Start()
                End If
            End If
        End SyncLock

    End Sub
    Private Sub threadSendSMS()
        Dim work As New List(Of mSMSMessage)
        Dim sStatus As String = ""
        While HasMoreWork()
            work.Clear()
            ' Moves everything queued so far into a local batch. Items added while this batch is
            ' being sent wait for the next outer pass.
            While Me.MyWorkLoad.Count > 0
                Dim email As New mSMSMessage
                If Me.MyWorkLoad.TryTake(email) = True Then
                    work.Add(email)
                End If
            End While
            For Each csMsg As mSMSMessage In work
                ' Creates a fresh proxy for each message from the endpoint configuration named
                ' AsistanWSSoap, and closes it in Finally.
                Dim asistProxy As New wsSMSTR.AsistanWSSoapClient("AsistanWSSoap")
                Dim asistTransactionId As String = ""
                Try
                    Dim Response As Xml.XmlNode = asistProxy.SendSms(SmsAsistUsername, SmsAsistPassword, SmsAsistUserCode, SmsAsistApiKey, SmsAsistAccountID, String.Empty, "60", SmsAsistOriginator, "", "[" & csMsg.Message & "]", "[" & csMsg.GSMNumber & "]", "")
                    ' Dispatcher.Invoke runs the setting change on the form's UI thread and blocks
                    ' until it is done. It is reached only when SendSms returned without throwing.
                    vmDataServer.MyData.MyForm.Dispatcher.Invoke(Sub() vmDataServer.MyData.Settings.SMSSplitTimeServerUp = True)
                    Dim ResultStatus, ResultDesc As String
                    ResultStatus = String.Empty
                    ResultDesc = String.Empty
                    ' RESULT_STATUS carries the status code in its first child and a description
                    ' in its last. TRANSACTION_STATUS carries the transaction id in its first
                    ' child.
                    For Each xNode As Xml.XmlNode In Response.ChildNodes
                        If xNode.Name = "RESULT_STATUS" Then
                            ResultStatus = xNode.FirstChild.InnerText
                            ResultDesc = xNode.LastChild.InnerText
                        ElseIf xNode.Name = "TRANSACTION_STATUS" Then
                            asistTransactionId = xNode.FirstChild.InnerText

                        End If
                    Next
                    ' For status 56, the transaction is confirmed using the id read above, and the
                    ' RESULT_STATUS from the confirm reply replaces the send result.
                    If ResultStatus = "56" Then
                        ' Only this path puts the time at the start of the log line.
                        sStatus = Now.ToLongTimeString & " - "
                        Response = asistProxy.ConfirmSmsTransaction(SmsAsistUsername, SmsAsistPassword, SmsAsistUserCode, asistTransactionId)
                        For Each xNode As Xml.XmlNode In Response.ChildNodes
                            If xNode.Name = "RESULT_STATUS" Then
                                ResultStatus = xNode.FirstChild.InnerText
                                ResultDesc = xNode.LastChild.InnerText
                                Exit For
                            End If
                        Next

                    End If
                    sStatus &= " - " & ResultDesc
                    sStatus &= " - " & asistTransactionId & vbNewLine


                Catch ex As Exception
                    sStatus &= vbNewLine & "ERROR:" & vbNewLine & ex.Message
                Finally
                    ' Close can throw on a faulted channel, and Abort then tears the channel down
                    ' without waiting.
                    Try
                        asistProxy.Close()
                    Catch
                        asistProxy.Abort()
                    End Try
                    asistProxy = Nothing

                End Try
                ' Each message's status, including a failure reply or an error, goes to the log.
                vmDataServer.MyData.DebugData("SMS to [" & csMsg.GSMNumber & "] " & sStatus, True)
                sStatus = ""
            Next
        End While
    End Sub
    ''' <summary>
    ''' Called before each batch. Returning False and clearing MyWorkThread under MyWorkLock marks
    ''' the moment after which the thread looks at the queue no more.
    ''' </summary>
    Private Function HasMoreWork() As Boolean
        SyncLock MyWorkLock
            If Me.MyWorkLoad.Count > 0 Then Return True
            MyWorkThread = Nothing
            Return False
        End SyncLock
    End Function
End Class
