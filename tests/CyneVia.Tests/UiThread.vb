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

    ''' <summary>The main window on its file screen.</summary>
    Public Function StartOnFileScreen() As CyneVia.fmMain
        Dim window = Run(
            Function()
                Dim created As New CyneVia.fmMain()
                created.Show()
                Return created
            End Function)
        Dim ready = False
        Dim deadline = Date.UtcNow.AddSeconds(90)
        Do Until ready OrElse Date.UtcNow > deadline
            Thread.Sleep(200)
            ready = Run(
                Function()
                    For Each other In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot window).ToList()
                        other.Close()
                    Next
                    Return window.FIlePanel.Visible AndAlso CyneVia.MdGlobal.myFrame IsNot Nothing
                End Function)
        Loop
        Assert.True(ready)
        Return window
    End Function

    ''' <summary>The main window on a new drawing (the file screen's first button).</summary>
    Public Function StartOnNewDrawing() As CyneVia.fmMain
        Dim window = StartOnFileScreen()
        Run(Sub() GetType(CyneVia.fmMain).GetMethod("Button1_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(window, {window, EventArgs.Empty}))
        Return window
    End Function

    ''' <summary>Closes every window; the drawing is left unsaved, so closing does not ask.</summary>
    Public Sub CloseAll()
        Run(
            Sub()
                If CyneVia.MdGlobal.myFrame?.Project IsNot Nothing Then CyneVia.MdGlobal.myFrame.Project.IsModified = False
                For Each open In Application.OpenForms.Cast(Of Form)().ToList()
                    open.Close()
                Next
            End Sub)
    End Sub

End Module
