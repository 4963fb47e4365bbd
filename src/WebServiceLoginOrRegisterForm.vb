''' <summary>
''' Offers to log in to the web services, or to create an account (with no licence) and then log in.
''' </summary>
Public Class WebServiceLoginOrRegisterForm
    Inherits Form

    Private m_manager As WebServicesManager
    Friend WithEvents m_loginButton As New Button With {.Text = "Log in", .Width = 120}
    Friend WithEvents m_registerButton As New Button With {.Text = "Register", .Width = 120}

    Public Sub New(ByVal manager As WebServicesManager)
        m_manager = manager
        Text = "Web services"
        Dim layout As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(10)}
        layout.Controls.AddRange({New Label With {.Text = "Log in to your web services account, or create one.", .Width = 250, .Height = 40}, m_loginButton, m_registerButton})
        Controls.Add(layout)
        ClientSize = New Size(280, 100)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
    End Sub

    ''' <summary>
    ''' The login dialog's OK is passed on as this form's result, which closes it. Cancelling the
    ''' login leaves this form open so the user can try again or register.
    ''' </summary>
    Private Sub m_loginButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_loginButton.Click
        Using login As New WebServiceLoginForm(m_manager)
            If login.ShowDialog(Me) = DialogResult.OK Then
                DialogResult = DialogResult.OK
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The account is created with an empty serial number and activation key, so it has no licence.
    ''' A successful registration opens the login dialog at once through the login handler, and that
    ''' dialog's OK then closes this form.
    ''' </summary>
    Private Sub m_registerButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_registerButton.Click
        Using register As New WebServiceRegisterForm(m_manager, "", "")
            If register.ShowDialog(Me) = DialogResult.OK Then
                m_loginButton_Click(sender, e)
            End If
        End Using
    End Sub
End Class
