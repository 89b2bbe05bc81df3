Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test code on one long-lived UI thread with a message loop, as the host runs the plug-in's
''' windows, so forms kept open between tests stay on the thread that made them. The thread ends
''' when the test domain unloads; a display that can't be opened fails every test at once.
''' </summary>
Public NotInheritable Class UI
    Private Shared pThread As Thread
    Private Shared ReadOnly pMarshal As Control = StartThread()

    Private Shared Function StartThread() As Control
        Dim ready As New ManualResetEvent(False)
        Dim marshal As Control = Nothing
        Dim failure As Exception = Nothing
        pThread = New Thread(Sub()
                                 Try
                                     marshal = New Control
                                     marshal.CreateControl()
                                 Catch ex As Exception
                                     failure = ex
                                 Finally
                                     ready.Set()
                                 End Try
                                 If failure Is Nothing Then Application.Run()
                             End Sub) With {.IsBackground = True}
        pThread.SetApartmentState(ApartmentState.STA)
        pThread.Start()
        ready.WaitOne()
        If failure IsNot Nothing Then Throw New InvalidOperationException("No UI thread: " & failure.Message, failure)
        AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf EndThread
        Return marshal
    End Function

    ''' <summary>Ends the message loop before the domain's threads are aborted.</summary>
    Private Shared Sub EndThread(sender As Object, e As EventArgs)
        pMarshal.Invoke(Sub()
                            pMarshal.Dispose()
                            Application.ExitThread()
                        End Sub)
        pThread.Join()
    End Sub

    Public Shared Sub Run(action As Action)
        Dim failure As Exception = Nothing
        pMarshal.Invoke(Sub()
                            Try
                                action()
                            Catch ex As Exception
                                failure = ex
                            End Try
                        End Sub)
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub
End Class
