Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' PPTX2WWM.Tests.exe runs the program itself (its entry point, in this process) for the tests of
''' the start refusals, which end the process. It prints "message: " and the text of each message
''' box and answers it, and prints "dialog" once the dialog has opened (Main_Load filled the output
''' box), then closes it. With the argument "mutex" another thread holds the program's mutex first,
''' as another open dialog does; with "unsaved" the active presentation is changed in PowerPoint
''' first.
''' </summary>
Friend Module Harness

    Sub Main(args As String())
        If args.Contains("mutex") Then
            Dim held As New ManualResetEventSlim
            Dim holder As New Thread(Sub()
                                         Dim mutex As New Mutex(True, "PPTX2WWM")
                                         held.Set()
                                         Thread.Sleep(Timeout.Infinite)
                                     End Sub) With {.IsBackground = True}
            holder.Start()
            held.Wait()
        End If
        If args.Contains("unsaved") Then CoreA.Application.ActivePresentation.Slides.Item(1).Shapes.AddLine(0, 0, 10, 10)
        Dim watcher As New Thread(Sub()
                                      Dialog.AnswerMessageBoxes(Sub(text) Console.WriteLine("message: " & text), Function() False)
                                  End Sub) With {.IsBackground = True}
        watcher.Start()
        Dim opener As New Thread(Sub()
                                     Do Until System.Windows.Forms.Application.OpenForms.OfType(Of Main).Any(Function(form) form.Visible AndAlso form.SaveFilePathTextBox.Text <> "")
                                         Thread.Sleep(100)
                                     Loop
                                     Console.WriteLine("dialog")
                                     Dim dialog As Main = System.Windows.Forms.Application.OpenForms.OfType(Of Main).First()
                                     dialog.BeginInvoke(New Action(AddressOf dialog.Close))
                                 End Sub) With {.IsBackground = True}
        opener.Start()
        Dim entryPoint As MethodInfo = GetType(Main).Assembly.EntryPoint
        entryPoint.Invoke(Nothing, If(entryPoint.GetParameters().Length = 0, Nothing, New Object() {New String() {}}))
    End Sub

End Module
