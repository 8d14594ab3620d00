''' <summary>
''' Login dialog that gathers SQL server connection settings, loads them from and writes them back
''' to the shared mdConnectionParameters entries, and hands the connection attempt to GetSQLConnect.
''' The constructor localizes the texts by culture and wires shared handlers that branch on sender.
''' It then calls LoadParameters, Collaps and CheckState in that order, so the fields are filled
''' before the Ok button's state is judged. A context menu opened by right-clicking a field's label
''' edits that field's autocomplete list, and its fourth button also acts as the Windows security
''' switch that CheckState and btnDialog_Click read. List edits are joined into the shared history
''' strings by GetTextFromList and persisted through SaveRegistry, while ReloadLists splits those
''' strings back into the lists.
''' </summary>
Friend Class frmNewLogin
    Const MaxHeight As Int32 = 286
    Const MinHeight As Int32 = 151
    ''' <summary>
    ''' True while the advanced pane is shown; btnMore reads it to choose between Expand and
    ''' Collaps, and only those two methods set it.
    ''' </summary>
    Private Expanded As Boolean = False
    ''' <summary>
    ''' Items are addressed by index everywhere, so the order they are added in the constructor is
    ''' fixed: 0 add, 1 remove, 2 clear, 3 Windows security. Tag holds the TextBox chosen by the
    ''' last label right-click.
    ''' </summary>
    Private ListsMenu As ContextMenuStrip
    Private CurrentControl As Label
    ''' <summary>
    ''' Counts consecutive connection results of 2; it is reset to 0 on success, on Cancel, on any
    ''' other result and after the third failure.
    ''' </summary>
    Private AttemptCount As Int32 = 0
    ''' <summary>
    ''' Name of the text box that has just received focus, so that the next left-click MouseUp on
    ''' that same box can repeat SelectAll once; KeyUp and MouseUp both clear it.
    ''' </summary>
    Private ControlName As String = ""

    ''' <summary>
    ''' Because of On Error Resume Next, any failing step here, such as a missing resource or
    ''' dictionary key, is skipped and construction carries on with the remaining steps.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        On Error Resume Next
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim nToolTip As New ToolTip

        ListsMenu = New ContextMenuStrip With {.ShowCheckMargin = False, .ShowImageMargin = False}

        ' The fourth argument becomes the item's Name, which menuItem_Click compares
        ' case-insensitively to pick the action, since all four items share one handler.
        ListsMenu.Items.Add(New ToolStripButton("Add to list", My.Resources.ElementAdd.ToBitmap, AddressOf menuItem_Click, "AddFromList"))
        ListsMenu.Items(0).ToolTipText = "Add current item to saved list"

        ListsMenu.Items.Add(New ToolStripButton("Remove from list", My.Resources.ElementRemove.ToBitmap, AddressOf menuItem_Click, "RemoveFromList"))
        ListsMenu.Items(1).ToolTipText = "Remove current item from saved list"

        ListsMenu.Items.Add(New ToolStripButton("Clear list", My.Resources.ClearList.ToBitmap, AddressOf menuItem_Click, "ClearList"))
        ListsMenu.Items(2).ToolTipText = "Clear list of saved items"

        ' The Checked state of this button stands for integrated security; menuItem_Click toggles
        ' it, and CheckState, LoadParameters and btnDialog_Click read it.
        ListsMenu.Items.Add(New ToolStripButton("Windows security", My.Resources.IntegratedSec.ToBitmap, AddressOf menuItem_Click, "Integrated"))
        ListsMenu.Items(3).ToolTipText = "Use current Windows user name and password"

        ' Upper-casing the culture name means a name such as "ru-RU" selects the Russian texts,
        ' while every other culture gets the English branch.
        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
            lblServer.Text = "Имя сервера:"
            nToolTip.SetToolTip(txtServer, "Имя SQL сервера, к которому необходимо получить доступ." & vbCrLf &
                                "В большинстве случаев совпадает с физическим именем сервера, на котором установлен SQL." & vbCrLf &
                                "Если на физическом сервере установлено несколько экземпляров SQL серверов," & vbCrLf &
                                "то имя состоит из имени сервера и экземпляра, разделенными обратной косой чертой (\).")

            lblBase.Text = "Имя базы:"
            nToolTip.SetToolTip(txtBase, "Имя базы данных")

            lblLogin.Text = "Пользователь:"
            nToolTip.SetToolTip(txtLogin, "Имя пользователя (логин), под которым осуществляется подключение к SQL серверу")

            lblPassword.Text = "Пароль:"
            nToolTip.SetToolTip(txtPassword, "Пароль пользователя, под которым осуществляется подключение к SQL серверу")

            btnOk.Text = "Ok"
            nToolTip.SetToolTip(btnOk, "Осуществить попытку подключения к SQL серверу в соответствии со введенными параметрами")

            btnCancel.Text = "Отмена"
            nToolTip.SetToolTip(btnCancel, "Закрыть окно ввода параметров подключения")

            btnMore.Text = "Детально>>>"
            nToolTip.SetToolTip(btnMore, "Показать/скрыть панель дополнительных параметров подключения")

            lblLibrary.Text = "Библиотека:"
            nToolTip.SetToolTip(txtLibrary, "Имя сетевой библиотеки, при помощи которой осуществляется подключение к SQL серверу." & vbCrLf &
                                            "Указывается системным администратором." & vbCrLf &
                                            "В большинстве случаев не заполняется.")

            lblAdress.Text = "Адрес:"
            nToolTip.SetToolTip(txtAddress, "Адрес (имя хоста или его IP адрес), для поиска SQL сервера." & vbCrLf &
                                            "Заполняется только при использовании протокола подключения TCP/IP.")

            lblPort.Text = "Номер порта:"
            nToolTip.SetToolTip(txtPort, "Номер порта, по которому осуществляется подключение к SQL серверу." & vbCrLf &
                                         "Указывается системным администратором." & vbCrLf &
                                         "В большинстве случаев является стандартным (1433) и не заполняется.")

            lblProvider.Text = "SQL провайдер:"
            nToolTip.SetToolTip(cmbProvider, "Провайдер, при помощи которого осуществляется подключение к SQL серверу через ADODB." & vbCrLf &
                                             "Стандартный провайдер, SQLOLEDB, как правило, входит в состав операционной системы." & vbCrLf &
                                             "Выбор остальных целесообразен только в случае установки на локальную машину SQLClient.")

            ListsMenu.Items(0).Text = "Добавить в список"
            ListsMenu.Items(1).Text = "Удалить из списка"
            ListsMenu.Items(2).Text = "Очистить список"
            ListsMenu.Items(3).Text = "Авторизация Windows"

            ListsMenu.Items(0).ToolTipText = "Добавить текущий элемент в список"
            ListsMenu.Items(1).ToolTipText = "Удалить текущий элемент из списка"
            ListsMenu.Items(2).ToolTipText = "Очистить весь список сохраненных элементов"
            ListsMenu.Items(3).ToolTipText = "Подключаться к базе под текущим пользователем Windows"


            Me.Text = "Параметры соединения"
        Else
            lblServer.Text = "Server Name:"
            nToolTip.SetToolTip(txtServer, "The name of the SQL server that you want to access." & vbCrLf &
                                           "In most cases, the same as the physical name of the server on which you installed SQL.")

            lblBase.Text = "Base Name:"
            nToolTip.SetToolTip(txtBase, "Specifies the name of the database to be used after the connection is established")

            lblLogin.Text = "Login:"
            nToolTip.SetToolTip(txtLogin, "The user ID to be used when connecting to SQL Server")

            lblPassword.Text = "Password:"
            nToolTip.SetToolTip(txtPassword, "Specifies the Password to be used when connecting to the SQL server")

            btnOk.Text = "Ok"
            nToolTip.SetToolTip(btnOk, "Try to connect to the SQL server")

            btnCancel.Text = "Cancel"
            nToolTip.SetToolTip(btnCancel, "Close this window")

            btnMore.Text = "More >>>"
            nToolTip.SetToolTip(btnMore, "Show/hide of pane containing additional parameters")

            lblLibrary.Text = "Library Name:"
            nToolTip.SetToolTip(txtLibrary, "Specifies that the name of the network component that is used to communicate with the SQL Server." & vbCrLf &
                                            "Specified by the system administrator." & vbCrLf &
                                            "In most cases, do not fill out.")

            lblAdress.Text = "Address:"
            nToolTip.SetToolTip(txtAddress, "Specifies the network address of an instance of the database server.")

            lblPort.Text = "Port Number:"
            nToolTip.SetToolTip(txtPort, "TCP/IP port number [RFC793] on which a SQL server instance is hosted." & vbCrLf &
                                         "Specified by the system administrator." & vbCrLf &
                                         "In most cases, it is left as standard (1433) and does not fill out.")

            lblProvider.Text = "Provider:"
            nToolTip.SetToolTip(cmbProvider, "Select the name of the SQL OLE DB provider.")

            Me.Text = "Login Parameters"
        End If

        ' A non-empty DialogCaption default replaces the localized title; an empty one keeps it.
        If mdDefaultValues.Item("DialogCaption").Value.Length > 0 Then Me.Text = mdDefaultValues.Item("DialogCaption").Value

        ' All three buttons share btnDialog_Click, which compares sender against each button.
        AddHandler btnCancel.Click, AddressOf btnDialog_Click
        AddHandler btnMore.Click, AddressOf btnDialog_Click
        AddHandler btnOk.Click, AddressOf btnDialog_Click

        ' Both check boxes share one handler that keeps them mutually exclusive.
        AddHandler chTCP.CheckedChanged, AddressOf chDialog_CheckedChanged
        AddHandler chMulti.CheckedChanged, AddressOf chDialog_CheckedChanged

        ' Every text change, including those made by LoadParameters, reruns CheckState so the Ok
        ' button follows the fields.
        AddHandler txtAddress.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler txtBase.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler txtLibrary.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler txtLogin.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler txtPassword.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler txtPort.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler txtServer.TextChanged, AddressOf txtDialog_TextChanged
        AddHandler cmbProvider.TextChanged, AddressOf txtDialog_TextChanged

        ' Only these four labels open the list menu, matching the four text boxes whose
        ' autocomplete lists ReloadLists and GetTextFromList handle.
        AddHandler lblAdress.MouseUp, AddressOf lblDialog_MouseUp
        AddHandler lblBase.MouseUp, AddressOf lblDialog_MouseUp
        AddHandler lblLogin.MouseUp, AddressOf lblDialog_MouseUp
        AddHandler lblServer.MouseUp, AddressOf lblDialog_MouseUp

        ' The MouseUp, KeyUp and Enter handlers work together, using ControlName, to select all
        ' text when a box is entered.
        AddHandler txtAddress.MouseUp, AddressOf txtDialog_MouseUp
        AddHandler txtBase.MouseUp, AddressOf txtDialog_MouseUp
        AddHandler txtLibrary.MouseUp, AddressOf txtDialog_MouseUp
        AddHandler txtLogin.MouseUp, AddressOf txtDialog_MouseUp
        AddHandler txtPassword.MouseUp, AddressOf txtDialog_MouseUp
        AddHandler txtPort.MouseUp, AddressOf txtDialog_MouseUp
        AddHandler txtServer.MouseUp, AddressOf txtDialog_MouseUp

        AddHandler txtAddress.KeyUp, AddressOf txtDialog_KeyUp
        AddHandler txtBase.KeyUp, AddressOf txtDialog_KeyUp
        AddHandler txtLibrary.KeyUp, AddressOf txtDialog_KeyUp
        AddHandler txtLogin.KeyUp, AddressOf txtDialog_KeyUp
        AddHandler txtPassword.KeyUp, AddressOf txtDialog_KeyUp
        AddHandler txtPort.KeyUp, AddressOf txtDialog_KeyUp
        AddHandler txtServer.KeyUp, AddressOf txtDialog_KeyUp

        AddHandler txtAddress.Enter, AddressOf txtDialog_Enter
        AddHandler txtBase.Enter, AddressOf txtDialog_Enter
        AddHandler txtLibrary.Enter, AddressOf txtDialog_Enter
        AddHandler txtLogin.Enter, AddressOf txtDialog_Enter
        AddHandler txtPassword.Enter, AddressOf txtDialog_Enter
        AddHandler txtPort.Enter, AddressOf txtDialog_Enter
        AddHandler txtServer.Enter, AddressOf txtDialog_Enter

        ' Order matters: the fields must be loaded before Collaps sets the layout and before
        ' CheckState decides whether Ok is enabled.
        LoadParameters()
        Collaps()
        CheckState()
    End Sub

    Public Sub Expand()
        On Error Resume Next
        ' The border size is Height minus ClientSize.Height, so the client area ends at
        ' cmbProvider's bottom plus a margin equal to txtServer.Top; with Bottom 240, border 39
        ' and Top 12 the height is 291. The width leaves a right margin equal to btnOk.Left.
        Me.Height = cmbProvider.Bottom + (Me.Height - Me.ClientSize.Height) + txtServer.Top
        Me.Width = txtBase.Left + txtBase.Width + (Me.Width - Me.ClientSize.Width) + btnOk.Left

        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
            btnMore.Text = "Скрыть <<<"
        Else
            btnMore.Text = "Less <<<"
        End If


        ' The advanced controls take part in Tab order only while they are visible, so Tab does
        ' not move focus into the cut-off area.
        chMulti.TabStop = True
        chTCP.TabStop = True
        txtLibrary.TabStop = True
        txtAddress.TabStop = True
        txtPort.TabStop = True
        cmbProvider.TabStop = True

        Expanded = True
    End Sub

    Public Sub Collaps()
        On Error Resume Next
        ' The form is cut at GroupBox1.Top, which hides the group box and everything below it; the
        ' width formula is the same as in Expand.
        Me.Height = GroupBox1.Top + (Me.Height - Me.ClientSize.Height) + txtServer.Top
        Me.Width = txtBase.Left + txtBase.Width + (Me.Width - Me.ClientSize.Width) + btnOk.Left

        If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
            btnMore.Text = "Детально>>>"
        Else
            btnMore.Text = "More >>>"
        End If

        chMulti.TabStop = False
        chTCP.TabStop = False
        txtLibrary.TabStop = False
        txtAddress.TabStop = False
        txtPort.TabStop = False
        cmbProvider.TabStop = False

        Expanded = False
    End Sub

    Public Sub CheckState()
        On Error Resume Next
        ' Ok starts disabled, and each failed rule below exits early, leaving it disabled.
        btnOk.Enabled = False

        ' Multi mode needs a server name and TCP mode needs an address; for example, TCP checked
        ' with an empty address exits even when the server name is filled.
        If (txtServer.Text.Length = 0 And Not chTCP.Checked) Or (chTCP.Checked And txtAddress.Text.Length = 0) Then Exit Sub
        If txtBase.Text.Length = 0 Then Exit Sub

        ' Login and password are both required unless menu item 3 is checked; with it checked the
        ' login box holds the placeholder text and an empty password still passes.
        If (txtLogin.Text.Length = 0 Or txtPassword.Text.Length = 0) And Not CType(ListsMenu.Items(3), ToolStripButton).Checked Then Exit Sub

        btnOk.Enabled = True
    End Sub

    Public Sub LoadParameters()
        On Error Resume Next
        ' This writes into the shared defaults, so integrated-only mode always counts as enabled
        ' for the rest of this method.
        If mdDefaultValues.Item("IntegratedSecurityOnly").Value Then mdDefaultValues.Item("EnabledIntegratedSecurity").Value = True

        cmbProvider.Items.Clear()
        cmbProvider.Items.AddRange(New Object() _
                                   {
                                       "SQLOLEDB",
                                       "SQLNCLI10",
                                       "SQLNCLI11"
                                   })

        txtServer.Text = mdConnectionParameters.Item("ServerName").Value
        ' The password is never prefilled and must be typed on each showing.
        txtPassword.Text = ""

        ' Only the exact value "Multi" checks chMulti; any other Protocol value, empty included,
        ' selects TCP.
        chMulti.Checked = If(mdConnectionParameters.Item("Protocol").Value = "Multi", True, False)
        chTCP.Checked = If(mdConnectionParameters.Item("Protocol").Value <> "Multi", True, False)
        ' Each protocol keeps its own library value under its own key, and btnDialog_Click writes
        ' it back the same way.
        If mdConnectionParameters.Item("Protocol").Value = "Multi" Then
            txtLibrary.Text = mdConnectionParameters.Item("MultiLib").Value
        Else
            txtLibrary.Text = mdConnectionParameters.Item("TCPLib").Value
        End If

        txtAddress.Enabled = mdConnectionParameters.Item("Protocol").Value <> "Multi"
        txtAddress.Text = mdConnectionParameters.Item("Adress").Value

        txtPort.Text = mdConnectionParameters.Item("Port").Value
        txtPort.Enabled = mdConnectionParameters.Item("Protocol").Value <> "Multi"

        cmbProvider.Text = mdConnectionParameters.Item("Provider").Value
        txtBase.Text = mdConnectionParameters.Item("DataBaseName").Value

        CType(ListsMenu.Items(3), ToolStripButton).Checked = (mdConnectionParameters.Item("IntegratedSecutity").Value Or mdDefaultValues.Item("IntegratedSecurityOnly").Value) And mdDefaultValues.Item("EnabledIntegratedSecurity").Value
        txtLogin.Text = mdConnectionParameters.Item("UserName").Value
        ' An empty saved provider falls back to the first list entry.
        If cmbProvider.Text.Length = 0 Then cmbProvider.Text = "SQLOLEDB"

        txtAddress.Enabled = chTCP.Checked
        txtPort.Enabled = chTCP.Checked

        ' The toggle is hidden when integrated security is disabled and also when it is the only
        ' mode, so in that case the user cannot switch it off.
        ListsMenu.Items(3).Visible = mdDefaultValues.Item("EnabledIntegratedSecurity").Value And (mdDefaultValues.Item("IntegratedSecurityOnly").Value = False)
        CType(ListsMenu.Items(3), ToolStripButton).Visible = mdDefaultValues.Item("EnabledIntegratedSecurity").Value And (mdDefaultValues.Item("IntegratedSecurityOnly").Value = False)
        mdStoreMessageToLog("ListsMenu.Items(3).Visible = " & ListsMenu.Items(3).Visible, -1)

        ' This must follow the txtLogin assignment above so that the placeholder replaces a saved
        ' user name when integrated security is on.
        CheckIntegratedState(CType(ListsMenu.Items(3), ToolStripButton).Checked)

        ReloadLists()
    End Sub

    Public Sub ReloadLists()
        On Error Resume Next
        txtServer.AutoCompleteCustomSource.Clear()
        ' Each history string holds its entries separated by Chr(124); txtBase draws its entries
        ' from ServerNameHSTR.
        txtServer.AutoCompleteCustomSource.AddRange(SQLServerHSTR.Split(Chr(124)))

        txtBase.AutoCompleteCustomSource.Clear()
        txtBase.AutoCompleteCustomSource.AddRange(ServerNameHSTR.Split(Chr(124)))

        txtLogin.AutoCompleteCustomSource.Clear()
        txtLogin.AutoCompleteCustomSource.AddRange(UserNameHSTR.Split(Chr(124)))

        txtAddress.AutoCompleteCustomSource.Clear()
        txtAddress.AutoCompleteCustomSource.AddRange(AdressHSTR.Split(Chr(124)))
    End Sub

    ''' <summary>
    ''' Empties the whole list of the given box, then rebuilds the shared strings and saves them,
    ''' the same sequence the add and remove methods follow.
    ''' </summary>
    Public Sub ClearValueFromList(txtControl As TextBox)
        On Error Resume Next
        txtControl.AutoCompleteCustomSource.Clear()
        GetTextFromList()

        SaveLists()
    End Sub

    Public Sub SaveLists()
        SaveRegistry()
    End Sub

    Public Sub RemoveValueFromList(strValue As String, txtControl As TextBox)
        On Error Resume Next
        ' Removing a value that is not in the list returns before anything is rebuilt or saved.
        If Not txtControl.AutoCompleteCustomSource.Contains(strValue) Then Exit Sub
        txtControl.AutoCompleteCustomSource.Remove(strValue)
        GetTextFromList()

        SaveLists()
    End Sub

    Public Sub AddValueFromList(strValue As String, txtControl As TextBox)
        On Error Resume Next
        ' A duplicate is not added, and nothing is saved in that case.
        If txtControl.AutoCompleteCustomSource.Contains(strValue) Then Exit Sub
        txtControl.AutoCompleteCustomSource.Add(strValue)
        GetTextFromList()

        SaveLists()
    End Sub

    ''' <summary>
    ''' Rebuilds the four shared history strings from the autocomplete lists and must run before
    ''' SaveRegistry for list edits to be stored. An empty list gives ""; a list of "a" and "b"
    ''' gives "a" &amp; Chr(124) &amp; "b".
    ''' </summary>
    Public Sub GetTextFromList()
        On Error Resume Next
        Dim strItems As String()
        If txtServer.AutoCompleteCustomSource.Count = 0 Then
            SQLServerHSTR = ""
        Else
            ReDim strItems(txtServer.AutoCompleteCustomSource.Count - 1)
            txtServer.AutoCompleteCustomSource.CopyTo(strItems, 0)
            SQLServerHSTR = Join(strItems, Chr(124))
        End If
        If txtBase.AutoCompleteCustomSource.Count = 0 Then
            ServerNameHSTR = ""
        Else
            ReDim strItems(txtBase.AutoCompleteCustomSource.Count - 1)
            txtBase.AutoCompleteCustomSource.CopyTo(strItems, 0)
            ServerNameHSTR = Join(strItems, Chr(124))
        End If
        If txtLogin.AutoCompleteCustomSource.Count = 0 Then
            UserNameHSTR = ""
        Else
            ReDim strItems(txtLogin.AutoCompleteCustomSource.Count - 1)
            txtLogin.AutoCompleteCustomSource.CopyTo(strItems, 0)
            UserNameHSTR = Join(strItems, Chr(124))
        End If
        If txtAddress.AutoCompleteCustomSource.Count = 0 Then
            AdressHSTR = ""
        Else
            ReDim strItems(txtAddress.AutoCompleteCustomSource.Count - 1)
            txtAddress.AutoCompleteCustomSource.CopyTo(strItems, 0)
            AdressHSTR = Join(strItems, Chr(124))
        End If
    End Sub

    Private Sub menuItem_Click(sender As Object, e As EventArgs)
        On Error Resume Next
        ' sender and ListsMenu.Tag are used late-bound; Tag must already hold the TextBox set by
        ' lblDialog_MouseUp for the three list actions.
        If String.Compare(sender.Name, "AddFromList", True) = 0 Then
            AddValueFromList(ListsMenu.Tag.Text, ListsMenu.Tag)
        ElseIf String.Compare(sender.Name, "RemoveFromList", True) = 0 Then
            RemoveValueFromList(ListsMenu.Tag.Text, ListsMenu.Tag)
        ElseIf String.Compare(sender.Name, "ClearList", True) = 0 Then
            ClearValueFromList(ListsMenu.Tag)
        ElseIf String.Compare(sender.Name, "Integrated", True) = 0 Then
            ' The button does not toggle itself, so it is flipped here and the login boxes are
            ' then updated to match.
            CType(ListsMenu.Items(3), ToolStripButton).Checked = Not CType(ListsMenu.Items(3), ToolStripButton).Checked
            CheckIntegratedState(CType(ListsMenu.Items(3), ToolStripButton).Checked)
        End If
    End Sub

    ''' <summary>
    ''' When integrated security is on, both credential boxes are locked and the login shows a
    ''' placeholder. When it is turned off, the login is cleared only if it still holds that exact
    ''' placeholder, so a real name is kept. Each text change here also reruns CheckState.
    ''' </summary>
    Public Sub CheckIntegratedState(IState As Boolean)
        On Error Resume Next
        If IState Then
            txtLogin.Enabled = False
            txtPassword.Enabled = False
            txtLogin.Text = "Windows security"
        Else
            txtLogin.Enabled = True
            txtPassword.Enabled = True
            If txtLogin.Text = "Windows security" Then
                txtLogin.Text = ""
            End If
        End If
    End Sub

    Private Sub btnDialog_Click(sender As Object, e As EventArgs)
        Dim intRetVal As Int32 = 0
        On Error Resume Next

        ' Ok copies every field into mdConnectionParameters before calling GetSQLConnect.
        If sender.Equals(btnOk) Then
            mdConnectionParameters.Item("ServerName").Value = txtServer.Text
            mdConnectionParameters.Item("Password").Value = txtPassword.Text


            If chMulti.Checked Then
                mdConnectionParameters.Item("Protocol").Value = "Multi"
            Else
                mdConnectionParameters.Item("Protocol").Value = "TCP"
            End If
            If mdConnectionParameters.Item("Protocol").Value = "Multi" Then
                mdConnectionParameters.Item("MultiLib").Value = txtLibrary.Text
            Else
                mdConnectionParameters.Item("TCPLib").Value = txtLibrary.Text
            End If
            mdConnectionParameters.Item("Adress").Value = txtAddress.Text
            mdConnectionParameters.Item("Port").Value = txtPort.Text
            mdConnectionParameters.Item("Provider").Value = cmbProvider.Text

            mdConnectionParameters.Item("DataBaseName").Value = txtBase.Text

            mdConnectionParameters.Item("IntegratedSecutity").Value = CType(ListsMenu.Items(3), ToolStripButton).Checked

            ' Under integrated security the user name is stored empty, so the placeholder text in
            ' txtLogin is never written to the parameters.
            If mdConnectionParameters.Item("IntegratedSecutity").Value Then
                mdConnectionParameters.Item("UserName").Value = ""
            Else
                mdConnectionParameters.Item("UserName").Value = txtLogin.Text
            End If

            ' Result 0 saves the lists and closes with OK, result 2 counts a retry, and any other
            ' result closes with Cancel.
            intRetVal = GetSQLConnect(True, Me.Handle.ToInt32)
            If intRetVal = 0 Then
                GetTextFromList()
                SaveRegistry()
                AttemptCount = 0

                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            ElseIf intRetVal = 2 Then
                ' Three results of 2 in a row give counts 1, 2 and 3; only the third passes True
                ' to StoreNSDtoDB and closes the dialog with Cancel.
                AttemptCount += 1
                txtPassword.Text = ""

                StoreNSDtoDB(AttemptCount >= 3)

                If AttemptCount >= 3 Then
                    AttemptCount = 0
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                    Me.Close()
                End If

                txtPassword.Focus()
            Else
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                AttemptCount = 0

                Me.Close()
            End If
        ElseIf sender.Equals(btnCancel) Then
            AttemptCount = 0
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        ElseIf sender.Equals(btnMore) Then
            ' btnMore toggles the advanced pane based on Expanded.
            If Expanded Then
                Collaps()
            Else
                Expand()
            End If
        End If
    End Sub

    Private Sub lblDialog_MouseUp(sender As Object, e As MouseEventArgs)
        On Error Resume Next
        ' Only a right-button release opens the list menu.
        If e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub

        If sender.Equals(lblServer) Then
            ListsMenu.Tag = txtServer
        ElseIf sender.Equals(lblBase) Then
            ListsMenu.Tag = txtBase
        ElseIf sender.Equals(lblLogin) Then
            ListsMenu.Tag = txtLogin
        ElseIf sender.Equals(lblAdress) Then
            ListsMenu.Tag = txtAddress
        End If

        ' Add is enabled when the box is enabled, non-empty and its text is not yet listed; Remove
        ' when the text is listed; Clear when the list has entries. A login box disabled by
        ' integrated security disables all three.
        ListsMenu.Items(0).Enabled = ListsMenu.Tag.Enabled And (ListsMenu.Tag.Text.Length > 0) And Not (ListsMenu.Tag.AutoCompleteCustomSource.Contains(ListsMenu.Tag.Text))
        ListsMenu.Items(1).Enabled = ListsMenu.Tag.Enabled And (ListsMenu.Tag.Text.Length > 0) And ListsMenu.Tag.AutoCompleteCustomSource.Contains(ListsMenu.Tag.Text)
        ListsMenu.Items(2).Enabled = ListsMenu.Tag.Enabled And (ListsMenu.Tag.AutoCompleteCustomSource.Count > 0)

        ' The point comes from the mouse event, so it is relative to the clicked label, which is
        ' passed as the menu's owner.
        ListsMenu.Show(sender, New System.Drawing.Point(e.X, e.Y))
    End Sub

    Private Sub chDialog_CheckedChanged(sender As Object, e As EventArgs)
        On Error Resume Next
        ' Setting the other box raises this handler again, but the value it then assigns already
        ' matches, so the recursion stops after one round.
        If sender.Equals(chTCP) Then
            chMulti.Checked = Not chTCP.Checked
        Else
            chTCP.Checked = Not chMulti.Checked
        End If

        ' Address and port only apply to TCP, so they are enabled together with chTCP.
        txtAddress.Enabled = chTCP.Checked
        txtPort.Enabled = chTCP.Checked
    End Sub

    Private Sub txtDialog_TextChanged(sender As Object, e As EventArgs)
        On Error Resume Next
        ' Every watched field shares this single re-check of the Ok button.
        CheckState()
    End Sub

    Private Sub frmNewLogin_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        On Error Resume Next

        ' Focus goes to the first empty field in the order server, database, login; when all three
        ' are filled it goes to the password, which LoadParameters always leaves empty.
        If txtServer.Text.Length = 0 Then
            txtServer.Focus()
        ElseIf txtBase.Text.Length = 0 Then
            txtBase.Focus()
        ElseIf txtLogin.Text.Length = 0 Then
            txtLogin.Focus()
        Else
            txtPassword.Focus()
        End If
        ' The dialog is collapsed again on every showing, so it always opens without the advanced
        ' pane.
        Collaps()
    End Sub

    Private Sub txtDialog_MouseUp(sender As Object, e As MouseEventArgs)
        On Error Resume Next
        ' SelectAll is repeated only on the left-click that gave the box focus, since that click
        ' can move the caret after Enter; later clicks place the caret normally because
        ' ControlName is cleared here.
        If e.Button = Windows.Forms.MouseButtons.Left And Me.ControlName = sender.Name Then sender.SelectAll()
        Me.ControlName = ""
    End Sub

    Private Sub txtDialog_Enter(sender As Object, e As EventArgs)
        On Error Resume Next
        ' Remembered so that the MouseUp of the same focusing click can repeat SelectAll.
        Me.ControlName = sender.Name
        sender.SelectAll()
    End Sub

    Private Sub txtDialog_KeyUp(sender As Object, e As KeyEventArgs)
        On Error Resume Next
        Me.ControlName = ""
        ' The password box is skipped, so Enter there does not move focus.
        If sender.name = txtPassword.Name Then Exit Sub
        ' Enter moves focus forward to the next tab stop, looking inside nested containers and
        ' wrapping around at the end.
        If e.KeyCode = Keys.Enter Then Me.SelectNextControl(sender, True, True, True, True)
    End Sub
End Class
