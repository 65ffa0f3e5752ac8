' Fills an about dialog with the running assembly's version, a one-line licence summary and the
' licensee name, and lets the same form be repurposed as a licence prompt. On load it refreshes
' the shared license manager singleton first and then reads its State and EffectiveState, so every
' label reflects one fresh snapshot. The status line folds the effective state over the stored
' status before picking wording by status and licence kind. A link label opens the product website
' through the shell, and the OK button closes the form.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Reflection

Public Class AboutForm
    Private Sub AboutForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Refreshing before any read keeps the status and licensee labels consistent with each
        ' other instead of using stale manager state.
        LicenseManager.Instance.Refresh()

        Dim ver = Assembly.GetExecutingAssembly.GetName.Version
        lblVersion.Text = $"Version: {ver.Major}.{ver.Minor}.{ver.Build}"
        lblLicenseStatus.Text = "License: " & BuildLicenseStatusLine()
        lblLicensedTo.Text = GetLicensedToText()
    End Sub
    ''' <summary>
    ''' Call before the form is shown; Load still fills the version and licence labels, but they
    ''' stay hidden, so only the message and link remain.
    ''' </summary>
    Public Sub ConfigureAsLicensePrompt(message As String)
        Me.Text = "MouseEyes License Required"

        lblMouseEyes.Text = ""
        Label2.Text = message

        lblVersion.Visible = False
        lblLicenseStatus.Visible = False
        lblLicensedTo.Visible = False

        lnkWebsite.Text = "Learn more at MouseEyes.example"
    End Sub
    ''' <summary>
    ''' Returns an empty string when there is no state, no payload or a blank name, which leaves the
    ''' label visibly empty rather than showing a bare prefix.
    ''' </summary>
    Private Function GetLicensedToText() As String
        Dim state = LicenseManager.Instance.State
        If state Is Nothing OrElse state.Payload Is Nothing Then
            Return ""
        End If

        Dim cust = state.Payload.CustomerName
        If String.IsNullOrWhiteSpace(cust) Then
            Return ""
        End If

        Return "Licensed to: " & cust.Trim()
    End Function
    Private Function BuildLicenseStatusLine() As String
        Dim state = LicenseManager.Instance.State

        If state Is Nothing Then
            Return "Free version — Upgrade anytime."
        End If

        ' Read once so the yearly and expired branches format the same expiry value.
        Dim expiresUtcNullable = state.ExpiresUtcSafe

        ' The trial and its end live in the effective state, not in the licence file's status.
        Dim status = state.Status
        Select Case LicenseManager.Instance.EffectiveState
            Case LicenseEffectiveState.Trial : status = LicenseValidationStatus.TrialFull
            Case LicenseEffectiveState.Expired : status = LicenseValidationStatus.Expired
        End Select

        ' Anything other than Valid, TrialFull or Expired, including unknown statuses, falls
        ' through to the free-version wording.
        Select Case status

            Case LicenseValidationStatus.Valid
                If state.Payload IsNot Nothing Then
                    Select Case state.Payload.LicenseKind

                        Case LicenseKind.Lifetime
                            Return "Lifetime license"

                        Case LicenseKind.Yearly
                            If expiresUtcNullable.HasValue Then
                                Dim local = expiresUtcNullable.Value.ToLocalTime()
                                Return "Yearly license (expires " & local.ToString("MMM d, yyyy") & ")"
                            Else
                                Return "Yearly license (expires unknown)"
                            End If

                        Case LicenseKind.Free
                            Return "Free version — Upgrade anytime."

                        Case Else
                            Return "License valid"
                    End Select
                Else
                    Return "License valid"
                End If

            Case LicenseValidationStatus.TrialFull
                Dim trialStartUtc As Date = LicenseManager.Instance.TrialStartUtc
                ' Date.MinValue marks an unknown trial start; substituting now shows a full 30
                ' days remaining rather than an end far in the past.
                If trialStartUtc = Date.MinValue Then
                    trialStartUtc = Date.UtcNow
                End If
                ' Days are added in UTC before conversion, so a start 10 days ago shows an end 20
                ' days from now in local time.
                Dim trialEndsLocal As Date = trialStartUtc.AddDays(30).ToLocalTime()
                Return "Trial (ends " & trialEndsLocal.ToString("MMM d, yyyy") & ")"

            Case LicenseValidationStatus.Expired
                If expiresUtcNullable.HasValue Then
                    Dim local = expiresUtcNullable.Value.ToLocalTime()
                    Return "Expired (expired " & local.ToString("MMM d, yyyy") & ")"
                Else
                    Return "Expired"
                End If

            Case Else
                Return "Free version — Upgrade anytime."

        End Select
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub lnkWebsite_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkWebsite.LinkClicked

        Try
            Dim psi As New ProcessStartInfo
            Dim url As String = "https://www.MouseEyes.example"
            psi.FileName = url
            ' Shell execution hands the URL to the system's default handler; any start failure is
            ' caught and reported, so the dialog never crashes.
            psi.UseShellExecute = True
            Process.Start(psi)
        Catch ex As Exception
            MessageBox.Show("Unable to open the website.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
