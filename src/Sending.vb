Imports OBRIVIA.Data
Imports OBRIVIA.Web
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Processing

Public Class Sending
    ''' <summary>
    ''' Builds a new HTML message, adds sender, To, CC and attachments, sends it over SMTP, and in
    ''' FienMailsTXCreate mode stores and links the sent copy. It returns True whenever no exception
    ''' escapes. A non-success SendMessage status also ends in True; it only skips the storage step,
    ''' so callers cannot tell a rejected send from a stored one by the return value.
    ''' </summary>
    Shared Function SendEmail(ObjectName As String, ObjectId As String, EmailAccount As EmailAccount, [To] As String, Subject As String, Mode As String, ByRef Ret As ProcessManager.ProcessHelper, Optional CC As Object = Nothing, Optional Body As Object = Nothing, Optional Attachments As Object = Nothing, Optional ByVal dm As DataManager = Nothing) As Object
        ' A DataManager is created only when the caller passes none. Passing one lets the lookups
        ' here and the Reception calls below share the same instance.
        If dm Is Nothing Then dm = New DataManager()
        Dim mb = New Limilabs.Mail.MailBuilder()
        ' Body is typed Object, and Convert.ToString turns Nothing into an empty string, so an
        ' omitted Body yields "<p></p>" rather than failing.
        mb.Html = "<p>" & Convert.ToString(Body) & "</p>"
        ' The subject goes through two Replace passes using cns.global symbol constants before the
        ' builder sees it. A second pair of substitutions runs on message.Subject after Create, so
        ' any change to one pass should be checked against the other.
        mb.Subject = Subject.Replace(cns.global.gSYM_AMPERSAND, cns.global.gSYM_APOSTROPHE).Replace(cns.global.gSYM_ANGLEBRACKETLEFT, cns.global.gSYM_ANGLEBRACKETRIGHT)
        mb.From.Add(New Limilabs.Mail.Headers.MailBox(EmailAccount.Account, EmailAccount.VisibleName))

        If [To].Contains(";") Then
            Dim ary As String() = [To].Split(";")
            For Each ts As String In ary
                If Not Util.IsBlank(Trim(ts)) Then mb.To.Add(New Limilabs.Mail.Headers.MailBox(ts))
            Next
        Else
            ' Without a semicolon the whole To string becomes one mailbox, and this branch has no
            ' blank check.
            mb.To.Add(New Limilabs.Mail.Headers.MailBox([To]))
        End If

        ' CC is optional and is skipped when IsBlank. It is split with the HasItems/GetItems
        ' string extensions rather than Split, but the per-entry blank filter matches the To
        ' handling.
        If Not Util.IsBlank(CC) Then
            If CStr(CC).HasItems(";") Then
                For Each st As String In CStr(CC).GetItems(";")
                    If Not Util.IsBlank(Trim(st)) Then mb.Cc.Add(New Limilabs.Mail.Headers.MailBox(st))
                Next
            Else
                mb.Cc.Add(New Limilabs.Mail.Headers.MailBox(CC))
            End If
        End If
        ' Attachments is a JSON array string whose non-null elements need "filedata", "filename"
        ' and "filetype" keys. Null elements are skipped, and a missing key throws, aborting the
        ' send.
        If Not Util.IsBlank(Attachments) Then
            Dim atts As List(Of Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(Attachments)
            For Each obj In atts
                If Not obj Is Nothing Then
                    ' filedata is expected as a data URL. For "data:application/pdf;base64,JVBE",
                    ' IndexOf finds the start of "base64," and +7 moves past those seven
                    ' characters, so only "JVBE" is decoded. If "base64," is absent, IndexOf gives
                    ' -1 and Substring(6) simply drops the first six characters.
                    Dim bytes() As Byte = Convert.FromBase64String(obj("filedata").ToString().Substring(obj("filedata").ToString().IndexOf("base64,") + 7))
                    ' The file name is filename and filetype joined directly. "report" with ".pdf"
                    ' gives "report.pdf", while "report" with "pdf" gives "reportpdf".
                    mb.AddAttachment(bytes).FileName = obj("filename").ToString() & obj("filetype").ToString()
                End If
            Next
        End If
        ' Create turns the builder into the final IMail, and the MessageID it assigns is the one
        ' later used to store and link the sent copy.
        Dim message As Limilabs.Mail.IMail = mb.Create()
        message.Subject = message.Subject.Replace(cns.global.gSYM_HASH, cns.global.gSYM_AMPERSAND).Replace(cns.global.gSYM_ANGLEBRACKETRIGHT, cns.global.gSYM_ANGLEBRACKETLEFT)
        ' Using disposes the client even when Connect, login or SendMessage throws; Close is
        ' reached only on the normal path.
        Using smtp As New Limilabs.Client.SMTP.Smtp()
            ' With STARTTLS the connection opens without implicit SSL (False) and is then
            ' upgraded. The certificate handler is attached before StartTLS so SslValidation runs
            ' during that handshake. The other branch uses implicit SSL according to UseSSL and
            ' attaches no handler here.
            If EmailAccount.UseSTARTTLS Then
                smtp.Connect(EmailAccount.SMTPHost, EmailAccount.SMTPPort, False)
                AddHandler smtp.ServerCertificateValidate, AddressOf SslValidation
                smtp.StartTLS()
            Else
                smtp.Connect(EmailAccount.SMTPHost, EmailAccount.SMTPPort, EmailAccount.UseSSL)
            End If
            ' Accounts whose AuthTypeId equals gBasic log in with the stored password. Any other
            ' value fetches a per-account token from Processes.getMailToken and logs in with OAuth
            ' 2.
            If EmailAccount.AuthTypeId = cns.global.gBasic Then
                smtp.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
            Else
                Dim token As String = Processes.getMailToken(EmailAccount.MailAccountId)
                smtp.LoginOAUTH2(EmailAccount.UserName, token)
            End If
            Dim status As Limilabs.Client.SMTP.SendMessageResult = smtp.SendMessage(message)
            ' Only a Success status leads to persistence; any other status falls through to Close
            ' with nothing stored.
            If status.Status = Limilabs.Client.SMTP.SendMessageStatus.Success Then
                If Mode = cns.global.FienMailsTXCreate Then
                    ' maxValue comes from a query built by formatting maxMailId with the account
                    ' id, and it is handed on unchanged to DownloadEmail.
                    Dim maxValue = dm.GetValue(String.Format(cns.global.maxMailId, EmailAccount.MailAccountId))
                    Dim messageId As String = message.MessageID
                    ' The built message object and its MessageID go to DownloadEmail. LinkEmail
                    ' then uses the same messageId to tie the record to ObjectName/ObjectId with
                    ' gcreateObject.
                    Reception.DownloadEmail(EmailAccount, message.MessageID, maxValue, Ret.ConfToken.UserSecurity.UserId, ObjectName, dm, message, messageId)
                    Reception.LinkEmail(messageId, ObjectName, ObjectId, cns.global.gcreateObject, dm)
                End If
            End If
            smtp.Close()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Creates a reply in one of two ways. In FienMailsTXCreate mode the stored HTML of the
    ''' original is quoted into a fresh message. Otherwise the original is fetched over IMAP and the
    ''' library's reply builder is used. Recipients, attachments, sending and storage then follow
    ''' the same steps as SendEmail.
    ''' </summary>
    Shared Function ReplyEmail(ObjectName As String, ObjectId As String, EmailAccount As EmailAccount, MessageId As String, [To] As String, Subject As String, Mode As String, ByRef Ret As ProcessManager.ProcessHelper, Optional CC As Object = Nothing, Optional Body As Object = Nothing, Optional Attachments As Object = Nothing, Optional ByVal dm As DataManager = Nothing) As Object
        If dm Is Nothing Then dm = New DataManager()
        Dim mb As Limilabs.Mail.MailBuilder
        If Mode = cns.global.FienMailsTXCreate Then
            ' The original's HTML and a style fragment are both read from the database by
            ' MessageId and are combined with the new Body below.
            Dim html As String = dm.GetValue(cns.global.FienMailsTXView, New BaseCollection From {{"MessageId", MessageId}})
            Dim style As String = dm.GetValue(cns.global.FienMailsTXViewWhere, New BaseCollection From {{"MessageId", MessageId}})
            ' IsMatch runs case-sensitively, but the Replace below uses IgnoreCase and replaces
            ' every match. A case-exact match therefore selects this branch, and then all
            ' case-insensitive matches of mailQuoteNode receive the new body block, after which
            ' strBody is replaced by strShortCut.
            If System.Text.RegularExpressions.Regex.IsMatch(html, cns.global.mailQuoteNode) Then
                html = System.Text.RegularExpressions.Regex.Replace(html, cns.global.mailQuoteNode, cns.global.imgTagLeft & Convert.ToString(Body) & cns.global.imgTagCentralLeft & style & cns.global.imgTagRight, System.Text.RegularExpressions.RegexOptions.IgnoreCase).Replace(cns.global.strBody, cns.global.strShortCut)
            Else
                ' With no quote node, the new body block (imgTag fragments around Body and style)
                ' is placed before the whole stored HTML, and strShortCut is appended at the end.
                html = cns.global.imgTagLeft & Convert.ToString(Body) & cns.global.imgTagCentralLeft & style & cns.global.imgTagRight & html & cns.global.strShortCut
            End If

            mb = New Limilabs.Mail.MailBuilder()
            mb.Html = html
            mb.Subject = Subject.Replace(cns.global.gSYM_AMPERSAND, cns.global.gSYM_APOSTROPHE).Replace(cns.global.gSYM_ANGLEBRACKETLEFT, cns.global.gSYM_ANGLEBRACKETRIGHT)
            mb.From.Add(New Limilabs.Mail.Headers.MailBox(EmailAccount.Account, EmailAccount.VisibleName))
        Else
            ' getOriginalMail returns Nothing when the database has no row for MessageId, and
            ' reading .Reply on it then throws NullReferenceException before anything is sent.
            Dim reply As Limilabs.Mail.ReplyBuilder = getOriginalMail(EmailAccount, MessageId, dm).Reply
            reply.Html = Convert.ToString(Body)
            reply.SubjectReplyTemplate = Subject.Replace(cns.global.gSYM_AMPERSAND, cns.global.gSYM_APOSTROPHE).Replace(cns.global.gSYM_ANGLEBRACKETLEFT, cns.global.gSYM_ANGLEBRACKETRIGHT)
            mb = reply.Reply(New Limilabs.Mail.Headers.MailBox(EmailAccount.Account, EmailAccount.VisibleName))
            ' Only To is cleared, so the recipients come from the caller's [To] list; Cc left on
            ' the builder is not cleared here, unlike ReplyAllEmail.
            mb.To.Clear()
        End If

        If [To].Contains(";") Then
            Dim ary As String() = [To].Split(";")
            For Each ts As String In ary
                If Not Util.IsBlank(Trim(ts)) Then mb.To.Add(New Limilabs.Mail.Headers.MailBox(ts))
            Next
        Else
            mb.To.Add(New Limilabs.Mail.Headers.MailBox([To]))
        End If

        If Not Util.IsBlank(CC) Then
            If CStr(CC).HasItems(";") Then
                For Each st As String In CStr(CC).GetItems(";")
                    If Not Util.IsBlank(Trim(st)) Then mb.Cc.Add(New Limilabs.Mail.Headers.MailBox(st))
                Next
            Else
                mb.Cc.Add(New Limilabs.Mail.Headers.MailBox(CC))
            End If
        End If
        If Not Util.IsBlank(Attachments) Then
            Dim atts As List(Of Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(Attachments)
            For Each obj In atts
                If Not obj Is Nothing Then
                    Dim bytes() As Byte = Convert.FromBase64String(obj("filedata").ToString().Substring(obj("filedata").ToString().IndexOf("base64,") + 7))
                    mb.AddAttachment(bytes).FileName = obj("filename").ToString() & obj("filetype").ToString()
                End If
            Next
        End If
        Dim message As Limilabs.Mail.IMail = mb.Create()
        message.Subject = message.Subject.Replace(cns.global.gSYM_HASH, cns.global.gSYM_AMPERSAND).Replace(cns.global.gSYM_ANGLEBRACKETRIGHT, cns.global.gSYM_ANGLEBRACKETLEFT)
        Using smtp As New Limilabs.Client.SMTP.Smtp()
            If EmailAccount.UseSTARTTLS Then
                smtp.Connect(EmailAccount.SMTPHost, EmailAccount.SMTPPort, False)
                AddHandler smtp.ServerCertificateValidate, AddressOf SslValidation
                smtp.StartTLS()
            Else
                smtp.Connect(EmailAccount.SMTPHost, EmailAccount.SMTPPort, EmailAccount.UseSSL)
            End If
            If EmailAccount.AuthTypeId = cns.global.gBasic Then
                smtp.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
            Else
                Dim token As String = Processes.getMailToken(EmailAccount.MailAccountId)
                smtp.LoginOAUTH2(EmailAccount.UserName, token)
            End If
            Dim status As Limilabs.Client.SMTP.SendMessageResult = smtp.SendMessage(message)
            If status.Status = Limilabs.Client.SMTP.SendMessageStatus.Success Then
                If Mode = cns.global.FienMailsTXCreate Then
                    Dim maxValue = dm.GetValue(String.Format(cns.global.maxMailId, EmailAccount.MailAccountId))
                    ' VB names are case-insensitive, so this assigns to the MessageId parameter.
                    ' From here on it holds the new message's id, not the original's.
                    messageId = message.MessageID
                    Reception.DownloadEmail(EmailAccount, message.MessageID, maxValue, Ret.ConfToken.UserSecurity.UserId, ObjectName, dm, message, messageId)
                    Reception.LinkEmail(messageId, ObjectName, ObjectId, cns.global.gcreateObject, dm)
                End If
            End If
            smtp.Close()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Follows the same path as ReplyEmail, except that outside create mode it uses ReplyToAll and
    ''' then clears both To and Cc. The final recipients therefore come only from ToAll and CC.
    ''' </summary>
    Shared Function ReplyAllEmail(ObjectName As String, ObjectId As String, EmailAccount As EmailAccount, MessageId As String, ToAll As String, Subject As String, Mode As String, ByRef Ret As ProcessManager.ProcessHelper, Optional CC As Object = Nothing, Optional Body As Object = Nothing, Optional Attachments As Object = Nothing, Optional ByVal dm As DataManager = Nothing) As Object
        If dm Is Nothing Then dm = New DataManager()
        Dim mb As Limilabs.Mail.MailBuilder
        If Mode = cns.global.FienMailsTXCreate Then
            Dim html As String = dm.GetValue(cns.global.FienMailsTXView, New BaseCollection From {{"MessageId", MessageId}})
            Dim style As String = dm.GetValue(cns.global.FienMailsTXViewWhere, New BaseCollection From {{"MessageId", MessageId}})
            If System.Text.RegularExpressions.Regex.IsMatch(html, cns.global.mailQuoteNode) Then
                html = System.Text.RegularExpressions.Regex.Replace(html, cns.global.mailQuoteNode, cns.global.imgTagLeft & Convert.ToString(Body) & cns.global.imgTagCentralLeft & style & cns.global.imgTagRight, System.Text.RegularExpressions.RegexOptions.IgnoreCase).Replace(cns.global.strBody, cns.global.strShortCut)
            Else
                html = cns.global.imgTagLeft & Convert.ToString(Body) & cns.global.imgTagCentralLeft & style & cns.global.imgTagRight & html & cns.global.strShortCut
            End If

            mb = New Limilabs.Mail.MailBuilder()
            mb.Html = html
            mb.Subject = Subject.Replace(cns.global.gSYM_AMPERSAND, cns.global.gSYM_APOSTROPHE).Replace(cns.global.gSYM_ANGLEBRACKETLEFT, cns.global.gSYM_ANGLEBRACKETRIGHT)
            mb.From.Add(New Limilabs.Mail.Headers.MailBox(EmailAccount.Account, EmailAccount.VisibleName))
        Else
            Dim replyAll As Limilabs.Mail.ReplyBuilder = getOriginalMail(EmailAccount, MessageId, dm).Reply
            replyAll.Html = Convert.ToString(Body)
            replyAll.SubjectReplyTemplate = Subject.Replace(cns.global.gSYM_AMPERSAND, cns.global.gSYM_APOSTROPHE).Replace(cns.global.gSYM_ANGLEBRACKETLEFT, cns.global.gSYM_ANGLEBRACKETRIGHT)
            mb = replyAll.ReplyToAll(New Limilabs.Mail.Headers.MailBox(EmailAccount.Account, EmailAccount.VisibleName))
            mb.To.Clear()
            ' Cc is cleared as well as To so that addresses filled in by ReplyToAll are replaced
            ' entirely by the caller's CC.
            mb.Cc.Clear()
        End If

        If ToAll.Contains(";") Then
            Dim ary As String() = ToAll.Split(";")
            For Each ts As String In ary
                If Not Util.IsBlank(Trim(ts)) Then mb.To.Add(New Limilabs.Mail.Headers.MailBox(ts))
            Next
        Else
            mb.To.Add(New Limilabs.Mail.Headers.MailBox(ToAll))
        End If
        If Not Util.IsBlank(CC) Then
            If CStr(CC).HasItems(";") Then
                For Each st As String In CStr(CC).GetItems(";")
                    If Not Util.IsBlank(Trim(st)) Then mb.Cc.Add(New Limilabs.Mail.Headers.MailBox(st))
                Next
            Else
                mb.Cc.Add(New Limilabs.Mail.Headers.MailBox(CC))
            End If
        End If
        If Not Util.IsBlank(Attachments) Then
            Dim atts As List(Of Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(Attachments)
            For Each obj In atts
                If Not obj Is Nothing Then
                    Dim bytes() As Byte = Convert.FromBase64String(obj("filedata").ToString().Substring(obj("filedata").ToString().IndexOf("base64,") + 7))
                    mb.AddAttachment(bytes).FileName = obj("filename").ToString() & obj("filetype").ToString()
                End If
            Next
        End If
        Dim message As Limilabs.Mail.IMail = mb.Create()
        message.Subject = message.Subject.Replace(cns.global.gSYM_HASH, cns.global.gSYM_AMPERSAND).Replace(cns.global.gSYM_ANGLEBRACKETRIGHT, cns.global.gSYM_ANGLEBRACKETLEFT)
        Using smtp As New Limilabs.Client.SMTP.Smtp()
            If EmailAccount.UseSTARTTLS Then
                smtp.Connect(EmailAccount.SMTPHost, EmailAccount.SMTPPort, False)
                AddHandler smtp.ServerCertificateValidate, AddressOf SslValidation
                smtp.StartTLS()
            Else
                smtp.Connect(EmailAccount.SMTPHost, EmailAccount.SMTPPort, EmailAccount.UseSSL)
            End If
            If EmailAccount.AuthTypeId = cns.global.gBasic Then
                smtp.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
            Else
                Dim token As String = Processes.getMailToken(EmailAccount.MailAccountId)
                smtp.LoginOAUTH2(EmailAccount.UserName, token)
            End If
            Dim status As Limilabs.Client.SMTP.SendMessageResult = smtp.SendMessage(message)
            If status.Status = Limilabs.Client.SMTP.SendMessageStatus.Success Then
                If Mode = cns.global.FienMailsTXCreate Then
                    Dim maxValue = dm.GetValue(String.Format(cns.global.maxMailId, EmailAccount.MailAccountId))
                    ' Assigns to the MessageId parameter (names are case-insensitive), replacing
                    ' the original id with the sent message's id.
                    messageId = message.MessageID
                    Reception.DownloadEmail(EmailAccount, message.MessageID, maxValue, Ret.ConfToken.UserSecurity.UserId, ObjectName, dm, message, messageId)
                    Reception.LinkEmail(messageId, ObjectName, ObjectId, cns.global.gcreateObject, dm)
                End If
            End If
            smtp.Close()
        End Using
        Return True

    End Function

    ''' <summary>
    ''' Removes a message either locally or on the server, depending on Mode. In create mode it
    ''' unlinks the message from ObjectName/ObjectId and deletes the stored mail and its attachment
    ''' folder once nothing references it. Otherwise it deletes the database rows and then the
    ''' server copy for each uid/folder row found. MessageIds is passed as a single "MessageId"
    ''' value throughout.
    ''' </summary>
    Shared Function DeleteEmail(ObjectName As String, ObjectId As String, EmailAccount As EmailAccount, MessageIds As String, Mode As String, Optional ByVal dm As DataManager = Nothing) As Object
        If dm Is Nothing Then dm = New DataManager()
        If Mode = cns.global.FienMailsTXCreate Then
            Dim bc As BaseCollection = New BaseCollection()
            bc.Item(cns.global.tMessageIds) = MessageIds
            bc.Item(cns.global.tObjectName) = ObjectName
            bc.Item(cns.global.tColId) = ObjectId
            ' The Deletes procedure gets the message id, object name and object id. Only when it
            ' reports success is the remaining count checked.
            If dm.ExecuteStored(cns.global.Deletes, bc) Then
                ' A count of 0 means no link remains, so the stored message row and its attachment
                ' directory are removed. A nonzero count leaves both in place.
                If dm.GetValue(cns.global.FienMailsTXCount, New BaseCollection From {{"MessageId", MessageIds}}) = 0 Then
                    dm.ExecuteSql(cns.global.FienMailsTXDelete, New BaseCollection From {{"MessageId", MessageIds}})
                    DeleteAttachments(dm, ObjectName, MessageIds)
                End If
            End If
        Else
            ' Each row supplies the "uid" and "imapfolder" needed to find the server copy. With no
            ' rows the loop does nothing and the method still returns True.
            Dim td As DataTable = dm.DataTable(cns.global.fienMailsTXSelectAttributes, New BaseCollection From {{"MessageId", MessageIds}})
            For Each row As DataRow In td.Rows
                If dm.GetValue(cns.global.FienMailsTXCount, New BaseCollection From {{"MessageId", MessageIds}}) > 0 Then
                    Dim aff As Integer = dm.ExecuteSql(cns.global.FienMailsTXDeleteMessageId, New BaseCollection From {{"MessageId", MessageIds}})
                    ' The Integer affected-row count is used as a Boolean: 1 or more proceeds to
                    ' the IMAP delete, and 0 skips it.
                    If aff Then
                        DeleteMailImap(EmailAccount, row("uid"), row("imapfolder"), dm)
                    End If
                Else
                    Dim bc As BaseCollection = New BaseCollection()
                    bc.Item(cns.global.tMessageIds) = MessageIds
                    ' When the count query returns 0, the DeleteByMessageId procedure runs
                    ' instead. Its success alone decides whether the server copy is deleted.
                    If dm.ExecuteStored(cns.global.DeleteByMessageId, bc) Then
                        DeleteMailImap(EmailAccount, row("uid"), row("imapfolder"), dm)
                    End If
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Connects over IMAP with implicit SSL per UseSSL (there is no STARTTLS path here) and logs in
    ''' the same way as the SMTP code. It then selects the named folder and deletes one message by
    ''' UID. It returns True both after deleting and when the UID is no longer found.
    ''' </summary>
    Shared Function DeleteMailImap(EmailAccount As EmailAccount, Uids As String, Folder As String, dm As DataManager)
        Dim ImapFolder As Limilabs.Client.IMAP.FolderInfo
        Using imap As New Limilabs.Client.IMAP.Imap()
            imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)
            If EmailAccount.AuthTypeId = cns.global.gBasic Then
                imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
            Else
                Dim token As String = Processes.getMailToken(EmailAccount.MailAccountId)
                imap.LoginOAUTH2(EmailAccount.UserName, token)
            End If

            ' Both names are lowercased, so "INBOX" matches "Inbox". ElementAtOrDefault(0) yields
            ' Nothing when no folder matches.
            ImapFolder = imap.GetFolders().Where(Function(f) f.Name.ToLower() = Folder.ToLower()).ElementAtOrDefault(0)
            imap.Select(ImapFolder)
            ' The UID string becomes a single-value range. Searching first confirms the message
            ' still exists in the selected folder.
            Dim uids_ As List(Of Long) = imap.Search(Limilabs.Client.IMAP.Expression.UID(Limilabs.Client.IMAP.Range.One(Uids)))
            ' An empty search result is treated as already deleted and returns True; the Return
            ' inside Using still disposes the client.
            If uids_.Count = 0 Then
                imap.Close()
                Return True
            End If
            Dim uid As Long = uids_(0)
            imap.DeleteMessageByUID(uid)
            imap.Close()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Deletes the directory holding a stored message's attachments, located under the mail root
    ''' configured for ObjectName. The separator normalisation below makes the root end with a
    ''' separator and start with one. The final checks restrict deletion to a real subdirectory of
    ''' that root.
    ''' </summary>
    Shared Function DeleteAttachments(dm As DataManager, ObjectName As String, MessageIds As String)
        Dim mailPath As String = Convert.ToString(dm.GetValue(cns.global.mailsRootPath, New BaseCollection From {{"Name", ObjectName}}))
        ' The trailing separator matches the style already in the path: cbBackSlash when the path
        ' contains it, otherwise cbSlash. For "mails", which has neither, this step gives "mails"
        ' & cbSlash.
        If mailPath.EndsWith(cns.global.cbSlash) = False AndAlso mailPath.EndsWith(cns.global.cbBackSlash) = False Then
            If mailPath.Contains(cns.global.cbBackSlash) Then
                mailPath = mailPath & cns.global.cbBackSlash
            Else
                mailPath = mailPath & cns.global.cbSlash
            End If
        End If
        ' The leading separator also follows the path's style: dbSlash is prefixed to cbBackSlash
        ' paths and cbSlash to others. "mails" & cbSlash thus becomes cbSlash & "mails" & cbSlash.
        If mailPath.StartsWith(cns.global.cbSlash) = False AndAlso mailPath.StartsWith(cns.global.dbSlash) = False Then
            If mailPath.Contains(cns.global.cbBackSlash) Then
                mailPath = cns.global.dbSlash & mailPath
            Else
                mailPath = cns.global.cbSlash & mailPath
            End If
        End If
        ' rootPath is the fully resolved root. It is computed before MessageIds is appended so it
        ' can bound the final path.
        Dim rootPath As String = IO.Path.GetFullPath(GlobalVars.ConfToken.MapMailPath(mailPath))
        If mailPath.Contains(cns.global.cbBackSlash) Then
            mailPath = mailPath & MessageIds & cns.global.cbBackSlash
        Else
            mailPath = mailPath & MessageIds & cns.global.cbSlash
        End If
        mailPath = IO.Path.GetFullPath(GlobalVars.ConfToken.MapMailPath(mailPath))
        ' The directory is deleted recursively only if it exists, resolves under rootPath and is
        ' longer than it. An empty MessageIds resolves to rootPath itself, fails the length test,
        ' and so the root is not deleted.
        If System.IO.Directory.Exists(mailPath) AndAlso mailPath.StartsWith(rootPath) AndAlso mailPath.Length > rootPath.Length Then
            System.IO.Directory.Delete(mailPath, True)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fetches one attachment from the server copy of a stored message, saves it to the
    ''' mailClientPath directory and returns a download link that removes the file after download.
    ''' The attachment is matched by exact, case-sensitive SafeFileName. If none matches,
    ''' FileNotFoundException is thrown.
    ''' </summary>
    Shared Function DownloadAttachmentImap(EmailAccount As EmailAccount, MessageId As String, SafeFileName As String, Optional ByVal dm As DataManager = Nothing) As String
        If dm Is Nothing Then dm = New DataManager()
        Dim mail As Limilabs.Mail.IMail
        Dim uid As Long
        Dim mailClientPath As String = Nothing
        Using imap As New Limilabs.Client.IMAP.Imap()
            imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)
            If EmailAccount.AuthTypeId = cns.global.gBasic Then
                imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
            Else
                Dim token As String = Processes.getMailToken(EmailAccount.MailAccountId)
                imap.LoginOAUTH2(EmailAccount.UserName, token)
            End If
            Dim td As DataTable = dm.DataTable(cns.global.fienMailsTXSelectAttributes, New BaseCollection From {{"MessageId", MessageId}})
            For Each row As DataRow In td.Rows
                Dim ImapFolder As Limilabs.Client.IMAP.FolderInfo = imap.GetFolders().Where(Function(f) f.Name.ToLower() = row("imapfolder").ToLower()).ElementAtOrDefault(0)
                imap.Select(ImapFolder)
                ' Indexing the search result with (0) throws when the UID is no longer on the
                ' server, because the list is empty.
                uid = imap.Search(Limilabs.Client.IMAP.Expression.UID(Limilabs.Client.IMAP.Range.One(row("uid"))))(0)
                Dim mb As New Limilabs.Mail.MailBuilder()
                mail = mb.CreateFromEml(imap.GetMessageByUID(uid))
                For Each at As Limilabs.Mail.MIME.MimeData In mail.Attachments
                    If at.SafeFileName = SafeFileName Then
                        mailClientPath = GlobalVars.ConfToken.MapPath(cns.global.mailClientPath)
                        If Not System.IO.Directory.Exists(mailClientPath) Then System.IO.Directory.CreateDirectory(mailClientPath)
                        ' An existing file of the same name is deleted first so Save writes a
                        ' fresh copy. The path is plain concatenation, so MapPath's result is
                        ' followed directly by the file name.
                        If System.IO.File.Exists(mailClientPath & SafeFileName) Then System.IO.File.Delete(mailClientPath & SafeFileName)
                        at.Save(mailClientPath & SafeFileName)
                        ' Exit For leaves only the attachment loop. With several database rows, a
                        ' match in a later row overwrites the file saved for an earlier one.
                        Exit For
                    End If
                Next
            Next
            imap.Close()
        End Using
        ' mailClientPath is set only when an attachment matched, so Nothing here means no row held
        ' the requested file.
        If mailClientPath Is Nothing Then Throw New IO.FileNotFoundException(idmsg_AttachmentNotFound, SafeFileName)
        Return New Utilities.Download With {.Path = mailClientPath & SafeFileName, .DeleteAfterDownload = True}.GetLink()

    End Function

    ''' <summary>
    ''' Returns a download link for an attachment already stored on disk, whose path is looked up by
    ''' MessageId and SafeFileName. DeleteAfterDownload is False because the stored file must
    ''' remain. A null lookup becomes an empty path via Convert.ToString.
    ''' </summary>
    Shared Function DownloadAttachmentBD(MessageId As String, SafeFileName As String, Optional ByVal dm As DataManager = Nothing) As String
        If dm Is Nothing Then dm = New DataManager()
        Dim path As String = Convert.ToString(dm.GetValue(cns.global.fienMailsTXSelectAttributePath, New BaseCollection From {{"MessageId", MessageId}, {"SafeFileName", SafeFileName}}))
        Return New Utilities.Download With {.Path = path, .DeleteAfterDownload = False}.GetLink()
    End Function

    ''' <summary>
    ''' Forwards a message along the same two paths as ReplyEmail. Attachs decides whether the
    ''' original's attachments travel along: in create mode they are read from the stored file
    ''' paths, and otherwise IncludeAttachments is set on the library forward builder. Attachments
    ''' from the caller's JSON are added on top in both modes.
    ''' </summary>
    Shared Function ForwardEmail(ObjectName As String, ObjectId As String, EmailAccount As EmailAccount, MessageId As String, [To] As String, Subject As String, Mode As String, ByRef Ret As ProcessManager.ProcessHelper, Attachs As Boolean, Optional CC As Object = Nothing, Optional Body As Object = Nothing, Optional Attachments As Object = Nothing, Optional ByVal dm As DataManager = Nothing) As Object
        If dm Is Nothing Then dm = New DataManager()
        Dim mb As Limilabs.Mail.MailBuilder
        If Mode = cns.global.FienMailsTXCreate Then
            Dim html As String = dm.GetValue(cns.global.FienMailsTXView, New BaseCollection From {{"MessageId", MessageId}})
            Dim style As String = dm.GetValue(cns.global.FienMailsTXViewWhere, New BaseCollection From {{"MessageId", MessageId}})
            If System.Text.RegularExpressions.Regex.IsMatch(html, cns.global.mailQuoteNode) Then
                html = System.Text.RegularExpressions.Regex.Replace(html, cns.global.mailQuoteNode, cns.global.imgTagLeft & Convert.ToString(Body) & cns.global.imgTagCentralLeft & style & cns.global.imgTagRight, System.Text.RegularExpressions.RegexOptions.IgnoreCase).Replace(cns.global.strBody, cns.global.strShortCut)
            Else
                html = cns.global.imgTagLeft & Convert.ToString(Body) & cns.global.imgTagCentralLeft & style & cns.global.imgTagRight & html & cns.global.strShortCut
            End If

            mb = New Limilabs.Mail.MailBuilder()
            mb.Html = html
            mb.Subject = Subject.Replace(cns.global.gSYM_AMPERSAND, cns.global.gSYM_APOSTROPHE).Replace(cns.global.gSYM_ANGLEBRACKETLEFT, cns.global.gSYM_ANGLEBRACKETRIGHT)
            mb.From.Add(New Limilabs.Mail.Headers.MailBox(EmailAccount.Account, EmailAccount.VisibleName))
            If Attachs Then
                Dim td As DataTable = dm.DataTable(cns.global.fienMailsTXSelectByMessageId, New BaseCollection From {{"MessageId", MessageId}})
                For Each row As DataRow In td.Rows
                    ' Each stored attachment is read whole from tFilepath and named from
                    ' tFilename. A missing file makes ReadAllBytes throw before anything is sent.
                    mb.AddAttachment(IO.File.ReadAllBytes(row(cns.global.tFilepath))).FileName = row(cns.global.tFilename).ToString()
                Next
            End If
        Else
            Dim fwd As Limilabs.Mail.ForwardBuilder = getOriginalMail(EmailAccount, MessageId, dm).Forward
            fwd.Html = Convert.ToString(Body)
            fwd.SubjectReplyTemplate = Subject.Replace(cns.global.gSYM_AMPERSAND, cns.global.gSYM_APOSTROPHE).Replace(cns.global.gSYM_ANGLEBRACKETLEFT, cns.global.gSYM_ANGLEBRACKETRIGHT)
            fwd.IncludeAttachments = Attachs
            mb = fwd.Forward(New Limilabs.Mail.Headers.MailBox(EmailAccount.Account, EmailAccount.VisibleName))
            ' To is cleared so only the caller's list is used; Cc is kept as the forward builder
            ' produced it.
            mb.To.Clear()

        End If

        If [To].Contains(";") Then
            Dim ary As String() = [To].Split(";")
            For Each ts As String In ary
                If Not Util.IsBlank(Trim(ts)) Then mb.To.Add(New Limilabs.Mail.Headers.MailBox(ts))
            Next
        Else
            mb.To.Add(New Limilabs.Mail.Headers.MailBox([To]))
        End If

        If Not Util.IsBlank(CC) Then
            If CStr(CC).HasItems(";") Then
                For Each st As String In CStr(CC).GetItems(";")
                    If Not Util.IsBlank(Trim(st)) Then mb.Cc.Add(New Limilabs.Mail.Headers.MailBox(st))
                Next
            Else
                mb.Cc.Add(New Limilabs.Mail.Headers.MailBox(CC))
            End If
        End If
        If Not Util.IsBlank(Attachments) Then
            Dim atts As List(Of Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(Attachments)
            For Each obj In atts
                If Not obj Is Nothing Then
                    Dim bytes() As Byte = Convert.FromBase64String(obj("filedata").ToString().Substring(obj("filedata").ToString().IndexOf("base64,") + 7))
                    mb.AddAttachment(bytes).FileName = obj("filename").ToString() & obj("filetype").ToString()
                End If
            Next
        End If
        Dim message As Limilabs.Mail.IMail = mb.Create()
        message.Subject = message.Subject.Replace(cns.global.gSYM_HASH, cns.global.gSYM_AMPERSAND).Replace(cns.global.gSYM_ANGLEBRACKETRIGHT, cns.global.gSYM_ANGLEBRACKETLEFT)
        Using smtp As New Limilabs.Client.SMTP.Smtp()
            If EmailAccount.UseSTARTTLS Then
                smtp.Connect(EmailAccount.SMTPHost, EmailAccount.SMTPPort, False)
                AddHandler smtp.ServerCertificateValidate, AddressOf SslValidation
                smtp.StartTLS()
            Else
                smtp.Connect(EmailAccount.SMTPHost, EmailAccount.SMTPPort, EmailAccount.UseSSL)
            End If
            If EmailAccount.AuthTypeId = cns.global.gBasic Then
                smtp.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
            Else
                Dim token As String = Processes.getMailToken(EmailAccount.MailAccountId)
                smtp.LoginOAUTH2(EmailAccount.UserName, token)
            End If
            Dim status As Limilabs.Client.SMTP.SendMessageResult = smtp.SendMessage(message)
            If status.Status = Limilabs.Client.SMTP.SendMessageStatus.Success Then
                If Mode = cns.global.FienMailsTXCreate Then
                    Dim maxValue = dm.GetValue(String.Format(cns.global.maxMailId, EmailAccount.MailAccountId))
                    ' Assigns to the MessageId parameter through VB case-insensitivity, so it now
                    ' holds the forwarded message's id.
                    messageId = message.MessageID
                    Reception.DownloadEmail(EmailAccount, message.MessageID, maxValue, Ret.ConfToken.UserSecurity.UserId, ObjectName, dm, message, messageId)
                    Reception.LinkEmail(messageId, ObjectName, ObjectId, cns.global.gcreateObject, dm)
                End If
            End If
            smtp.Close()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Downloads the original message from the server using the uid/folder rows stored for
    ''' MessageId. When several rows exist, the mail from the last row is returned. It returns
    ''' Nothing when there are no rows. Unlike DeleteMailImap, the UID is fetched directly without a
    ''' prior search.
    ''' </summary>
    Private Shared Function getOriginalMail(EmailAccount As EmailAccount, MessageId As String, DM As DataManager) As Limilabs.Mail.IMail
        Dim retMail As Limilabs.Mail.IMail = Nothing

        Using imap As New Limilabs.Client.IMAP.Imap()
            imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)
            If EmailAccount.AuthTypeId = cns.global.gBasic Then
                imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
            Else
                Dim token As String = Processes.getMailToken(EmailAccount.MailAccountId)
                imap.LoginOAUTH2(EmailAccount.UserName, token)
            End If
            Dim td As DataTable = DM.DataTable(cns.global.fienMailsTXSelectAttributes, New BaseCollection From {{"MessageId", MessageId}})
            For Each row As DataRow In td.Rows
                ' Folder lookup is a case-insensitive name match, as in DeleteMailImap, and gives
                ' Nothing when no folder has that name.
                Dim ImapFolder As Limilabs.Client.IMAP.FolderInfo = imap.GetFolders().Where(Function(f) f.Name.ToLower() = row("imapfolder").ToLower()).ElementAtOrDefault(0)
                imap.Select(ImapFolder)
                Dim mb As New Limilabs.Mail.MailBuilder()
                retMail = mb.CreateFromEml(imap.GetMessageByUID(row("uid")))
            Next
            imap.Close()
        End Using
        Return retMail
    End Function

    ''' <summary>
    ''' Accepts the server certificate only when SslPolicyErrors is None. Any chain, name or
    ''' availability error sets IsValid to False, and the STARTTLS handshake then fails.
    ''' </summary>
    Private Shared Sub SslValidation(sender As Object, e As Limilabs.Client.ServerCertificateValidateEventArgs)
        If e.SslPolicyErrors = Net.Security.SslPolicyErrors.None Then
            e.IsValid = True
        Else
            e.IsValid = False
        End If
    End Sub


End Class
