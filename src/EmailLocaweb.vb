Imports System.Net
Imports System.Net.Mail

''' <summary>
''' Envio de e-mail pelo SMTP da Locaweb (Config.SmtpHost/SmtpPorta, STARTTLS na 587).
''' Enviar lanca excecao na falha, para a Mensageria registrar o erro.
''' </summary>
Public NotInheritable Class EmailLocaweb

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Configurado As Boolean
        Get
            ' True only when host, a positive port, user and password are all set. Enviar does not
            ' check this itself.
            Return Not String.IsNullOrWhiteSpace(Config.SmtpHost) AndAlso Config.SmtpPorta > 0 AndAlso
                   Not String.IsNullOrWhiteSpace(Config.SmtpUsuario) AndAlso
                   Not String.IsNullOrWhiteSpace(Config.SmtpSenha)
        End Get
    End Property

    Public Shared Sub Enviar(destinatario As String, assunto As String, corpoHtml As String)
        Using msg As New MailMessage()
            ' The sender address is always the SMTP user; SmtpRemetenteNome only sets the display
            ' name.
            msg.From = New MailAddress(Config.SmtpUsuario, Config.SmtpRemetenteNome)
            ' A malformed recipient throws FormatException here, before any connection is made.
            msg.To.Add(destinatario)
            msg.Subject = assunto
            msg.Body = corpoHtml
            msg.IsBodyHtml = True
            Using smtp As New SmtpClient(Config.SmtpHost, Config.SmtpPorta)
                ' Credentials go only over the encrypted session that EnableSsl requires.
                smtp.EnableSsl = True
                smtp.Credentials = New NetworkCredential(Config.SmtpUsuario, Config.SmtpSenha)
                smtp.Send(msg)
            End Using
        End Using
    End Sub

End Class
