' Sends e-mail through System.Net.Mail and merges message bodies with templates stored in the
' MailTemplate table. Every SendTemplateMail overload eventually reaches the main overload, which
' builds the MailMessage, splits semicolon-separated address lists, applies the template, enforces
' attachment size limits from app settings, sends, and disposes the message and attachments. SMTP
' and sender settings come from the logged-in user's ConfToken, or else from the entity's
' ConfToken. The class also reads per-entity mail settings, updates a mail account password, and
' sends a test message with explicit settings. Failures are rethrown as LocalizedException with a
' resource key, except in the two account helpers, which report through ProcessHelper.
Imports OBRIVIA.Objects
Imports RestSharp
Imports System.Net.Mail
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Data
Imports System.Web
Imports OBRIVIA.Web
Imports OBRIVIA.Security
Imports OBRIVIA.Processing
Imports OBRIVIA.Utilities.General

''' <summary>
''' Has only shared members and no fields, so each call resolves the account settings afresh from
''' GlobalVars or the entity token.
''' </summary>
Public Class Mail
    ''' <summary>
    ''' Reads the createdEntities row whose Name matches and copies its three mail columns into a
    ''' MailObjectSettings; returns Nothing when no row matches and uses only the first row when
    ''' several match.
    ''' </summary>
    Public Shared Function GetConfigObj(ObjectName As String) As MailObjectSettings
        Dim objManager As New DataManager(DB_TYPE)
        Try
            ' Doubling single quotes keeps a name such as O'Brien inside the literal, giving
            ' Name='O''Brien'.
            Dim dt As DataTable = objManager.DataTable("SELECT * FROM createdEntities  WHERE Name='" & Replace(ObjectName, "'", "''") & "'")
            If dt.Rows.Count > 0 Then
                Return New MailObjectSettings With {
                    .EmailField = dt.Rows(0)("EmailField").ToString,
                    .DomainFilter = dt.Rows(0)("DomainFilter"),
                    .KeyProperty = dt.Rows(0)("KeyProperty").ToString
                }
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New LocalizedException(ex, "GetConfigObj_ERR")
        Finally
            ' Close runs on both return paths and after an exception, so the DataManager is
            ' released in every case.
            objManager.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes ready-made Attachment objects, configures an SmtpClient and delegates with Body as
    ''' both the HTML and text parts. The attachments are disposed by the main overload, so the
    ''' caller must not reuse them.
    ''' </summary>
    Shared Function SendTemplateMail(ByVal EMail As String, ByVal subject As String, Body As String, TemplateName As String, ReportsList As List(Of Attachment), Optional Entity As EntityObject = Nothing, Optional ByVal ReplyTo As String = Nothing,
        Optional ByVal CC As String = Nothing) As Boolean
        Dim objSender As New SmtpClient
        Dim mailAc As EmailAccount = Nothing
        ' The logged-in user's token takes precedence over the entity's token; if neither applies,
        ' the SmtpClient keeps whatever defaults its parameterless constructor supplies.
        If GlobalVars.IsLoggedIn AndAlso Not Util.IsBlank(GlobalVars.ConfToken) Then
            mailAc = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
        ElseIf Not Util.IsBlank(Entity) AndAlso Not Util.IsBlank(Entity.ConfToken) Then
            mailAc = Entity.ConfToken.UserSecurity.EmailAccountSettings
        End If
        If Not mailAc Is Nothing Then
            objSender.Host = mailAc.SMTPHost
            objSender.Credentials = New System.Net.NetworkCredential(mailAc.UserName, mailAc.MailPassword)
            objSender.Port = mailAc.SMTPPort
            objSender.EnableSsl = mailAc.UseSSL
        End If
        ' The empty From and FromName make the main overload fall back to the account address and
        ' VisibleName for the sender.
        Return SendTemplateMail(EMail, subject, Body, Body, TemplateName, ReportsList, "", objSender, Entity, ReplyTo, CC, "")
    End Function

    ''' <summary>
    ''' Sends with an explicit sender and no template or attachments; only the logged-in user's
    ''' token is consulted, because no entity is available here.
    ''' </summary>
    Shared Function SendTemplateMail(ByVal EMail As String, ByVal subject As String, Body As String, From As String, CC As String, FromName As String, ReplyTo As String) As Boolean
        Dim objSender As New SmtpClient
        Dim mailAc As EmailAccount = Nothing
        If GlobalVars.IsLoggedIn AndAlso Not Util.IsBlank(GlobalVars.ConfToken) Then
            mailAc = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
        End If
        If Not mailAc Is Nothing Then
            objSender.Host = mailAc.SMTPHost
            objSender.Credentials = New System.Net.NetworkCredential(mailAc.UserName, mailAc.MailPassword)
            objSender.Port = mailAc.SMTPPort
            objSender.EnableSsl = mailAc.UseSSL
        End If
        ' The empty TemplateName sends Body unchanged, and the Nothing ReportsList skips every
        ' attachment size check.
        Return SendTemplateMail(EMail, subject, Body, Body, "", Nothing, From, objSender, Nothing, ReplyTo, CC, FromName)
    End Function

    ''' <summary>
    ''' Same as the previous overload, plus CCO, which the main overload places in Bcc.
    ''' </summary>
    Shared Function SendTemplateMail(ByVal EMail As String, ByVal subject As String, Body As String, From As String, CC As String, FromName As String, ReplyTo As String, CCO As String) As Boolean
        Dim objSender As New SmtpClient
        Dim mailAc As EmailAccount = Nothing
        If GlobalVars.IsLoggedIn AndAlso Not Util.IsBlank(GlobalVars.ConfToken) Then
            mailAc = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
        End If
        If Not mailAc Is Nothing Then
            objSender.Host = mailAc.SMTPHost
            objSender.Credentials = New System.Net.NetworkCredential(mailAc.UserName, mailAc.MailPassword)
            objSender.Port = mailAc.SMTPPort
            objSender.EnableSsl = mailAc.UseSSL
        End If
        Return SendTemplateMail(EMail, subject, Body, Body, "", Nothing, From, objSender, Nothing, ReplyTo, CC, FromName, CCO)
    End Function

    ''' <summary>
    ''' Builds the message in a fixed order: recipients, sender, reply-to, CC, BCC, template, body
    ''' views, attachments, send. Returns True only after Send returns; any failure is thrown as
    ''' SendMail_ERR rather than returned as False.
    ''' </summary>
    Shared Function SendTemplateMail(ByVal EMail As String, ByVal subject As String, HTMLBody As String, TextBody As String, TemplateName As String, ReportsList As List(Of Attachment), From As String, SmtpServer As SmtpClient,
        Optional Entity As EntityObject = Nothing, Optional ByVal ReplyTo As String = Nothing, Optional ByVal CC As String = Nothing, Optional FromName As String = "", Optional ByVal CCO As String = Nothing) As Boolean
        Dim Mail As MailMessage = New MailMessage
        ' Resolved again here because the From fallback and the SmtpServer-is-Nothing path both
        ' need the account.
        Dim mailAc As EmailAccount = Nothing
        If GlobalVars.IsLoggedIn AndAlso Not Util.IsBlank(GlobalVars.ConfToken) Then
            mailAc = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
        ElseIf Not Util.IsBlank(Entity) AndAlso Not Util.IsBlank(Entity.ConfToken) Then
            mailAc = Entity.ConfToken.UserSecurity.EmailAccountSettings
        End If
        Try
            Mail.Subject = subject
            If EMail.Contains(";") Then
                Dim lista = EMail.Split(";")
                For Each destino In lista
                    If Not Util.IsBlank(Trim(destino)) Then
                        Mail.To.Add(destino)
                    End If
                Next
            Else
                Mail.To.Add(EMail)
            End If

            ' An explicit From wins, with FromName as its optional display name. Otherwise the
            ' account address is used with its VisibleName; if neither is available, From is left
            ' unset.
            If Not Util.IsBlank(From) Then
                If Not Util.IsBlank(FromName) Then
                    Mail.From = New MailAddress(From, FromName)
                Else
                    Mail.From = New MailAddress(From)
                End If
            ElseIf Not mailAc Is Nothing AndAlso Not Util.IsBlank(mailAc.Account) Then
                If Not Util.IsBlank(mailAc.VisibleName) Then
                    Mail.From = New MailAddress(mailAc.Account, mailAc.VisibleName)
                Else
                    Mail.From = New MailAddress(mailAc.Account)
                End If
            End If

            ' Uses the same semicolon splitting as the To list, but each entry is wrapped in a
            ' MailAddress before it goes into ReplyToList.
            If Not Util.IsBlank(ReplyTo) Then
                If ReplyTo.Contains(";") Then
                    Dim lista = ReplyTo.Split(";")
                    For Each destino In lista
                        If Not Util.IsBlank(Trim(destino)) Then
                            Mail.ReplyToList.Add(New MailAddress(destino))
                        End If
                    Next
                Else
                    Mail.ReplyToList.Add(New MailAddress(ReplyTo))
                End If
            End If

            If Not Util.IsBlank(CC) Then
                If CC.Contains(";") Then
                    Dim lista = CC.Split(";")
                    For Each destino In lista
                        If Not Util.IsBlank(Trim(destino)) Then
                            Mail.CC.Add(destino)
                        End If
                    Next
                Else
                    Mail.CC.Add(CC)
                End If
            End If

            ' CCO entries go to Bcc, so the other recipients do not see them.
            If Not Util.IsBlank(CCO) Then
                If CCO.Contains(";") Then
                    Dim lista = CCO.Split(";")
                    For Each destino In lista
                        If Not Util.IsBlank(Trim(destino)) Then
                            Mail.Bcc.Add(destino)
                        End If
                    Next
                Else
                    Mail.Bcc.Add(CCO)
                End If
            End If

            ' With a template name, only HTMLBody is merged into the template, and the subject
            ' becomes the template's stored subject when one exists. Overloads that pass Body
            ' twice therefore send the untemplated text in the plain part.
            If Not Util.IsBlank(TemplateName) Then
                HTMLBody = GetMailTemplate(TemplateName, HTMLBody, Entity)
                Mail.Subject = GetMailSubject(TemplateName, subject)
            End If

            ' The HTML goes in as an alternate view while TextBody stays the plain Body with
            ' IsBodyHtml False, so a client can choose between the two parts.
            Dim html As AlternateView = AlternateView.CreateAlternateViewFromString(HTMLBody, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
            Mail.AlternateViews.Add(html)
            Mail.Body = TextBody
            Mail.BodyEncoding = System.Text.Encoding.UTF8
            Mail.IsBodyHtml = False

            ' Reads two optional limits in MB: MailMaxAttchSizeMb per file and
            ' MailTotalMaxAttchSizeMb for the total. Sizes are measured only when at least one
            ' limit is set; with neither, mbAcumulado stays 0.
            If Not ReportsList Is Nothing Then
                Dim mbAcumulado As Decimal
                For Each rdoc As Attachment In ReportsList
                    If (Config.AppSettings.Contains("MailTotalMaxAttchSizeMb") AndAlso Not Util.IsBlank(Config.AppSettings("MailTotalMaxAttchSizeMb").Value)) Or (Config.AppSettings.Contains("MailMaxAttchSizeMb") AndAlso Not Util.IsBlank(Config.AppSettings("MailMaxAttchSizeMb").Value)) Then
                        ' Bytes are divided by 1048576. A 2,621,440-byte stream gives 2.5, which
                        ' exceeds a per-file limit of 2 because the fractional size is compared
                        ' with the integer limit.
                        Dim Size As Decimal = CType(rdoc.ContentStream.Length / (1024 * 1024), Decimal)
                        If Config.AppSettings.Contains("MailMaxAttchSizeMb") AndAlso Not Util.IsBlank(Config.AppSettings("MailMaxAttchSizeMb").Value) AndAlso Size > CType(Config.AppSettings("MailMaxAttchSizeMb").Value, Integer) Then
                            Throw New LocalizedException("El documento " & rdoc.Name & " excede el tamaño máximo permitido por mail")
                        Else
                            ' Two 3 MB files against a total limit of 5 both pass here, accumulate
                            ' to 6, and fail the total check after the loop, before anything is
                            ' sent.
                            mbAcumulado = mbAcumulado + Size
                        End If
                    End If

                    Try
                        Mail.Attachments.Add(rdoc)
                    Catch ex As Exception
                        ' A file that cannot be added stops the whole send; the outer Catch wraps
                        ' this exception as SendMail_ERR.
                        Throw New InvalidOperationException("Error al adjutnar documentos :" & rdoc.Name, ex)
                    End Try
                Next
                If Config.AppSettings.Contains("MailTotalMaxAttchSizeMb") AndAlso Not Util.IsBlank(Config.AppSettings("MailTotalMaxAttchSizeMb").Value) AndAlso mbAcumulado > CType(Config.AppSettings("MailTotalMaxAttchSizeMb").Value, Integer) Then
                    Throw New LocalizedException("Los documentos adjuntos a este mail exceden los mb máximos permitidos para un mail.")
                End If
            End If

            ' With no client supplied, a client is built from mailAc in the same way as the
            ' overloads do.
            If SmtpServer Is Nothing Then
                Dim objSender As New SmtpClient
                If Not mailAc Is Nothing Then
                    objSender.Host = mailAc.SMTPHost
                    objSender.Credentials = New System.Net.NetworkCredential(mailAc.UserName, mailAc.MailPassword)
                    objSender.Port = mailAc.SMTPPort
                    objSender.EnableSsl = mailAc.UseSSL
                End If
                ' When UseEncode is true, International delivery format lets the client send
                ' addresses that contain non-ASCII characters.
                If CType(Config.AppSettings("UseEncode").Value, Boolean) Then objSender.DeliveryFormat = SmtpDeliveryFormat.International
                objSender.Send(Mail)
            Else
                If CType(Config.AppSettings("UseEncode").Value, Boolean) Then
                    SmtpServer.DeliveryFormat = SmtpDeliveryFormat.International
                End If
                SmtpServer.Send(Mail)
            End If

            Return True
        Catch ex As Exception
            Throw New LocalizedException(ex, "SendMail_ERR")
        Finally
            ' Disposes the message and every attachment in ReportsList whether the send succeeded
            ' or failed, which releases any file handles the attachments hold.
            Mail.Dispose()
            If Not ReportsList Is Nothing Then ReportsList.ForEach(Sub(a) a.Dispose())
        End Try
    End Function

    ''' <summary>
    ''' Accepts separate HTML and text bodies with a template name but no attachments or entity. It
    ''' has no declared return type, so it returns an Object holding the Boolean result.
    ''' </summary>
    Shared Function SendTemplateMail(ByVal EMail As String, ByVal subject As String, HTMLBody As String, TextBody As String, TemplateName As String)
        Dim objSender As New SmtpClient
        Dim mailAc As EmailAccount = Nothing
        If GlobalVars.IsLoggedIn AndAlso Not Util.IsBlank(GlobalVars.ConfToken) Then
            mailAc = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
        End If
        If Not mailAc Is Nothing Then
            objSender.Host = mailAc.SMTPHost
            objSender.Credentials = New System.Net.NetworkCredential(mailAc.UserName, mailAc.MailPassword)
            objSender.Port = mailAc.SMTPPort
            objSender.EnableSsl = mailAc.UseSSL
        End If
        Return SendTemplateMail(EMail, subject, HTMLBody, TextBody, TemplateName, Nothing, "", objSender, Nothing, Nothing, Nothing, "", Nothing)
    End Function

    ''' <summary>
    ''' Accepts file paths and creates one Attachment per path, then delegates to the List(Of
    ''' Attachment) overload, which leaves their disposal to the main overload.
    ''' </summary>
    Shared Function SendTemplateMail(ByVal EMail As String, ByVal subject As String, Body As String, TemplateName As String, Optional docs As ArrayList = Nothing, Optional Entity As EntityObject = Nothing, Optional ByVal ReplyTo As String = Nothing,
        Optional ByVal CC As String = Nothing) As Boolean
        Try
            Dim attchList = New List(Of Attachment)

            If Not docs Is Nothing Then
                For Each doc As String In docs
                    Try
                        attchList.Add(New Attachment(doc))
                    Catch ex As Exception
                        ' Disposes the attachments already created so their files are released
                        ' before the failure propagates.
                        attchList.ForEach(Sub(a) a.Dispose())
                        Throw New InvalidOperationException("Error al adjutnar documentos :" & doc, ex)
                    End Try
                Next
            End If
            Return SendTemplateMail(EMail, subject, Body, TemplateName, attchList, Entity, ReplyTo, CC)
        Catch ex As Exception
            ' Exceptions from the delegate, already SendMail_ERR, are wrapped a second time under
            ' the same key.
            Throw New LocalizedException(ex, "SendMail_ERR")
        End Try
    End Function

    ''' <summary>
    ''' Fills the stored TemplateBody in three passes: ~RPT~ becomes Msg, ParseDefaultVars expands
    ''' user variables, and each entity property replaces its &lt;$Key$&gt; tag. For example, "Hi
    ''' &lt;$Region$&gt;: ~RPT~" with Msg "Ready" and Region "North" yields "Hi North: Ready".
    ''' Without a template, only Msg with its default variables is returned.
    ''' </summary>
    Public Shared Function GetMailTemplate(TemplateName As String, Msg As String, Entity As EntityObject) As String
        Try
            Dim tempStr As String = New DataManager(DB_TYPE).GetValue(String.Format("Select TemplateBody From MailTemplate Where TemplateName='{0}'", Replace(TemplateName, "'", "''")))
            If Not Util.IsBlank(tempStr) Then
                ' ~RPT~ is replaced first, so any placeholders inside Msg are also expanded by the
                ' two later passes.
                Dim retBody = tempStr.Replace("~RPT~", Msg)
                'Si estoy logueado, reemplazo por <$ActualUser.*$>
                If GlobalVars.IsLoggedIn AndAlso Not Util.IsBlank(GlobalVars.ConfToken) Then
                    retBody = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(retBody)
                ElseIf Not Util.IsBlank(Entity) AndAlso Not Util.IsBlank(Entity.ConfToken) Then
                    retBody = Entity.ConfToken.UserSecurity.ParseDefaultVars(retBody)
                End If

                'REPLACE DE PROPIEDADES DE ENTIDAD
                If Not Util.IsBlank(Entity) Then
                    ' String.Replace matches exactly, so a tag must use the same case as the
                    ' property key to be replaced.
                    For Each op As KeyValuePair(Of String, Settings.ObjectProperty) In Entity.Properties()
                        retBody = retBody.Replace("<$" & op.Key & "$>", Entity(op.Key).ToString)
                    Next
                End If

                Return retBody
            Else
                ' In this path, entity property tags in Msg are not replaced; only default
                ' variables are parsed.
                Dim retBody As String
                retBody = Msg
                'Si estoy logueado, reemplazo por <$ActualUser.*$>
                If GlobalVars.IsLoggedIn AndAlso Not Util.IsBlank(GlobalVars.ConfToken) Then
                    retBody = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Msg)
                ElseIf Not Util.IsBlank(Entity) AndAlso Not Util.IsBlank(Entity.ConfToken) Then
                    retBody = Entity.ConfToken.UserSecurity.ParseDefaultVars(Msg)
                End If
                Return retBody
            End If
        Catch ex As Exception
            Throw New LocalizedException(ex, "GetMailTemplate_ERR")
        End Try
    End Function

    ''' <summary>
    ''' Returns the template's stored subject, or the given subject when there is no matching row or
    ''' the stored value is blank.
    ''' </summary>
    Public Shared Function GetMailSubject(TemplateName As String, subject As String) As String
        Try
            Dim tempStr As String = New DataManager(DB_TYPE).GetValue(String.Format("Select Subject From MailTemplate Where TemplateName='{0}'", Replace(TemplateName, "'", "''")))
            If Not Util.IsBlank(tempStr) Then
                Return tempStr
            Else
                Return subject
            End If
        Catch ex As Exception
            Throw New LocalizedException(ex, "GetMailSubject_ERR")
        End Try
    End Function

    ''' <summary>
    ''' Acts only when MailAccountId matches the logged-in user's cached account. It saves the
    ''' password to Entity and, once Update succeeds, also updates the cached settings so later
    ''' sends in the session use it. On a mismatch, Ret is untouched and its prior Success value is
    ''' returned. Without a ConfToken, the exception is caught and Success becomes False.
    ''' </summary>
    Public Shared Function MailAccountChangePassword(Entity As EntityObject, MailAccountId As String, MailPassword As String, ByRef Ret As Processing.ProcessManager.ProcessHelper) As Boolean
        Try
            Dim mailAc = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings
            If Not mailAc Is Nothing AndAlso mailAc.MailAccountId = MailAccountId Then
                If Not MailPassword = mailAc.MailPassword Then
                    Entity(EntityFields._password) = MailPassword
                    ' In this single-line If, everything after Else runs together, so the cached
                    ' password changes only after Update returns True.
                    If Not Entity.Update(True) Then Ret.Success = False Else mailAc.MailPassword = MailPassword : Ret.SuccessMessage = "EMail Account password saved with success." : Ret.Success = True
                Else
                    Ret.WarningMessage = "You are not changing the password." : Ret.Success = True
                End If
            End If

            Return Ret.Success
        Catch ex As Exception
            Ret.LastException = ex
            Ret.Success = False
            Return Ret.Success
        End Try
    End Function

    ''' <summary>
    ''' Sends a test message with the settings passed in rather than the stored ones, so an account
    ''' can be checked before it is saved. Errors are recorded in Ret.LastException and False is
    ''' returned; nothing is thrown.
    ''' </summary>
    Public Shared Function MailAccountTester(Entity As IEntity, MailAccountId As String, Account As String, UserName As String, VisibleName As String, PopImapHost As String, SMTPHost As String, MailPassword As String, SMTPPort As Integer, PopImapPort As Integer, UseSSL As Boolean, aSubject As String, aTo As String, ByRef Ret As Processing.ProcessManager.ProcessHelper) As Boolean
        Dim mySmtpClient As New SmtpClient
        Dim myMessage As New MailMessage
        Try
            mySmtpClient.Host = SMTPHost
            mySmtpClient.Credentials = New System.Net.NetworkCredential(UserName, MailPassword)
            mySmtpClient.Port = SMTPPort
            mySmtpClient.EnableSsl = UseSSL
            myMessage.Subject = aSubject

            ' Uses the same semicolon splitting as SendTemplateMail: blank entries are skipped and
            ' the others are added untrimmed.
            If aTo.Contains(";") Then
                Dim lista = aTo.Split(";")
                For Each destino In lista
                    If Not Util.IsBlank(Trim(destino)) Then
                        myMessage.To.Add(destino)
                    End If
                Next
            Else
                myMessage.To.Add(aTo)
            End If

            If Not Util.IsBlank(Account) Then
                If Not Util.IsBlank(VisibleName) Then
                    myMessage.From = New MailAddress(Account, VisibleName)
                Else
                    myMessage.From = New MailAddress(Account)
                End If
            End If

            If Not mySmtpClient Is Nothing Then
                mySmtpClient.Send(myMessage)
                myMessage.Dispose()
                Ret.SuccessMessage = "EMail Account Ok" : Ret.Success = True
            End If

            Return Ret.Success
        Catch ex As Exception
            Ret.LastException = ex
            Ret.Success = False
            Return Ret.Success
        Finally
            ' Also disposes the message when Send throws.
            myMessage.Dispose()
        End Try
    End Function
End Class

''' <summary>
''' Serializable holder for the mail columns that GetConfigObj reads from createdEntities.
''' </summary>
<Serializable>
Public Class MailObjectSettings
    Public Property EmailField As String
    Public Property DomainFilter As Boolean
    Public Property KeyProperty As String
End Class
