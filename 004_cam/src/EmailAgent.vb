Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Net.Mail

''' <summary>
''' Collects HTML body text and addressing, then sends one message through the SMTP server named in
''' the Defaults table.
''' </summary>
Public Class EmailAgent
  Private mMsg As String = ""
  Private mSubject As String = ""
  Private mRecipients As String = ""
  Private mFrom As String = ""
  Private mTo As String = ""
  Private mCc As String = ""
  Private mServer As String

  ''' <summary>
  ''' Appends rather than replaces, so repeated calls build the body in call order. It returns no
  ''' value.
  ''' </summary>
  Function AddText(ByVal Text As String)
    mMsg &= Text
  End Function

  ''' <summary>
  ''' Bcc comes only from the configured default recipients; no setter changes it.
  ''' </summary>
  ReadOnly Property Bcc() As String
    Get
      Return mRecipients
    End Get
  End Property

  Property Cc() As String
    Get
      Return mCc
    End Get
    Set(ByVal Value As String)
      mCc = Value
    End Set
  End Property

  Property MailTo() As String
    Get
      Return mTo
    End Get
    Set(ByVal Value As String)
      mTo = Value
    End Set
  End Property

  ReadOnly Property Message() As String
    Get
      Return mMsg
    End Get
  End Property

  ''' <summary>
  ''' Each of these three reads runs its own query. A missing Defaults row leaves that field
  ''' Nothing.
  ''' </summary>
  Sub New()
    Dim h As New Helper

    mRecipients = h.GetDefaultValue(Config.Recipients)
    mServer = h.GetDefaultValue(Config.SMTPServer)
    mFrom = h.GetDefaultValue(Config.Sender)
  End Sub

  ReadOnly Property SMTPServer() As String
    Get
      Return mServer
    End Get
  End Property

  Property Subject() As String
    Get
      Return mSubject
    End Get
    Set(ByVal Value As String)
      mSubject = Value
    End Set
  End Property

  Sub Send()
    Dim objMail As New System.Web.Mail.MailMessage

    ' An empty subject is replaced before the message is built, and the replacement stays on this
    ' instance for later sends.
    If Me.Subject = "" Then Me.Subject = "Computer Alert"
    With objMail
      .Subject = Subject
      .From = Me.Sender
      .To = Me.MailTo
      .Cc = Me.Cc
      .Bcc = Me.Bcc
      .BodyFormat = MailFormat.Html
      .BodyEncoding = System.Text.Encoding.UTF8
      .Body = Me.Message
    End With
    ' SmtpServer is a shared setting of System.Web.Mail, so it also applies to later sends from
    ' any other code in the process.
    SmtpMail.SmtpServer = Me.SMTPServer
    SmtpMail.Send(objMail)
  End Sub

  ReadOnly Property Sender() As String
    Get
      Return mFrom
    End Get
  End Property
End Class
