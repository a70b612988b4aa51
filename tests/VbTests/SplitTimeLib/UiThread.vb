Imports System.Windows.Threading

Namespace SplitTimeLibTests
    ''' <summary>
    ''' A thread running a WindowsBase Dispatcher, standing in for the UI thread that the
    ''' connectors and clock lists of SplitTimeLib are given.
    ''' </summary>
    Friend NotInheritable Class UiThread
        Implements IDisposable

        Public ReadOnly Disp As Dispatcher

        Public Sub New()
            Dim ready As New ManualResetEventSlim(False)
            Dim d As Dispatcher = Nothing
            Dim t As New Thread(Sub()
                                    d = Dispatcher.CurrentDispatcher
                                    ready.Set()
                                    ' Mono runs Dispatcher.Run on one shared frame per process, so a second
                                    ' dispatcher thread would fail there; a frame of its own works.
                                    Dispatcher.PushFrame(New DispatcherFrame())
                                End Sub)
            t.IsBackground = True
            t.Start()
            ready.Wait(5000)
            Disp = d
        End Sub

        ''' <summary>
        ''' Runs f on the dispatcher thread. Mono's Dispatcher.Invoke from another thread never
        ''' returns, so this queues with BeginInvoke and waits.
        ''' </summary>
        Public Function Make(Of T)(ByVal f As Func(Of T)) As T
            Dim result As T
            Dim done As New ManualResetEventSlim(False)
            Disp.BeginInvoke(DispatcherPriority.Normal, New Action(Sub()
                                                                        result = f()
                                                                        done.Set()
                                                                    End Sub))
            done.Wait(5000)
            Return result
        End Function

        Public Shared Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal ms As Integer = 8000) As Boolean
            Dim sw = Stopwatch.StartNew()
            While sw.ElapsedMilliseconds < ms
                If cond() Then Return True
                Thread.Sleep(25)
            End While
            Return cond()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Disp.InvokeShutdown()
        End Sub
    End Class
End Namespace
