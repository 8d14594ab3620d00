' Builds a login dialog entirely in code. The constructor sets the window's behaviour and size,
' then calls AddControls, which places the OK and Cancel buttons, the Address, Port and Login
' labels and three text boxes at fixed pixel positions. Each control gets a Name, so later code
' finds it through Me.Controls.Item by that string rather than through fields. OK and Cancel carry
' DialogResult values, so clicking either one closes a modally shown form with that result. Under
' the ru-RU culture, captions are replaced with Russian text once the controls exist.
Partial Public Class PGSQLLogin

	Public Sub New()
		' The caption found under "DialogCaption" replaces the form text only when it is
		' non-empty; an empty value leaves the default Text in place.
		If mdDefaultValues("DialogCaption").Value.Length > 0 Then
			Me.Text = mdDefaultValues("DialogCaption").Value
		End If
		
		' Without a control box the title bar shows no close button, leaving OK and Cancel as the
		' buttons that dismiss the dialog.
		Me.ControlBox       = False
		
		Me.StartPosition    = FormStartPosition.CenterScreen
		Me.FormBorderStyle  = FormBorderStyle.Sizable
		Me.MinimizeBox      = False
		Me.MaximizeBox      = False
		Me.ShowInTaskbar    = False
		Me.Icon             = My.Resources.Platform_connected_1
		Me.Size             = New Size(291, 299)
		
		' The minimum equals the starting size, so the form can grow but never shrinks below the
		' layout that the hard-coded positions assume.
		Me.MinimumSize      = New Size(291, 299)
		
		Me.TopMost = True
		
		' This has to come after Size is set, because AddControls reads ClientSize to put the
		' buttons at the bottom.
		Me.AddControls
	End Sub
	
	Private Sub AddControls
		' Both buttons share this size, and Cancel's X is derived from it: 3 + 85 + 3 = 91.
		Dim ButtonSize As New Size(85, 23)
		' OK sits in the bottom-left corner with a 3-pixel margin: y = ClientSize.Height - 23 - 3,
		' and Cancel 3 pixels to its right. The Bottom anchor keeps the buttons there when the form
		' is resized.
		Dim OKLocation As New Point(3, Me.ClientSize.Height - ButtonSize.Height - 3)
		Me.Controls.Add(
			New Button With {
				.Text = "OK",
				.Name = "btnOK",
				.DialogResult = DialogResult.OK,
				.TabStop = True,
				.TextAlign = ContentAlignment.MiddleCenter,
				.Size = ButtonSize,
				.Location = OKLocation,
				.Cursor = Cursors.Hand,
				.Anchor = (AnchorStyles.Left Or AnchorStyles.Bottom),
				.FlatStyle = FlatStyle.Flat,
				.ForeColor = Color.DarkBlue
			}
		)
		Me.Controls.Add(
			New Button With {
				.Text = "Cancel",
				.Name = "btnCancel",
				.DialogResult = DialogResult.Cancel,
				.TabStop = True,
				.TextAlign = ContentAlignment.MiddleCenter,
				.Size = ButtonSize,
				.Location = New Point(OKLocation.X + ButtonSize.Width + 3, OKLocation.Y),
				.Cursor = Cursors.Hand,
				.Anchor = (AnchorStyles.Left Or AnchorStyles.Bottom),
				.FlatStyle = FlatStyle.Flat,
				.ForeColor = Color.DarkBlue
			}
		)
		
		Me.Controls.Add(
			New Label With {
				.Name = "lblAddress",
				.Text = "Address",
				.TabStop = False,
				.TextAlign = ContentAlignment.MiddleCenter,
				.Size = New Size(170, 18),
				.Location = New Point(6, 6)
			}
		)
		Me.Controls.Add(
			New Label With {
				.Name = "lblPort",
				.Text = "Port",
				.TabStop = False,
				.TextAlign = ContentAlignment.MiddleCenter,
				.Size = New Size(103, 18),
				.Location = New Point(182, 6)
			}
		)
		Me.Controls.Add(
			New Label With {
				.Name = "lblUser",
				.Text = "Login",
				.TabStop = False,
				.TextAlign = ContentAlignment.MiddleLeft,
				.Size = New Size(130, 18),
				.Location = New Point(6, 47)
			}
		)
		
		' TabIndex 1 to 3 sets the tab order to address, port, then login; the labels have TabStop
		' False, so focus skips them.
		Me.Controls.Add(
			New TextBox With {
				.Name = "txtAddress",
				.Text = "",
				.TabStop = True,
				.TabIndex = 1,
				.BorderStyle = BorderStyle.FixedSingle,
				.TextAlign = HorizontalAlignment.Left,
				.Size = New Size(170, 20),
				.Location = New Point(6, 24)
			}
		)
		Me.Controls.Add(
			New TextBox With {
				.Name = "txtPort",
				.Text = "",
				.TabStop = True,
				.TabIndex = 2,
				.BorderStyle = BorderStyle.FixedSingle,
				.TextAlign = HorizontalAlignment.Right,
				.Size = New Size(103, 20),
				.Location = New Point(182, 24)
			}
		)
		Me.Controls.Add(
			New TextBox With {
				.Name = "txUser",
				.Text = "",
				.TabStop = True,
				.TabIndex = 3,
				.BorderStyle = BorderStyle.FixedSingle,
				.TextAlign = HorizontalAlignment.Left,
				.Size = New Size(149, 20),
				.Location = New Point(156, 46)
			}
		)
		
		' The culture name is upper-cased, so ru-RU matches regardless of case. OK keeps its
		' English text, and the other controls are found by the Name strings set above.
		If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
			Me.Controls.Item("btnCancel").Text = "Отмена"
			
			Me.Controls.Item("lblAddress").Text = "Адрес"
			Me.Controls.Item("lblPort").Text = "Порт"
			Me.Controls.Item("lblUser").Text = "Логин"
		End If
	End Sub
	
	Private Sub AddToolTips
		' Balloon tips are attached only under the ru-RU culture; other cultures get no tooltips
		' from this method.
		Dim ToolTips As New ToolTip With {
			.IsBalloon = True
		}
		
		If System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper = "RU-RU" Then
			ToolTips.SetToolTip(Me.Controls.Item("btnOK"), "")
			ToolTips.SetToolTip(Me.Controls.Item("btnCancel"), "")
			
			ToolTips.SetToolTip(Me.Controls.Item("lblAddress"), "")
			ToolTips.SetToolTip(Me.Controls.Item("lblPort"), "")
			
			ToolTips.SetToolTip(Me.Controls.Item("txtAddress"), "")
			ToolTips.SetToolTip(Me.Controls.Item("txtPort"), "")
			ToolTips.SetToolTip(Me.Controls.Item("lblUser"), "")
			ToolTips.SetToolTip(Me.Controls.Item("txtUser"), "")
			ToolTips.SetToolTip(Me.Controls.Item("chPassword"), "")

			ToolTips.SetToolTip(Me.Controls.Item("btnOK"), "")
		End If
	End Sub
End Class
