Imports System.IO
Imports System.Threading

''' <summary>
''' Runs the program as the shell does, on one interface thread for all tests: the device folders are
''' prepared and every part's Loader is called once. What is spoken or shown in braille is captured.
''' </summary>
Public Module Ui

    Private ReadOnly Ready As New ManualResetEvent(False)
    Private Context As Control
    Private ReadOnly Captured As New StringWriter
    Private ReadOnly Out As TextWriter = TextWriter.Synchronized(Captured)
    Private ReadOnly StartLock As New Object
    Private Started As Boolean

    Private Sub Start()
        SyncLock StartLock
            If Started Then Return
            Started = True
            Console.SetOut(Out)
            Dim t As New Thread(Sub()
                                    Context = New Control
                                    Context.CreateControl()
                                    Dim h As IntPtr = Context.Handle
                                    ProntoShell.Shell.PrepareDevice()
                                    ProntoShell.Shell.LoadParts()
                                    Ready.Set()
                                    Application.Run()
                                End Sub)
            t.IsBackground = True
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() StopInterface(t)
        End SyncLock
        Ready.WaitOne()
    End Sub

    ''' <summary>
    ''' Ends the interface thread before the test domain unloads: where the unload stops it in the middle
    ''' of painting a form, Mono leaves a half-made double buffer whose finalizer fails the unload.
    ''' </summary>
    Private Sub StopInterface(ByVal t As Thread)
        Context.BeginInvoke(New Action(Sub()
                                           Try
                                               Dim open As New List(Of Form)
                                               For Each f As Form In Application.OpenForms
                                                   open.Add(f)
                                               Next
                                               For Each f As Form In open
                                                   f.Dispose()
                                               Next
                                           Finally
                                               Application.ExitThread()
                                           End Try
                                       End Sub))
        t.Join(5000)
    End Sub

    ''' <summary>Runs the action on the interface thread and waits for it.</summary>
    Public Sub Run(ByVal action As Action)
        Start()
        Dim err As Exception = Nothing
        Context.Invoke(New Action(Sub()
                                      Try
                                          action()
                                      Catch ex As Exception
                                          err = ex
                                      End Try
                                  End Sub))
        If err IsNot Nothing Then Throw New Exception("on the interface thread: " & err.Message, err)
    End Sub

    Public Function Run(Of T)(ByVal f As Func(Of T)) As T
        Dim result As T
        Run(Sub() result = f())
        Return result
    End Function

    ''' <summary>Starts the action on the interface thread without waiting (for what opens a modal dialog).</summary>
    Public Sub Post(ByVal action As Action)
        Start()
        Context.BeginInvoke(action)
    End Sub

    ''' <summary>Picks a menu item of the shell, as the user does.</summary>
    Public Sub Open(ByVal text As String)
        Assert.True(Run(Function() ProntoShell.Shell.Open(text)), "menu item " & text)
    End Sub

    ''' <summary>Waits until the condition holds on the interface thread.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMs As Integer = 10000) As Boolean
        Dim until As Date = Now.AddMilliseconds(timeoutMs)
        Do
            If Run(condition) Then Return True
            Thread.Sleep(50)
        Loop While Now < until
        Return False
    End Function

    ''' <summary>Answers the open message box with the button of this text (OK, Cancel, Yes, No).</summary>
    Public Sub Answer(ByVal button As String)
        Assert.True(WaitFor(Function() FindButton(button) IsNot Nothing), "message box with " & button)
        Run(Sub() FindButton(button).PerformClick())
    End Sub

    Private Function FindButton(ByVal text As String) As Button
        ' the newest message box is the one the user sees
        For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            Dim f As Form = Application.OpenForms(i)
            If TypeOf f Is Pronto.StandardDialogs.MsgBox.MessageForm Then
                For Each c As Control In f.Controls
                    If TypeOf c Is Button AndAlso c.Text = text Then Return DirectCast(c, Button)
                Next
                Return Nothing
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The lines printed since the last call ("speech: ...", "braille: ..."), and clears them.</summary>
    Public Function TakeOutput() As String
        Start()
        SyncLock Out
            Dim s As String = Captured.ToString()
            Captured.GetStringBuilder().Clear()
            Return s
        End SyncLock
    End Function

End Module
