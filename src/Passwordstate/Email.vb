Imports System.Net.Configuration
Imports System.Net.Mail

Namespace Passwordstate

    Public Module Email

        ' Mails the password list's administrators (user accounts with Admin access to it), through Web.config's mail settings
        Public Sub RecommendPasswordReset(ByVal PasswordListID As String, ByVal UserID As String, ByVal PasswordList As String, ByVal SecurityGroupName As String, ByVal SiteLocation As String)
            Dim Message As New MailMessage With {
                .Subject = "Password reset recommended for the Password List '" & PasswordList & "'",
                .Body = "An account has been removed from the Password List '" & PasswordList & "'. It is recommended that you reset the passwords it holds."}

            For Each Admin As DataRow In Query("SELECT u.EmailAddress FROM PasswordListACL a JOIN UserAccounts u ON u.UserID = a.UserID " &
                                               "WHERE a.PasswordListID = @0 AND a.Permissions = 'A' AND u.EmailAddress <> ''", PasswordListID).Rows
                Message.To.Add(CStr(Admin("EmailAddress")))
            Next

            If Message.To.Count > 0 Then
                ' Mono's SmtpClient reads the host but not the delivery method, and takes only an absolute pickup folder
                Dim Settings As SmtpSection = CType(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
                Using Client As New SmtpClient With {.DeliveryMethod = Settings.DeliveryMethod,
                                                     .PickupDirectoryLocation = IO.Path.GetFullPath(Settings.SpecifiedPickupDirectory.PickupDirectoryLocation)}
                    Client.Send(Message)
                End Using
            End If
        End Sub

    End Module

End Namespace
