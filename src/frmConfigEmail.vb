' Edits the outgoing-email settings: it loads a ConfigContainerSmtp through the database
' connection of the assigned SettingsEntry, shows it in the controls, and writes the edited values
' back when OK is confirmed. The auth-method combo box drives everything else. Changing it swaps
' the OAuth2 key store, enables only the fields that method uses, and refreshes the token status
' label. The Test and Authorize buttons pass the unsaved in-memory config and the current key
' store to EmailProcessor and frmEmailTest. SettingsEntry must be assigned before the form loads,
' because loading reads the config object that its setter creates.
Imports Valtatia.OAuth2.Smtp
Imports Valtatia.OAuth2.Core

Public Class frmConfigEmail
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pairs an enum value with its display caption so that a combo box can hold the value itself
    ''' and show the caption.
    ''' </summary>
    Private Class KeyText(Of TKey)
        Property Key As TKey
        Property Text As String

        Public Sub New(keyValue As TKey, textValue As String)
            Key = keyValue
            Text = textValue
        End Sub

        ''' <summary>
        ''' A combo box shows each item's ToString, so the list shows the caption rather than the
        ''' type name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Property SettingsEntry As SettingsEntry
        Set(value As SettingsEntry)
            ' VB identifiers are case-insensitive, so _SettingsEntry and _settingsEntry name the
            ' same private field.
            _SettingsEntry = value
            ' Each assignment reloads the config from that connection and replaces any edits held
            ' in _config.
            _Config = ConfigContainerSmtp.Load(_SettingsEntry.SQLConnectionPCS)
        End Set
        Get
            Return _SettingsEntry
        End Get
    End Property

    ''' <summary>
    ''' These lists are the lookup tables that GetKeyTextItem searches when LoadSettings maps stored
    ''' enum values back to combo items.
    ''' </summary>
    Private _smtpAuthMethods As List(Of KeyText(Of SmtpAuthMethod)) = New List(Of KeyText(Of SmtpAuthMethod))
    Private _encryptionMethods As List(Of KeyText(Of EncryptionMethod)) = New List(Of KeyText(Of EncryptionMethod))
    Private _settingsEntry As SettingsEntry
    Private _config As ConfigContainerSmtp
    ''' <summary>
    ''' Holds the key store only for the three OAuth2 methods and is Nothing for the others.
    ''' Authorize and Test use it, and ValidateForm reads its Token.
    ''' </summary>
    Private _keyStore As OAuth2KeyStore

    Private Sub frmConfigEmail_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' The lists must be filled before LoadSettings so that the stored values can be
            ' matched to combo items. Validation runs afterwards because it needs a selected auth
            ' method.
            PopulateAuthMethods()
            PopulateEncryptionMethods()
            LoadSettings()
            ValidateForm()
            UpdateTokenInfoDisplay()
        Catch ex As Exception
            ' Any failure while loading is shown with its exception type and message, and then the
            ' form closes instead of staying half-initialised.
            System.Windows.Forms.MessageBox.Show(Me, $"There was an error opening this screen.{vbNewLine}{vbNewLine}{ex.GetType().Name}: {ex.Message}", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This also fires when LoadSettings assigns SelectedItem, so the key store is chosen here as
    ''' well as in LoadSettings.
    ''' </summary>
    Private Sub cmbEmailAuthMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbEmailAuthMethod.SelectedIndexChanged
        Dim authMethod = CType(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key
        Select Case authMethod
            Case SmtpAuthMethod.None, SmtpAuthMethod.PlainUserPass
                _keyStore = Nothing
            Case SmtpAuthMethod.MicrosoftJWT, SmtpAuthMethod.MicrosoftGraphAPI, SmtpAuthMethod.GoogleGmailAPI
                _keyStore = EmailProcessor.GetKeyStore(CType(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key, _SettingsEntry.SQLConnectionPCS)
            Case Else
                _keyStore = Nothing
        End Select
        ' The key store must be replaced before these calls, because ValidateForm reads the token
        ' of the new store.
        ValidateForm()
        UpdateTokenInfoDisplay()
    End Sub

    ''' <summary>
    ''' Only the controls that ValidateForm checks are wired here. The port and password do not take
    ''' part in enabling the buttons.
    ''' </summary>
    Private Sub Controls_Changed(sender As Object, e As EventArgs) Handles txtEmailServer.TextChanged, cmbEmailEncryption.SelectedIndexChanged, txtEmailUsername.TextChanged, txtEmailSender.TextChanged
        ValidateForm()
        UpdateTokenInfoDisplay()
    End Sub

    Private Sub butTest_Click(sender As Object, e As EventArgs) Handles butTest.Click
        ' Copies the current control values into _config first, so the test dialog uses the
        ' unsaved edits. They are written to the database only if OK later calls SaveSettings.
        UpdateSettings()
        Using frm As New frmEmailTest()
            frm.ConnectionString = _SettingsEntry.SQLConnectionPCS
            frm.Config = Me._Config
            frm.KeyStore = Me._KeyStore
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub butOk_Click(sender As Object, e As EventArgs) Handles butOk.Click
        ' When SSL errors are bypassed, any answer other than Yes returns early. The form stays
        ' open and nothing is saved.
        If cbEmailBypassSslErrors.Checked AndAlso MessageBox.Show(Me, $"WARNING: You have selected to ignore SSL/TLS authentication errors when sending emails!{vbNewLine}{vbNewLine}This has the potential to allow an attacker to intercept, read, and/or modify emails sent, and steal credentials.{vbNewLine}{vbNewLine}Only enable this feature if you have no other choice!{vbNewLine}{vbNewLine}Are you REALLY sure you want to save these settings?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> Windows.Forms.DialogResult.Yes Then
            Return
        End If
        ' UpdateSettings must come before SaveSettings, or the saved config would still hold the
        ' values from when the form loaded.
        UpdateSettings()
        SaveSettings()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes without calling Save. Edits that a Test click copied into _config stay in memory
    ''' only.
    ''' </summary>
    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The order added here is the order shown in the combo box, and the list is cleared first so
    ''' repeated calls do not duplicate entries.
    ''' </summary>
    Private Sub PopulateAuthMethods()
        _smtpAuthMethods.Clear()
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.None, "No auth or IP-based auth"))
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.PlainUserPass, "Plain SMTP user/pass"))
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.MicrosoftJWT, "Microsoft SMTP using OAuth2"))
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.MicrosoftGraphAPI, "Microsoft Graph API"))
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.GoogleGmailAPI, "Google Gmail API"))

        cmbEmailAuthMethod.Items.Clear()
        For Each kvp In _smtpAuthMethods
            cmbEmailAuthMethod.Items.Add(kvp)
        Next
    End Sub

    ''' <summary>
    ''' Holds the same items as the combo box, so GetKeyTextItem returns objects that SelectedItem
    ''' can match by reference.
    ''' </summary>
    Private Sub PopulateEncryptionMethods()
        _encryptionMethods.Clear()
        _encryptionMethods.Add(New KeyText(Of EncryptionMethod)(EncryptionMethod.None, "None"))
        _encryptionMethods.Add(New KeyText(Of EncryptionMethod)(EncryptionMethod.SSL_TLS, "SSL"))
        _encryptionMethods.Add(New KeyText(Of EncryptionMethod)(EncryptionMethod.StartTls, "StartTLS"))

        cmbEmailEncryption.Items.Clear()
        For Each kvp In _encryptionMethods
            cmbEmailEncryption.Items.Add(kvp)
        Next
    End Sub

    ''' <summary>
    ''' For each auth method, enables only the fields that method uses. Test and OK are enabled only
    ''' when that method's required inputs are present. Every case sets every control, so no state
    ''' from a previous selection is left over.
    ''' </summary>
    Private Sub ValidateForm()
        Select Case CType(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key
            Case SmtpAuthMethod.None
                lblEmailServer.Enabled = True
                txtEmailServer.Enabled = True
                lblEmailPort.Enabled = True
                nudEmailPort.Enabled = True
                lblEmailEncryption.Enabled = True
                cmbEmailEncryption.Enabled = True
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = False
                ' Example: the server and sender are filled in but no encryption is selected
                ' (SelectedIndex -1). Test and OK then stay disabled.
                butTest.Enabled = Not String.IsNullOrEmpty(txtEmailServer.Text) AndAlso cmbEmailEncryption.SelectedIndex >= 0 AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = Not String.IsNullOrEmpty(txtEmailServer.Text) AndAlso cmbEmailEncryption.SelectedIndex >= 0 AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
            Case SmtpAuthMethod.PlainUserPass
                lblEmailServer.Enabled = True
                txtEmailServer.Enabled = True
                lblEmailPort.Enabled = True
                nudEmailPort.Enabled = True
                lblEmailEncryption.Enabled = True
                cmbEmailEncryption.Enabled = True
                lblEmailUsername.Enabled = True
                txtEmailUsername.Enabled = True
                lblEmailPassword.Enabled = True
                txtEmailPassword.Enabled = True
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = False
                ' Plain auth also requires a username. The password is not checked, so an empty
                ' password still allows saving.
                butTest.Enabled = Not String.IsNullOrEmpty(txtEmailServer.Text) AndAlso cmbEmailEncryption.SelectedIndex >= 0 AndAlso Not String.IsNullOrEmpty(txtEmailUsername.Text) AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = Not String.IsNullOrEmpty(txtEmailServer.Text) AndAlso cmbEmailEncryption.SelectedIndex >= 0 AndAlso Not String.IsNullOrEmpty(txtEmailUsername.Text) AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
            Case SmtpAuthMethod.MicrosoftJWT
                lblEmailServer.Enabled = False
                txtEmailServer.Enabled = False
                lblEmailPort.Enabled = False
                nudEmailPort.Enabled = False
                lblEmailEncryption.Enabled = True
                cmbEmailEncryption.Enabled = True
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = True
                ' Microsoft SMTP OAuth2 also needs a username that can be read from the token,
                ' because the server and user fields are disabled for this method.
                butTest.Enabled = _KeyStore.Token IsNot Nothing AndAlso EmailProcessor.TryGetUsernameFromToken(_keyStore.Token) IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = _KeyStore.Token IsNot Nothing AndAlso EmailProcessor.TryGetUsernameFromToken(_keyStore.Token) IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
            Case SmtpAuthMethod.MicrosoftGraphAPI
                lblEmailServer.Enabled = False
                txtEmailServer.Enabled = False
                lblEmailPort.Enabled = False
                nudEmailPort.Enabled = False
                lblEmailEncryption.Enabled = False
                cmbEmailEncryption.Enabled = False
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = True
                ' The Graph and Gmail APIs only need a token and a sender. Unlike the SMTP OAuth2
                ' case, no username is required from the token.
                butTest.Enabled = _KeyStore.Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = _KeyStore.Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
            Case SmtpAuthMethod.GoogleGmailAPI
                lblEmailServer.Enabled = False
                txtEmailServer.Enabled = False
                lblEmailPort.Enabled = False
                nudEmailPort.Enabled = False
                lblEmailEncryption.Enabled = False
                cmbEmailEncryption.Enabled = False
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = True
                butTest.Enabled = _KeyStore.Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = _KeyStore.Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
            ' An unrecognised method disables every input and both action buttons.
            Case Else
                lblEmailServer.Enabled = False
                txtEmailServer.Enabled = False
                lblEmailPort.Enabled = False
                nudEmailPort.Enabled = False
                lblEmailEncryption.Enabled = False
                cmbEmailEncryption.Enabled = False
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = False
                txtEmailSender.Enabled = False
                butAuthorize.Enabled = False
                butTest.Enabled = False
                butOk.Enabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Fetches a fresh key store from EmailProcessor instead of using _keyStore, so the label
    ''' reflects whatever GetKeyStore returns for the selected method.
    ''' </summary>
    Private Sub UpdateTokenInfoDisplay()
        Dim authMethod = CType(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key
        Select Case authMethod
            Case SmtpAuthMethod.None, SmtpAuthMethod.PlainUserPass
                lblTokenInfo.Text = "OAuth2 tokens are not available for the selected authentication method."
                lblTokenInfo.ForeColor = Color.Gray
                Return
            Case SmtpAuthMethod.MicrosoftJWT
                Dim keyStore = EmailProcessor.GetKeyStore(authMethod, _SettingsEntry.SQLConnectionPCS)
                If keyStore.Token Is Nothing Then
                    lblTokenInfo.Text = "No token acquired yet. Please click ""Authorize..."" below to obtain a token."
                    lblTokenInfo.ForeColor = Color.Red
                Else
                    ' A missing refresh token is reported first, before the username check. Such a
                    ' token is shown in red even if it has a username.
                    If keyStore.Token.RefreshToken Is Nothing Then
                        lblTokenInfo.Text = "A token was acquired, but it does not contain a refresh token. This may cause issues when the token expires."
                        lblTokenInfo.ForeColor = Color.Red
                    ElseIf EmailProcessor.TryGetUsernameFromToken(keyStore.Token) Is Nothing Then
                        lblTokenInfo.Text = "A token was acquired, but email address was not captured. Sending will fail."
                        lblTokenInfo.ForeColor = Color.Red
                    Else
                        lblTokenInfo.Text = $"A valid, refreshable token is available. Username is ""{EmailProcessor.TryGetUsernameFromToken(keyStore.Token)}""."
                        lblTokenInfo.ForeColor = Color.Green
                    End If
                End If
                Return
            Case SmtpAuthMethod.MicrosoftGraphAPI, SmtpAuthMethod.GoogleGmailAPI
                Dim keyStore = EmailProcessor.GetKeyStore(authMethod, _SettingsEntry.SQLConnectionPCS)
                If keyStore.Token Is Nothing Then
                    lblTokenInfo.Text = "No token acquired yet. Please click ""Authorize..."" below to obtain a token."
                    lblTokenInfo.ForeColor = Color.Red
                Else
                    If keyStore.Token.RefreshToken Is Nothing Then
                        lblTokenInfo.Text = "A token was acquired, but it does not contain a refresh token. This may cause issues when the token expires."
                        lblTokenInfo.ForeColor = Color.Red
                    ElseIf EmailProcessor.TryGetUsernameFromToken(keyStore.Token) Is Nothing Then
                        lblTokenInfo.Text = "A valid, refreshable token is available."
                        lblTokenInfo.ForeColor = Color.Green
                    Else
                        lblTokenInfo.Text = $"A valid, refreshable token is available. Username is ""{EmailProcessor.TryGetUsernameFromToken(keyStore.Token)}""."
                        lblTokenInfo.ForeColor = Color.Green
                    End If
                End If
            ' Has no Return, unlike the cases above. Nothing follows the Select, so control ends
            ' the same way.
            Case Else
                lblTokenInfo.Text = $"Unhandled auth method {authMethod}"
                lblTokenInfo.ForeColor = Color.Gray
        End Select

    End Sub

    ''' <summary>
    ''' Assigning SelectedItem to the auth combo fires its change handler, which runs validation
    ''' while the other fields still hold their designer values. The later text assignments trigger
    ''' validation again through Controls_Changed.
    ''' </summary>
    Private Sub LoadSettings()
        ' If the stored method has no matching item, GetKeyTextItem returns Nothing and the combo
        ' is left with no selection.
        Me.cmbEmailAuthMethod.SelectedItem = GetKeyTextItem(Of SmtpAuthMethod)(_Config.SMTPAuthMethod, _smtpAuthMethods)
        Me.txtEmailServer.Text = _Config.SMTPServer
        Me.nudEmailPort.Value = _Config.SMTPPort
        Me.cmbEmailEncryption.SelectedItem = GetKeyTextItem(Of EncryptionMethod)(_Config.SMTPEncryptionMethod, _encryptionMethods)
        Me.txtEmailUsername.Text = _Config.SMTPUser
        Me.txtEmailPassword.Text = _Config.SMTPPassword
        Me.txtEmailSender.Text = _Config.SMTPEmailFrom
        Me.cbEmailBypassSslErrors.Checked = _Config.SMTPBypassSslErrors

        ' Sets the key store directly from the stored method, so it is correct even when setting
        ' SelectedItem did not raise a change event.
        Select Case _Config.SMTPAuthMethod
            Case SmtpAuthMethod.None, SmtpAuthMethod.PlainUserPass
                _keyStore = Nothing
            Case SmtpAuthMethod.MicrosoftJWT, SmtpAuthMethod.MicrosoftGraphAPI, SmtpAuthMethod.GoogleGmailAPI
                _KeyStore = EmailProcessor.GetKeyStore(_Config.SMTPAuthMethod, _SettingsEntry.SQLConnectionPCS)
            Case Else
                _keyStore = Nothing
        End Select

        UpdateTokenInfoDisplay()
    End Sub

    ''' <summary>
    ''' Copies every control back into _config. The auth and encryption values come from the
    ''' selected items, so both combo boxes must have a selection.
    ''' </summary>
    Private Sub UpdateSettings()
        _Config.SMTPAuthMethod = CType(Me.cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key
        _Config.SMTPServer = Me.txtEmailServer.Text
        ' NumericUpDown.Value is a Decimal, so it is converted to the Integer port field.
        _Config.SMTPPort = CInt(Me.nudEmailPort.Value)
        _Config.SMTPEncryptionMethod = CType(Me.cmbEmailEncryption.SelectedItem, KeyText(Of EncryptionMethod)).Key
        _Config.SMTPUser = Me.txtEmailUsername.Text
        _Config.SMTPPassword = Me.txtEmailPassword.Text
        _Config.SMTPEmailFrom = Me.txtEmailSender.Text
        _Config.SMTPBypassSslErrors = Me.cbEmailBypassSslErrors.Checked
    End Sub

    ''' <summary>
    ''' Persists through the same connection the config was loaded from in the SettingsEntry setter.
    ''' </summary>
    Private Sub SaveSettings()
        _Config.Save(_SettingsEntry.SQLConnectionPCS)
    End Sub

    ''' <summary>
    ''' Searches linearly with Equals on the key and returns the first match. Example: key StartTls
    ''' returns the third encryption item.
    ''' </summary>
    Private Function GetKeyTextItem(Of TKey)(key As TKey, items As List(Of KeyText(Of TKey))) As KeyText(Of TKey)
        For Each kvp In items
            If kvp.Key.Equals(key) Then
                Return kvp
            End If
        Next
        ' No match returns Nothing, which clears the combo selection when assigned to
        ' SelectedItem.
        Return Nothing
    End Function

    ''' <summary>
    ''' This is an Async Sub event handler, so exceptions are caught here. Otherwise nothing would
    ''' observe them.
    ''' </summary>
    Private Async Sub butAuthorize_Click(sender As Object, e As EventArgs) Handles butAuthorize.Click
        Try
            ' Disabling the whole form blocks further clicks and edits while the authorisation
            ' awaits.
            Me.Enabled = False
            Dim authMethod = CType(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key
            ' The form itself is passed as the owner for any UI that EmailProcessor shows. The
            ' current key store is handed over to receive the result.
            Dim newSender = Await EmailProcessor.AuthorizeAsync(_SettingsEntry.SQLConnectionPCS, authMethod, Me, _KeyStore)
            ' An empty or missing result keeps the sender the user typed. A returned address
            ' replaces it and fires Controls_Changed.
            If Not String.IsNullOrEmpty(newSender) Then
                txtEmailSender.Text = newSender
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(Me, $"There was an error performing this operation.{vbNewLine}{vbNewLine}{ex.GetType().Name}: {ex.Message}", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        Finally
            ' Runs on success and on failure, so the buttons and token label reflect the key store
            ' after any partial authorisation before the form is re-enabled.
            ValidateForm()
            UpdateTokenInfoDisplay()
            Me.Enabled = True
        End Try
    End Sub

End Class
