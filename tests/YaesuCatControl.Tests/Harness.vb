Imports System.Reflection
Imports System.Threading
Imports YaesuCatControl.UI

' Radio, UI and serial-link tests share ports and the settings file, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The stand-in radio (FakeRadio) on a pty linked as /dev/ttyUSB&lt;n&gt;, or, with
''' scripted:=True, a bare pty pair whose far end the test drives itself as PeerName.</summary>
Public NotInheritable Class RadioLink
    Implements IDisposable

    Private Shared _next As Integer = 60
    Private ReadOnly _socat As Process

    Public ReadOnly Property PortName As String
    Public ReadOnly Property PeerName As String

    Public Sub New(Optional model As String = "FT-991A", Optional scripted As Boolean = False)
        _next += 2
        PortName = "/dev/ttyUSB" & _next
        PeerName = "/dev/ttyUSB" & (_next + 1)
        Dim dir = AppContext.BaseDirectory
        Dim far = If(scripted, $"pty,link={PeerName},raw,echo=0",
                     $"""EXEC:mono {Path.Combine(dir, "FakeRadio.exe")} {Path.Combine(dir, "RadioDefinitions", model & ".xml")}""")
        _socat = Process.Start(New ProcessStartInfo("socat", $"pty,link={PortName},raw,echo=0 {far}") With {.UseShellExecute = False})
        Ui.WaitFor(Function() File.Exists(PortName) AndAlso (Not scripted OrElse File.Exists(PeerName)), 10)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _socat.HasExited Then Return
        Process.Start("kill", _socat.Id.ToString()).WaitForExit()
        _socat.WaitForExit(5000)
    End Sub

End Class

Public Module Ui

    Private ReadOnly _work As New Concurrent.BlockingCollection(Of Action)()
    Private _uiThread As Thread

    ''' <summary>Runs a UI test on the one UI thread of the tests, which has a Windows Forms
    ''' synchronisation context as the program's UI thread has (Mono's context serves only the
    ''' first thread that makes one).</summary>
    Public Sub OnUiThread(body As Action)
        SyncLock _work
            If _uiThread Is Nothing Then
                _uiThread = New Thread(Sub()
                                           SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                           For Each item In _work.GetConsumingEnumerable()
                                               item()
                                           Next
                                       End Sub) With {.IsBackground = True}
                _uiThread.SetApartmentState(ApartmentState.STA)
                _uiThread.Start()
            End If
        End SyncLock
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            _work.Add(Sub()
                          Try
                              body()
                          Catch ex As Exception
                              failure = ex
                          End Try
                          done.Set()
                      End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>Pumps messages until the condition holds; False after the time is up.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15) As Boolean
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > seconds Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>Answers the modal message boxes that come up, in order, and records their
    ''' captions.</summary>
    Public Function AnswerDialogs(captions As List(Of String), ParamArray answers() As DialogResult) As System.Windows.Forms.Timer
        Dim queue As New Queue(Of DialogResult)(answers)
        Dim timer As New System.Windows.Forms.Timer() With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.GetType().Name = "MessageBoxForm").ToList()
                                       captions.Add(box.Text)
                                       box.DialogResult = If(queue.Count > 0, queue.Dequeue(), DialogResult.Cancel)
                                   Next
                               End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>Starts the main window as the program does, from the given settings (the
    ''' defaults when Nothing).</summary>
    Public Function OpenMainForm(Optional settings As AppSettings = Nothing) As MainForm
        If settings Is Nothing Then File.Delete(AppSettings.FilePath) Else settings.Save()
        Dim form As New MainForm()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Public Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Function

    Public Function PrivateField(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target)
    End Function

End Module
