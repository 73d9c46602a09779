Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the program's dialog as the program does (My.Forms.Main under System.Windows.Forms.Application.Run) on a UI
''' thread of its own, with PowerPoint's settings, and answers each message box it shows, keeping
''' the texts in Messages.
''' </summary>
Friend Class Dialog
    Implements IDisposable

    ''' <summary>
    ''' Filled by the watcher thread with each message box text in the order the boxes were
    ''' answered; NextMessage takes from it, so each text is read once.
    ''' </summary>
    Public ReadOnly Messages As New BlockingCollection(Of String)
    Public Form As Main
    Private ReadOnly UiThread As Thread
    Private ReadOnly Watcher As Thread
    ''' <summary>
    ''' Set only by Dispose, after the UI thread has been joined, so the watcher keeps answering
    ''' boxes shown while the form closes; it checks the flag once per 100 ms pass.
    ''' </summary>
    Private Stopping As Boolean

    Sub New(presentationPath As String, Optional version As String = "15.0")
        ' The program reads its presentation and version from these variables, which are
        ' process-wide, so two dialogs at once would share them.
        Environment.SetEnvironmentVariable("POWERPOINT_PRESENTATION", presentationPath)
        Environment.SetEnvironmentVariable("POWERPOINT_VERSION", version)
        ' Set from the form's Shown event, so the constructor returns only once the dialog is on
        ' screen, not merely created.
        Dim shown As New ManualResetEventSlim
        UiThread = New Thread(Sub()
                                  ' The form is created on the UI thread so that its handle
                                  ' belongs to that thread; other threads read Form only after
                                  ' shown is set.
                                  Form = Global.PPTX2WWM.My.MyProject.Forms.Main
                                  AddHandler Form.Shown, Sub() shown.Set()
                                  System.Windows.Forms.Application.Run(Form)
                              End Sub)
        ' Windows Forms and its common dialogs need a single-threaded apartment, and it must be
        ' set before Start.
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        ' A background thread, so it never keeps the test process alive.
        Watcher = New Thread(Sub() AnswerMessageBoxes(Sub(text) Messages.Add(text), Function() Stopping)) With {.IsBackground = True}
        Watcher.Start()
        ' Fails the test if the form has not been shown within 60 seconds.
        Assert.True(shown.Wait(TimeSpan.FromSeconds(60)), "the dialog did not open")
    End Sub

    ''' <summary>Closes every message box that opens, handing on its text, until stop says so.</summary>
    Shared Sub AnswerMessageBoxes(answered As Action(Of String), [stop] As Func(Of Boolean))
        ' The reflection lookup is done once, before the polling loop.
        Dim textField As FieldInfo = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        Do Until [stop]()
            ' Message boxes are recognised by their form type being nested in MessageBox; ToList
            ' copies OpenForms before boxes start closing.
            For Each box As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().DeclaringType Is GetType(MessageBox)).ToList()
                ' Tag marks a box as already answered, so a box still open on the next pass is not
                ' reported twice.
                If box.Visible AndAlso box.Tag Is Nothing Then
                    box.Tag = "answered"
                    answered(CStr(textField.GetValue(box)))
                    ' Close is posted to the box's own thread, and the watcher does not wait for
                    ' it.
                    box.BeginInvoke(New Action(AddressOf box.Close))
                End If
            Next
            Thread.Sleep(100)
        Loop
    End Sub

    Sub Invoke(action As Action)
        ' Runs action synchronously on the UI thread, so an assertion that fails inside it throws
        ' back into the test.
        Form.Invoke(action)
    End Sub

    Function NextMessage(Optional seconds As Integer = 600) As String
        Dim text As String = Nothing
        ' Takes the oldest unread text, waiting 600 seconds by default, and fails the test if none
        ' arrives in time.
        Assert.True(Messages.TryTake(text, TimeSpan.FromSeconds(seconds)), "no message box showed")
        Return text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Posting Close ends Application.Run on the UI thread; this is skipped when the form has
        ' no handle or is already disposed, for example after its Close button was used.
        If Form.IsHandleCreated AndAlso Not Form.IsDisposed Then Form.BeginInvoke(New Action(AddressOf Form.Close))
        ' Waits up to 30 seconds for the UI thread to end before the watcher is told to stop.
        UiThread.Join(TimeSpan.FromSeconds(30))
        Stopping = True
    End Sub

End Class
