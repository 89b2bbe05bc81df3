Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test code on one long-lived UI thread with a message loop, as the host runs the plug-in's
''' windows, so forms kept open between tests stay on the thread that made them.
''' </summary>
Public NotInheritable Class UI
    Private Shared ReadOnly pMarshal As Control = StartThread()

    Private Shared Function StartThread() As Control
        Dim ready As New ManualResetEvent(False)
        Dim marshal As Control = Nothing
        Dim thread As New Thread(Sub()
                                     marshal = New Control
                                     marshal.CreateControl()
                                     ready.Set()
                                     Application.Run()
                                 End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        ready.WaitOne()
        Return marshal
    End Function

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
