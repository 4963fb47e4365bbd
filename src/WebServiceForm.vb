''' <summary>
''' Base of the account dialogs: e-mail and password, sent by Send when OK is clicked. An empty field
''' or a refused request leaves the dialog open with the reason shown.
''' </summary>
Public MustInherit Class WebServiceForm
    Inherits Form

    Protected m_manager As WebServicesManager
    Friend m_emailTextBox As New TextBox With {.Width = 240}
    Friend m_passwordTextBox As New TextBox With {.Width = 240, .UseSystemPasswordChar = True}
    ''' <summary>
    ''' A maximum width of 240 with a height of 0 makes long messages wrap at 240 pixels while the
    ''' label grows downward.
    ''' </summary>
    Friend m_messageLabel As New Label With {.AutoSize = True, .MaximumSize = New Size(240, 0), .ForeColor = Color.DarkRed}
    Friend WithEvents m_okButton As New Button

    Protected Sub New(ByVal manager As WebServicesManager, ByVal title As String)
        m_manager = manager
        Text = title
        m_okButton.Text = title
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim layout As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(10)}
        layout.Controls.AddRange({New Label With {.Text = "E-mail", .AutoSize = True}, m_emailTextBox,
                                  New Label With {.Text = "Password", .AutoSize = True}, m_passwordTextBox, m_messageLabel, m_okButton, cancel})
        Controls.Add(layout)
        ClientSize = New Size(270, 200)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ' Enter runs the same OK handler, checks included. The OK button has no DialogResult of
        ' its own, so only the handler can close the dialog.
        AcceptButton = m_okButton
        CancelButton = cancel
    End Sub

    ' Sends the request; throws when it is refused
    Protected MustOverride Sub Send()

    Protected Function GetValues() As NameValueCollection
        Return New NameValueCollection From {{"email", m_emailTextBox.Text}, {"password", m_passwordTextBox.Text}}
    End Function

    Private Sub m_okButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_okButton.Click
        ' Empty fields are caught before any request is made. DialogResult stays unset, so a modal
        ' dialog stays open showing the reason.
        If m_emailTextBox.Text = "" Or m_passwordTextBox.Text = "" Then
            m_messageLabel.Text = "Enter your e-mail and password."
            Exit Sub
        End If

        ' Setting DialogResult to OK closes a modal dialog. It is reached only when Send returns
        ' without throwing. Any exception's message, such as a refused request's status, goes to
        ' the label instead.
        Try
            Send()
            DialogResult = DialogResult.OK
        Catch ex As Exception
            m_messageLabel.Text = ex.Message
        End Try
    End Sub
End Class
