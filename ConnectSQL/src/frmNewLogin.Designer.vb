<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewLogin
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblBase = New System.Windows.Forms.Label()
        Me.lblLogin = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnMore = New System.Windows.Forms.Button()
        Me.chMulti = New System.Windows.Forms.CheckBox()
        Me.chTCP = New System.Windows.Forms.CheckBox()
        Me.lblLibrary = New System.Windows.Forms.Label()
        Me.lblAdress = New System.Windows.Forms.Label()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.lblProvider = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtLibrary = New System.Windows.Forms.TextBox()
        Me.txtAddress = New System.Windows.Forms.TextBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.cmbProvider = New System.Windows.Forms.ComboBox()
        Me.txtBase = New System.Windows.Forms.TextBox()
        Me.txtLogin = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'lblServer
        '
        Me.lblServer.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblServer.Location = New System.Drawing.Point(12, 5)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(93, 20)
        Me.lblServer.TabIndex = 0
        Me.lblServer.Text = "Server Name:"
        Me.lblServer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBase
        '
        Me.lblBase.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblBase.Location = New System.Drawing.Point(12, 27)
        Me.lblBase.Name = "lblBase"
        Me.lblBase.Size = New System.Drawing.Size(93, 20)
        Me.lblBase.TabIndex = 1
        Me.lblBase.Text = "Base Name:"
        Me.lblBase.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLogin
        '
        Me.lblLogin.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblLogin.Location = New System.Drawing.Point(12, 49)
        Me.lblLogin.Name = "lblLogin"
        Me.lblLogin.Size = New System.Drawing.Size(93, 20)
        Me.lblLogin.TabIndex = 1
        Me.lblLogin.Text = "Login:"
        Me.lblLogin.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPassword
        '
        Me.lblPassword.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblPassword.Location = New System.Drawing.Point(12, 71)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(93, 20)
        Me.lblPassword.TabIndex = 1
        Me.lblPassword.Text = "Password:"
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnOk
        '
        Me.btnOk.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnOk.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnOk.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOk.ForeColor = System.Drawing.Color.DarkBlue
        Me.btnOk.Location = New System.Drawing.Point(6, 97)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(85, 23)
        Me.btnOk.TabIndex = 4
        Me.btnOk.Text = "OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.ForeColor = System.Drawing.Color.DarkBlue
        Me.btnCancel.Location = New System.Drawing.Point(95, 97)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(85, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnMore
        '
        Me.btnMore.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnMore.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnMore.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnMore.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMore.ForeColor = System.Drawing.Color.DarkBlue
        Me.btnMore.Location = New System.Drawing.Point(184, 97)
        Me.btnMore.Name = "btnMore"
        Me.btnMore.Size = New System.Drawing.Size(85, 23)
        Me.btnMore.TabIndex = 6
        Me.btnMore.Text = "More >>>"
        Me.btnMore.UseVisualStyleBackColor = True
        '
        'chMulti
        '
        Me.chMulti.AutoSize = True
        Me.chMulti.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chMulti.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chMulti.ForeColor = System.Drawing.Color.DarkBlue
        Me.chMulti.Location = New System.Drawing.Point(15, 136)
        Me.chMulti.Name = "chMulti"
        Me.chMulti.Size = New System.Drawing.Size(87, 17)
        Me.chMulti.TabIndex = 7
        Me.chMulti.Text = "Multi Protocol"
        Me.chMulti.UseVisualStyleBackColor = True
        '
        'chTCP
        '
        Me.chTCP.AutoSize = True
        Me.chTCP.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chTCP.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chTCP.ForeColor = System.Drawing.Color.DarkBlue
        Me.chTCP.Location = New System.Drawing.Point(167, 136)
        Me.chTCP.Name = "chTCP"
        Me.chTCP.Size = New System.Drawing.Size(59, 17)
        Me.chTCP.TabIndex = 8
        Me.chTCP.Text = "TCP/IP"
        Me.chTCP.UseVisualStyleBackColor = True
        '
        'lblLibrary
        '
        Me.lblLibrary.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblLibrary.Location = New System.Drawing.Point(12, 161)
        Me.lblLibrary.Name = "lblLibrary"
        Me.lblLibrary.Size = New System.Drawing.Size(93, 20)
        Me.lblLibrary.TabIndex = 1
        Me.lblLibrary.Text = "Library Name:"
        '
        'lblAdress
        '
        Me.lblAdress.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblAdress.Location = New System.Drawing.Point(12, 183)
        Me.lblAdress.Name = "lblAdress"
        Me.lblAdress.Size = New System.Drawing.Size(93, 20)
        Me.lblAdress.TabIndex = 1
        Me.lblAdress.Text = "Adress:"
        Me.lblAdress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPort
        '
        Me.lblPort.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblPort.Location = New System.Drawing.Point(12, 205)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(93, 20)
        Me.lblPort.TabIndex = 1
        Me.lblPort.Text = "Port Number:"
        Me.lblPort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblProvider
        '
        Me.lblProvider.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblProvider.Location = New System.Drawing.Point(12, 228)
        Me.lblProvider.Name = "lblProvider"
        Me.lblProvider.Size = New System.Drawing.Size(93, 21)
        Me.lblProvider.TabIndex = 1
        Me.lblProvider.Text = "Provider:"
        Me.lblProvider.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(6, 120)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(264, 10)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        '
        'txtServer
        '
        Me.txtServer.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtServer.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtServer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServer.CausesValidation = False
        Me.txtServer.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtServer.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtServer.Location = New System.Drawing.Point(99, 5)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(170, 20)
        Me.txtServer.TabIndex = 0
        Me.txtServer.WordWrap = False
        '
        'txtPassword
        '
        Me.txtPassword.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtPassword.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPassword.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPassword.Location = New System.Drawing.Point(99, 71)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(170, 20)
        Me.txtPassword.TabIndex = 3
        Me.txtPassword.WordWrap = False
        '
        'txtLibrary
        '
        Me.txtLibrary.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtLibrary.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtLibrary.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLibrary.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtLibrary.Location = New System.Drawing.Point(99, 161)
        Me.txtLibrary.Name = "txtLibrary"
        Me.txtLibrary.Size = New System.Drawing.Size(170, 20)
        Me.txtLibrary.TabIndex = 9
        Me.txtLibrary.WordWrap = False
        '
        'txtAddress
        '
        Me.txtAddress.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtAddress.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtAddress.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtAddress.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtAddress.Location = New System.Drawing.Point(99, 183)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(170, 20)
        Me.txtAddress.TabIndex = 10
        Me.txtAddress.WordWrap = False
        '
        'txtPort
        '
        Me.txtPort.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtPort.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPort.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPort.Location = New System.Drawing.Point(99, 205)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(170, 20)
        Me.txtPort.TabIndex = 11
        Me.txtPort.WordWrap = False
        '
        'cmbProvider
        '
        Me.cmbProvider.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmbProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProvider.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmbProvider.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbProvider.FormattingEnabled = True
        Me.cmbProvider.Location = New System.Drawing.Point(99, 228)
        Me.cmbProvider.Name = "cmbProvider"
        Me.cmbProvider.Size = New System.Drawing.Size(170, 21)
        Me.cmbProvider.TabIndex = 12
        '
        'txtBase
        '
        Me.txtBase.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtBase.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtBase.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBase.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtBase.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtBase.Location = New System.Drawing.Point(99, 27)
        Me.txtBase.Name = "txtBase"
        Me.txtBase.Size = New System.Drawing.Size(170, 20)
        Me.txtBase.TabIndex = 1
        Me.txtBase.WordWrap = False
        '
        'txtLogin
        '
        Me.txtLogin.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtLogin.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtLogin.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLogin.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtLogin.Location = New System.Drawing.Point(99, 49)
        Me.txtLogin.Name = "txtLogin"
        Me.txtLogin.Size = New System.Drawing.Size(170, 20)
        Me.txtLogin.TabIndex = 2
        Me.txtLogin.WordWrap = False
        '
        'frmNewLogin
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(275, 260)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmbProvider)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.txtAddress)
        Me.Controls.Add(Me.txtLibrary)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtLogin)
        Me.Controls.Add(Me.txtBase)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.chTCP)
        Me.Controls.Add(Me.chMulti)
        Me.Controls.Add(Me.btnMore)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.lblProvider)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.lblAdress)
        Me.Controls.Add(Me.lblLibrary)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblLogin)
        Me.Controls.Add(Me.lblBase)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmNewLogin"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Login Parameters"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblServer As Label
    Friend WithEvents lblBase As Label
    Friend WithEvents lblLogin As Label
    Friend WithEvents lblPassword As Label
    Friend WithEvents btnOk As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnMore As Button
    Friend WithEvents chMulti As CheckBox
    Friend WithEvents chTCP As CheckBox
    Friend WithEvents lblLibrary As Label
    Friend WithEvents lblAdress As Label
    Friend WithEvents lblPort As Label
    Friend WithEvents lblProvider As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents txtServer As TextBox
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents txtLibrary As TextBox
    Friend WithEvents txtAddress As TextBox
    Friend WithEvents txtPort As TextBox
    Friend WithEvents cmbProvider As ComboBox
    Friend WithEvents txtBase As TextBox
    Friend WithEvents txtLogin As TextBox
End Class
