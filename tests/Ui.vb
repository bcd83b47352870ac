Imports System.Threading

''' <summary>
''' Runs the tests' form and control work on one UI thread with a message loop, as a program
''' does; the test thread waits by polling.
''' </summary>
Friend Module Ui

    Private s_frmHost As Form
    Private ReadOnly s_oLock As New Object

    Private Function Host() As Form
        SyncLock s_oLock
            If s_frmHost Is Nothing Then
                Dim oReady As New ManualResetEventSlim(False)
                Dim oThread As New Thread(Sub()
                                              s_frmHost = New Form With {.ShowInTaskbar = False}
                                              s_frmHost.CreateControl()
                                              Dim h As IntPtr = s_frmHost.Handle
                                              oReady.Set()
                                              Application.Run()
                                          End Sub)
                oThread.IsBackground = True
                oThread.SetApartmentState(ApartmentState.STA)
                oThread.Start()
                oReady.Wait()
            End If
            Return s_frmHost
        End SyncLock
    End Function

    ''' <summary>Runs f on the UI thread; fails instead of waiting for ever, e.g. behind a modal box.</summary>
    Public Function Run(Of T)(ByVal f As Func(Of T)) As T
        Dim ar As IAsyncResult = Host().BeginInvoke(f)
        If Not ar.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(60)) Then Throw New TimeoutException("The UI thread did not answer within 60 s")
        Return DirectCast(Host().EndInvoke(ar), T)
    End Function

    Public Sub Run(ByVal a As Action)
        Run(Function()
                a()
                Return True
            End Function)
    End Sub

    ''' <summary>Checks cond on the UI thread until it holds or the seconds have passed.</summary>
    Public Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal iSeconds As Integer = 20) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            If Run(cond) Then Return True
            If sw.Elapsed.TotalSeconds > iSeconds Then Return False
            Thread.Sleep(50)
        Loop
    End Function

End Module
