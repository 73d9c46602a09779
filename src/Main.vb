' Runs a single-instance Windows Forms dialog that turns the active PowerPoint presentation into a
' .wwm file, and optionally a second "(parapara)" file, on a background thread. Main_Load takes a
' named mutex and picks up the PowerPoint application and its active presentation. It stops unless
' the presentation has slides, a .pptx or .ppt extension and no unsaved changes.
' ConvertButton_Click copies the dialog's settings into fields, locks the controls and starts
' ConvertThreadRoutine, which runs the pipeline chosen by PowerPoint's version string, reports the
' outcome, hides the status and unlocks the controls. Meanwhile a second background thread
' animates the status label and progress bar between milestones, and every UI update is marshalled
' to the form thread with Invoke; FormClosed releases everything in the reverse of Main_Load's
' order.
Imports System.IO
Imports System.Threading
Imports Microsoft.Office.Core
Imports Ppt = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Handles MyBase.Load and Me.Invoke show this is a Windows Forms form; its fields are shared by
''' three threads: the form thread, ConvertThread and StatusThread.
''' </summary>
Public Class Main

#Region "WWMediaMutex"

    ''' <summary>
    ''' Without a Global\ prefix the mutex name is scoped to the user's session, so a second copy
    ''' started in the same session finds it already held.
    ''' </summary>
    Private WWMediaMutexName As String = "PPTX2WWM"

    'WWMediaの多重起動を検査するためのデータ.
    Private WWMediaMutex As Mutex = Nothing

    ''' <summary>
    ''' WWMediaの多重起動を検査するためのデータを初期化します.
    ''' </summary>
    Private Function InitializeWWMediaMutex() As Boolean
        ' Creating the mutex with initiallyOwned False never blocks; WaitOne(0) then tries to take
        ' ownership without waiting and returns True only for the first holder, so a second
        ' instance gets False and Main_Load ends it.
        Try
            WWMediaMutex = New Mutex(False, WWMediaMutexName)
            Return WWMediaMutex.WaitOne(0, False)
        Catch ex As Exception
            ' These three are rethrown rather than treated as a failed check; any other exception,
            ' including the abandoned-mutex exception WaitOne raises when a previous holder ended
            ' without releasing, makes the method return False, the same as another instance
            ' running.
            If TypeOf ex Is StackOverflowException Then Throw
            If TypeOf ex Is OutOfMemoryException Then Throw
            If TypeOf ex Is ThreadAbortException Then Throw
            Return False
        End Try
    End Function

    ''' <summary>
    ''' WWMediaの多重起動を検査するためのデータを解放します.
    ''' </summary>
    Private Sub TerminateWWMediaMutex()
        If WWMediaMutex Is Nothing Then Return
        ' ReleaseMutex has to run on the thread that took ownership, which is the form thread in
        ' both Main_Load and FormClosed; On Error Resume Next keeps a release failure from
        ' stopping the rest of FormClosed.
        On Error Resume Next
        WWMediaMutex.ReleaseMutex()
        On Error GoTo 0
        ' The field is cleared even when the release failed, so a second call returns at the
        ' Nothing check.
        WWMediaMutex = Nothing
    End Sub

#End Region

#Region "PowerPointApplication"

    'PowerPointアプリケーション.
    Private PowerPointApplication As Ppt.Application

    'PowerPointアプリケーションのバージョン.
    Private PowerPointApplicationVersion As String

    ''' <summary>
    ''' PowerPointアプリケーションを初期化します.
    ''' </summary>
    Private Sub InitializePowerPointApplication()
        ' Clearing first means a failure inside the Try leaves both fields Nothing rather than
        ' holding a previous application.
        TerminatePowerPointApplication()
        Try
            ' CoreA holds the program's PowerPoint Application. A failure leaves
            ' PowerPointApplication Nothing, which Main_Load reports.
            PowerPointApplication = CoreA.Application
            ' Convert later compares this string with "14.0" and "15.0" to choose the conversion
            ' pipeline.
            PowerPointApplicationVersion = PowerPointApplication.Version
        Catch ex As Exception
            ' Clearing again in the handler undoes a half-finished step, for example an
            ' Application that was obtained but whose Version read then failed.
            TerminatePowerPointApplication()
            If TypeOf ex Is StackOverflowException Then Throw
            If TypeOf ex Is OutOfMemoryException Then Throw
            If TypeOf ex Is ThreadAbortException Then Throw
        End Try
    End Sub

    ''' <summary>
    ''' PowerPointアプリケーションを解放します.
    ''' </summary>
    Private Sub TerminatePowerPointApplication()
        ' Only the reference is dropped. The presentation belongs to the user, so PowerPoint
        ' stays open.
        PowerPointApplication = Nothing
        PowerPointApplicationVersion = Nothing
    End Sub

    Private Sub PowerPointApplication_AfterDragDropOnSlide(Sld As Ppt.Slide, X As Single, Y As Single)
    End Sub
    Private Sub PowerPointApplication_AfterNewPresentation(Pres As Ppt.Presentation)
    End Sub
    Private Sub PowerPointApplication_AfterPresentationOpen(Pres As Ppt.Presentation)
    End Sub
    Private Sub PowerPointApplication_AfterShapeSizeChange(Shp As Ppt.Shape)
    End Sub
    Private Sub PowerPointApplication_ColorSchemeChanged(SldRange As Ppt.SlideRange)
    End Sub
    Private Sub PowerPointApplication_NewPresentation(Pres As Ppt.Presentation)
    End Sub
    Private Sub PowerPointApplication_PresentationBeforeClose(Pres As Ppt.Presentation, ByRef Cancel As Boolean)
    End Sub
    Private Sub PowerPointApplication_PresentationBeforeSave(Pres As Ppt.Presentation, ByRef Cancel As Boolean)
    End Sub
    Private Sub PowerPointApplication_PresentationClose(Pres As Ppt.Presentation)
    End Sub
    Private Sub PowerPointApplication_PresentationCloseFinal(Pres As Ppt.Presentation)
    End Sub
    Private Sub PowerPointApplication_PresentationNewSlide(Sld As Ppt.Slide)
    End Sub
    Private Sub PowerPointApplication_PresentationOpen(Pres As Ppt.Presentation)
    End Sub
    Private Sub PowerPointApplication_PresentationPrint(Pres As Ppt.Presentation)
    End Sub
    Private Sub PowerPointApplication_PresentationSave(Pres As Ppt.Presentation)
    End Sub
    Private Sub PowerPointApplication_PresentationSync(Pres As Ppt.Presentation, SyncEventType As MsoSyncEventType)
    End Sub
    Private Sub PowerPointApplication_ProtectedViewWindowActivate(ProtViewWindow As Ppt.ProtectedViewWindow)
    End Sub
    Private Sub PowerPointApplication_ProtectedViewWindowBeforeClose(ProtViewWindow As Ppt.ProtectedViewWindow, ProtectedViewCloseReason As Ppt.PpProtectedViewCloseReason, ByRef Cancel As Boolean)
    End Sub
    Private Sub PowerPointApplication_ProtectedViewWindowBeforeEdit(ProtViewWindow As Ppt.ProtectedViewWindow, ByRef Cancel As Boolean)
    End Sub
    Private Sub PowerPointApplication_ProtectedViewWindowDeactivate(ProtViewWindow As Ppt.ProtectedViewWindow)
    End Sub
    Private Sub PowerPointApplication_ProtectedViewWindowOpen(ProtViewWindow As Ppt.ProtectedViewWindow)
    End Sub
    Private Sub PowerPointApplication_SlideSelectionChanged(SldRange As Ppt.SlideRange)
    End Sub
    Private Sub PowerPointApplication_SlideShowBegin(Wn As Ppt.SlideShowWindow)
    End Sub
    Private Sub PowerPointApplication_SlideShowEnd(Pres As Ppt.Presentation)
    End Sub
    Private Sub PowerPointApplication_SlideShowNextBuild(Wn As Ppt.SlideShowWindow)
    End Sub
    Private Sub PowerPointApplication_SlideShowNextClick(Wn As Ppt.SlideShowWindow, nEffect As Ppt.Effect)
    End Sub
    Private Sub PowerPointApplication_SlideShowNextSlide(Wn As Ppt.SlideShowWindow)
    End Sub
    Private Sub PowerPointApplication_SlideShowOnNext(Wn As Ppt.SlideShowWindow)
    End Sub
    Private Sub PowerPointApplication_SlideShowOnPrevious(Wn As Ppt.SlideShowWindow)
    End Sub
    Private Sub PowerPointApplication_WindowActivate(Pres As Ppt.Presentation, Wn As Ppt.DocumentWindow)
    End Sub
    Private Sub PowerPointApplication_WindowBeforeDoubleClick(Sel As Ppt.Selection, ByRef Cancel As Boolean)
    End Sub
    Private Sub PowerPointApplication_WindowBeforeRightClick(Sel As Ppt.Selection, ByRef Cancel As Boolean)
    End Sub
    Private Sub PowerPointApplication_WindowDeactivate(Pres As Ppt.Presentation, Wn As Ppt.DocumentWindow)
    End Sub
    Private Sub PowerPointApplication_WindowSelectionChange(Sel As Ppt.Selection)
    End Sub

#End Region

#Region "ActivePresentation"

    'アクティブなプレゼンテーション.
    Private ActivePresentation As Ppt.Presentation

    ''' <summary>
    ''' Parts of the presentation's FullName, filled together by InitializeActivePresentation and
    ''' cleared together by TerminateActivePresentation.
    ''' </summary>
    Private ActivePresentationFilePath As String
    Private ActivePresentationDirectoryPath As String
    Private ActivePresentationFileName As String
    Private ActivePresentationFileNameWithoutExtension As String
    Private ActivePresentationExtension As String

    ''' <summary>
    ''' アクティブなプレゼンテーションを初期化します.
    ''' </summary>
    Private Sub InitializeActivePresentation()
        ' Resetting first means a failure leaves every path field Nothing, which Main_Load detects
        ' through ActivePresentation.
        TerminateActivePresentation()
        Try
            ' Reading ActivePresentation throws when PowerPoint has no presentation open, which
            ' lands in the Catch below and leaves the fields empty.
            ActivePresentation = PowerPointApplication.ActivePresentation
            ActivePresentationFilePath = ActivePresentation.FullName
            ' For a FullName of C:\docs\talk.pptx the fields become C:\docs, talk.pptx, talk and
            ' .pptx; Main_Load checks the extension, and the full path feeds both the default
            ' output path and the conversion.
            ActivePresentationDirectoryPath = Path.GetDirectoryName(ActivePresentationFilePath)
            ActivePresentationFileName = Path.GetFileName(ActivePresentationFilePath)
            ActivePresentationFileNameWithoutExtension = Path.GetFileNameWithoutExtension(ActivePresentationFilePath)
            ActivePresentationExtension = Path.GetExtension(ActivePresentationFilePath)
        Catch ex As Exception
            TerminateActivePresentation()
            If TypeOf ex Is StackOverflowException Then Throw
            If TypeOf ex Is OutOfMemoryException Then Throw
            If TypeOf ex Is ThreadAbortException Then Throw
        End Try
    End Sub

    ''' <summary>
    ''' アクティブなプレゼンテーションを解放します.
    ''' </summary>
    Private Sub TerminateActivePresentation()
        ' Returns early when nothing was acquired, so a second call, or one made before
        ' initialization, does nothing; only references are dropped and the presentation stays
        ' open in PowerPoint.
        If ActivePresentation Is Nothing Then Return
        On Error Resume Next
        On Error GoTo 0
        ActivePresentation = Nothing
        ActivePresentationFilePath = Nothing
        ActivePresentationDirectoryPath = Nothing
        ActivePresentationFileName = Nothing
        ActivePresentationFileNameWithoutExtension = Nothing
        ActivePresentationExtension = Nothing
    End Sub

#End Region

#Region "Application"

    ''' <summary>
    ''' メイン処理スレッドの状況を表す文字列のフォーマット.
    ''' </summary>
    Private StatusLabelTextFormat As String

    ''' <summary>
    ''' メイン処理スレッドの状況を表す値です.
    ''' </summary>
    Private StatusValue As Integer

    ''' <summary>
    ''' メイン処理スレッドの状況を表す文字列のフォーマットを設定します.
    ''' </summary>
    Private Sub SetStatusLabelTextFormat(value As String)
        ' The format must contain a {0} placeholder; UpdateStatus fills it with StatusValue, so
        ' "... ({0}%)" with 25 shows "... (25%)".
        StatusLabelTextFormat = value
    End Sub

    ''' <summary>
    ''' メイン処理スレッドの状況を表す値を設定します.
    ''' </summary>
    Private Sub SetStatusValue(value As Integer)
        ' Both the conversion thread and the status animator write this value; UpdateStatus reads
        ' whichever value was written last.
        StatusValue = value
    End Sub

    ''' <summary>
    ''' メイン処理スレッドの状況を更新します.
    ''' </summary>
    Private Sub UpdateStatus()
        ' Invoke blocks the calling background thread until the form thread has run the update, so
        ' the caller continues only after the label and bar have changed.
        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf UpdateStatus))
            Return
        End If
        ' The progress bar throws for a value outside its Minimum..Maximum range; every value this
        ' class passes lies between 0 and 100. Update paints each control immediately instead of
        ' waiting for the next paint message.
        StatusLabel.Text = String.Format(StatusLabelTextFormat, StatusValue)
        StatusLabel.Update()
        StatusProgressBar.Value = StatusValue
        StatusProgressBar.Update()
    End Sub


    ''' <summary>
    ''' メイン処理スレッドの状況を更新します.
    ''' </summary>
    Private Sub UpdateStatusValue(value As Integer)
        ' Sets and redraws in one step; used where the value must jump, such as 0 at the start of
        ' a stage or 100 once its output is written.
        SetStatusValue(value)
        UpdateStatus()
    End Sub

    ''' <summary>
    ''' メイン処理スレッドの状況を徐々に更新するスレッドです.
    ''' </summary>
    Private StatusThread As Thread

    ''' <summary>
    ''' Parameters of the current animation, written by StartUpdateStatusValue only after the
    ''' previous animator has stopped, and read by StatusThreadRoutine.
    ''' </summary>
    Private StatusX0 As Integer
    Private StatusX1 As Integer
    Private StatusTL As Double
    Private StatusXL As Integer
    Private StatusXd As Double
    Private StatusTd As Double

    ''' <summary>
    ''' メイン処理スレッドの状況を徐々に更新します.
    ''' </summary>
    Private Sub StartUpdateStatusValue(beginValue As Integer, endValue As Integer, duration As Double)
        ' Stopping the previous animator first means only one thread reads the StatusX and StatusT
        ' fields, which are overwritten just below.
        AbortUpdateStatusValue()
        StatusX0 = beginValue
        StatusX1 = endValue
        StatusTL = duration
        ' Example (10, 40, 33): StatusXL = 30, StatusXd = 30 / 33 ≈ 0.909 added per step and
        ' StatusTd = 33 / 30 = 1.1 seconds slept per step. Every call in this class uses a
        ' span-to-duration ratio of 10 to 11, so the bar always advances about 0.91 percent every
        ' 1.1 seconds.
        StatusXL = StatusX1 - StatusX0
        StatusXd = StatusXL / StatusTL
        StatusTd = StatusTL / StatusXL
        StatusThread = New Thread(AddressOf StatusThreadRoutine)
        ' A background thread does not keep the process alive if the form closes while the
        ' animation is still running.
        StatusThread.IsBackground = True
        StatusThread.Priority = ThreadPriority.Highest
        StatusThread.Start()
    End Sub

    ''' <summary>
    ''' メイン処理スレッドの状況を徐々に更新する処理を中止します.
    ''' </summary>
    Private Sub AbortUpdateStatusValue()
        ' Abort raises ThreadAbortException in StatusThreadRoutine, which resets it and returns;
        ' Join waits for that, so the old animator cannot write a late value over one set right
        ' after this call. On Error Resume Next swallows any failure from Abort or Join.
        If StatusThread Is Nothing Then Return
        On Error Resume Next
        If StatusThread.IsAlive Then
            StatusThread.Abort()
            StatusThread.Join()
        End If
        StatusThread = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' メイン処理スレッドの状況を徐々に更新する処理です.
    ''' </summary>
    Private Sub StatusThreadRoutine()
        Try
            ' x counts in Double so fractional steps accumulate; CInt rounds to nearest with ties
            ' to even, so a 0.909 step from 10 shows 10, 11, 12, 13, 14, 15, 15, 16. The loop
            ' stops once x reaches endValue, so it never sets a value past it and the caller sets
            ' the final value itself.
            Dim x = CDbl(StatusX0)
            While (x < StatusX1)
                SetStatusValue(CInt(x))
                UpdateStatus()
                x += StatusXd
                Thread.Sleep(CInt(StatusTd * 1000.0R))
            End While
        Catch ex As ThreadAbortException
            ' ResetAbort cancels the runtime's automatic re-raise at the end of this Catch, so an
            ' abort from AbortUpdateStatusValue makes the method return normally.
            Thread.ResetAbort()
        End Try
    End Sub

    ''' <summary>
    ''' Outcome of the last run: 0 while running, then 1 completed, 2 aborted, 4 failed;
    ''' ConvertLastException keeps the exception that ConvertThread_OnError displays.
    ''' </summary>
    Private ConvertLastCode As Integer
    Private ConvertLastException As Exception
    ''' <summary>
    ''' Set by StartConvertThread and cleared by ConvertThreadRoutine itself once Convert returns or
    ''' throws.
    ''' </summary>
    Private ConvertThread As Thread

    ''' <summary>
    ''' 変換処理スレッドを開始します.
    ''' </summary>
    Private Sub StartConvertThread()
        ' Resetting to 0 and Nothing before the start means the Select in ConvertThreadRoutine
        ' sees only this run's outcome.
        ConvertLastCode = 0
        ConvertLastException = Nothing
        ConvertThread = New Thread(AddressOf ConvertThreadRoutine)
        ConvertThread.IsBackground = True
        ConvertThread.Priority = ThreadPriority.Highest
        ConvertThread.Start()
    End Sub

    ''' <summary>
    ''' 変換処理スレッドを中止します.
    ''' </summary>
    Private Sub AbortConvertThread()
        ' Only requests the abort and does not Join, so FormClosed carries on while the conversion
        ' thread unwinds through its Catch and Finally blocks.
        If ConvertThread Is Nothing Then Return
        On Error Resume Next
        If ConvertThread.IsAlive Then
            ConvertThread.Abort()
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' 変換処理スレッドのメインルーチンです.
    ''' </summary>
    Private Sub ConvertThreadRoutine()
        Thread.Sleep(1000)
        Try
            ' Every blocking step of the pipeline runs on this thread, never on the form thread,
            ' which stays free to process the Invoke calls from the status updates.
            Convert()
            '変換の完了に成功.
            ConvertThread = Nothing
            ConvertLastCode = 1
            ConvertLastException = Nothing
        Catch ex As ThreadAbortException
            '変換の中止により変換に失敗.
            ConvertThread = Nothing
            ConvertLastCode = 2
            ConvertLastException = ex
            ' Without ResetAbort the runtime would raise the abort again at End Try, and the
            ' outcome message, HideStatus and UnlockControls below would never run.
            Thread.ResetAbort()
        Catch ex As Exception
            'エラーの発生により変換に失敗.
            ConvertThread = Nothing
            ' Any other exception from either pipeline ends the run here; files written so far
            ' stay in the run's temporary folder.
            ConvertLastCode = 4
            ConvertLastException = ex
        End Try
        ' A run that stopped early leaves its animator running; it is stopped before the status
        ' is hidden, so it writes nothing into the next run's display.
        AbortUpdateStatusValue()
        ' Each handler marshals itself to the form thread and shows a modal message box, so this
        ' thread waits until the user dismisses it.
        Select Case ConvertLastCode
            Case 1
                Call ConvertThread_OnComplete()
            Case 2
                Call ConvertThread_OnAbort()
            Case 4
                Call ConvertThread_OnError()
        End Select
        ' Keeps the final status text and bar on screen for one more second after the message box
        ' closes, then clears them and re-enables the controls.
        Thread.Sleep(1000)
        HideStatus()
        UnlockControls()
    End Sub

    ''' <summary>
    ''' Only the version strings "14.0" and "15.0" select a pipeline; any other version returns
    ''' without doing any work.
    ''' </summary>
    Private Sub Convert()
        Select Case PowerPointApplicationVersion
            Case "14.0"
                Convert_PPOL14()
            Case "15.0"
                Convert_PPOL15()
        End Select
    End Sub

    ''' <summary>
    ''' Heights 90, 180, ..., 990 and 160, 320, ..., 1600 give 21 values with no overlap, listed as
    ''' 1600, 1440, 1280, 1120, 990, 960, 900, and so on down; the presets 360, 540 and 720 are
    ''' multiples of 90 and so are present.
    ''' </summary>
    Private Sub InitializeVerticalResolutionDomainUpDown()
        Dim items = New List(Of Integer)
        For i = 1 To 11
            items.Add(i * 90)
        Next i
        For i = 1 To 10
            items.Add(i * 160)
        Next i
        items.Sort()
        ' DomainUpDown's up button moves to the previous item, so with the list in descending
        ' order, pressing up raises the value.
        items.Reverse()
        VerticalResolutionDomainUpDown.Items.Clear()
        VerticalResolutionDomainUpDown.Items.AddRange(items)
    End Sub

    Private Sub SetVerticalResolution(value As Integer)
        ' Fills the list if it is still empty, so a preset applied before Main_Load has filled it
        ' still finds its value.
        If VerticalResolutionDomainUpDown.Items.Count = 0 Then
            InitializeVerticalResolutionDomainUpDown()
        End If
        ' Items holds boxed Integers, so IndexOf matches by value; a value not in the list gives
        ' -1, which leaves no item selected.
        VerticalResolutionDomainUpDown.SelectedIndex = VerticalResolutionDomainUpDown.Items.IndexOf(value)
    End Sub

    Private Sub InitializeFrameRateDomainUpDown()
        Dim items = New List(Of Integer)
        ' Frame rates 10 through 30, 21 values, listed from 30 down.
        For i = 10 To 30
            items.Add(i)
        Next i
        items.Sort()
        items.Reverse()
        FrameRateDomainUpDown.Items.Clear()
        FrameRateDomainUpDown.Items.AddRange(items)
    End Sub

    Private Sub SetFrameRate(value As Integer)
        If FrameRateDomainUpDown.Items.Count = 0 Then
            InitializeFrameRateDomainUpDown()
        End If
        FrameRateDomainUpDown.SelectedIndex = FrameRateDomainUpDown.Items.IndexOf(value)
    End Sub

    Private Sub InitializeQualityDomainUpDown()
        Dim items = New List(Of Integer)
        ' Quality 1 through 100, listed from 100 down.
        For i = 1 To 100
            items.Add(i)
        Next i
        items.Sort()
        items.Reverse()
        QualityDomainUpDown.Items.Clear()
        QualityDomainUpDown.Items.AddRange(items)
    End Sub

    Private Sub SetQuality(value As Integer)
        If QualityDomainUpDown.Items.Count = 0 Then
            InitializeQualityDomainUpDown()
        End If
        QualityDomainUpDown.SelectedIndex = QualityDomainUpDown.Items.IndexOf(value)
    End Sub

    Private Sub LockControls()
        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf LockControls))
            Return
        End If
        ' A control inside a disabled group box also reports Enabled = False, which is what makes
        ' the preset radio handlers return early during a conversion; a disabled ConvertButton is
        ' also the flag FormClosing checks.
        SaveFilePathGroupBox.Enabled = False
        SettingsGroupBox.Enabled = False
        CustomSettingGroupBox.Enabled = False
        ConvertButton.Enabled = False
        CloseButton.Enabled = False
    End Sub

    Private Sub UnlockControls()
        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf UnlockControls))
            Return
        End If
        SaveFilePathGroupBox.Enabled = True
        SettingsGroupBox.Enabled = True
        ' The custom lists are enabled only while the Custom preset is selected; after any other
        ' preset they stay disabled.
        CustomSettingGroupBox.Enabled = CustomRadioButton.Checked
        ConvertButton.Enabled = True
        CloseButton.Enabled = True
    End Sub

    Private Sub ShowStatus()
        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf ShowStatus))
            Return
        End If
        ' Text and bar are reset to empty and 0 before they become visible, so a previous run's
        ' final state never appears at the start of a new run.
        StatusLabel.Text = ""
        StatusLabel.Visible = True
        StatusLabel.Update()
        StatusProgressBar.Value = 0
        StatusProgressBar.Visible = True
        StatusProgressBar.Update()
    End Sub

    Private Sub HideStatus()
        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf HideStatus))
            Return
        End If
        ' Hiding before clearing means the emptied label is never visible.
        StatusLabel.Visible = False
        StatusLabel.Text = ""
        StatusLabel.Update()
        StatusProgressBar.Visible = False
        StatusProgressBar.Value = 0
        StatusProgressBar.Update()
    End Sub

#End Region

#Region "Form"

    ''' <summary>
    ''' Snapshot of the dialog's settings, taken on the form thread in ConvertButton_Click, so the
    ''' conversion thread reads these fields and never touches the controls.
    ''' </summary>
    Private WwmSaveFilePath As String
    Private VertResolution As Integer
    Private FramePerSecond As Integer
    Private Quality As Integer
    Private TransitionDisabled As Boolean
    Private AudioEnabled As Boolean
    Private WithParapara As Boolean

    Private Sub Main_Load(sender As System.Object, e As EventArgs) Handles MyBase.Load

        '表題の初期化.
        Text = String.Format("{0} version {1}", "WW Media", My.Application.Info.Version.ToString())

        '多重起動の検査.
        If Not InitializeWWMediaMutex() Then
            ' Each failed check in this method calls End, which terminates the process at once
            ' without raising FormClosing or FormClosed.
            MessageBox.Show("他のWW Media変換ダイアログを閉じてから起動してください.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End
        End If

        'PowerPointの初期化.
        InitializePowerPointApplication()
        ' PowerPointApplication is Nothing only when InitializePowerPointApplication caught an
        ' exception.
        If PowerPointApplication Is Nothing Then
            MessageBox.Show("WW Mediaの初期化に失敗しました.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If

        'PowerPointアクティブなプレゼンテーションの取得.
        InitializeActivePresentation()
        If ActivePresentation Is Nothing Then
            MessageBox.Show("プレゼンテーションファイルを開いてください.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End
        End If

        ' A presentation without slides is rejected before any work starts.
        If ActivePresentation.Slides.Count = 0 Then
            MessageBox.Show("プレゼンテーションファイルにスライドが含まれていません.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End
        End If

        ' The comparison is case-insensitive, so TALK.PPTX passes, while a .pptm file or a
        ' never-saved presentation, whose FullName has no extension, falls to Case Else.
        Select Case ActivePresentationExtension.ToLower()
            Case ".pptx", ".ppt"
            Case Else
                MessageBox.Show("プレゼンテーションファイルを以下の形式で保存してください." + vbCrLf + vbCrLf + _
                    "・PowerPoint プレゼンテーション (*.pptx)" + vbCrLf + "・PowerPoint 97-2003 プレゼンテーション (*.ppt)", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End
        End Select

        ' Saved must be exactly msoTrue; the pipeline starts from the file at
        ' ActivePresentationFilePath on disk, and while there are pending edits the user is asked
        ' to save first.
        If ActivePresentation.Saved <> MsoTriState.msoTrue Then
            MessageBox.Show("プレゼンテーションファイルを保存してください.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End
        End If

        ' The default output sits beside the presentation: C:\docs\talk.pptx becomes
        ' C:\docs\talk.wwm.
        SaveFilePathTextBox.Text = Path.ChangeExtension(ActivePresentationFilePath, ".wwm")

        ' The three lists are filled before UnlockControls, so the preset handlers find their
        ' values as soon as the controls are enabled.
        InitializeVerticalResolutionDomainUpDown()
        InitializeFrameRateDomainUpDown()
        InitializeQualityDomainUpDown()

        ' Enables the controls for the first time; CustomSettingGroupBox follows
        ' CustomRadioButton's current state.
        UnlockControls()

    End Sub

    Private Sub SelectSaveFilePathButton_Click(sender As System.Object, e As EventArgs) Handles SelectSaveFilePathButton.Click

        ' The dialog opens on the current output path's folder and file name; if the user cancels,
        ' the text box keeps its old path.
        WwmSaveFileDialog.InitialDirectory = Path.GetDirectoryName(SaveFilePathTextBox.Text)
        WwmSaveFileDialog.FileName = Path.GetFileName(SaveFilePathTextBox.Text)

        Dim res = WwmSaveFileDialog.ShowDialog()
        If res <> DialogResult.OK Then Return

        SaveFilePathTextBox.Text = WwmSaveFileDialog.FileName

    End Sub

    Private Sub SizeRadioButton_CheckedChanged(sender As System.Object, e As EventArgs) Handles SizeRadioButton.CheckedChanged
        ' Enabled reads False while the settings group is locked, so presets are not applied
        ' during a conversion. This preset is 360 lines, 10 frames per second, quality 50.
        If SizeRadioButton.Enabled = False Then Return
        CustomSettingGroupBox.Enabled = False
        SetVerticalResolution(360)
        SetFrameRate(10)
        SetQuality(50)
    End Sub

    Private Sub NormalRadioButton_CheckedChanged(sender As System.Object, e As EventArgs) Handles NormalRadioButton.CheckedChanged
        ' Same guard as the other presets; this one is 540 lines, 20 frames per second, quality
        ' 50.
        If NormalRadioButton.Enabled = False Then Return
        CustomSettingGroupBox.Enabled = False
        SetVerticalResolution(540)
        SetFrameRate(20)
        SetQuality(50)
    End Sub

    Private Sub QualityRadioButton_CheckedChanged(sender As System.Object, e As EventArgs) Handles QualityRadioButton.CheckedChanged
        ' Same guard as the other presets; this one is 720 lines, 30 frames per second, quality
        ' 85.
        If QualityRadioButton.Enabled = False Then Return
        CustomSettingGroupBox.Enabled = False
        SetVerticalResolution(720)
        SetFrameRate(30)
        SetQuality(85)
    End Sub

    Private Sub CustomRadioButton_CheckedChanged(sender As System.Object, e As EventArgs) Handles CustomRadioButton.CheckedChanged
        ' Enables the three lists without changing them, so custom settings start from whatever
        ' preset was applied last.
        If CustomRadioButton.Enabled = False Then Return
        CustomSettingGroupBox.Enabled = True
    End Sub

    Private Sub ConvertButton_Click(sender As System.Object, e As EventArgs) Handles ConvertButton.Click

        ' Locking first disables ConvertButton, which FormClosing reads to refuse closing while
        ' this run is active.
        LockControls()
        ShowStatus()

        WwmSaveFilePath = SaveFilePathTextBox.Text
        ' With no item selected, SelectedItem is Nothing and CInt turns it into 0.
        VertResolution = CInt(VerticalResolutionDomainUpDown.SelectedItem)
        FramePerSecond = CInt(FrameRateDomainUpDown.SelectedItem)
        Quality = CInt(QualityDomainUpDown.SelectedItem)
        TransitionDisabled = TransitionDisabledCheckBox.Checked
        AudioEnabled = AudioEnabledCheckBox.Checked
        WithParapara = WithParaparaCheckBox.Checked

        ' The click handler returns at once; the thread reports back through the ConvertThread_On
        ' handlers and UnlockControls.
        StartConvertThread()

    End Sub

    Private Sub ConvertThread_OnComplete()
        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf ConvertThread_OnComplete))
            Return
        End If
        MessageBox.Show("変換が完了しました.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub ConvertThread_OnAbort()
        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf ConvertThread_OnAbort))
            Return
        End If
        MessageBox.Show("ユーザーの操作により変換を中断しました.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub ConvertThread_OnError()
        If Me.InvokeRequired Then
            Me.Invoke(New Action(AddressOf ConvertThread_OnError))
            Return
        End If
        ' ConvertThreadRoutine stores the exception before calling this handler, and the message
        ' shows its text, source and stack trace.
        MessageBox.Show("エラーの発生により変換を中断しました." + vbCrLf + vbCrLf + _
            ConvertLastException.Message + vbCrLf + vbCrLf + ConvertLastException.Source + vbCrLf + vbCrLf + ConvertLastException.StackTrace, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub CloseButton_Click(sender As System.Object, e As EventArgs) Handles CloseButton.Click
        Close()
    End Sub

    Private Sub Main_FormClosing(sender As System.Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' ConvertButton is disabled only between LockControls and UnlockControls, so neither
        ' CloseButton nor the title-bar close button can close the dialog while a run is in
        ' progress.
        If ConvertButton.Enabled = False Then
            e.Cancel = True
        End If
    End Sub

    Private Sub Main_FormClosed(sender As System.Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Reverse of Main_Load's order: stop the conversion, drop the presentation and application
        ' references, and release the mutex last so another dialog can start only after this one
        ' has let go.
        AbortConvertThread()
        TerminateActivePresentation()
        TerminatePowerPointApplication()
        TerminateWWMediaMutex()
    End Sub

#End Region

#Region "Convert"

    ''' <summary>
    ''' Microsoft PowerPoint Object Library version 14.0 を用いる変換処理の設定.
    ''' </summary>
    Class ConfigPPOL14

        ''' <summary>
        ''' 結果ファイルの通し再生時間における音声のサンプル数/秒.
        ''' </summary>
        Public Shared AudioSamplePerSecond As Integer = 44100

        ''' <summary>
        ''' 結果ファイルの通し再生時間における音声のチャンネル数.
        ''' </summary>
        Public Shared AudioChannels As Integer = 2

        ''' <summary>
        ''' マーカー効果の継続時間 [秒]
        ''' </summary>
        Public Shared MarkerEffectDuration As Single = 0.5F

        ''' <summary>
        ''' At 44100 samples per second a 0.2-second sound spans 8820 sample periods, and the two
        ''' amplitudes cover the whole Short range. The same duration is also passed to
        ''' ANALYZE_MARKER_SOUNDS, so changing it affects both the generated sound and the search
        ''' for it.
        ''' </summary>
        Public Shared MarkerSoundSamplePerSecond As Integer = 44100
        Public Shared MarkerSoundDuration As Single = 0.2F
        Public Shared MarkerSoundFrequency As Integer = 1225
        Public Shared MarkerSoundLowerAmplitude As Short = -32768
        Public Shared MarkerSoundUpperAmplitude As Short = 32767

        ''' <summary>
        ''' Passed unchanged to every CONVERT_PPTX_TO_VIDEO call in this pipeline, including the
        ''' second render made for the soundtrack.
        ''' </summary>
        Public Shared UseTimingsAndNarrations As Boolean = False
        Public Shared DefaultSlideDuration As Integer = 0
        Public Shared CheckInterval As Integer = 5000

        ''' <summary>
        ''' パラパラ形式ファイルのフレームレートです.
        ''' </summary>
        Public Shared ParaparaFrameRate As Integer = 5

    End Class

    ''' <summary>
    ''' Microsoft PowerPoint Object Library version 14.0 を用いた変換処理です.
    ''' </summary>
    Sub Convert_PPOL14()

        '一時ディレクトリのパスを取得する.
        Dim temporaryPath = Path.GetTempPath()

        'アプリケーションの名前を取得する.
        Dim AppName = My.Application.Info.AssemblyName

        '中間ファイルの作成先ディレクトリのパスを取得する.
        Dim workPath = CoreA.CombinePath(temporaryPath, AppName)

        '中間ファイルの作成先ディレクトリをクリーンアップする.
        CoreB.CLEANUP_TEMPORARY(workPath)

        '処理開始日時のタイムスタンプを取得する.
        Dim startDateTime = DateTime.Now

        '中間ファイルの作成先ディレクトリを取得する.
        Dim workPath2 = CoreA.CombinePath(workPath, String.Format("{0:yyyy-MM-dd-HH-mm-ss-fffffff}", startDateTime))

        '状態表示の更新を初期化する.
        SetStatusLabelTextFormat("WWM形式ファイルを作成しています ... ({0}%)")

        '状態の更新.
        UpdateStatusValue(0)

        '状態表示の徐々に更新を開始する.
        StartUpdateStatusValue(0, 10, 11)

        ' By this point the run has its own folder: workPath is the temp folder plus the assembly
        ' name, emptied by CLEANUP_TEMPORARY, and workPath2 adds a start timestamp with seven
        ' fraction digits. Stages write numbered subfolders in order: 0000 prepared copy, 0010
        ' marker sound, 0100 unpacked package, 0110 render and analysis, 0120 final file, and 0200
        ' to 0220 for the parapara file.
        Dim pptxPath_0000 As String

        ' GuideCollectionA comes from the marker effects added to the copy before any rendering;
        ' it is merged later with the marker times measured in the rendered audio.
        Dim GuideCollectionA As CoreB.GuideCollection
        Dim guidesPath_0000 As String

        '一時ディレクトリのパスを取得する.
        pptxPath_0000 = CoreA.CombinePath(workPath2, "0000\temp.pptx")

        '一時ディレクトリにプレゼンテーションを保存する.
        CoreB.SAVE_AS_PPTX(ActivePresentationFilePath, pptxPath_0000)

        'マーカーを含めた一時ディレクトリのプレゼンテーションを準備する.
        Dim tempPresentation As Ppt.Presentation = Nothing
        GuideCollectionA = Nothing
        ' The user's presentation is never edited, because every step below works on the copy at
        ' pptxPath_0000. The Finally closes the copy on success and on every exception, and the
        ' Catch only rethrows, so an abort still propagates after the copy is closed.
        Try
            '一時ディレクトリのプレゼンテーションファイルを開く.

            tempPresentation = CoreA.OpenPresentation( _
                pptxPath_0000, _
                MsoTriState.msoFalse, _
                MsoTriState.msoFalse, _
                MsoTriState.msoFalse _
            )

            '[非表示]の設定が有効なスライドを削除する.
            CoreB.DELETE_HIDDEN_SLIDE(tempPresentation)

            '対話型アニメーションシーケンス(番号0)を全て削除して[開始]が[クリック]以外の効果の[継続時間]を修正する.
            CoreB.DELETE_INTERACTIVE_SEQUENCES_EFFECT(tempPresentation)

            'WWM形式, MP4形式に変換できない効果を全て削除する.
            CoreB.DELETE_UNSUPPORTED_EFFECT(tempPresentation)

            'メディアに対する制御効果を全て削除する.
            CoreB.DELETE_MEDIA_CONTROL_EFFECT(tempPresentation)

            '[1]継続中の効果の[継続時間]を修正する.
            '[2]継続後も表示する動画の[表示しない]を[表示中]に変える.
            CoreB.FIX_EFFECT_DURATION(tempPresentation, 0, Single.MaxValue)

            'ビデオの再生位置に応じて画面切り替えタイミングが解決できない問題を回避する.
            CoreB.FIX_SLIDE_SHOW_TRANSITION(tempPresentation)

            '画面切り替えアニメーションの無効化が有効ならば, 全ての切り替えアニメーションを削除する.
            If TransitionDisabled Then CoreB.DELETE_SLIDE_SHOW_TRANSITION(tempPresentation)

            '[メディアを開始する]に[効果のオプション]</br>[メディア(ビデオ)]を複数設定する.
            GuideCollectionA = CoreB.CREATE_MARKER_EFFECT_PPOL14(tempPresentation, ConfigPPOL14.MarkerEffectDuration)

            '一時ディレクトリのプレゼンテーションファイルを保存する.
            tempPresentation.Save()

        Catch ex As Threading.ThreadAbortException
            Throw
        Finally
            CoreA.ClosePresentation(tempPresentation)
        End Try

        'GuideCollectionAを"0000\guides.txt"に保存する.
        guidesPath_0000 = CoreA.CombinePath(workPath2, "0000\guides.txt")
        ' Any exception in the Try has already left the method, so reaching this line means
        ' CREATE_MARKER_EFFECT_PPOL14 returned and GuideCollectionA is set.
        CoreA.WriteAllText(guidesPath_0000, GuideCollectionA.ToString(), False)

        'マーカー音を作成する.
        Dim markerSoundPath_0010 As String
        markerSoundPath_0010 = CoreA.CombinePath(workPath2, "0010\temp.wav")

        '[markerSoundPath]にマーカー音を保存する.
        CoreB.GENERATE_MARKER_SOUND( _
            markerSoundPath_0010,
            ConfigPPOL14.MarkerSoundSamplePerSecond, _
            ConfigPPOL14.MarkerSoundDuration, _
            ConfigPPOL14.MarkerSoundFrequency, _
            ConfigPPOL14.MarkerSoundLowerAmplitude, _
            ConfigPPOL14.MarkerSoundUpperAmplitude _
        )

        'UnpackedPptxを"0100"に作成する.
        Dim UnpackedPptxPath_0100 As String
        ' The package is edited as files: unpacked from the 0000 copy, images rewritten and marker
        ' sounds inserted, then packed to 0110. The 0000 copy itself never receives the inserted
        ' sounds, which the audio branch below relies on.
        UnpackedPptxPath_0100 = CoreA.CombinePath(workPath2, "0100")

        'PowerPointファイルを"0100"に解凍する.
        CoreB.UNPACK_PPTX(pptxPath_0000, UnpackedPptxPath_0100)

        '仮の GIF, BMP, EMF 画像を PNG 形式に修正する.
        CoreB.MODIFY_MEDIA_IMAGES(UnpackedPptxPath_0100)

        'マーカー音を挿入する.
        CoreB.DOPE_MARKER_SOUNDS(UnpackedPptxPath_0100, markerSoundPath_0010)

        'UnpackedPptxを"0110\temp.pptx"に圧縮する.
        Dim pptxPath_0110 As String
        pptxPath_0110 = CoreA.CombinePath(workPath2, "0110\temp.pptx")
        CoreB.PACK_PPTX(UnpackedPptxPath_0100, pptxPath_0110)

        '状態表示の徐々に更新を開始する.
        StartUpdateStatusValue(10, 40, 33)


        'tempPptxからtempVideoを作成する.
        Dim videoPath_0110 As String
        videoPath_0110 = CoreA.CombinePath(workPath2, "0110\temp.wmv")

        ' Renders the marker-doped 0110 copy at the dialog's height, frame rate and quality; its
        ' audio carries the marker sounds and is used for timing, not as the soundtrack of the
        ' output.
        CoreB.CONVERT_PPTX_TO_VIDEO(
            pptxPath_0110,
            videoPath_0110,
            ConfigPPOL14.UseTimingsAndNarrations,
            ConfigPPOL14.DefaultSlideDuration,
            VertResolution,
            FramePerSecond,
            Quality,
            ConfigPPOL14.CheckInterval
        )

        '状態表示の徐々に更新を開始する.
        StartUpdateStatusValue(40, 60, 22)

        'Mp4Videoを作成する.
        Dim mp4Path_0110 As String
        mp4Path_0110 = CoreA.CombinePath(workPath2, "0110\temp.mp4")
        ' This pipeline renders WMV, so a separate step converts it to MP4 with 44100 Hz
        ' two-channel audio; Convert_PPOL15 renders MP4 directly and has no such step.
        CoreB.CONVERT_WMV_TO_MP4(videoPath_0110, mp4Path_0110, FramePerSecond, ConfigPPOL14.AudioSamplePerSecond, ConfigPPOL14.AudioChannels)

        '状態表示の徐々に更新を開始する.
        StartUpdateStatusValue(60, 90, 33)

        '[mp4Path]を解析する.
        'マーカー音を取得する.

        'tempAudioを"0110\temp.wav"に作成する.
        Dim audioPath_0110 As String
        audioPath_0110 = CoreA.CombinePath(workPath2, "0110\temp.wav")

        'mp4Pathから音声を抜き出して[audioPath]にwaveファイルとして出力する.
        CoreB.CONVERT_MP4_TO_WAV(mp4Path_0110, audioPath_0110, ConfigPPOL14.AudioSamplePerSecond, ConfigPPOL14.AudioChannels)

        Dim TimeSpansMarkerSoundCollection As CoreB.TimeSpanCollection
        ' Searches the extracted audio for the marker sounds, using the same duration the
        ' generator was given.
        TimeSpansMarkerSoundCollection = CoreB.ANALYZE_MARKER_SOUNDS(audioPath_0110, ConfigPPOL14.MarkerSoundDuration)

        'TimeSpanSoundCollectionを"0110\timespans_audio.txt"に保存する.
        Dim timespansPath As String
        timespansPath = CoreA.CombinePath(workPath2, "0110\timespans_audio.txt")
        CoreA.WriteAllText(timespansPath, TimeSpansMarkerSoundCollection.ToString(), False)

        'audioPathの継続時間.
        Dim audioDuration As Single
        audioDuration = CoreB.GET_DURATION(audioPath_0110)

        'mp4Pathの継続時間.
        Dim videoDuration_0110 As Single
        videoDuration_0110 = CoreB.GET_DURATION(mp4Path_0110)

        Dim TimeSpansMp4Collection As CoreB.TimeSpanCollection
        ' SCALE_TIMESPANS maps the audio-based times onto the MP4's duration, but here the scaled
        ' result is only written to timespans_video.txt.
        TimeSpansMp4Collection = CoreB.SCALE_TIMESPANS(TimeSpansMarkerSoundCollection, audioDuration, videoDuration_0110)

        'TimeSpanMp4Collectionを"0110\timespans_video.txt"に保存する.
        timespansPath = CoreA.CombinePath(workPath2, "0110\timespans_video.txt")
        CoreA.WriteAllText(timespansPath, TimeSpansMp4Collection.ToString(), False)

        Dim TimeSpansCollection As CoreB.TimeSpanCollection
        ' In this pipeline the unscaled audio times drive guide merging, key frames and frame
        ' extraction; Convert_PPOL15 uses the scaled times instead.
        TimeSpansCollection = TimeSpansMarkerSoundCollection

        'guidesを"0110\guides.txt"に保存する.
        Dim GuideCollectionB As CoreB.GuideCollection
        ' Combines the guides from the marker effects with the measured times; every later guide
        ' file of this run derives from GuideCollectionB.
        GuideCollectionB = CoreB.MERGE_GUIDES(GuideCollectionA, TimeSpansCollection)

        Dim doramichanPath_0110, guidesPath_0110, nero1Path_0110, nero2Path_0110, quicktimePath_0110 As String
        guidesPath_0110 = CoreA.CombinePath(workPath2, "0110\guides.txt")
        nero1Path_0110 = CoreA.CombinePath(workPath2, "0110\guides_nero1.txt")
        nero2Path_0110 = CoreA.CombinePath(workPath2, "0110\guides_nero2.txt")
        quicktimePath_0110 = CoreA.CombinePath(workPath2, "0110\guides_quicktime.txt")
        doramichanPath_0110 = CoreA.CombinePath(workPath2, "0110\guides_doramichan.txt")
        ' The same guides are written in five text forms, and the doramichan file is the one
        ' passed later to ADD_DORAMICHAN.
        CoreA.WriteAllText(guidesPath_0110, GuideCollectionB.ToString(), False)
        CoreA.WriteAllText(nero1Path_0110, GuideCollectionB.ToNero1(), False)
        CoreA.WriteAllText(nero2Path_0110, GuideCollectionB.ToNero2(), False)
        CoreA.WriteAllText(quicktimePath_0110, GuideCollectionB.ToQuicktime(), False)
        CoreA.WriteAllText(doramichanPath_0110, GuideCollectionB.ToDoramichan(), False)

        'mp4Pathにchapterを書き込む.
        Dim OldGuideCollectionA As CoreB.OldGuideCollection
        ' TO_OLD_GUIDES converts to the older collection type; its nero2 and quicktime renderings
        ' feed the two chapter calls, and its doramichan rendering feeds ADD_DORAMICHAN_OLD.
        OldGuideCollectionA = CoreB.TO_OLD_GUIDES(GuideCollectionB)

        Dim guidesOldPath, nero1OldPath, nero2OldPath, quicktimeOldPath, doramichanOldPath As String
        guidesOldPath = CoreA.CombinePath(workPath2, "0110\old_guides.txt")
        nero1OldPath = CoreA.CombinePath(workPath2, "0110\old_guides_nero1.txt")
        nero2OldPath = CoreA.CombinePath(workPath2, "0110\old_guides_nero2.txt")
        quicktimeOldPath = CoreA.CombinePath(workPath2, "0110\old_guides_quicktime.txt")
        doramichanOldPath = CoreA.CombinePath(workPath2, "0110\old_guides_doramichan.txt")


        CoreA.WriteAllText(guidesOldPath, OldGuideCollectionA.ToString(), False)
        CoreA.WriteAllText(nero1OldPath, OldGuideCollectionA.ToNero1(), False)
        CoreA.WriteAllText(nero2OldPath, OldGuideCollectionA.ToNero2(), False)
        CoreA.WriteAllText(quicktimeOldPath, OldGuideCollectionA.ToQuicktime(), False)
        CoreA.WriteAllText(doramichanOldPath, OldGuideCollectionA.ToDoramichan(), False)

        'Mp4のvideoを抽出する.
        Dim mp4Path_video_0110 As String
        mp4Path_video_0110 = CoreA.CombinePath(workPath2, "0110\temp_video.mp4")
        ' Keeps only the video stream of the marker render, so the marker sounds are not part of
        ' what the final file plays.
        CoreB.EXTRACT_MP4_VIDEO(mp4Path_0110, mp4Path_video_0110)

        '音声を取得する場合.
        Dim mp4Path_audio As String, mp4Path_combine_0110 As String
        ' With audio enabled, the 0000 copy, which has the marker effects but not the inserted
        ' marker sounds, is rendered a second time only for its soundtrack, which is joined to the
        ' marker render's video. Without audio, or when that render has no audio stream, the final
        ' file is video only.
        If AudioEnabled Then

            'tempVideoとtempAudioを結合してtempCombineを作成する.

            '一時ディレクトリのプレゼンテーションからビデオを作る.

            Dim videoPath_0000 = CoreA.CombinePath(workPath2, "0000\temp.wmv")
            CoreB.CONVERT_PPTX_TO_VIDEO(
                pptxPath_0000,
                videoPath_0000,
                ConfigPPOL14.UseTimingsAndNarrations,
                ConfigPPOL14.DefaultSlideDuration,
                VertResolution,
                FramePerSecond,
                Quality,
                ConfigPPOL14.CheckInterval
            )

            '一時ディレクトリのビデオをMp4に変換する.
            Dim mp4Path_0000 = CoreA.CombinePath(workPath2, "0000\temp.mp4")

            CoreB.CONVERT_WMV_TO_MP4(
                videoPath_0000,
                mp4Path_0000,
                FramePerSecond,
                ConfigPPOL14.AudioSamplePerSecond,
                ConfigPPOL14.AudioChannels
            )

            ' A presentation without any sound makes this False, and the video-only stream is
            ' used.
            If CoreB.CONTAINS_MP4_AUDIO(mp4Path_0000) Then

                'Mp4のaudioを抜き出す.
                mp4Path_audio = CoreA.CombinePath(workPath2, "0110\temp_audio.mp4")
                CoreB.EXTRACT_MP4_AUDIO(mp4Path_0000, mp4Path_audio)

                'mp4Path_video_0110 と mp4Path_audio を結合する.
                mp4Path_combine_0110 = CoreA.CombinePath(workPath2, "0110\temp_combine.mp4")
                CoreB.COMBINE_MP4_VIDEO_AND_MP4_AUDIO(mp4Path_video_0110, mp4Path_audio, mp4Path_combine_0110)

                'mp4Path_combine_0110をtempVideoに使用する.
                mp4Path_0110 = mp4Path_combine_0110

            Else
                ' From here mp4Path_0110 names the file to finish, no longer the raw render.
                mp4Path_0110 = mp4Path_video_0110

            End If

        Else
            mp4Path_0110 = mp4Path_video_0110

        End If


        '状態表示の徐々に更新を開始する.
        StartUpdateStatusValue(90, 100, 11)

        'tempVideoコピーをmp4Path_0120に作成する.
        Dim mp4Path_0120 As String
        mp4Path_0120 = CoreA.CombinePath(workPath2, "0120\temp.mp4")
        ' Writes a copy into 0120 with key frames placed from the same time spans used for the
        ' guides; each later call takes the 0120 path and acts on it in turn, with SCRAMBLE_MP4
        ' last.
        CoreB.FORCE_KEY_FRAMES(mp4Path_0110,
                         mp4Path_0120,
                         TimeSpansCollection,
                         FramePerSecond,
                         ConfigPPOL14.AudioSamplePerSecond,
                         ConfigPPOL14.AudioChannels)
        CoreB.ADD_CHAPTER_USING_MP4CHAPS(mp4Path_0120, nero2OldPath)
        CoreB.ADD_CHAPTER_USING_MP4BOX(mp4Path_0120, quicktimeOldPath)
        CoreB.ADD_DORAMICHAN(mp4Path_0120, doramichanPath_0110)
        CoreB.ADD_DORAMICHAN_OLD(mp4Path_0120, doramichanOldPath)
        CoreB.SCRAMBLE_MP4(mp4Path_0120)

        '状態表示の徐々に更新を中止する.
        AbortUpdateStatusValue()

        '状態の更新.
        UpdateStatusValue(100)

        'WwmSaveFilePathを削除する.
        CoreA.DeleteFileIfExists(WwmSaveFilePath)

        'tempVideoをWwmSaveFilePathにコピーする.
        CoreA.CopyFile(mp4Path_0120, WwmSaveFilePath)

        '状態表示の徐々に更新を中止する.
        AbortUpdateStatusValue()

        '状態表示の更新を変更する.
        SetStatusLabelTextFormat("WWM形式ファイルの作成が完了しました ... ({0}%)")

        '状態の更新.
        UpdateStatus()

        ' The parapara file is built from the video-only marker render, and its progress display
        ' runs again from 0.
        If WithParapara Then

            Dim paraparaFilePath As String
            ' Named after the output in the same folder: C:\docs\talk.wwm gives
            ' C:\docs\talk(parapara).wwm.
            paraparaFilePath = _
                Path.GetDirectoryName(WwmSaveFilePath) + "\" + _
                Path.GetFileNameWithoutExtension(WwmSaveFilePath) + "(parapara)" + _
                Path.GetExtension(WwmSaveFilePath)

            SetStatusLabelTextFormat("パラパラ形式ファイルを作成しています ... ({0}%)")

            '状態の更新.
            UpdateStatusValue(0)

            '状態表示の徐々に更新を開始する.
            StartUpdateStatusValue(0, 80, 88)

            Dim temporaryDirectory_0200 As String
            temporaryDirectory_0200 = CoreA.CombinePath(workPath2, "0200")
            ' Frames are extracted into 0200 from the video-only render at the given time spans;
            ' COMBINE_PNG then builds a clip from them with ParaparaFrameRate, 5, passed for both
            ' of its rate arguments.
            CoreB.EXTRACT_PNG(mp4Path_video_0110, TimeSpansCollection, temporaryDirectory_0200)

            '状態表示の徐々に更新を開始する.
            StartUpdateStatusValue(80, 90, 11)

            Dim paraparaPath_0210 As String
            paraparaPath_0210 = CoreA.CombinePath(workPath2, "0210\temp.mp4")
            CoreB.COMBINE_PNG(temporaryDirectory_0200, paraparaPath_0210, ConfigPPOL14.ParaparaFrameRate, ConfigPPOL14.ParaparaFrameRate)

            'GuideCollectionBをGuideCollectionCに変換する.
            Dim GuideCollectionC As CoreB.GuideCollection
            ' The guides are recomputed for the clip's frame rate, and the key-frame spans for the
            ' clip are derived from those guides, not from the audio analysis.
            GuideCollectionC = CoreB.TO_PARAPARA_GUIDES(GuideCollectionB, ConfigPPOL14.ParaparaFrameRate)
            Dim guidesPath_0210, nero1Path_0210, nero2Path_0210, quicktimePath_0210, doramichanPath_0210 As String
            guidesPath_0210 = CoreA.CombinePath(workPath2, "0210\guides.txt")
            nero1Path_0210 = CoreA.CombinePath(workPath2, "0210\guides_nero1.txt")
            nero2Path_0210 = CoreA.CombinePath(workPath2, "0210\guides_nero2.txt")
            quicktimePath_0210 = CoreA.CombinePath(workPath2, "0210\guides_quicktime.txt")
            doramichanPath_0210 = CoreA.CombinePath(workPath2, "0210\guides_doramichan.txt")

            'paraparaGuidesPathにGuideCollectionCを書き込む.
            CoreA.WriteAllText(guidesPath_0210, GuideCollectionC.ToString(), False)
            CoreA.WriteAllText(nero1Path_0210, GuideCollectionC.ToNero1(), False)
            CoreA.WriteAllText(nero2Path_0210, GuideCollectionC.ToNero2(), False)
            CoreA.WriteAllText(quicktimePath_0210, GuideCollectionC.ToQuicktime(), False)
            CoreA.WriteAllText(doramichanPath_0210, GuideCollectionC.ToDoramichan(), False)

            'GuideCollectionCからOldGuideCollectionBを作成する.
            Dim OldGuideCollectionB As CoreB.OldGuideCollection
            OldGuideCollectionB = CoreB.TO_OLD_GUIDES(GuideCollectionC)
            Dim guidesOldPath_0210, nero1OldPath_0210, nero2OldPath_0210, quicktimeOldPath_0210, doramichanOldPath_0210 As String
            guidesOldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides.txt")
            nero1OldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides_nero1.txt")
            nero2OldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides_nero2.txt")
            quicktimeOldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides_quicktime.txt")
            doramichanOldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides_doramichan.txt")

            'OldGuideCollectionBを書き込む.
            CoreA.WriteAllText(guidesOldPath_0210, OldGuideCollectionB.ToString(), False)
            CoreA.WriteAllText(nero1OldPath_0210, OldGuideCollectionB.ToNero1(), False)
            CoreA.WriteAllText(nero2OldPath_0210, OldGuideCollectionB.ToNero2(), False)
            CoreA.WriteAllText(quicktimeOldPath_0210, OldGuideCollectionB.ToQuicktime(), False)
            CoreA.WriteAllText(doramichanOldPath_0210, OldGuideCollectionB.ToDoramichan(), False)

            'GuideCollectionCからTimeSpanCollectionBを作成する.
            Dim tempTimeSpansCollectionB As CoreB.TimeSpanCollection
            Dim timeSpansPath_0210 As String

            tempTimeSpansCollectionB = CoreB.TO_TIMESPANS(GuideCollectionC)
            timeSpansPath_0210 = CoreA.CombinePath(workPath2, "0210\timespans.txt")
            CoreA.WriteAllText(timeSpansPath_0210, tempTimeSpansCollectionB.ToString(), False)

            '状態表示の徐々に更新を開始する.
            StartUpdateStatusValue(90, 100, 11)

            Dim mp4Path_0220 As String
            mp4Path_0220 = CoreA.CombinePath(workPath2, "0220\temp.mp4")
            ' Same finishing sequence as the main file, applied to 0220 with the parapara frame
            ' rate instead of the dialog's.
            CoreB.FORCE_KEY_FRAMES(paraparaPath_0210,
                             mp4Path_0220,
                             tempTimeSpansCollectionB,
                             ConfigPPOL14.ParaparaFrameRate,
                             ConfigPPOL14.AudioSamplePerSecond,
                             ConfigPPOL14.AudioChannels)
            CoreB.ADD_CHAPTER_USING_MP4CHAPS(mp4Path_0220, nero2OldPath_0210)
            CoreB.ADD_CHAPTER_USING_MP4BOX(mp4Path_0220, quicktimeOldPath_0210)
            CoreB.ADD_DORAMICHAN(mp4Path_0220, doramichanPath_0210)
            CoreB.ADD_DORAMICHAN_OLD(mp4Path_0220, doramichanOldPath_0210)
            CoreB.SCRAMBLE_MP4(mp4Path_0220)

            '状態表示の徐々に更新を中止する.
            AbortUpdateStatusValue()

            '状態の更新.
            UpdateStatusValue(100)

            'paraparaFilePathを削除する.
            CoreA.DeleteFileIfExists(paraparaFilePath)

            'mp4Path_0220をparaparaFilePathにコピーする.
            CoreA.CopyFile(mp4Path_0220, paraparaFilePath)

            '状態表示の徐々に更新を中止する.
            AbortUpdateStatusValue()

            SetStatusLabelTextFormat("パラパラ形式ファイルの作成が完了しました ... ({0}%)")

            '状態の更新.
            UpdateStatus()

        End If

        ' Final label after both the main file and the optional parapara file; the value stays at
        ' 100 while ConvertThreadRoutine shows the completion message.
        SetStatusLabelTextFormat("完了しました ... ({0}%)")

        '状態の更新.
        UpdateStatusValue(100)

    End Sub

    ''' <summary>
    ''' Microsoft PowerPoint Object Library version 15.0 を用いた変換処理の設定.
    ''' </summary>
    Class ConfigPPOL15

        ''' <summary>
        ''' 結果ファイルの通し再生時間における音声のサンプル数/秒.
        ''' </summary>
        Public Shared AudioSamplePerSecond As Integer = 44100

        ''' <summary>
        ''' 結果ファイルの通し再生時間における音声のチャンネル数.
        ''' </summary>
        Public Shared AudioChannels As Integer = 2

        ''' <summary>
        ''' マーカー効果の継続時間 [秒]
        ''' </summary>
        Public Shared MarkerEffectDuration As Single = 1

        ''' <summary>
        ''' Identical to ConfigPPOL14 except MarkerEffectDuration, which is 1 second here against
        ''' 0.5 there.
        ''' </summary>
        Public Shared MarkerSoundSamplePerSecond As Integer = 44100
        Public Shared MarkerSoundDuration As Single = 0.2F
        Public Shared MarkerSoundFrequency As Integer = 1225
        Public Shared MarkerSoundLowerAmplitude As Short = -32768
        Public Shared MarkerSoundUpperAmplitude As Short = 32767

        Public Shared UseTimingsAndNarrations As Boolean = False
        Public Shared DefaultSlideDuration As Integer = 0
        Public Shared CheckInterval As Integer = 5000

        ''' <summary>
        ''' パラパラ形式ファイルのフレームレートです.
        ''' </summary>
        Public Shared ParaparaFrameRate As Integer = 5

    End Class


    ''' <summary>
    ''' Microsoft PowerPoint Object Library version 15.0 を用いた変換処理です.
    ''' </summary>
    Sub Convert_PPOL15()

        '一時ディレクトリのパスを取得する.
        Dim temporaryPath = Path.GetTempPath()

        'アプリケーションの名前を取得する.
        Dim AppName = My.Application.Info.AssemblyName

        '中間ファイルの作成先ディレクトリのパスを取得する.
        Dim workPath = CoreA.CombinePath(temporaryPath, AppName)

        '中間ファイルの作成先ディレクトリをクリーンアップする.
        CoreB.CLEANUP_TEMPORARY(workPath)

        '処理開始日時のタイムスタンプを取得する.
        Dim startDateTime = DateTime.Now

        '中間ファイルの作成先ディレクトリを取得する.
        Dim workPath2 = CoreA.CombinePath(workPath, String.Format("{0:yyyy-MM-dd-HH-mm-ss-fffffff}", startDateTime))

        '状態表示の更新を初期化する.
        SetStatusLabelTextFormat("WWM形式ファイルを作成しています ... ({0}%)")

        '状態の更新.
        UpdateStatusValue(0)

        '状態表示の徐々に更新を開始する.

        StartUpdateStatusValue(0, 10, 11)

        ' Same working folder, staging layout and preparation as Convert_PPOL14. This pipeline
        ' renders MP4 directly, adds markers with CREATE_MARKER_EFFECT_PPOL15, times everything
        ' with the scaled spans, and gives the render 10 to 60 on the progress bar.
        Dim pptxPath_0000 As String

        Dim GuideCollectionA As CoreB.GuideCollection
        Dim guidesPath_0000 As String

        '一時ディレクトリのパスを取得する.
        pptxPath_0000 = CoreA.CombinePath(workPath2, "0000\temp.pptx")
        '一時ディレクトリにプレゼンテーションを保存する.
        CoreB.SAVE_AS_PPTX(ActivePresentationFilePath, pptxPath_0000)

        Dim tempPresentation As Ppt.Presentation = Nothing

        'マーカーを含めた一時ディレクトリのプレゼンテーションを準備する.
        GuideCollectionA = Nothing
        ' As in Convert_PPOL14, the Finally closes the copy whatever happens, and an abort is
        ' rethrown after that.
        Try
            '一時ディレクトリのプレゼンテーションファイルを開く.
            tempPresentation = CoreA.OpenPresentation( _
                pptxPath_0000, _
                MsoTriState.msoFalse, _
                MsoTriState.msoFalse, _
                MsoTriState.msoFalse _
            )

            '[非表示]の設定が有効なスライドを削除する.
            CoreB.DELETE_HIDDEN_SLIDE(tempPresentation)

            '対話型アニメーションシーケンス(番号0)を全て削除して[開始]が[クリック]以外の効果の[継続時間]を修正する.
            CoreB.DELETE_INTERACTIVE_SEQUENCES_EFFECT(tempPresentation)

            'WWM形式, MP4形式に変換できない効果を全て削除する.
            CoreB.DELETE_UNSUPPORTED_EFFECT(tempPresentation)

            'メディアに対する制御効果を全て削除する.
            CoreB.DELETE_MEDIA_CONTROL_EFFECT(tempPresentation)

            '[1]継続中の効果の[継続時間]を修正する.
            '[2]継続後も表示する動画の[表示しない]を[表示中]に変える.
            CoreB.FIX_EFFECT_DURATION(tempPresentation, 0, Single.MaxValue)

            'ビデオの再生位置に応じて画面切り替えタイミングが解決できない問題を回避する.
            CoreB.FIX_SLIDE_SHOW_TRANSITION(tempPresentation)

            '画面切り替えアニメーションの無効化が有効ならば, 全ての切り替えアニメーションを削除する.
            If TransitionDisabled Then CoreB.DELETE_SLIDE_SHOW_TRANSITION(tempPresentation)

            '[メディアを開始する]に[効果のオプション]</br>[メディア(ビデオ)]を複数設定する.
            GuideCollectionA = CoreB.CREATE_MARKER_EFFECT_PPOL15(tempPresentation, ConfigPPOL15.MarkerEffectDuration)

            '一時ディレクトリのプレゼンテーションファイルを保存する.
            tempPresentation.Save()
        Catch ex As Threading.ThreadAbortException
            Throw
        Finally
            CoreA.ClosePresentation(tempPresentation)
        End Try

        'GuideCollectionAを"0000\guides.txt"に保存する.
        guidesPath_0000 = CoreA.CombinePath(workPath2, "0000\guides.txt")
        CoreA.WriteAllText(guidesPath_0000, GuideCollectionA.ToString(), False)

        'マーカー音を作成する.
        Dim markerSoundPath_0010 As String
        markerSoundPath_0010 = CoreA.CombinePath(workPath2, "0010\temp.wav")

        '[markerSoundPath]にマーカー音を保存する.
        CoreB.GENERATE_MARKER_SOUND( _
            markerSoundPath_0010,
            ConfigPPOL15.MarkerSoundSamplePerSecond, _
            ConfigPPOL15.MarkerSoundDuration, _
            ConfigPPOL15.MarkerSoundFrequency, _
            ConfigPPOL15.MarkerSoundLowerAmplitude, _
            ConfigPPOL15.MarkerSoundUpperAmplitude _
        )

        'UnpackedPptxを"0100"に作成する.
        Dim UnpackedPptxPath_0100 As String
        UnpackedPptxPath_0100 = CoreA.CombinePath(workPath2, "0100")

        'PowerPointファイルを"0100"に解凍する.
        CoreB.UNPACK_PPTX(pptxPath_0000, UnpackedPptxPath_0100)

        '仮の GIF, BMP, EMF 画像を PNG 形式に修正する.
        CoreB.MODIFY_MEDIA_IMAGES(UnpackedPptxPath_0100)

        'マーカー音を挿入する.
        CoreB.DOPE_MARKER_SOUNDS(UnpackedPptxPath_0100, markerSoundPath_0010)

        'UnpackedPptxを"0110\temp.pptx"に圧縮する.
        Dim pptxPath_0110 As String
        pptxPath_0110 = CoreA.CombinePath(workPath2, "0110\temp.pptx")
        CoreB.PACK_PPTX(UnpackedPptxPath_0100, pptxPath_0110)

        '状態表示の徐々に更新を開始する.
        StartUpdateStatusValue(10, 60, 55)

        'tempPptxからtempVideoを作成する.
        Dim videoPath_0110 As String
        ' The render is already MP4, so it goes straight to 0110\temp.mp4 with no WMV step.
        videoPath_0110 = CoreA.CombinePath(workPath2, "0110\temp.mp4")

        CoreB.CONVERT_PPTX_TO_VIDEO(
            pptxPath_0110,
            videoPath_0110,
            ConfigPPOL15.UseTimingsAndNarrations,
            ConfigPPOL15.DefaultSlideDuration,
            VertResolution,
            FramePerSecond,
            Quality,
            ConfigPPOL15.CheckInterval
        )

        '状態表示の徐々に更新を開始する.
        StartUpdateStatusValue(60, 90, 33)

        'Mp4Videoを作成する.
        Dim mp4Path_0110 As String
        ' mp4Path_0110 is just a second name for the render here; it is reassigned after the audio
        ' branch.
        mp4Path_0110 = videoPath_0110

        '[mp4Path]を解析する.
        'マーカー音を取得する.

        'tempAudioを"0110\temp.wav"に作成する.
        Dim audioPath_0110 As String
        audioPath_0110 = CoreA.CombinePath(workPath2, "0110\temp.wav")

        'mp4Pathから音声を抜き出して[audioPath]にwaveファイルとして出力する.
        CoreB.CONVERT_MP4_TO_WAV(mp4Path_0110, audioPath_0110, ConfigPPOL15.AudioSamplePerSecond, ConfigPPOL15.AudioChannels)

        Dim TimeSpansMarkerSoundCollection As CoreB.TimeSpanCollection
        TimeSpansMarkerSoundCollection = CoreB.ANALYZE_MARKER_SOUNDS(audioPath_0110, ConfigPPOL15.MarkerSoundDuration)

        'TimeSpanSoundCollectionを"0110\timespans_audio.txt"に保存する.
        Dim timespansPath As String
        timespansPath = CoreA.CombinePath(workPath2, "0110\timespans_audio.txt")
        CoreA.WriteAllText(timespansPath, TimeSpansMarkerSoundCollection.ToString(), False)

        'audioPathの継続時間.
        Dim audioDuration As Single
        audioDuration = CoreB.GET_DURATION(audioPath_0110)

        'mp4Pathの継続時間.
        Dim videoDuration_0110 As Single
        videoDuration_0110 = CoreB.GET_DURATION(mp4Path_0110)

        Dim TimeSpansMp4Collection As CoreB.TimeSpanCollection
        ' Maps the marker times found in the audio onto the video's duration; both durations come
        ' from GET_DURATION.
        TimeSpansMp4Collection = CoreB.SCALE_TIMESPANS(TimeSpansMarkerSoundCollection, audioDuration, videoDuration_0110)

        'TimeSpanMp4Collectionを"0110\timespans_video.txt"に保存する.
        timespansPath = CoreA.CombinePath(workPath2, "0110\timespans_video.txt")
        CoreA.WriteAllText(timespansPath, TimeSpansMp4Collection.ToString(), False)

        Dim TimeSpansCollection As CoreB.TimeSpanCollection
        ' Here the scaled spans drive guide merging, key frames and frame extraction, while
        ' Convert_PPOL14 uses the unscaled audio times.
        TimeSpansCollection = TimeSpansMp4Collection

        'guidesを"0110\guides.txt"に保存する.
        Dim GuideCollectionB As CoreB.GuideCollection
        GuideCollectionB = CoreB.MERGE_GUIDES(GuideCollectionA, TimeSpansCollection)

        Dim doramichanPath_0110, guidesPath_0110, nero1Path_0110, nero2Path_0110, quicktimePath_0110 As String
        guidesPath_0110 = CoreA.CombinePath(workPath2, "0110\guides.txt")
        nero1Path_0110 = CoreA.CombinePath(workPath2, "0110\guides_nero1.txt")
        nero2Path_0110 = CoreA.CombinePath(workPath2, "0110\guides_nero2.txt")
        quicktimePath_0110 = CoreA.CombinePath(workPath2, "0110\guides_quicktime.txt")
        doramichanPath_0110 = CoreA.CombinePath(workPath2, "0110\guides_doramichan.txt")
        CoreA.WriteAllText(guidesPath_0110, GuideCollectionB.ToString(), False)
        CoreA.WriteAllText(nero1Path_0110, GuideCollectionB.ToNero1(), False)
        CoreA.WriteAllText(nero2Path_0110, GuideCollectionB.ToNero2(), False)
        CoreA.WriteAllText(quicktimePath_0110, GuideCollectionB.ToQuicktime(), False)
        CoreA.WriteAllText(doramichanPath_0110, GuideCollectionB.ToDoramichan(), False)

        'mp4Pathにchapterを書き込む.
        Dim OldGuideCollectionA As CoreB.OldGuideCollection
        OldGuideCollectionA = CoreB.TO_OLD_GUIDES(GuideCollectionB)

        Dim guidesOldPath, nero1OldPath, nero2OldPath, quicktimeOldPath, doramichanOldPath As String
        guidesOldPath = CoreA.CombinePath(workPath2, "0110\old_guides.txt")
        nero1OldPath = CoreA.CombinePath(workPath2, "0110\old_guides_nero1.txt")
        nero2OldPath = CoreA.CombinePath(workPath2, "0110\old_guides_nero2.txt")
        quicktimeOldPath = CoreA.CombinePath(workPath2, "0110\old_guides_quicktime.txt")
        doramichanOldPath = CoreA.CombinePath(workPath2, "0110\old_guides_doramichan.txt")

        CoreA.WriteAllText(guidesOldPath, OldGuideCollectionA.ToString(), False)
        CoreA.WriteAllText(nero1OldPath, OldGuideCollectionA.ToNero1(), False)
        CoreA.WriteAllText(nero2OldPath, OldGuideCollectionA.ToNero2(), False)
        CoreA.WriteAllText(quicktimeOldPath, OldGuideCollectionA.ToQuicktime(), False)
        CoreA.WriteAllText(doramichanOldPath, OldGuideCollectionA.ToDoramichan(), False)

        'Mp4のvideoを抽出する.
        Dim mp4Path_video_0110 As String
        mp4Path_video_0110 = CoreA.CombinePath(workPath2, "0110\temp_video.mp4")
        CoreB.EXTRACT_MP4_VIDEO(mp4Path_0110, mp4Path_video_0110)

        Dim mp4Path_audio As String, mp4Path_combine_0110 As String
        ' The soundtrack render comes from the 0000 copy without inserted marker sounds and is
        ' already MP4, so only extraction and joining follow.
        If AudioEnabled Then
            Dim mp4Path_0000 = CoreA.CombinePath(workPath2, "0000\temp.mp4")
            CoreB.CONVERT_PPTX_TO_VIDEO(
                pptxPath_0000,
                mp4Path_0000,
                ConfigPPOL15.UseTimingsAndNarrations,
                ConfigPPOL15.DefaultSlideDuration,
                VertResolution,
                FramePerSecond,
                Quality,
                ConfigPPOL15.CheckInterval
            )

            If CoreB.CONTAINS_MP4_AUDIO(mp4Path_0000) Then
                'Mp4のaudioを抜き出す.
                mp4Path_audio = CoreA.CombinePath(workPath2, "0110\temp_audio.mp4")
                CoreB.EXTRACT_MP4_AUDIO(mp4Path_0000, mp4Path_audio)

                'mp4Path_video_0110 と mp4Path_audio を結合する.
                mp4Path_combine_0110 = CoreA.CombinePath(workPath2, "0110\temp_combine.mp4")
                CoreB.COMBINE_MP4_VIDEO_AND_MP4_AUDIO(mp4Path_video_0110, mp4Path_audio, mp4Path_combine_0110)

                'mp4Path_combine_0110をtempVideoに使用する.
                mp4Path_0110 = mp4Path_combine_0110

            Else
                mp4Path_0110 = mp4Path_video_0110

            End If

        Else
            mp4Path_0110 = mp4Path_video_0110

        End If


        '状態表示の徐々に更新を開始する.
        StartUpdateStatusValue(90, 100, 11)

        'tempVideoコピーをmp4Path_0120に作成する.
        Dim mp4Path_0120 As String
        mp4Path_0120 = CoreA.CombinePath(workPath2, "0120\temp.mp4")
        ' Key frames, chapters and the doramichan data are applied to 0120 in the same order as in
        ' Convert_PPOL14, again with SCRAMBLE_MP4 last.
        CoreB.FORCE_KEY_FRAMES(mp4Path_0110,
                         mp4Path_0120,
                         TimeSpansCollection,
                         FramePerSecond,
                         ConfigPPOL15.AudioSamplePerSecond,
                         ConfigPPOL15.AudioChannels)
        CoreB.ADD_CHAPTER_USING_MP4CHAPS(mp4Path_0120, nero2OldPath)
        CoreB.ADD_CHAPTER_USING_MP4BOX(mp4Path_0120, quicktimeOldPath)
        CoreB.ADD_DORAMICHAN(mp4Path_0120, doramichanPath_0110)
        CoreB.ADD_DORAMICHAN_OLD(mp4Path_0120, doramichanOldPath)
        CoreB.SCRAMBLE_MP4(mp4Path_0120)

        '状態表示の徐々に更新を中止する.
        AbortUpdateStatusValue()

        '状態の更新.
        UpdateStatusValue(100)

        'WwmSaveFilePathを削除する.
        CoreA.DeleteFileIfExists(WwmSaveFilePath)

        'tempVideoをWwmSaveFilePathにコピーする.
        CoreA.CopyFile(mp4Path_0120, WwmSaveFilePath)

        '状態表示の徐々に更新を中止する.
        AbortUpdateStatusValue()

        '状態表示の更新を変更する.
        SetStatusLabelTextFormat("WWM形式ファイルの作成が完了しました ... ({0}%)")

        '状態の更新.
        UpdateStatus()

        If WithParapara Then

            Dim paraparaFilePath As String
            paraparaFilePath = _
                Path.GetDirectoryName(WwmSaveFilePath) + "\" + _
                Path.GetFileNameWithoutExtension(WwmSaveFilePath) + "(parapara)" + _
                Path.GetExtension(WwmSaveFilePath)

            SetStatusLabelTextFormat("パラパラ形式ファイルを作成しています ... ({0}%)")

            '状態の更新.
            UpdateStatusValue(0)

            '状態表示の徐々に更新を開始する.
            StartUpdateStatusValue(0, 80, 88)

            Dim temporaryDirectory_0200 As String
            temporaryDirectory_0200 = CoreA.CombinePath(workPath2, "0200")
            ' Frames are extracted at the scaled spans, the same spans the main file was finished
            ' with.
            CoreB.EXTRACT_PNG(mp4Path_video_0110, TimeSpansMp4Collection, temporaryDirectory_0200)

            '状態表示の徐々に更新を開始する.
            StartUpdateStatusValue(80, 90, 11)

            Dim paraparaPath_0210 As String
            paraparaPath_0210 = CoreA.CombinePath(workPath2, "0210\temp.mp4")
            CoreB.COMBINE_PNG(temporaryDirectory_0200, paraparaPath_0210, ConfigPPOL15.ParaparaFrameRate, ConfigPPOL15.ParaparaFrameRate)
            '状態の更新.
            AbortUpdateStatusValue()
            ' Here the animator is stopped and the bar jumps to 95 once the clip exists, before
            ' the guide files are written; Convert_PPOL14 keeps animating through this stretch.
            UpdateStatusValue(95)

            'GuideCollectionBをGuideCollectionCに変換する.
            Dim GuideCollectionC As CoreB.GuideCollection
            GuideCollectionC = CoreB.TO_PARAPARA_GUIDES(GuideCollectionB, ConfigPPOL15.ParaparaFrameRate)

            Dim doramichanPath_0210, guidesPath_0210, nero1Path_0210, nero2Path_0210, quicktimePath_0210 As String
            guidesPath_0210 = CoreA.CombinePath(workPath2, "0210\guides.txt")
            nero1Path_0210 = CoreA.CombinePath(workPath2, "0210\guides_nero1.txt")
            nero2Path_0210 = CoreA.CombinePath(workPath2, "0210\guides_nero2.txt")
            quicktimePath_0210 = CoreA.CombinePath(workPath2, "0210\guides_quicktime.txt")
            doramichanPath_0210 = CoreA.CombinePath(workPath2, "0210\guides_doramichan.txt")


            'paraparaGuidesPathにGuideCollectionCを書き込む.
            CoreA.WriteAllText(guidesPath_0210, GuideCollectionC.ToString(), False)
            CoreA.WriteAllText(nero1Path_0210, GuideCollectionC.ToNero1(), False)
            CoreA.WriteAllText(nero2Path_0210, GuideCollectionC.ToNero2(), False)
            CoreA.WriteAllText(quicktimePath_0210, GuideCollectionC.ToQuicktime(), False)
            CoreA.WriteAllText(doramichanPath_0210, GuideCollectionC.ToDoramichan(), False)

            'GuideCollectionCからOldGuideCollectionBを作成する.
            Dim OldGuideCollectionB As CoreB.OldGuideCollection
            OldGuideCollectionB = CoreB.TO_OLD_GUIDES(GuideCollectionC)

            Dim guidesOldPath_0210, nero1OldPath_0210, nero2OldPath_0210, quicktimeOldPath_0210, doramichanOldPath_0210 As String
            guidesOldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides.txt")
            nero1OldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides_nero1.txt")
            nero2OldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides_nero2.txt")
            quicktimeOldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides_quicktime.txt")
            doramichanOldPath_0210 = CoreA.CombinePath(workPath2, "0210\old_guides_doramichan.txt")

            'OldGuideCollectionBを書き込む.
            CoreA.WriteAllText(guidesOldPath_0210, OldGuideCollectionB.ToString(), False)
            CoreA.WriteAllText(nero1OldPath_0210, OldGuideCollectionB.ToNero1(), False)
            CoreA.WriteAllText(nero2OldPath_0210, OldGuideCollectionB.ToNero2(), False)
            CoreA.WriteAllText(quicktimeOldPath_0210, OldGuideCollectionB.ToQuicktime(), False)
            CoreA.WriteAllText(doramichanOldPath_0210, OldGuideCollectionB.ToDoramichan(), False)

            'GuideCollectionCからTimeSpanCollectionBを作成する.
            Dim tempTimeSpansCollectionB As CoreB.TimeSpanCollection
            tempTimeSpansCollectionB = CoreB.TO_TIMESPANS(GuideCollectionC)
            Dim timeSpansPath_0210 As String
            timeSpansPath_0210 = CoreA.CombinePath(workPath2, "0210\timespans.txt")
            CoreA.WriteAllText(timeSpansPath_0210, tempTimeSpansCollectionB.ToString(), False)

            '状態表示の徐々に更新を開始する.
            StartUpdateStatusValue(90, 100, 11)
            Dim mp4Path_0220 As String
            mp4Path_0220 = CoreA.CombinePath(workPath2, "0220\temp.mp4")
            CoreB.FORCE_KEY_FRAMES(paraparaPath_0210,
                             mp4Path_0220,
                             tempTimeSpansCollectionB,
                             ConfigPPOL15.ParaparaFrameRate,
                             ConfigPPOL15.AudioSamplePerSecond,
                             ConfigPPOL15.AudioChannels)
            CoreB.ADD_CHAPTER_USING_MP4CHAPS(mp4Path_0220, nero2OldPath_0210)
            CoreB.ADD_CHAPTER_USING_MP4BOX(mp4Path_0220, quicktimeOldPath_0210)
            CoreB.ADD_DORAMICHAN(mp4Path_0220, doramichanPath_0210)
            CoreB.ADD_DORAMICHAN_OLD(mp4Path_0220, doramichanOldPath_0210)
            CoreB.SCRAMBLE_MP4(mp4Path_0220)

            '状態表示の徐々に更新を中止する.
            AbortUpdateStatusValue()

            '状態の更新.
            UpdateStatusValue(100)

            'paraparaFilePathを削除する.
            CoreA.DeleteFileIfExists(paraparaFilePath)

            'mp4Path_0220をparaparaFilePathにコピーする.
            CoreA.CopyFile(mp4Path_0220, paraparaFilePath)

            '状態表示の徐々に更新を中止する.
            AbortUpdateStatusValue()

            SetStatusLabelTextFormat("パラパラ形式ファイルの作成が完了しました ... ({0}%)")

            '状態の更新.
            UpdateStatus()

        End If

        ' Final label; the bar is set to 100 whether or not the parapara file was made.
        SetStatusLabelTextFormat("完了しました ... ({0}%)")

        '状態の更新.
        UpdateStatusValue(100)

    End Sub

#End Region


End Class
