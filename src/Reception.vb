Imports OBRIVIA.Utilities
Imports Limilabs.Client.IMAP
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.MIME
Imports Limilabs.Client.IMAP.Responses
Imports Limilabs.Mail.Licensing
Imports System.Threading.Tasks
Imports System.IO
Imports System.Text.RegularExpressions
Imports OBRIVIA.Security
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL.ObjectMapping
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Web
Imports OBRIVIA.Processing
Imports OBRIVIA.Objects
Imports OBRIVIA.Exceptions
Imports ObriVia.SignalR.Events

''' <summary>
''' Reads mail for stored email accounts over IMAP and mirrors it into the database, then serves
''' folder trees, message lists and single messages either from the server or from those stored
''' rows. Each method that contacts the server opens its own Imap session inside Using and logs in
''' with a password or an OAuth2 token, depending on the account's auth type. Database work goes
''' through a DataManager created per call or passed in by the caller. DownloadMails stores the
''' newest part of a folder in one stored-procedure batch and hands the older remaining UIDs to
''' SyncDownloadMails on a background task, which saves them page by page and then pushes a
''' notification to the user. HeaderFromEmail is the shared step that turns a parsed message and its
''' flags into a MailHeader for listing, downloading and linking. Linking first stores the message
''' through DownloadEmail, which writes its files through DownloadAttachments, and then records the
''' link.
''' </summary>
Public Class Reception

#Region "Local methods"

    ''' <summary>
    ''' Connects to the mail server with Imap
    ''' </summary>
    ''' <param name="EmailAccount">The mail account to search fo the mail</param>
    ''' <returns>A list of folders or mailboxes</returns>
    ''' <remarks></remarks>
    Public Shared Function ListFolders(ByVal EmailAccount As EmailAccount) As List(Of MailFolder)
        Dim Folders As New List(Of MailFolder)
        ' A null account returns the empty list without opening a database connection or
        ' contacting the server.
        If EmailAccount Is Nothing Then
            Return Folders
        End If
        ' One DataManager serves the stored-folder check, the save and the read back, and it is
        ' closed only after the stored tree has been read.
        Dim dm As New DataManager(gCoreName)
        ' Folders are fetched from the server only when the database holds none for this account;
        ' once any are saved, later calls read the stored tree and this method does not refresh it
        ' from IMAP.
        If Not dm.GetValue(String.Format(idsql_GetFolders, EmailAccount.MailAccountId)) > 0 Then
            Using Imap = New Imap
                Imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)
                ' Accounts whose auth type equals the basic-type constant log in with user name
                ' and password; every other auth type logs in with an OAuth2 token fetched for the
                ' account. The same split is repeated in every method that connects.
                If EmailAccount.AuthTypeId = idsql_AuthBasicType Then
                    Imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
                Else
                    Dim token = Processes.getMailToken(EmailAccount.MailAccountId)
                    Imap.LoginOAUTH2(EmailAccount.UserName, token)
                End If
                ' FromImapFolders keeps only the inbox, sent folders and folders with kept
                ' children, and SaveFolders then writes that tree recursively; a failed save
                ' throws, and Using still disposes the connection.
                SaveFolders(FromImapFolders(Imap.GetFolders, True), EmailAccount, dm)
                Imap.Close()
            End Using
        End If
        ' Both paths return the tree read from the database, so callers always get the same shape,
        ' including the Sync and SyncError values that the server listing does not carry.
        Folders = GetFoldersSQL(EmailAccount, dm)
        dm.Close()
        Return Folders
    End Function
    ''' <summary>
    ''' Returns folder list from SQL
    ''' </summary>
    ''' <param name="EmailAccount"></param>
    ''' <param name="dm">Datamanager instance</param>
    ''' <param name="Parent"></param>
    ''' <returns>Mail folder list</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFoldersSQL(ByVal EmailAccount As EmailAccount, ByVal dm As DataManager, Optional ByVal Parent As String = Nothing) As List(Of MailFolder)
        ' With no Parent, the top-level filter fragment is appended; with a Parent, the
        ' parent-filter fragment is followed by the parent's IMAP name with single quotes doubled
        ' and a closing quote.
        Dim sql As String = idsql_SelectFolders
        If Parent Is Nothing Then
            sql = sql & idsql_FolderParent
        Else
            sql = sql & idsql_FolderParentLike & Replace(Parent, "'", "''") & gSINGLEQUOTE
        End If
        ' The account id fills the placeholder of the assembled query; the parent name has already
        ' been concatenated into the text.
        Dim dt = dm.DataTable(String.Format(sql, EmailAccount.MailAccountId))
        Dim Folders = New List(Of MailFolder)
        For Each Fol As DataRow In dt.Rows
            ' These columns are converted without DBNull checks, so every stored folder row is
            ' expected to have them filled.
            Dim aFolder As New MailFolder With {.Name = Fol(idkey_folderid), .IsInbox = Fol(idpro_inbox), .ImapName = Fol(idkey_imapname), .CanSelect = Fol(idpro_canselect), .Sync = Fol(idpro_sync), .SyncError = Fol(idpro_syncerror)}
            ' A child count is queried per folder by its IMAP name, and only folders reporting
            ' children recurse, so leaf folders keep Folders unset. Each level costs one table
            ' query plus one count query per folder.
            If dm.GetValue(String.Format(idsql_CheckChildren, EmailAccount.MailAccountId, Replace(CStr(Fol(idkey_imapname)), "'", "''"))) > 0 Then
                aFolder.Folders = GetFoldersSQL(EmailAccount, dm, Fol(idkey_imapname))
            End If
            Folders.Add(aFolder)
        Next
        Return Folders
    End Function
    ''' <summary>
    ''' Writes the tree depth first: each folder is saved with the account id, its flags and its
    ''' parent's IMAP name before its own children, so parents are written before the children that
    ''' reference them.
    ''' </summary>
    Private Shared Function SaveFolders(ByVal Folders As List(Of MailFolder), ByVal EmailAccount As EmailAccount, ByVal dm As DataManager) As Boolean
        For Each aFolder As MailFolder In Folders
            Dim aBaseCollection As New BaseCollection
            aBaseCollection.Item(idkey_mailaccountid) = EmailAccount.MailAccountId
            aBaseCollection.Item(idkey_imapname) = aFolder.ImapName
            aBaseCollection.Item(idkey_folderid) = aFolder.Name
            aBaseCollection.Item(idpro_inbox) = aFolder.IsInbox
            aBaseCollection.Item(idpro_issent) = aFolder.IsSent
            aBaseCollection.Item(idpro_isoutbox) = aFolder.IsOutbox
            aBaseCollection.Item(idpro_canselect) = aFolder.CanSelect
            aBaseCollection.Item(idkey_parent) = aFolder.Parent
            ' A failed stored procedure throws with DataManager's last error message, which stops
            ' the loop and leaves any later siblings and their children unsaved.
            If dm.ExecuteStored(idstoredproc_EmailSaveFolder, aBaseCollection) Then
                If Not aFolder.Folders Is Nothing Then
                    SaveFolders(aFolder.Folders, EmailAccount, dm)
                End If
            Else
                Throw New Exception(dm.LastException.Message)
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the number of unread mails of an account
    ''' </summary>
    ''' <param name="EmailAccount">Mail account</param>
    ''' <returns>Unread mails count</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUnreadMails(ByVal EmailAccount As EmailAccount) As Integer
        ' The DataManager is created before the Try so that the Finally block closes it on every
        ' path, including the early return for a null account.
        Dim dm As New DataManager(gCoreName)
        Dim UnreadMails As Integer = 0
        Try
            If EmailAccount Is Nothing Then
                Return UnreadMails
            End If
            ' The count comes from the stored messages rather than the server, so it reflects the
            ' last sync; the account id is concatenated between two query fragments.
            UnreadMails = CInt(dm.GetValue(idsql_GetUnreadMails & EmailAccount.MailAccountId & idsql_GetUnreadMailsEnd))
        Catch ex As Exception
            ' Any failure is rethrown as a localized exception with error severity; the Finally
            ' block still closes the connection.
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            dm.Close()
        End Try
        Return UnreadMails
    End Function

    ''' <summary>
    ''' Tests the connection to the mail server by counting the unread mails
    ''' </summary>
    ''' <param name="Entity"></param>
    ''' <param name="MailAccountId">Mail account to test</param>
    ''' <param name="Ret">Process result</param>
    ''' <returns>True if the connection succeeded</returns>
    ''' <remarks></remarks>
    Public Shared Function TestGetUnreadMails(ByVal Entity As IEntity, ByVal MailAccountId As String, ByRef Ret As ProcessManager.ProcessHelper) As Boolean
        ' The account is loaded by its id through the EmailAccount constructor.
        Dim EmailAccount As New EmailAccount(MailAccountId)
        Try
            If EmailAccount Is Nothing Then
                Throw New ArgumentException(idmsg_MailAccountNotFound)
            End If
            Using Imap As New Imap
                Imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)
                If EmailAccount.AuthTypeId = idsql_AuthBasicType Then
                    Imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
                Else
                    ' A missing OAuth2 token is handled here: the caller receives the script and
                    ' success flag produced by the authorization helper, together with a warning
                    ' message, and the method returns without logging in.
                    Dim token = Processes.getMailToken(MailAccountId)
                    If token Is Nothing Then
                        ' Ret must already carry a ConfToken with user security, since its user id
                        ' is passed when the authorization is requested.
                        Dim aAuthMail As Processes.AuthMail = Processes.getAuthMail(EmailAccount.MailAccountId, Ret.ConfToken.UserSecurity.UserId)
                        Ret.JSCode = aAuthMail.AuthJSCode
                        Ret.Success = aAuthMail.AuthSuccess
                        Ret.WarningMessage = idmsg_MailAuthorizationRequired
                        Return Ret.Success
                    End If
                    Imap.LoginOAUTH2(EmailAccount.UserName, token)
                End If
                ' Counting unseen inbox messages shows that login, folder selection and search all
                ' work; the count itself is not returned.
                Imap.SelectInbox()
                Dim unread As Integer = Imap.Search(Expression.Not(Expression.HasFlag(Flag.Seen))).Count
                Imap.Close()
            End Using
            Ret.SuccessMessage = idmsg_MailConnectionSuccess
            Ret.Success = True
            Return Ret.Success
        Catch ex As Exception
            Ret.LastException = ex
            Ret.Success = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Internal function to prepare mailbox list
    ''' </summary>
    ''' <param name="ImapFolders"> List of mailboxes returned by Imap wrapper</param>
    ''' <param name="Topfolder"></param>
    ''' <returns>mailbox list</returns>
    ''' <remarks></remarks>
    Private Shared Function FromImapFolders(ByVal ImapFolders As IReadOnlyCollection(Of FolderInfo), ByVal Topfolder As Boolean) As List(Of MailFolder)
        Dim Folders As New List(Of MailFolder)
        For Each aFolder As FolderInfo In ImapFolders
            ' ShortName becomes the display name, and the full hierarchical Name becomes ImapName,
            ' which later selects the folder and links children to parents. Folders starts as an
            ' empty list so that the count test below also works for leaves.
            Dim MailFol As New MailFolder With {.Name = aFolder.ShortName, .IsInbox = aFolder.IsInbox, .ImapName = aFolder.Name, .CanSelect = aFolder.CanSelect, .Folders = New List(Of MailFolder)}
            ' Two quote-character constants are stripped from the display name only; ImapName
            ' keeps the server's spelling.
            MailFol.Name = MailFol.Name.Replace(idJAPANQUOTE, gsEMPTYSTRING).Replace(idCHINAQUOTE, gsEMPTYSTRING)
            If aFolder.HasChildren Then
                ' Children are converted first, so whether this folder is kept can depend on
                ' whether any descendant was kept.
                MailFol.Folders = FromImapFolders(aFolder.SubFolders, False)
            End If
            ' A folder survives only when it is the inbox, is flagged Sent, or has at least one
            ' kept child. For example, an Archive folder with no kept descendants is dropped,
            ' while the parent of a Sent folder is kept so that the path to it remains.
            If aFolder.IsInbox Or MailFol.Folders.Count > 0 Or aFolder.Flags.Contains(FolderFlag.Sent) Then
                If Not aFolder.Parent Is Nothing Then
                    ' Parent holds the parent's full IMAP name, which matches that parent's
                    ' ImapName, and stays Nothing at the top level.
                    MailFol.Parent = aFolder.Parent.Name
                End If
                If aFolder.Flags.Contains(FolderFlag.Sent) Then
                    MailFol.IsSent = True
                End If
                Folders.Add(MailFol)
            End If

        Next
        Return Folders
    End Function

    ''' <summary>
    ''' Get an email
    ''' </summary>
    ''' <param name="EmailAccount">search on this mail account</param>
    ''' <param name="MessageId">Message id (unique)</param>
    ''' <param name="Mode">From server or from sql, values : 'Server' || 'SQL'</param>
    ''' <returns>mail response with it attachments</returns>
    ''' <remarks></remarks>
    Public Shared Function GetEmail(ByVal EmailAccount As EmailAccount, ByVal MessageId As String, ByVal Mode As String) As MailItem
        ' Only the exact server mode string reads live from IMAP; any other value falls back to
        ' the stored copy. Neither path loads attachment content.
        If Mode = idpro_server Then
            Return getFromServer(EmailAccount, MessageId, False)
        Else
            Return getFromSQL(EmailAccount, MessageId, False)
        End If
    End Function


    ''' <summary>
    ''' Mark email as seen
    ''' </summary>
    ''' <param name="EmailAccount">account to be used</param>
    ''' <param name="MessageId">message to be marked</param>
    ''' <param name="Mode">Server or Sql </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MarkMessageSeen(ByVal EmailAccount As EmailAccount, ByVal MessageId As String, Mode As String)
        ' SQL mode changes only the stored seen flag and does not contact the server; any other
        ' mode marks only the server copy and leaves the stored flag as it was.
        If Mode = idpro_sql Then
            Dim dm = New DataManager(gCoreName)
            dm.ExecuteSql(idsql_updateMessageSeenFlagInSQL & Replace(MessageId, "'", "''") & gSINGLEQUOTE)
            dm.Close()
        Else
            Using imap = New Imap
                imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)
                If EmailAccount.AuthTypeId = idsql_AuthBasicType Then
                    imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
                Else
                    Dim token = Processes.getMailToken(EmailAccount.MailAccountId)
                    imap.LoginOAUTH2(EmailAccount.UserName, token)
                End If
                imap.SelectInbox()
                ' Only the inbox is searched, matching MessageId as the value of a header whose
                ' name comes from a constant. When several messages match, only the first UID is
                ' marked, and no match is ignored without error.
                Dim uids = imap.Search(Expression.Header(idgmxmd_messageid, MessageId))
                If uids.Count > 0 Then
                    Dim uid = uids(0)
                    imap.MarkMessageSeenByUID(uid)
                End If
                imap.Close()
            End Using
        End If
        ' Always returns True, so failures appear only as exceptions.
        Return True
    End Function

    ''' <summary>
    ''' Fetch the mails from server and get details of only one mail
    ''' </summary>
    ''' <param name="EmailAccount">The mail account to search for</param>
    ''' <param name="MessageId">The message id to get</param>
    ''' <param name="getattachs">Get attachmenst content</param>
    ''' <param name="InEmail">When provided, the mail is not fetched from the server</param>
    ''' <returns>MailItem>ListOf(Attachment)</returns>
    ''' <remarks></remarks>

    Private Shared Function getFromServer(ByVal EmailAccount As EmailAccount, ByVal MessageId As String,
                              ByVal getattachs As Boolean, Optional ByRef InEmail As IMail = Nothing) As MailItem
        ' Builds a MailItem either from a live server fetch or from an already parsed message
        ' passed in InEmail. Because InEmail is ByRef, DownloadEmail receives the parsed message
        ' and can read fields that MailItem does not carry.
        Dim dm As New DataManager(gCoreName)
        Dim Email As MailItem = Nothing
        Dim flags As List(Of Flag) = Nothing
        ' With no message supplied, the stored rows for MessageId give the IMAP folder name and
        ' the UID to fetch.
        If InEmail Is Nothing Then
            Using imap As New Imap
                imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)
                If EmailAccount.AuthTypeId = idsql_AuthBasicType Then
                    imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
                Else
                    Dim token = Processes.getMailToken(EmailAccount.MailAccountId)
                    imap.LoginOAUTH2(EmailAccount.UserName, token)
                End If
                ' The query is built by concatenation with single quotes doubled, and
                ' String.Format then runs on it with no arguments.
                Dim sql As String = String.Concat(idsql_gettargetmail, Replace(MessageId, "'", "''"), gSINGLEQUOTE)
                Dim dt = dm.DataTable(String.Format(sql))
                For Each aRow As DataRow In dt.Rows
                    ' The folder is matched case-insensitively on its full IMAP name and opened
                    ' with Select rather than Examine, so that the seen flag can be changed.
                    imap.Select(imap.GetFolders.Where(Function(f) f.Name.ToLower = aRow(idkey_imapname).ToLower)(0))
                    ' A UID search confirms that the message still exists in that folder.
                    Dim uids = imap.Search(Expression.UID(Range.One(aRow(idkey_uid))))
                    ' When the UID is gone, the stored copy is deleted through Sending.DeleteEmail
                    ' with an error reason, and Nothing is returned; DownloadEmail turns that
                    ' result into a not-found error.
                    If uids.Count = 0 Then
                        ' mail has been deleted from the server
                        imap.Close()
                        Sending.DeleteEmail(idkey_error, "the mail was not found in the original folder specified by obrivia",
                                            EmailAccount, MessageId, idpro_server, dm)
                        dm.Close()
                        Return Email
                    End If
                    Dim uid = uids(0)
                    ' Opening a message marks it seen both on the server and in the stored rows
                    ' before its content is fetched.
                    imap.MarkMessageSeenByUID(uid)
                    dm.ExecuteSql(String.Concat(idsql_updateMessageSeenFlagInSQL, Replace(MessageId, "'", "''"), gSINGLEQUOTE))
                    ' The raw EML is parsed into InEmail, which also replaces the caller's
                    ' variable through ByRef. The flags are read after the seen flag was set.
                    InEmail = New MailBuilder().CreateFromEml(imap.GetMessageByUID(uid))
                    flags = imap.GetFlagsByUID(uid)
                    ' Uid is set only on this path; the branch for a supplied message leaves it at
                    ' its default.
                    Email = New MailItem(HeaderFromEmail(InEmail, flags, EmailAccount.Account)) With {.Uid = uid}
                    imap.Close()
                Next
            End Using
        Else
            ' With a supplied message, flags are Nothing, so HeaderFromEmail leaves Seen false,
            ' and no UID is known.
            Email = New MailItem(HeaderFromEmail(InEmail, flags, EmailAccount.Account))
        End If
        'for the images
        Email.Images = New List(Of MailAttach)
        For Each media As MimeData In InEmail.Visuals
            Dim aImage As New MailAttach With {.ContentType = media.ContentType.ToString, .AttachmentId = media.ContentId}
            aImage.Data = media.Data
            aImage.Size = media.Size
            Email.Images.Add(aImage)
        Next
        Email.Attachments = New List(Of MailAttach)
        ' Non-visual parts become Attachments. Bytes are copied only when getattachs is set, while
        ' size and safe file name are always filled so that lists can show them.
        For Each media As MimeData In InEmail.NonVisuals
            Dim attach = New MailAttach With {.ContentType = media.ContentType.ToString, .AttachmentId = media.ContentId}
            If getattachs Then
                attach.Data = media.Data
            End If
            attach.Size = media.Size
            attach.SafeFileName = media.SafeFileName
            Email.Attachments.Add(attach)
        Next
        Email.BodyHTML = InEmail.Html
        dm.Close()
        Return Email
    End Function

#End Region
#Region "standard mail"
    Private Shared Function getFromSQL(ByVal EmailAccount As EmailAccount, ByVal MessageId As String,
                              ByVal getattachs As Boolean, Optional ByRef InEmail As IMail = Nothing) As MailItem

        ' Each row overwrites every field, so with several rows the last one wins; with no rows
        ' the item keeps its defaults and still gets empty image and attachment lists.
        Dim Email = New MailItem
        Dim dm As New DataManager(gCoreName)
        ' Reading a stored message marks it seen in the database first, as the server path does.
        dm.ExecuteSql(idsql_updateMessageSeenFlagInSQL & Replace(MessageId, "'", "''") & gSINGLEQUOTE)
        Dim dt = dm.DataTable(String.Format(idsql_GetEmailDetails, Replace(MessageId, "'", "''")))
        For Each aRow As DataRow In dt.Rows


            Email.MessageId = MessageId
            ' Date, subject, bodies, flags, sender address and seen are assigned without DBNull
            ' checks and must be filled; only sender name, recipients and copies are optional.
            Email.MailDate = aRow(idkey_maildate)
            Email.Subject = aRow(idkey_subject)
            Email.BodyHTML = aRow(idkey_bodyhtml)
            Email.BodyText = aRow(idkey_bodytext)
            Email.IsForward = aRow(idkey_wasforward)
            Email.IsReply = aRow(idkey_wasreply)
            Email.HasAttachments = aRow(idkey_hasattach)
            Email.FromAddress = aRow(idkey_fromaddress)
            If Not IsDBNull(aRow(idkey_fromname)) Then
                Email.FromName = aRow(idkey_fromname)
            End If
            If Not IsDBNull(aRow(idkey_mailto)) Then
                Email.MailTo = aRow(idkey_mailto)
            End If
            If Not IsDBNull(aRow(idkey_mailcc)) Then
                Email.MailCC = aRow(idkey_mailcc)
            End If
            Email.Seen = aRow(idkey_seen)

        Next
        'for the images
        Email.Images = New List(Of MailAttach)

        dt = dm.DataTable(String.Format(idsql_GetEmailImages, Replace(MessageId, "'", "''")))
        For Each attach As DataRow In dt.Rows
            Dim imageAtr As New MailAttach With {.ContentType = attach(idkey_contenttype).ToString, .AttachmentId = attach(idkey_attachmentid).ToString}
            ' Image bytes are read from the file path stored when the message was downloaded, so a
            ' moved or deleted file makes this call throw.
            imageAtr.Data = File.ReadAllBytes(attach(idkey_path))
            imageAtr.Size = attach(idkey_size)

            Email.Images.Add(imageAtr)
        Next

        Email.Attachments = New List(Of MailAttach)
        dt = dm.DataTable(String.Format(idsql_GetEmailAttachs, Replace(MessageId, "'", "''")))
        For Each attach As DataRow In dt.Rows
            Dim attachAtr = New MailAttach With {.ContentType = attach(idkey_contenttype).ToString, .AttachmentId = attach(idkey_attachmentid).ToString}
            ' Attachment files are read only when content is requested; otherwise only the size
            ' and name come from the row.
            If getattachs Then

                attachAtr.Data = File.ReadAllBytes(attach(idkey_path))
            End If
            attachAtr.Size = attach(idkey_size)
            attachAtr.SafeFileName = attach(idkey_safefilename)
            Email.Attachments.Add(attachAtr)
        Next
        dm.Close()
        Return Email
    End Function

#End Region
    ''' <summary>
    ''' Fetch the mails from server
    ''' </summary>
    ''' <param name="EmailAccount">Mail account selected</param>
    ''' <param name="Folder">Mail Folder where to search</param>
    ''' <param name="Seen">Only not seen mails</param>
    ''' <param name="MailAddress">Restrict the search to the this mail address</param>
    ''' <param name="Subject">Search on the subject (Contains)</param>
    ''' <param name="Body">Search on the body (Contains)</param>
    ''' <param name="MailDateMin">Fetch mail with a date posterior to this value (yyyy-mm-dd)</param>
    ''' <param name="MailDateMax">Fetch mail with a date prior to this value</param>
    ''' <param name="Uid">Mail unique identifier</param>
    ''' <returns>MailHeaders>ListOf('response>)</returns>
    ''' <remarks></remarks>
    Public Shared Function ListMails(ByVal EmailAccount As EmailAccount, Optional ByVal Folder As String = "inbox",
                                     Optional ByVal Seen As Boolean = False, Optional ByVal MailAddress As String = gsEMPTYSTRING,
                                     Optional ByVal Subject As String = gsEMPTYSTRING, Optional ByVal Body As String = gsEMPTYSTRING,
                                     Optional ByVal MailDateMin As Object = Nothing, Optional ByVal MailDateMax As Object = Nothing,
                                     Optional ByVal Uid As Long = 0, Optional Pagesize As Integer = 50) As List(Of MailHeader)
        ' Lists stored message headers for one folder from the database only, without contacting
        ' the server. Each filter is appended as a SQL fragment with single quotes doubled, and
        ' the ordering fragment is added last.
        Dim Ret = New List(Of MailHeader)
        Dim dm As New DataManager(gCoreName)
        Dim dt As DataTable
        ' Pagesize is concatenated directly after the select-distinct fragment, followed by the
        ' account id and the quoted folder name; no page offset is applied.
        Dim sql As String = idsql_SelectDistinct & Pagesize & idsql_EmailsFormAccount &
                            EmailAccount.MailAccountId & idsql_EmailsInFolder & Replace(Folder, "'", "''") & gSINGLEQUOTE
        ' A positive Uid narrows the result to that UID; zero, the default, applies no UID filter.
        If Uid > 0 Then
            sql = sql & idsql_returnOnlyWithUid & Uid
        End If
        If Not Util.IsBlank(MailAddress) Then
            ' The address is inserted twice, once into the sender fragment and once into the
            ' receiver fragment, and the end fragment closes the pair.
            sql = sql & idsql_EmailsFromSearchSender & Replace(MailAddress, "'", "''") & idsql_EmailsFromSearchReceiver & Replace(MailAddress, "'", "''") & idsql_EmailsFromSearchEnd
        End If
        If Not Util.IsBlank(Subject) Then
            sql = sql & idsql_EmailsFromSearchSubject & Replace(Subject, "'", "''") & idsql_EmailsSearchEnd
        End If
        If Not Util.IsBlank(Body) Then
            sql = sql & idsql_EmailsFromSearchBody & Replace(Body, "'", "''") & idsql_EmailsSearchEnd
        End If
        ' Date bounds are turned into text with CStr and quoted, so the caller's value must
        ' already be in a form the database compares as a date.
        If MailDateMax IsNot Nothing Then
            sql += idsql_EmailsLesserThan & Replace(CStr(MailDateMax), "'", "''") & gSINGLEQUOTE
        End If
        If MailDateMin IsNot Nothing Then
            sql += idsql_EmailsHigherThan & Replace(CStr(MailDateMin), "'", "''") & gSINGLEQUOTE
        End If
        ' With Seen False, the default, only unseen messages are returned; True returns seen and
        ' unseen alike.
        If Not Seen Then
            sql = sql & idsql_EmailsUnSeen
        End If
        sql = sql & idsql_orderbytime
        dt = dm.DataTable(String.Format(sql))
        For Each aRow As DataRow In dt.Rows
            ' Message id, UID, date, sender address and the flag columns are read without DBNull
            ' checks; the remaining text columns are optional.
            Dim mailAtr = New MailHeader() With {.MessageId = aRow(idkey_messageid), .Uid = aRow(idkey_uid), .MailDate = aRow(idkey_maildate), .FromAddress = aRow(idkey_fromaddress),
                .HasAttachments = aRow(idkey_hasattach), .IsForward = aRow(idkey_wasforward), .IsReply = aRow(idkey_wasreply), .Seen = aRow(idkey_seen), .IsLink = aRow(idkey_linked)}
            If Not IsDBNull(aRow(idkey_fromname)) Then
                mailAtr.FromName = aRow(idkey_fromname)
            End If
            If Not IsDBNull(aRow(idkey_mailto)) Then
                mailAtr.MailTo = aRow(idkey_mailto)
            End If
            If Not IsDBNull(aRow(idkey_mailcc)) Then
                mailAtr.MailCC = aRow(idkey_mailcc)
            End If
            If Not IsDBNull(aRow(idkey_subject)) Then
                mailAtr.Subject = aRow(idkey_subject)
            End If
            If Not IsDBNull(aRow(idkey_bodytext)) Then
                mailAtr.BodyText = aRow(idkey_bodytext)
            End If
            Ret.Add(mailAtr)
        Next
        dm.Close()
        Return Ret
    End Function
    ''' <summary>
    ''' Pulls new messages for one folder from the server into the database and returns them by UID
    ''' descending. On a first sync, with no stored UID, it considers messages sent in the last
    ''' year, stores the newest 2 × Pagesize right away and leaves the rest to a background
    ''' SyncDownloadMails run. On later syncs it fetches every UID above the last stored one. A
    ''' failure on one message is logged, does not stop the loop, and skips the final sync-info
    ''' update.
    ''' </summary>
    Public Shared Function DownloadMails(ByVal EmailAccount As EmailAccount, ByVal Folder As String,
                                         Optional ByVal Pagesize As Integer = 50, Optional aConfToken As Configuration.Tokens.ConfToken = Nothing) As List(Of Mails)
        ' Without a token the global configuration is used; its user name later addresses the
        ' background sync's notification.
        If aConfToken Is Nothing Then aConfToken = GlobalVars.ConfToken
        Dim Username As String = aConfToken.UserSecurity.UserName.ToString
        Dim dm As New DataManager(gCoreName)
        ' The command timeout is raised for this instance to cover the batch save.
        dm.Timeout = 60
        Dim Maillist As New List(Of Mails)
        Dim managed As Integer = 0
        Dim triggererror As Boolean = False
        Dim EmailUids As List(Of Long)


        ' The mail library's license is checked before any work, and any status other than valid
        ' throws with the status in the message.
        Dim aLicenseStatus As LicenseStatus = LicenseHelper.GetLicenseStatus()
        If aLicenseStatus <> LicenseStatus.Valid Then
            Throw New ArgumentException(String.Format("Imap component is invalid, status={0}", aLicenseStatus))
        End If
        ' The highest stored UID for this folder and account decides between a first sync (0) and
        ' an incremental sync.
        Dim LastUid As Long = dm.GetValue(idsql_GetLastUidByFolder & Replace(Folder, "'", "''") & idsql_GetLastUidByFolder_id &
                                          EmailAccount.MailAccountId & idsql_GetLastUidByFolder_end)
        Using Imap = New Imap
            Imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)


            If EmailAccount.AuthTypeId = idsql_AuthBasicType Then
                Imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
            Else
                Dim token = Processes.getMailToken(EmailAccount.MailAccountId)
                Imap.LoginOAUTH2(EmailAccount.UserName, token)
            End If
            ' Examine opens the folder read-only, so fetching messages here does not set server
            ' flags; the folder is matched case-insensitively on its full IMAP name.
            Imap.Examine(Imap.GetFolders.Where(Function(f) f.Name.ToLower = Folder.ToLower)(0))
            If LastUid = 0 Then
                ' On a first sync, only messages sent within the last year are candidates.
                EmailUids = Imap.Search.Where(Expression.SentSince(DateTime.Now.AddYears(-1)))
            Else
                ' The range starts at LastUid itself, so the UID that is already stored is
                ' removed. For example, LastUid 120 with new messages 121 and 122 yields 120, 121
                ' and 122, reduced to 121 and 122.
                EmailUids = Imap.Search.Where(Expression.UID(Range.From(LastUid)))
                EmailUids.Remove(LastUid)
            End If
            ' all the uids are a long collection, no mails are downloaded at this point

            EmailUids.Reverse()
            For Each uid In EmailUids
                Try
                    ' UIDs below the stored mark are skipped.
                    If uid < LastUid Then
                        Continue For
                    End If
                    ' On a first sync the loop stops once 2 × Pagesize messages were added (100
                    ' with the default of 50). Only added messages are counted, and incremental
                    ' syncs have no cap.
                    If (managed = Pagesize * 2) And (LastUid = 0) Then
                        Exit For
                    End If
                    Dim EmailItem = New MailBuilder().CreateFromEml(Imap.GetMessageByUID(uid))
                    Dim flags As List(Of Flag) = Imap.GetFlagsByUID(uid)
                    Dim MailHeader = HeaderFromEmail(EmailItem, flags, EmailAccount.Account)

                    Dim Item As Mails = New Mails
                    ' Every stored message gets a fresh GUID as its own id; the server's
                    ' Message-ID header, when present, is kept separately in HeaderMessageId.
                    Item.MessageId = System.Guid.NewGuid.ToString()
                    If MailHeader.MessageId IsNot Nothing Then
                        Item.HeaderMessageId = MailHeader.MessageId
                    End If
                    Item.Uid = uid

                    Item.MailDate = MailHeader.MailDate
                    If MailHeader.Subject IsNot Nothing Then
                        Item.Subject = MailHeader.Subject
                    End If
                    Item.BodyHtml = EmailItem.Html
                    If MailHeader.BodyText IsNot Nothing Then
                        Item.BodyText = MailHeader.BodyText
                    End If
                    If Not Util.IsBlank(EmailItem.Rtf) Then
                        Item.BodyRtf = EmailItem.Rtf
                    End If
                    If EmailItem.InReplyTo IsNot Nothing Then
                        Item.InReplyTo = EmailItem.InReplyTo
                    End If
                    If EmailItem.PartialId IsNot Nothing Then
                        Item.PartialId = EmailItem.PartialId
                    End If
                    If EmailItem.Importance IsNot Nothing Then
                        Item.Importance = EmailItem.Importance.ToString
                    End If
                    If EmailItem.MimeVersion IsNot Nothing Then
                        Item.MimeVersion = EmailItem.MimeVersion
                    End If
                    ' Recipient and return path are stored as empty strings rather than left null.
                    Item.RcptTo = gsEMPTYSTRING
                    Item.ReturnPath = gsEMPTYSTRING
                    Item.MailAccountId = EmailAccount.MailAccountId
                    Item.FolderId = Folder
                    Item.IsForward = MailHeader.IsForward
                    Item.IsReply = MailHeader.IsReply
                    Item.IsPartial = EmailItem.IsPartial
                    Item.IsEncrypted = EmailItem.IsEncrypted
                    Item.IsSigned = EmailItem.IsSigned
                    Item.IsLinked = MailHeader.IsLink
                    Item.HasAttachments = MailHeader.HasAttachments
                    If MailHeader.FromAddress IsNot Nothing Then
                        Item.FromAddress = MailHeader.FromAddress
                    End If
                    ' Messages with no sender address are skipped and not stored.
                    If Item.FromAddress Is Nothing Then
                        Continue For
                    End If
                    If MailHeader.FromName IsNot Nothing Then
                        Item.FromName = MailHeader.FromName
                    End If
                    If MailHeader.MailTo IsNot Nothing Then
                        Item.MailTo = MailHeader.MailTo

                    End If
                    If MailHeader.MailCC IsNot Nothing Then
                        Item.MailCC = MailHeader.MailCC

                    End If
                    Item.Seen = MailHeader.Seen

                    Maillist.Add(Item)
                    managed += 1
                Catch ex As Exception
                    triggererror = True
                    dm.ExecuteSql(String.Format(idSQL_CreateSyncCommand, Replace(ex.Message, "'", "''"), EmailAccount.MailAccountId, Replace(Folder, "'", "''")))
                End Try
            Next
            Imap.Close()
        End Using

        ' All collected messages are saved in one stored-procedure call with a table parameter; a
        ' failed save throws after the server connection has already been released.
        If Maillist.Count > 0 Then
            Dim mailTable = SQLUtilities.ArrayToDatatable(Maillist)
            Dim callStored As BaseCollection
            callStored = New BaseCollection
            callStored.Add(idkey_mailList, mailTable)
            If Not dm.ExecuteStored(idstoredproc_EmailSave, callStored) Then
                Throw New Exception(dm.LastException.Message)
            End If

        End If
        ' After a first sync, the 2 × Pagesize UIDs at the front of the reversed list are dropped
        ' and the older remainder goes to SyncDownloadMails. For example, with 250 UIDs and a page
        ' size of 50, 150 UIDs remain for the background task.
        If LastUid = 0 Then
            If EmailUids.Count > Pagesize * 2 Then
                EmailUids.RemoveRange(0, Pagesize * 2)
            Else
                EmailUids.RemoveRange(0, EmailUids.Count)

            End If

            If EmailUids.Count > 0 Then
                ' The task runs on the thread pool and is not awaited, so this method returns
                ' before the older mail is stored; the captured user name addresses its
                ' notification.
                Task.Run(Sub() SyncDownloadMails(EmailAccount, Folder, EmailUids, Pagesize, Username))
            End If
        End If
        ' The folder's sync info is updated only when no message failed.
        If Not triggererror Then
            dm.ExecuteSql(String.Format(idSQL_UpdateSyncInfo, EmailAccount.MailAccountId, Replace(Folder, "'", "''")))
        End If

        dm.Close()
        ' The result is sorted by UID descending, whatever order the messages were fetched in.
        Return Maillist.OrderByDescending(Function(x) x.Uid).ToList
    End Function
    ''' <summary>
    ''' Downloads a given list of UIDs in the background and saves them in batches of PageSize
    ''' messages. Whatever the outcome, it records the end of the sync and pushes a notification to
    ''' the user, whose payload says whether any error occurred.
    ''' </summary>
    Public Shared Function SyncDownloadMails(ByVal EmailAccount As EmailAccount, ByVal Folder As String, ByVal Uids As List(Of Long), PageSize As Integer, UserName As String) As Boolean
        Dim dm As New DataManager(gCoreName)
        dm.Timeout = 90
        Dim Maillist As New List(Of Mails)
        ' The notification is a push-class notify event, with the folder as its detail identity
        ' and a fixed master identity; its sender dictionary receives the result before the event
        ' is fired.
        Dim sender As New ObriVia.SignalR.Events.EventHelper(ObriVia.SignalR.Events.EventHelper.eEventClass.Push, ObriVia.SignalR.Events.EventHelper.eEventType.Notify)
        Dim sendersDic As New Dictionary(Of String, Object)
        Dim triggererror As Boolean = False
        Try
            sender.sender = sendersDic
            sender.detailIdentity = Folder
            sender.masterIdentity = "InboxChange"

            ' The folder is marked as syncing before connecting; the Finally block records the end
            ' on every path.
            dm.ExecuteSql(String.Format(idSQL_UpdateSyncInProgress, EmailAccount.MailAccountId, Replace(Folder, "'", "''")))

            Using Imap = New Imap
                Imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)
                If EmailAccount.AuthTypeId = idsql_AuthBasicType Then
                    Imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
                Else
                    Dim token = Processes.getMailToken(EmailAccount.MailAccountId)
                    Imap.LoginOAUTH2(EmailAccount.UserName, token)
                End If
                ' Examine opens the folder read-only, so fetching messages does not mark them seen
                ' on the server.
                Imap.Examine(Imap.GetFolders.Where(Function(f) f.Name.ToLower = Folder.ToLower)(0))
                ' UIDs are processed in the order given, which DownloadMails passes newest first.
                For Each uid In Uids
                    Try

                        Dim EmailItem = New MailBuilder().CreateFromEml(Imap.GetMessageByUID(uid))
                        Dim flags As List(Of Flag) = Imap.GetFlagsByUID(uid)
                        Dim MailHeader = HeaderFromEmail(EmailItem, flags, EmailAccount.Account)

                        Dim Item As Mails = New Mails
                        Item.MessageId = System.Guid.NewGuid.ToString()
                        If MailHeader.MessageId IsNot Nothing Then
                            Item.HeaderMessageId = MailHeader.MessageId
                        End If
                        Item.Uid = uid
                        Item.MailDate = MailHeader.MailDate
                        If MailHeader.Subject IsNot Nothing Then
                            Item.Subject = MailHeader.Subject
                        End If
                        Item.BodyHtml = EmailItem.Html
                        If MailHeader.BodyText IsNot Nothing Then
                            Item.BodyText = MailHeader.BodyText
                        End If
                        If Not Util.IsBlank(EmailItem.Rtf) Then
                            Item.BodyRtf = EmailItem.Rtf
                        End If
                        If EmailItem.InReplyTo IsNot Nothing Then
                            Item.InReplyTo = EmailItem.InReplyTo
                        End If
                        If EmailItem.PartialId IsNot Nothing Then
                            Item.PartialId = EmailItem.PartialId
                        End If
                        If EmailItem.Importance IsNot Nothing Then
                            Item.Importance = EmailItem.Importance.ToString
                        End If
                        If EmailItem.MimeVersion IsNot Nothing Then
                            Item.MimeVersion = EmailItem.MimeVersion
                        End If
                        Item.RcptTo = gsEMPTYSTRING
                        Item.ReturnPath = gsEMPTYSTRING
                        Item.MailAccountId = EmailAccount.MailAccountId
                        Item.FolderId = Folder
                        Item.IsForward = MailHeader.IsForward
                        Item.IsReply = MailHeader.IsReply
                        Item.IsPartial = EmailItem.IsPartial
                        Item.IsEncrypted = EmailItem.IsEncrypted
                        Item.IsSigned = EmailItem.IsSigned
                        Item.IsLinked = MailHeader.IsLink
                        Item.HasAttachments = MailHeader.HasAttachments
                        If MailHeader.FromAddress IsNot Nothing Then
                            Item.FromAddress = MailHeader.FromAddress
                        End If
                        ' Messages with no sender address are skipped and count toward no batch.
                        If Item.FromAddress Is Nothing Then
                            Continue For
                        End If
                        If MailHeader.FromName IsNot Nothing Then
                            Item.FromName = MailHeader.FromName
                        End If
                        If MailHeader.MailTo IsNot Nothing Then
                            Item.MailTo = MailHeader.MailTo

                        End If
                        If MailHeader.MailCC IsNot Nothing Then
                            Item.MailCC = MailHeader.MailCC
                        End If
                        Item.Seen = MailHeader.Seen
                        Maillist.Add(Item)
                        ' When the buffer reaches PageSize it is saved and cleared. For example,
                        ' 130 stored UIDs with a page size of 50 give saves of 50 and 50 here and
                        ' a final 30 after the loop.
                        If Maillist.Count = PageSize Then
                            Dim mailTable = SQLUtilities.ArrayToDatatable(Maillist)
                            Dim callStored As BaseCollection
                            callStored = New BaseCollection
                            callStored.Add(idkey_mailList, mailTable)
                            ' A failed batch save throws into the per-message handler and is
                            ' logged like a message error; the unsaved buffer is kept and is
                            ' written by the save after the loop.
                            If Not dm.ExecuteStored(idstoredproc_EmailSave, callStored) Then
                                Throw New Exception(dm.LastException.Message)
                            Else
                                Maillist.Clear()
                            End If

                        End If
                    Catch ex As Exception
                        triggererror = True
                        dm.ExecuteSql(String.Format(idSQL_CreateSyncCommand, Replace(ex.Message, "'", "''"), EmailAccount.MailAccountId, Replace(Folder, "'", "''")))
                    End Try

                Next

                Imap.Close()
            End Using

            ' Messages left over after the last full page are saved here; a failure throws to the
            ' outer handler, which logs a sync error.
            If Maillist.Count > 0 Then
                Dim mailTable = SQLUtilities.ArrayToDatatable(Maillist)
                Dim callStored As BaseCollection
                callStored = New BaseCollection
                callStored.Add(idkey_mailList, mailTable)
                If Not dm.ExecuteStored(idstoredproc_EmailSave, callStored) Then
                    Throw New Exception(dm.LastException.Message)
                End If

            End If
            ' The result key is true only when no message or batch failed.
            If triggererror Then
                sendersDic.Add(idcontext_syncRes, False)
            Else
                sendersDic.Add(idcontext_syncRes, True)
            End If
        Catch ex As Exception
            ' Failures outside the per-message handler, such as connection, login or the final
            ' save, are logged with the sync-error command and reported as false.
            dm.ExecuteSql(String.Format(idSQL_CreateSyncErrorCommand, Replace(ex.Message, "'", "''"), EmailAccount.MailAccountId, Replace(Folder, "'", "''")))
            sendersDic.Add(idcontext_syncRes, False)
        Finally
            ' The Finally block records the sync end, closes the database and fires the event to
            ' the named user, so the client learns the outcome on success and on failure.
            dm.ExecuteSql(String.Format(idSQL_UpdateSyncEndInfo, EmailAccount.MailAccountId, Replace(Folder, "'", "''")))
            dm.Close()
            ObriVia.SignalR.Events.FireGenericUserEvent(sender, UserName)
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Lists message headers straight from the server for one folder. The search arguments become
    ''' IMAP search expressions, and pages are counted back from the end of the UID list.
    ''' </summary>
    Public Shared Function ListEmails(ByVal EmailAccount As EmailAccount, Optional ByVal Folder As String = "inbox",
                                      Optional ByVal Seen As Boolean = False, Optional ByVal MailAddress As String = gsEMPTYSTRING,
                                      Optional ByVal Subject As String = gsEMPTYSTRING, Optional ByVal Body As String = gsEMPTYSTRING,
                                      Optional ByVal MailDateMin As Object = Nothing, Optional ByVal MailDateMax As Object = Nothing,
                                      Optional ByVal Page As Integer = 0, Optional Pagesize As Integer = 50) As List(Of MailHeader)
        Dim mailList = New List(Of MailHeader)
        ' A null account returns an empty list before the license check or any connection.
        If EmailAccount Is Nothing Then
            Return mailList
        End If


        ' The mail library's license is checked before connecting, and any status other than valid
        ' throws.
        Dim aLicenseStatus As LicenseStatus = LicenseHelper.GetLicenseStatus()
        If aLicenseStatus <> LicenseStatus.Valid Then
            Throw New ArgumentException(String.Format("Imap component is invalid, status={0}", aLicenseStatus))
        End If
        Dim SearchFolder As FolderInfo
        Using Imap As New Imap
            Imap.Connect(EmailAccount.PopImapHost, EmailAccount.PopImapPort, EmailAccount.UseSSL)

            If EmailAccount.AuthTypeId = idsql_AuthBasicType Then
                Imap.UseBestLogin(EmailAccount.UserName, EmailAccount.MailPassword)
            Else
                Dim token = Processes.getMailToken(EmailAccount.MailAccountId)
                Imap.LoginOAUTH2(EmailAccount.UserName, token)
            End If

            ' The default folder constant resolves to the inbox found by the library's
            ' common-folder detection; any other name is matched case-insensitively on the full
            ' IMAP name.
            If Folder = idsql_DEFAULTMAGICFOLDER Then
                SearchFolder = New CommonFolders(Imap.GetFolders).Inbox
            Else
                SearchFolder = Imap.GetFolders.Where(Function(f) f.Name.ToLower = Folder.ToLower)(0)
            End If
            ' Examine opens the folder read-only, so fetching messages for the listing does not
            ' change their seen flags.
            Imap.Examine(SearchFolder)
            ' Each supplied filter is ANDed onto the previous expression, starting from whichever
            ' filter applies first.
            Dim xpr As ICriterion = Nothing
            If Not Util.IsBlank(MailAddress) Then
                ' The address matches either the From or the To header.
                xpr = Expression.Or(Expression.Header(idgmxmd_from, MailAddress), Expression.Header(idgmxmd_to, MailAddress))

            End If
            If Not Util.IsBlank(Subject) Then
                xpr = If(xpr Is Nothing, Expression.Subject(Subject), Expression.And(xpr, Expression.Subject(Subject)))

            End If
            If Not Util.IsBlank(Body) Then
                xpr = If(xpr Is Nothing, Expression.Body(Body), Expression.And(xpr, Expression.Body(Body)))
            End If
            If Not MailDateMax Is Nothing Then
                ' Date bounds go through CDate, so a value that cannot be converted throws.
                xpr = If(xpr Is Nothing, Expression.SentBefore(CDate(MailDateMax)), Expression.And(xpr, Expression.SentBefore(CDate(MailDateMax))))
            End If
            If Not MailDateMin Is Nothing Then
                xpr = If(xpr Is Nothing, Expression.SentSince(CDate(MailDateMin)), Expression.And(xpr, Expression.SentSince(CDate(MailDateMin))))
            End If
            ' With Seen False, the default, only unseen messages are searched; with Seen True and
            ' no other filter, every UID in the folder is listed.
            If Not Seen Then
                xpr = If(xpr Is Nothing, Expression.Not(Expression.HasFlag(Flag.Seen)), Expression.And(xpr, Expression.Not(Expression.HasFlag(Flag.Seen))))
            End If


            Dim uids As List(Of Long)
            If xpr Is Nothing Then
                uids = Imap.GetAll
            Else
                uids = Imap.Search.Where(xpr)
            End If



            ' Paging counts back from the last UID. For 120 UIDs with a page size of 50, page 0
            ' reads indexes 119 down to 70, page 1 reads 69 down to 20, and page 2 reads 19 down
            ' to 0, then stops when the index would become negative.
            For i As Integer = 0 To uids.Count - 1
                If i >= Pagesize Then
                    Exit For
                End If

                If uids.Count - 1 - i - Pagesize * Page < 0 Then
                    Exit For
                End If

                Dim uid As Long = uids(uids.Count - 1 - i - Pagesize * Page)
                ' Each listed message is fetched in full and parsed only to build its header, so a
                ' page costs one message fetch and one flag fetch per entry.
                Dim Email = New MailBuilder().CreateFromEml(Imap.GetMessageByUID(uid))
                Dim flags As List(Of Flag) = Imap.GetFlagsByUID(uid)
                mailList.Add(HeaderFromEmail(Email, flags, EmailAccount.Account))
            Next
            Imap.Close()
        End Using
        Return mailList
    End Function

    ''' <summary>
    ''' Transforms an email item into a mailHeader item
    ''' </summary>
    ''' <param name="InEmail"></param>
    ''' <param name="flags"></param>
    ''' <param name="accountName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function HeaderFromEmail(ByVal InEmail As IMail, ByVal flags As List(Of Flag), ByVal accountName As String) As MailHeader
        ' Opens its own database connection for the linked-message check at the end, so each call
        ' costs one query.
        Dim dm As New DataManager(gCoreName)
        ' Seen and IsLink start false and are set below from the flags and the database; a missing
        ' date becomes the default DateTime.
        Dim mailAtr = New MailHeader() With {.MessageId = InEmail.MessageID, .Subject = InEmail.Subject,
                .BodyText = InEmail.Text, .MailDate = InEmail.Date.GetValueOrDefault(), .IsForward = InEmail.IsForward,
                .IsReply = InEmail.IsReply, .Seen = False, .IsLink = False}
        mailAtr.HasAttachments = (InEmail.NonVisuals.Count > 0)
        ' New-line and tab patterns are removed from the plain text so the preview is a single run
        ' of text.
        mailAtr.BodyText = System.Text.RegularExpressions.Regex.Replace(mailAtr.BodyText, idregexp_NewLines, gsEMPTYSTRING,
                                                                        System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        mailAtr.BodyText = System.Text.RegularExpressions.Regex.Replace(mailAtr.BodyText, idregexp_Tabs, gsEMPTYSTRING,
                                            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' Text longer than the length limit keeps exactly that many characters followed by the
        ' three-dot constant; shorter text is left as it is.
        If mailAtr.BodyText.Length > lgth_bodytext Then
            mailAtr.BodyText = mailAtr.BodyText.Substring(0, lgth_bodytext) & gTHREEDOTS
        End If
        ' Only the first From entry is used, with its display name kept only when it is not blank.
        If InEmail.From.Count > 0 Then
            mailAtr.FromAddress = InEmail.From(0).Address
            If Not Util.IsBlank(InEmail.From(0).Name) Then
                mailAtr.FromName = InEmail.From(0).Name
            End If
        End If
        ' To entries that are not mailboxes, and the account's own address, are skipped. Addresses
        ' are joined with the semicolon constant, names with the comma constant, and an entry
        ' without a name uses its address.
        If InEmail.To.Count > 0 Then
            Dim Addresses As New System.Text.StringBuilder
            Dim Names As New System.Text.StringBuilder
            For Each x In InEmail.To
                If TypeOf x Is MailBox Then
                    If CType(x, MailBox).Address <> accountName Then
                        If Not Util.IsBlank(Names.ToString) Then
                            Names.Append(gVIRGULESP)
                        End If
                        If Not Util.IsBlank(Addresses.ToString) Then
                            Addresses.Append(gSEMICOLON)
                        End If
                        Addresses.Append(CType(x, MailBox).Address)
                        If Util.IsBlank(x.Name) Then
                            Names.Append(CType(x, MailBox).Address)
                        Else
                            Names.Append(x.Name)
                        End If
                    End If
                End If

            Next
            ' MailTo reads like a reply-all list. For sender A and recipients B and the account,
            ' it becomes A;B. When the sender is the account, only the others remain, and when
            ' only the account was addressed, MailTo is just the sender.
            If Addresses.Length > 0 Then
                If mailAtr.FromAddress <> accountName Then
                    mailAtr.MailTo = mailAtr.FromAddress & gSEMICOLON & Addresses.ToString
                Else
                    mailAtr.MailTo = Addresses.ToString
                End If
            Else
                mailAtr.MailTo = mailAtr.FromAddress
            End If
            mailAtr.MailToName = Names.ToString
        End If
        ' Cc entries are filtered and joined the same way as To entries, but the sender is not
        ' added.
        If InEmail.Cc.Count > 0 Then
            Dim Addresses As New System.Text.StringBuilder
            Dim Names As New System.Text.StringBuilder
            For Each x In InEmail.Cc
                If TypeOf x Is MailBox Then
                    If CType(x, MailBox).Address <> accountName Then

                        If Not Util.IsBlank(Names.ToString) Then
                            Names.Append(gVIRGULESP)
                        End If
                        If Not Util.IsBlank(Addresses.ToString) Then
                            Addresses.Append(gSEMICOLON)
                        End If
                        Addresses.Append(CType(x, MailBox).Address)
                        If Util.IsBlank(x.Name) Then
                            Names.Append(CType(x, MailBox).Address)
                        Else
                            Names.Append(x.Name)
                        End If
                    End If
                End If

            Next
            mailAtr.MailCC = Addresses.ToString
            mailAtr.MailCCName = Names.ToString
        End If
        ' Any flag whose lowercase name contains the seen constant marks the header as seen;
        ' without flags it stays false.
        If Not flags Is Nothing Then
            For Each x In flags
                If x.Name.ToLower.Contains(idflags_seen) Then mailAtr.Seen = True
            Next
        End If

        ' A message counts as linked when the database reports a link for its Message-ID header.
        If dm.GetValue(idsql_MailLinked & Replace(mailAtr.MessageId, "'", "''") & gSINGLEQUOTE) > 0 Then
            mailAtr.IsLink = True
        End If
        dm.Close()
        Return mailAtr
    End Function

#Region "Linking"

    ''' <summary>
    ''' Stores the message if needed and then links it to the object. StoredId starts as the
    ''' caller's id and is replaced only when DownloadEmail creates a new stored row, so new
    ''' messages are linked under the generated GUID and the others under the given id.
    ''' </summary>
    Public Shared Function LinkEmail(ByVal EmailAccount As EmailAccount, ByVal MessageId As String,
                                     ByVal Objectname As String, ByVal ObjectId As String, ByVal FolderId As String, ByVal UserId As String,
                                     Optional ByVal dm As DataManager = Nothing) As Boolean
        ' IN CASE IT IS SQL MUST BE DOWNLOADED FROM THE SERVER

        Dim ownDm As Boolean = dm Is Nothing
        ' A DataManager created here is closed here; one passed in is left open for the caller.
        If dm Is Nothing Then
            dm = New DataManager(gCoreName)
        End If
        Dim StoredId As String = MessageId
        ' When the message is already linked to this object name, DownloadEmail returns at once
        ' and StoredId stays MessageId.
        DownloadEmail(EmailAccount, MessageId, FolderId, UserId, Objectname, dm, Nothing, StoredId)
        LinkEmail(StoredId, Objectname, ObjectId, FolderId, dm)
        If ownDm Then dm.Close()
        Return True
    End Function

    ''' <summary>
    ''' Records the link between a stored message, an object and an IMAP folder through one stored
    ''' procedure.
    ''' </summary>
    Public Shared Function LinkEmail(ByVal MessageId As String,
                                     ByVal Objectname As String, ByVal ObjectId As String, ByVal FolderId As String,
                                     Optional ByVal dm As DataManager = Nothing)
        If dm Is Nothing Then
            dm = New DataManager(gCoreName)
        End If
        Dim aBaseCollection As New BaseCollection
        aBaseCollection.Item(idkey_messageid) = MessageId
        aBaseCollection.Item(idkey_objectname) = Objectname
        aBaseCollection.Item(idkey_objectid) = ObjectId
        aBaseCollection.Item(idkey_imapname) = FolderId
        dm.ExecuteStored(idstoredproc_linkmail, aBaseCollection)
        ' Success is judged by DataManager's LastException rather than by the procedure's return
        ' value, and the exception is rethrown as it is.
        If dm.LastException Is Nothing Then
            Return True
        Else
            Throw (dm.LastException)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Makes sure a message and its files are stored so that it can be linked, and returns True
    ''' without further work when the message is already linked to the given object name.
    ''' </summary>
    Public Shared Function DownloadEmail(ByVal EmailAccount As EmailAccount, ByVal MessageId As String,
                                         ByVal FolderId As String, ByVal UserId As String, ByVal Objectname As String, Optional ByVal dm As DataManager = Nothing,
                                         Optional ByRef email As IMail = Nothing, Optional ByRef NewMessageId As String = Nothing)
        If dm Is Nothing Then
            dm = New DataManager(gCoreName)
        End If
        If dm.GetValue(String.Format(idsql_CheckLinkExists, Replace(MessageId, "'", "''"), Replace(Objectname, "'", "''"))) > 0 Then ' already linked to the object
            Return True
        End If
        ' When a parsed message is supplied, getFromServer skips the fetch; otherwise it fetches
        ' the message, marks it seen, and fills aEmail through ByRef for the fields read below.
        Dim aEmail As IMail = email
        ' Attachment content is requested because the files are written to disk afterwards.
        Dim aMailItem = getFromServer(EmailAccount, MessageId, True, aEmail)
        If aMailItem Is Nothing Then Throw New ArgumentException(idmsg_MailNotFound)
        ' When the message is already stored, files are written only if no attachment rows exist
        ' for it yet, and NewMessageId is left untouched.
        If dm.GetValue(String.Format(idsql_emailExists, Replace(MessageId, "'", "''"))) > 0 Then
            If dm.GetValue(String.Format(idsql_attachemailExists, Replace(MessageId, "'", "''"))) = 0 Then
                DownloadAttachments(dm, aMailItem, Objectname, MessageId)
            End If
        Else
            Dim aBaseCollection As New BaseCollection
            ' A newly stored message gets a fresh GUID, returned to the caller through
            ' NewMessageId; the server header id is stored separately.
            NewMessageId = System.Guid.NewGuid.ToString()
            aBaseCollection.Item(idkey_messageid) = NewMessageId
            If aMailItem.MessageId IsNot Nothing Then
                aBaseCollection.Item(idkey_header_messageid) = aMailItem.MessageId
            End If
            aBaseCollection.Item(idkey_uid) = aMailItem.Uid
            aBaseCollection.Item(idkey_maildate) = aMailItem.MailDate
            If aMailItem.Subject IsNot Nothing Then
                aBaseCollection.Item(idkey_subject) = aMailItem.Subject
            End If
            aBaseCollection.Item(idkey_bodyhtml) = aMailItem.BodyHTML
            If aMailItem.BodyText IsNot Nothing Then
                aBaseCollection.Item(idkey_bodytext) = aMailItem.BodyText
            End If
            If Not Util.IsBlank(aEmail.Rtf) Then
                aBaseCollection.Item(idkey_bodyrtf) = aEmail.Rtf
            End If
            If aEmail.InReplyTo IsNot Nothing Then
                aBaseCollection.Item(idkey_inreplyto) = aEmail.InReplyTo
            End If
            If aEmail.PartialId IsNot Nothing Then
                aBaseCollection.Item(idkey_partialid) = aEmail.PartialId
            End If
            If aEmail.Importance IsNot Nothing Then
                aBaseCollection.Item(idkey_importance) = aEmail.Importance
            End If
            If aEmail.MimeVersion IsNot Nothing Then
                aBaseCollection.Item(idkey_mimeversion) = aEmail.MimeVersion
            End If
            aBaseCollection.Item(idkey_rcptto) = gsEMPTYSTRING
            aBaseCollection.Item(idkey_returnpath) = gsEMPTYSTRING
            aBaseCollection.Item(idkey_mailAccountId) = EmailAccount.MailAccountId
            aBaseCollection.Item(idkey_imapname) = FolderId
            aBaseCollection.Item(idkey_wasforward) = aMailItem.IsForward
            aBaseCollection.Item(idkey_wasreply) = aMailItem.IsReply
            aBaseCollection.Item(idkey_ispartial) = aEmail.IsPartial
            aBaseCollection.Item(idkey_isencrypted) = aEmail.IsEncrypted
            aBaseCollection.Item(idkey_issigned) = aEmail.IsSigned
            ' Messages stored through this path are marked as linked when they are inserted.
            aBaseCollection.Item(idkey_linked) = True
            aBaseCollection.Item(idkey_hasattach) = aMailItem.HasAttachments
            If aMailItem.FromAddress IsNot Nothing Then
                aBaseCollection.Item(idkey_fromaddress) = aMailItem.FromAddress
            End If
            If aMailItem.FromName IsNot Nothing Then
                aBaseCollection.Item(idkey_fromname) = aMailItem.FromName
            End If
            If aMailItem.MailTo IsNot Nothing Then
                aBaseCollection.Item(idkey_mailto) = aMailItem.MailTo
            End If
            If aMailItem.MailCC IsNot Nothing Then
                aBaseCollection.Item(idkey_mailcc) = aMailItem.MailCC
            End If
            aBaseCollection.Item(idkey_seen) = aMailItem.Seen
            ' Files are written only after the row insert succeeds, under the new GUID.
            If dm.ExecuteStored(idstoredproc_Email_downloadEmail, aBaseCollection) Then
                DownloadAttachments(dm, aMailItem, Objectname, NewMessageId)
            End If
        End If
        ' Errors from the queries or procedures are raised at the end by rethrowing DataManager's
        ' last exception.
        If dm.LastException Is Nothing Then
            Return True
        Else
            Throw (dm.LastException)
        End If
    End Function
    ''' <summary>
    ''' Writes a message's images and attachments to disk under a folder derived from the object's
    ''' stored folder name and the message id, recording each file in the database before writing
    ''' it.
    ''' </summary>
    Public Shared Function DownloadAttachments(ByVal dm As DataManager, ByVal mail As MailItem, ByVal Objectname As String, ByVal MessageId As String)
        Dim aBaseCollection As New BaseCollection
        Dim regexObj As New Regex(idregexp_SpecialCharacters)
        Dim extension, name As String
        Dim Folder = Convert.ToString(dm.GetValue(String.Format(idsql_EmailObjectName, Replace(Objectname, "'", "''"))))

        ' The folder path is normalized: a missing trailing separator and a missing leading root
        ' are added, using the second separator and root style when the path already contains the
        ' second separator, and the message id is then appended as a subfolder.
        If Not Folder.EndsWith(idmod_FOLDERSEPARATOR) AndAlso Not Folder.EndsWith(idmod_FOLDERSEPARATOR2) Then
            If Folder.Contains(idmod_FOLDERSEPARATOR2) Then
                Folder = Folder & idmod_FOLDERSEPARATOR2
            Else
                Folder = Folder & idmod_FOLDERSEPARATOR
            End If
        End If
        If Not Folder.StartsWith(idmod_ROOTDIR) AndAlso Not Folder.StartsWith(idmod_ROOTDIR2) Then
            If Folder.Contains(idmod_FOLDERSEPARATOR2) Then
                Folder = idmod_ROOTDIR2 & Folder
            Else
                Folder = idmod_ROOTDIR & Folder
            End If
        End If
        If Folder.Contains(idmod_FOLDERSEPARATOR2) Then
            Folder = Folder & MessageId & idmod_FOLDERSEPARATOR2
        Else
            Folder = Folder & MessageId & idmod_FOLDERSEPARATOR
        End If
        ' The relative path is mapped to a physical mail path through the global configuration
        ' token.
        Folder = GlobalVars.ConfToken.MapMailPath(Folder)
        For Each attach As MailAttach In mail.Images


            Dim counter As Integer = 0
            ' Image names come from the file-name part of the content id. The extension is built
            ' from the content type, taken from its last folder-separator character onward, with
            ' that separator replaced by the image extension constant.
            Dim fileName = IO.Path.GetFileName(attach.AttachmentId)
            extension = attach.ContentType.Substring(attach.ContentType.LastIndexOf(idmod_FOLDERSEPARATOR)).Replace(idmod_FOLDERSEPARATOR, idmod_IMAGEEXTENSION)
            name = fileName
            Dim namewithext = name
            ' Content is decoded from the attachment's Base64 text, so B64 must hold the content
            ' fetched earlier.
            Dim bytes = Convert.FromBase64String(attach.B64)
            ' While a file with the chosen name exists, a counter suffix is added: the base name,
            ' then the name with the code constant and 1, then 2, and so on until a free name is
            ' found.
            While System.IO.File.Exists(Folder & namewithext & extension)
                counter += 1
                namewithext = name & idmod_CODEXTENSION & counter
            End While
            Dim path As String = Folder & namewithext & extension
            ' The same BaseCollection is reused for every file, and each key is overwritten per
            ' item.
            aBaseCollection.Item(idkey_messageid) = MessageId
            aBaseCollection.Item(idkey_attachmentid) = attach.AttachmentId
            aBaseCollection.Item(idkey_safefilename) = namewithext & extension
            aBaseCollection.Item(idkey_contenttype) = attach.ContentType
            aBaseCollection.Item(idkey_path) = path
            aBaseCollection.Item(idkey_size) = attach.Size
            aBaseCollection.Item(idkey_isimage) = True
            ' The database row is written first and the file only when that succeeds; the folder
            ' is created on first use.
            If dm.ExecuteStored(idstoredproc_EmailsaveImage, aBaseCollection) Then
                If Not IO.Directory.Exists(Folder) Then
                    System.IO.Directory.CreateDirectory(Folder)
                End If
                System.IO.File.WriteAllBytes(path, bytes)
            End If

        Next

        For Each attach As MailAttach In mail.Attachments

            Dim counter As Integer = 0
            Dim fileName = attach.SafeFileName
            extension = IO.Path.GetExtension(fileName).ToLower
            ' Attachment names lose the characters matched by the special-character pattern and
            ' keep their original extension, lowercased.
            name = regexObj.Replace(IO.Path.GetFileNameWithoutExtension(fileName), gsEMPTYSTRING)
            Dim namewithext = name
            Dim bytes = Convert.FromBase64String(attach.B64)
            While System.IO.File.Exists(Folder & namewithext & extension)
                counter += 1
                namewithext = name & idmod_CODEXTENSION & counter
            End While
            Dim path = Folder & namewithext & extension
            aBaseCollection.Item(idkey_messageid) = MessageId
            ' Attachments get a new GUID as their id, while images keep their content id so that
            ' references in the HTML body still match.
            aBaseCollection.Item(idkey_attachmentid) = Guid.NewGuid.ToString
            aBaseCollection.Item(idkey_safefilename) = namewithext & extension
            aBaseCollection.Item(idkey_contenttype) = attach.ContentType
            aBaseCollection.Item(idkey_path) = path
            aBaseCollection.Item(idkey_size) = attach.Size
            aBaseCollection.Item(idkey_isimage) = False
            If dm.ExecuteStored(idstoredproc_EmailsaveImage, aBaseCollection) Then
                If Not IO.Directory.Exists(Folder) Then
                    System.IO.Directory.CreateDirectory(Folder)
                End If
                System.IO.File.WriteAllBytes(path, bytes)
            End If
        Next
        ' Failures from the stored procedures are raised after all files were handled, by
        ' rethrowing DataManager's last exception.
        If dm.LastException Is Nothing Then
            Return True
        Else
            Throw (dm.LastException)
        End If

    End Function

End Class
