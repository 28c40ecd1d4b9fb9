''' <summary>
''' A dialog that activates the licence by checking the user's entered details with a remote server,
''' and that closes or cancels without activating. On OK, OK_Button_Click checks that every field is
''' filled and builds an escaped query string that includes a key from FingerprintManager. It then
''' passes that string and the same manager to GetLics. GetLics reads the server's comma-separated
''' reply and acts on its first field. On success it writes a local licence file, updates
''' My.Settings, starts Form1.Bizwrk and closes with DialogResult.OK. _cButton must be set before
''' the form loads to relabel the cancel button; the label "Close" changes what Cancel_Button_Click
''' does.
''' </summary>
Public Class License
    Public _cButton As String

    Private Sub License_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' DPI scaling is set in code at load time, and layout is forced again so the new scale
        ' applies before the form is shown.
        Me.AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = AutoScaleMode.Dpi
        ResumeLayout(False)
        PerformLayout()

        ' In VB, comparing a String with Nothing is also true for an empty string, so both Nothing
        ' and "" give the default "Cancel".
        _cButton = If(_cButton = Nothing, "Cancel", _cButton)
        Cancel_Button.Text = _cButton
        LinkLabel1.Text = "Buy Now" & vbCrLf & "PayPal"
        LinkLabel1.TextAlign = ContentAlignment.MiddleCenter

    End Sub

    <Reflection.Obfuscation(Feature:="msil encryption", Exclude:=False)>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Dim lError As Boolean = False

        ' Only TextBox controls placed directly on Panel1 are checked here. MaskedTextBox is not a
        ' TextBox subclass, so the key field is validated separately below.
        For Each t As TextBox In From x In SplitContainer1.Panel1.Controls.Cast(Of Object) Where TypeOf x Is TextBox Select x
            If String.IsNullOrEmpty(t.Text.ToString) Then
                ' lError only goes from False to True, and the loop continues, so every empty
                ' field gets its error marker in a single click. Filled fields have their old
                ' marker cleared.
                If lError = False Then lError = True
                ErrorProvider1.SetError(t, "Required field.")
            Else
                ErrorProvider1.SetError(t, String.Empty)
            End If
        Next

        ' MaskFull is true only when every required mask position holds a character, so a partly
        ' typed key counts as missing.
        If Not MaskedTextBox1.MaskFull Then
            If lError = False Then lError = True
            ErrorProvider1.SetError(MaskedTextBox1, "Required field.")
        Else
            ErrorProvider1.SetError(MaskedTextBox1, String.Empty)
        End If

        If Not lError Then
            ' The form is disabled for the blocking server call and re-enabled in Finally,
            ' whatever the outcome.
            Enabled = False
            Try
                Using fpMgr As New FingerprintManager
                    Dim x As String = fpMgr.EnhancedFingerprint
                    Dim licKey = fpMgr.GenerateLicenseKey($"{My.Application.Info.AssemblyName}INV2", True)
                    ' Each value is escaped so that characters like & or = in a name cannot break
                    ' the query. For example, "A&B" is sent as "A%26B".
                    Dim UrlSB As String =
                    $"fname={System.Uri.EscapeDataString(TextBox1.Text.ToString)}&lname={System.Uri.EscapeDataString(TextBox2.Text.ToString)}&email={System.Uri.EscapeDataString(TextBox3.Text.ToString)}&vKey={System.Uri.EscapeDataString(MaskedTextBox1.Text.ToString)}&xFP={System.Uri.EscapeDataString(licKey)}"

                    ' IsAvailable only reports that some network connection exists. An unreachable
                    ' server is handled by the Catch inside GetLics.
                    If My.Computer.Network.IsAvailable Then
                        GetLics(UrlSB, fpMgr)
                    Else
                        MessageBox.Show("Please connect to the internet to validate your license.", "No Internet Connection", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End Using
            Catch ex As Exception
                Form1.TextBox1.AppendText($"License activation error: {ex.Message}{vbCrLf}")
                MessageBox.Show($"An error occurred during activation: {ex.Message}", "Activation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Enabled = True
            End Try
        Exit Sub
        End If
    End Sub

    <Reflection.Obfuscation(Feature:="msil encryption", Exclude:=False)>
    Private Function GetLics(ByVal UrlSB As String, ByVal fingerprintMgr As FingerprintManager) As Boolean
        Try
            Using client As New System.Net.WebClient
                client.BaseAddress = "http://licence-server.example/invest.php"
                Dim ReadContent As IO.Stream = client.OpenRead(New Uri("http://licence-server.example/InvVal.php?" & UrlSB.ToString))
                Dim objReadStream As New IO.StreamReader(ReadContent)
                Dim result As String = objReadStream.ReadToEnd
                ' The reply is split on commas and its trimmed first field is the status. For
                ' example, "ER1, bad key" gives status ER1, and " bad key" is shown as the detail.
                Select Case result.Split(",").First.Trim
                    Case "OK", "eOK"
                        Dim licPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "InvLicense.dat")

                        ' Any old licence file is removed first, so the file that exists
                        ' afterwards is the one just written.
                        If IO.File.Exists(licPath) Then IO.File.Delete(licPath)

                        ' fpMigrated is saved before the licence file is written, so it stays True
                        ' even when CreateLicenseFile returns False.
                        My.Settings.fpMigrated = True
                        My.Settings.Save()

                        If fingerprintMgr.CreateLicenseFile(licPath, My.Application.Info.AssemblyName) Then
                            Form1.TextBox1.AppendText($"[{Date.Now:s}] License file created successfully{vbCrLf}")
                        Else
                            Form1.TextBox1.AppendText($"[{Date.Now:s}] ⚠️ Failed to create license file{vbCrLf}")
                            MessageBox.Show("Failed to create license file. Please contact support.", "License Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return False
                        End If

                        ' The "registered" log line appears only the first time rgKey is set. The
                        ' settings are saved on every successful activation.
                        If My.Settings.rgKey = False Then
                            My.Settings.rgKey = True
                            Form1.TextBox1.AppendText($"[{Date.Now:s}] License registered successfully{vbCrLf}")

                        End If
                        My.Settings.Save()

                        MessageBox.Show("License activated successfully!", "Activation Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' DialogResult is set before the background worker starts and the form
                        ' closes, so the caller sees OK.
                        Me.DialogResult = DialogResult.OK
                        Form1.Bizwrk.RunWorkerAsync()
                        Me.Close()
                        Return True

                    Case "ER1"
                        ' The detail shown is the last comma-separated field when there is more
                        ' than one. For example, "ER1,a,b" shows "b"; a bare "ER1" shows the fixed
                        ' text.
                        MessageBox.Show("The details you have entered are incorrect." & vbCrLf & "Re-enter details as per confirmation email." & vbCrLf & "Error: " & If(result.Split(",").Length > 1, result.Split(",").Last.ToString, "Invalid credentials"), "Wrong Validation Details", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False

                    Case "ER2"
                        ' Error 2: Machine limit reached
                        MessageBox.Show("This license has been activated on the maximum number of machines." & vbCrLf & vbCrLf & "Support: support@licence-server.example (Microsoft email: owner@vendor-mail.example)",
                                         "License Limit Reached", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return False

                    Case Else
                        ' Unknown replies show the last field or, with no comma, the whole raw
                        ' reply, to aid support.
                        MessageBox.Show("There has been an error with the validation process." & vbCrLf & "Please contact customer support: support@licence-server.example (Microsoft email: owner@vendor-mail.example)" & vbCrLf & vbCrLf & "Error: " & If(result.Split(",").Length > 1, result.Split(",").Last.ToString, result), "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                End Select
            End Using
        Catch ex As Exception
            ' Any failure while opening, reading or handling the reply ends up here. It is logged
            ' to Form1 and the method returns False.
            Form1.TextBox1.AppendText($"Error trying to validate: {ex.Message}{vbCrLf}")
            MessageBox.Show($"Unable to connect to validation server: {ex.Message}", "Connection Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' The "Close" label turns cancelling into a Yes/No choice. Yes ends the dialog with Abort.
        ' No leaves DialogResult unset, so the dialog stays open.
        If Cancel_Button.Text = "Close" Then
            Dim ans As DialogResult = MessageBox.Show("You have chosen to exit this dialog when your trial period has expired." & vbCrLf & "To continue using the program you have to buy a license and enter your validation details." & vbCrLf & vbCrLf & "1. Select NO to get your license and / or enter the details." & vbCrLf & vbCrLf & "2. Select YES to close this dialog." & vbCrLf & vbCrLf & "Do you wish to continue?", "Trial period expired.", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
            If ans = DialogResult.Yes Then
                Me.DialogResult = DialogResult.Abort
                Exit Sub
            Else
                Exit Sub
            End If
        End If
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub MaskedTextBox1_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles MaskedTextBox1.KeyPress
        ' Letters are upper-cased as they are typed, using the invariant culture so the result
        ' does not depend on the user's locale.
        If Char.IsLetter(e.KeyChar) Then
            e.KeyChar = Char.ToUpper(e.KeyChar, System.Globalization.CultureInfo.InvariantCulture)
        End If

    End Sub

    Private Sub SplitContainer1_Paint(xsender As Object, e As PaintEventArgs) Handles SplitContainer1.Paint
        Dim SC As SplitContainer = xsender
        ' Both panels are made transparent so the gradient painted on the container shows behind
        ' their controls.
        SplitContainer1.Panel1.BackColor = Color.Transparent
        SplitContainer1.Panel2.BackColor = Color.Transparent
        Dim rec As Rectangle = SC.ClientRectangle

        Dim lgBrush As New System.Drawing.Drawing2D.LinearGradientBrush(SC.ClientRectangle, Color.Khaki, Color.SaddleBrown, 0.0F, False)
        Dim myBlend As New System.Drawing.Drawing2D.ColorBlend
        ' With positions 0, 0.25 and 1, the first quarter is solid Khaki, followed by a blend to
        ' SaddleBrown. The 90° rotation runs the gradient top to bottom, so on a 200 px tall
        ' container the top 50 px are plain Khaki.
        myBlend.Positions = {0, 0.25F, 1}
        myBlend.Colors = {Color.Khaki, Color.Khaki, Color.SaddleBrown}

        lgBrush.InterpolationColors = myBlend
        lgBrush.RotateTransform(90)

        e.Graphics.FillRectangle(lgBrush, SC.ClientRectangle)
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' Opens the purchase page in the system's default browser.
        System.Diagnostics.Process.Start("http://licence-server.example/bcomparison.php#invest")
    End Sub

End Class
