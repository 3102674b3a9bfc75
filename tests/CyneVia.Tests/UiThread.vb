Imports System.Threading

''' <summary>
''' The windows of the tests live on one thread with one message loop, as the program's do: Mono's Windows Forms
''' serves one X connection, and windows of a second loop thread can miss their messages.
''' </summary>
Friend Module UiThread

    Private marshal As Control
    Private ReadOnly gate As New Object()

    Private Sub Start()
        SyncLock gate
            If marshal IsNot Nothing Then Return
            Dim ready As New ManualResetEventSlim()
            Dim loopThread As New Thread(
                Sub()
                    Dim control As New Control()
                    control.CreateControl()
                    Dim unused = control.Handle
                    marshal = control
                    ready.Set()
                    Application.Run()
                End Sub) With {.IsBackground = True}
            loopThread.SetApartmentState(ApartmentState.STA)
            loopThread.Start()
            ready.Wait()
        End SyncLock
    End Sub

    ''' <summary>Runs the work on the window thread and returns its result.</summary>
    Public Function Run(Of T)(work As Func(Of T)) As T
        Start()
        Return DirectCast(marshal.Invoke(work), T)
    End Function

    ''' <summary>Runs the work on the window thread.</summary>
    Public Sub Run(work As Action)
        Start()
        marshal.Invoke(work)
    End Sub

End Module
