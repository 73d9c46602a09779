<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.VerticalResolutionGroupBox = New System.Windows.Forms.GroupBox()
        Me.VerticalResolutionUnitLabel = New System.Windows.Forms.Label()
        Me.VerticalResolutionDomainUpDown = New System.Windows.Forms.DomainUpDown()
        Me.CustomRadioButton = New System.Windows.Forms.RadioButton()
        Me.FrameRateUnitLabel = New System.Windows.Forms.Label()
        Me.QualityRadioButton = New System.Windows.Forms.RadioButton()
        Me.FrameRateGroupBox = New System.Windows.Forms.GroupBox()
        Me.FrameRateDomainUpDown = New System.Windows.Forms.DomainUpDown()
        Me.NormalRadioButton = New System.Windows.Forms.RadioButton()
        Me.SizeRadioButton = New System.Windows.Forms.RadioButton()
        Me.QualityGroupBox = New System.Windows.Forms.GroupBox()
        Me.QualityUnitLabel = New System.Windows.Forms.Label()
        Me.QualityDomainUpDown = New System.Windows.Forms.DomainUpDown()
        Me.SaveFilePathGroupBox = New System.Windows.Forms.GroupBox()
        Me.SelectSaveFilePathButton = New System.Windows.Forms.Button()
        Me.SaveFilePathTextBox = New System.Windows.Forms.TextBox()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.CustomSettingGroupBox = New System.Windows.Forms.GroupBox()
        Me.TransitionDisabledCheckBox = New System.Windows.Forms.CheckBox()
        Me.AudioEnabledCheckBox = New System.Windows.Forms.CheckBox()
        Me.SettingsGroupBox = New System.Windows.Forms.GroupBox()
        Me.WithParaparaCheckBox = New System.Windows.Forms.CheckBox()
        Me.StatusProgressBar = New System.Windows.Forms.ProgressBar()
        Me.ConvertButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.WwmSaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.VerticalResolutionGroupBox.SuspendLayout()
        Me.FrameRateGroupBox.SuspendLayout()
        Me.QualityGroupBox.SuspendLayout()
        Me.SaveFilePathGroupBox.SuspendLayout()
        Me.CustomSettingGroupBox.SuspendLayout()
        Me.SettingsGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'VerticalResolutionGroupBox
        '
        Me.VerticalResolutionGroupBox.Controls.Add(Me.VerticalResolutionUnitLabel)
        Me.VerticalResolutionGroupBox.Controls.Add(Me.VerticalResolutionDomainUpDown)
        Me.VerticalResolutionGroupBox.Location = New System.Drawing.Point(6, 23)
        Me.VerticalResolutionGroupBox.Name = "VerticalResolutionGroupBox"
        Me.VerticalResolutionGroupBox.Size = New System.Drawing.Size(120, 60)
        Me.VerticalResolutionGroupBox.TabIndex = 9
        Me.VerticalResolutionGroupBox.TabStop = False
        Me.VerticalResolutionGroupBox.Text = "解像度(高さ)"
        '
        'VerticalResolutionUnitLabel
        '
        Me.VerticalResolutionUnitLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.VerticalResolutionUnitLabel.AutoSize = True
        Me.VerticalResolutionUnitLabel.Font = New System.Drawing.Font("Meiryo UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.VerticalResolutionUnitLabel.Location = New System.Drawing.Point(70, 33)
        Me.VerticalResolutionUnitLabel.Name = "VerticalResolutionUnitLabel"
        Me.VerticalResolutionUnitLabel.Size = New System.Drawing.Size(44, 15)
        Me.VerticalResolutionUnitLabel.TabIndex = 11
        Me.VerticalResolutionUnitLabel.Text = "ピクセル"
        '
        'VerticalResolutionDomainUpDown
        '
        Me.VerticalResolutionDomainUpDown.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.VerticalResolutionDomainUpDown.Location = New System.Drawing.Point(6, 29)
        Me.VerticalResolutionDomainUpDown.Name = "VerticalResolutionDomainUpDown"
        Me.VerticalResolutionDomainUpDown.ReadOnly = True
        Me.VerticalResolutionDomainUpDown.Size = New System.Drawing.Size(59, 23)
        Me.VerticalResolutionDomainUpDown.TabIndex = 10
        Me.VerticalResolutionDomainUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CustomRadioButton
        '
        Me.CustomRadioButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CustomRadioButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.CustomRadioButton.Location = New System.Drawing.Point(444, 22)
        Me.CustomRadioButton.Name = "CustomRadioButton"
        Me.CustomRadioButton.Size = New System.Drawing.Size(120, 23)
        Me.CustomRadioButton.TabIndex = 7
        Me.CustomRadioButton.Text = "カスタム"
        Me.CustomRadioButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.CustomRadioButton.UseVisualStyleBackColor = True
        '
        'FrameRateUnitLabel
        '
        Me.FrameRateUnitLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FrameRateUnitLabel.AutoSize = True
        Me.FrameRateUnitLabel.Font = New System.Drawing.Font("Meiryo UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FrameRateUnitLabel.Location = New System.Drawing.Point(73, 33)
        Me.FrameRateUnitLabel.Name = "FrameRateUnitLabel"
        Me.FrameRateUnitLabel.Size = New System.Drawing.Size(61, 15)
        Me.FrameRateUnitLabel.TabIndex = 14
        Me.FrameRateUnitLabel.Text = "フレーム/秒"
        '
        'QualityRadioButton
        '
        Me.QualityRadioButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.QualityRadioButton.Location = New System.Drawing.Point(258, 22)
        Me.QualityRadioButton.Name = "QualityRadioButton"
        Me.QualityRadioButton.Size = New System.Drawing.Size(120, 23)
        Me.QualityRadioButton.TabIndex = 6
        Me.QualityRadioButton.Text = "画質優先"
        Me.QualityRadioButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.QualityRadioButton.UseVisualStyleBackColor = True
        '
        'FrameRateGroupBox
        '
        Me.FrameRateGroupBox.Controls.Add(Me.FrameRateUnitLabel)
        Me.FrameRateGroupBox.Controls.Add(Me.FrameRateDomainUpDown)
        Me.FrameRateGroupBox.Location = New System.Drawing.Point(133, 23)
        Me.FrameRateGroupBox.Name = "FrameRateGroupBox"
        Me.FrameRateGroupBox.Size = New System.Drawing.Size(139, 60)
        Me.FrameRateGroupBox.TabIndex = 12
        Me.FrameRateGroupBox.TabStop = False
        Me.FrameRateGroupBox.Text = "フレームレート"
        '
        'FrameRateDomainUpDown
        '
        Me.FrameRateDomainUpDown.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.FrameRateDomainUpDown.Location = New System.Drawing.Point(6, 29)
        Me.FrameRateDomainUpDown.Name = "FrameRateDomainUpDown"
        Me.FrameRateDomainUpDown.ReadOnly = True
        Me.FrameRateDomainUpDown.Size = New System.Drawing.Size(59, 23)
        Me.FrameRateDomainUpDown.TabIndex = 13
        Me.FrameRateDomainUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'NormalRadioButton
        '
        Me.NormalRadioButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.NormalRadioButton.Checked = True
        Me.NormalRadioButton.Location = New System.Drawing.Point(132, 22)
        Me.NormalRadioButton.Name = "NormalRadioButton"
        Me.NormalRadioButton.Size = New System.Drawing.Size(120, 23)
        Me.NormalRadioButton.TabIndex = 5
        Me.NormalRadioButton.TabStop = True
        Me.NormalRadioButton.Text = "標準"
        Me.NormalRadioButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.NormalRadioButton.UseVisualStyleBackColor = True
        '
        'SizeRadioButton
        '
        Me.SizeRadioButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.SizeRadioButton.Location = New System.Drawing.Point(6, 22)
        Me.SizeRadioButton.Name = "SizeRadioButton"
        Me.SizeRadioButton.Size = New System.Drawing.Size(120, 23)
        Me.SizeRadioButton.TabIndex = 4
        Me.SizeRadioButton.Text = "サイズ優先"
        Me.SizeRadioButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.SizeRadioButton.UseVisualStyleBackColor = True
        '
        'QualityGroupBox
        '
        Me.QualityGroupBox.Controls.Add(Me.QualityUnitLabel)
        Me.QualityGroupBox.Controls.Add(Me.QualityDomainUpDown)
        Me.QualityGroupBox.Location = New System.Drawing.Point(278, 23)
        Me.QualityGroupBox.Name = "QualityGroupBox"
        Me.QualityGroupBox.Size = New System.Drawing.Size(101, 60)
        Me.QualityGroupBox.TabIndex = 15
        Me.QualityGroupBox.TabStop = False
        Me.QualityGroupBox.Text = "品質"
        '
        'QualityUnitLabel
        '
        Me.QualityUnitLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QualityUnitLabel.AutoSize = True
        Me.QualityUnitLabel.Font = New System.Drawing.Font("Meiryo UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.QualityUnitLabel.Location = New System.Drawing.Point(70, 33)
        Me.QualityUnitLabel.Name = "QualityUnitLabel"
        Me.QualityUnitLabel.Size = New System.Drawing.Size(19, 15)
        Me.QualityUnitLabel.TabIndex = 17
        Me.QualityUnitLabel.Text = "%"
        '
        'QualityDomainUpDown
        '
        Me.QualityDomainUpDown.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.QualityDomainUpDown.Location = New System.Drawing.Point(6, 29)
        Me.QualityDomainUpDown.Name = "QualityDomainUpDown"
        Me.QualityDomainUpDown.ReadOnly = True
        Me.QualityDomainUpDown.Size = New System.Drawing.Size(59, 23)
        Me.QualityDomainUpDown.TabIndex = 16
        Me.QualityDomainUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'SaveFilePathGroupBox
        '
        Me.SaveFilePathGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveFilePathGroupBox.Controls.Add(Me.SelectSaveFilePathButton)
        Me.SaveFilePathGroupBox.Controls.Add(Me.SaveFilePathTextBox)
        Me.SaveFilePathGroupBox.Location = New System.Drawing.Point(12, 12)
        Me.SaveFilePathGroupBox.Name = "SaveFilePathGroupBox"
        Me.SaveFilePathGroupBox.Size = New System.Drawing.Size(570, 51)
        Me.SaveFilePathGroupBox.TabIndex = 31
        Me.SaveFilePathGroupBox.TabStop = False
        Me.SaveFilePathGroupBox.Text = "保存先"
        '
        'SelectSaveFilePathButton
        '
        Me.SelectSaveFilePathButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SelectSaveFilePathButton.Location = New System.Drawing.Point(514, 22)
        Me.SelectSaveFilePathButton.Name = "SelectSaveFilePathButton"
        Me.SelectSaveFilePathButton.Size = New System.Drawing.Size(50, 23)
        Me.SelectSaveFilePathButton.TabIndex = 2
        Me.SelectSaveFilePathButton.Text = "選択"
        Me.SelectSaveFilePathButton.UseVisualStyleBackColor = True
        '
        'SaveFilePathTextBox
        '
        Me.SaveFilePathTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveFilePathTextBox.Location = New System.Drawing.Point(6, 22)
        Me.SaveFilePathTextBox.Name = "SaveFilePathTextBox"
        Me.SaveFilePathTextBox.ReadOnly = True
        Me.SaveFilePathTextBox.Size = New System.Drawing.Size(502, 23)
        Me.SaveFilePathTextBox.TabIndex = 1
        '
        'StatusLabel
        '
        Me.StatusLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.Location = New System.Drawing.Point(12, 299)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(127, 15)
        Me.StatusLabel.TabIndex = 33
        Me.StatusLabel.Text = "変換しています ... (0%)"
        Me.StatusLabel.Visible = False
        '
        'CustomSettingGroupBox
        '
        Me.CustomSettingGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CustomSettingGroupBox.Controls.Add(Me.VerticalResolutionGroupBox)
        Me.CustomSettingGroupBox.Controls.Add(Me.FrameRateGroupBox)
        Me.CustomSettingGroupBox.Controls.Add(Me.QualityGroupBox)
        Me.CustomSettingGroupBox.Location = New System.Drawing.Point(6, 51)
        Me.CustomSettingGroupBox.Name = "CustomSettingGroupBox"
        Me.CustomSettingGroupBox.Size = New System.Drawing.Size(558, 89)
        Me.CustomSettingGroupBox.TabIndex = 8
        Me.CustomSettingGroupBox.TabStop = False
        Me.CustomSettingGroupBox.Text = "カスタム設定"
        '
        'TransitionDisabledCheckBox
        '
        Me.TransitionDisabledCheckBox.AutoSize = True
        Me.TransitionDisabledCheckBox.Location = New System.Drawing.Point(9, 146)
        Me.TransitionDisabledCheckBox.Name = "TransitionDisabledCheckBox"
        Me.TransitionDisabledCheckBox.Size = New System.Drawing.Size(217, 19)
        Me.TransitionDisabledCheckBox.TabIndex = 18
        Me.TransitionDisabledCheckBox.Text = "画面切り替えアニメーションを無効にする."
        Me.TransitionDisabledCheckBox.UseVisualStyleBackColor = True
        '
        'AudioEnabledCheckBox
        '
        Me.AudioEnabledCheckBox.AutoSize = True
        Me.AudioEnabledCheckBox.Location = New System.Drawing.Point(9, 171)
        Me.AudioEnabledCheckBox.Name = "AudioEnabledCheckBox"
        Me.AudioEnabledCheckBox.Size = New System.Drawing.Size(402, 19)
        Me.AudioEnabledCheckBox.TabIndex = 19
        Me.AudioEnabledCheckBox.Text = "スライド中のオーディオ再生を有効にする. (変換に時間が掛かる場合があります.)"
        Me.AudioEnabledCheckBox.UseVisualStyleBackColor = True
        '
        'SettingsGroupBox
        '
        Me.SettingsGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SettingsGroupBox.Controls.Add(Me.CustomRadioButton)
        Me.SettingsGroupBox.Controls.Add(Me.QualityRadioButton)
        Me.SettingsGroupBox.Controls.Add(Me.NormalRadioButton)
        Me.SettingsGroupBox.Controls.Add(Me.SizeRadioButton)
        Me.SettingsGroupBox.Controls.Add(Me.CustomSettingGroupBox)
        Me.SettingsGroupBox.Controls.Add(Me.WithParaparaCheckBox)
        Me.SettingsGroupBox.Controls.Add(Me.AudioEnabledCheckBox)
        Me.SettingsGroupBox.Controls.Add(Me.TransitionDisabledCheckBox)
        Me.SettingsGroupBox.Location = New System.Drawing.Point(12, 69)
        Me.SettingsGroupBox.Name = "SettingsGroupBox"
        Me.SettingsGroupBox.Size = New System.Drawing.Size(570, 222)
        Me.SettingsGroupBox.TabIndex = 32
        Me.SettingsGroupBox.TabStop = False
        Me.SettingsGroupBox.Text = "設定"
        '
        'WithParaparaCheckBox
        '
        Me.WithParaparaCheckBox.AutoSize = True
        Me.WithParaparaCheckBox.Location = New System.Drawing.Point(9, 196)
        Me.WithParaparaCheckBox.Name = "WithParaparaCheckBox"
        Me.WithParaparaCheckBox.Size = New System.Drawing.Size(142, 19)
        Me.WithParaparaCheckBox.TabIndex = 20
        Me.WithParaparaCheckBox.Text = "パラパラ形式も出力する."
        Me.WithParaparaCheckBox.UseVisualStyleBackColor = True
        '
        'StatusProgressBar
        '
        Me.StatusProgressBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StatusProgressBar.Location = New System.Drawing.Point(12, 317)
        Me.StatusProgressBar.MarqueeAnimationSpeed = 0
        Me.StatusProgressBar.Name = "StatusProgressBar"
        Me.StatusProgressBar.Size = New System.Drawing.Size(438, 18)
        Me.StatusProgressBar.TabIndex = 34
        Me.StatusProgressBar.Visible = False
        '
        'ConvertButton
        '
        Me.ConvertButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ConvertButton.Location = New System.Drawing.Point(456, 297)
        Me.ConvertButton.Name = "ConvertButton"
        Me.ConvertButton.Size = New System.Drawing.Size(60, 38)
        Me.ConvertButton.TabIndex = 35
        Me.ConvertButton.Text = "変換"
        Me.ConvertButton.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.Location = New System.Drawing.Point(522, 297)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(60, 38)
        Me.CloseButton.TabIndex = 36
        Me.CloseButton.Text = "閉じる"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'WwmSaveFileDialog
        '
        Me.WwmSaveFileDialog.DefaultExt = "wwm"
        Me.WwmSaveFileDialog.Filter = "WWM形式ファイル (*.wwm)|*.wwm"
        Me.WwmSaveFileDialog.RestoreDirectory = True
        Me.WwmSaveFileDialog.SupportMultiDottedExtensions = True
        Me.WwmSaveFileDialog.Title = "保存先の選択"
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(594, 347)
        Me.Controls.Add(Me.SaveFilePathGroupBox)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.SettingsGroupBox)
        Me.Controls.Add(Me.StatusProgressBar)
        Me.Controls.Add(Me.ConvertButton)
        Me.Controls.Add(Me.CloseButton)
        Me.Font = New System.Drawing.Font("Meiryo UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.Name = "Main"
        Me.Text = "WW Media"
        Me.VerticalResolutionGroupBox.ResumeLayout(False)
        Me.VerticalResolutionGroupBox.PerformLayout()
        Me.FrameRateGroupBox.ResumeLayout(False)
        Me.FrameRateGroupBox.PerformLayout()
        Me.QualityGroupBox.ResumeLayout(False)
        Me.QualityGroupBox.PerformLayout()
        Me.SaveFilePathGroupBox.ResumeLayout(False)
        Me.SaveFilePathGroupBox.PerformLayout()
        Me.CustomSettingGroupBox.ResumeLayout(False)
        Me.SettingsGroupBox.ResumeLayout(False)
        Me.SettingsGroupBox.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents VerticalResolutionGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents VerticalResolutionUnitLabel As System.Windows.Forms.Label
    Friend WithEvents VerticalResolutionDomainUpDown As System.Windows.Forms.DomainUpDown
    Friend WithEvents CustomRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents FrameRateUnitLabel As System.Windows.Forms.Label
    Friend WithEvents QualityRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents FrameRateGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents FrameRateDomainUpDown As System.Windows.Forms.DomainUpDown
    Friend WithEvents NormalRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents SizeRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents QualityGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents QualityUnitLabel As System.Windows.Forms.Label
    Friend WithEvents QualityDomainUpDown As System.Windows.Forms.DomainUpDown
    Friend WithEvents SaveFilePathGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents SelectSaveFilePathButton As System.Windows.Forms.Button
    Friend WithEvents SaveFilePathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents CustomSettingGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents TransitionDisabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AudioEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SettingsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents WithParaparaCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents StatusProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents ConvertButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents WwmSaveFileDialog As System.Windows.Forms.SaveFileDialog

End Class
