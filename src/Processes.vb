' Provides shared server-side actions for a user's mailbox: linking received messages to business
' records, listing and registering IMAP folders, sending, replying, forwarding and deleting mail,
' downloading attachments, saving account settings, and getting or refreshing OAuth access tokens.
' The message and folder actions read the account from
' Ret.ConfToken.UserSecurity.EmailAccountSettings and report through the ProcessHelper's Success,
' LastException and JSCode rather than letting exceptions escape. Linking and the sending actions
' open a private DataManager, begin a transaction and start impersonation. They then delegate to
' Reception or Sending with that DataManager and commit or roll back, undoing impersonation and
' closing the connection in Finally. IMAP logins use basic credentials or an OAuth2 token from
' getMailToken, which getAuthMail and refreshMailToken keep current in cMailUsers.
Imports OBRIVIA.Processing.ProcessManager
Imports RestSharp
Imports System.Web
Imports Limilabs.Client.IMAP
Imports System.Security.Cryptography.X509Certificates
Imports Limilabs.Client
Imports OBRIVIA.Utilities.General

''' <summary>
''' Holds only Shared methods and no fields, so calls share no in-memory state; anything that
''' persists lives in the database tables and stored procedures they call.
''' </summary>
Public Class Processes


#Region "Reception"

    ''' <summary>
    ''' Links one or more received messages, given as a pipe-separated list of UIDs, to the record
    ''' of Objectname whose key equals ObjectId. It fails early without touching the database when
    ''' the user has no mail account or the record cannot be loaded, and succeeds with a warning on
    ''' an empty list. Otherwise every UID goes to Reception.LinkEmail inside one transaction, so an
    ''' exception on any UID rolls back the transaction that holds the earlier ones.
    ''' </summary>
    Public Shared Function LinkEmails(ByVal Entity As OBRIVIA.Objects.EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal MessageIds As String, ByVal Objectname As String, ByVal ObjectId As String, ByVal FolderId As String) As Boolean
        Dim DataManager As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Impersonator As New OBRIVIA.Security.Impersonate()
        Try
            Dim MyMailSettings As OBRIVIA.Security.EmailAccount = Ret.ConfToken.UserSecurity.EmailAccountSettings
            If MyMailSettings Is Nothing Then
                Throw New ArgumentException("No hay una cuenta de correo asociada al usuario.")
            End If
            ' An empty selection is not an error: Success is True with a warning, and no
            ' transaction or impersonation is started.
            If OBRIVIA.Utilities.General.Util.IsBlank(MessageIds) OrElse MessageIds = "" Then
                Ret.WarningMessage = "No se ha indicado ningún correo"
                Ret.Success = True
                Return True
            End If
            Dim MailObjectConfig As MailObjectSettings
            Dim objectEntity As OBRIVIA.Objects.EntityObject
            Try
                MailObjectConfig = Mail.GetConfigObj(Objectname)
                ' The key column comes from the object's mail configuration and is concatenated
                ' before formatting, with single quotes doubled in the value: KeyProperty
                ' "ClientId" and ObjectId "O'Neil" give the filter ClientId='O''Neil'.
                objectEntity = New OBRIVIA.Objects.EntityObject(Objectname, String.Format(MailObjectConfig.KeyProperty & "='{0}'", ObjectId.Replace("'", "''")), Ret.ConfToken)
                ' An entity that is still new (nothing matched) or that recorded a load exception
                ' counts as a missing target, and the Catch below reports the same message for any
                ' exception raised while reading the configuration or loading the entity.
                If objectEntity.IsNew OrElse objectEntity.LastException IsNot Nothing Then
                    Ret.LastException = New ArgumentException("Imposible vincular a este objeto")
                    Ret.Success = False
                    Return False
                End If
            Catch ex As Exception
                Ret.LastException = New ArgumentException("Imposible vincular a este objeto")
                Ret.Success = False
                Return False
            End Try
            ' The transaction is opened before impersonation and both precede the loop, so all
            ' links share one unit of work under the impersonated identity.
            DataManager.BeginTrans()
            Impersonator.startImpersonation()
            ' Splitting on "|" keeps empty elements: "12|15|" yields "12", "15" and "", and each
            ' of the three is passed on to Reception.LinkEmail.
            Dim UIDElements() As String = MessageIds.Split("|")
            For Count As Integer = 0 To UIDElements.Length - 1
                Dim UID As String = UIDElements(Count)
                Reception.LinkEmail(MyMailSettings, UID, Objectname, ObjectId, FolderId, Ret.ConfToken.UserSecurity.UserId, DataManager)
            Next
            ' The DataManager is shared with the callee, so the commit is attempted only if the
            ' transaction is still open after the loop.
            If DataManager.InTrans Then
                DataManager.CommitTrans()
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            If DataManager.InTrans Then
                DataManager.RollbackTrans()
            End If
            Ret.LastException = ex
            Ret.Success = False
            Return False
        Finally
            ' Runs on every exit, including the early returns that happen before
            ' startImpersonation; the connection is closed only after impersonation is undone.
            Impersonator.undoImpersonation()
            DataManager.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the options for the form's "Buzon" field from the user's live IMAP folder list. It
    ''' connects with the account's host, port and SSL flag, logs in, and turns each usable folder
    ''' into a BaseCollection with TablePK (the full IMAP name) and TableDS (a display text). The
    ''' only database access is the token lookup in getMailToken, and on failure it returns Nothing
    ''' with Ret.LastException set.
    ''' </summary>
    Public Shared Function SetFolders(ByVal aSender As FormSender, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As List(Of OBRIVIA.Processing.ProcessManager.FormAction)

        Try
            Dim MyMailSettings As OBRIVIA.Security.EmailAccount = Ret.ConfToken.UserSecurity.EmailAccountSettings
            Dim FoldersBC As New List(Of OBRIVIA.Utilities.General.BaseCollection)
            If MyMailSettings Is Nothing Then
                Throw New ArgumentException("No hay una cuenta de correo asociada al usuario.")
            End If
            Dim folderOption As New OBRIVIA.Processing.ProcessManager.FormAction
            folderOption.PropertyName = "Buzon"
            folderOption.changeSQL = True

            Using client As New Imap()
                client.Connect(MyMailSettings.PopImapHost, MyMailSettings.PopImapPort, MyMailSettings.UseSSL)
                ' Only the exact value "BASIC" selects user name and password; any other
                ' AuthTypeId, blank included, uses the stored OAuth2 access token as it is,
                ' without refreshing it here.
                If MyMailSettings.AuthTypeId = "BASIC" Then
                    client.UseBestLogin(MyMailSettings.UserName, MyMailSettings.MailPassword)
                Else
                    Dim Tk As String = getMailToken(MyMailSettings.MailAccountId)
                    client.LoginOAUTH2(MyMailSettings.UserName, Tk)
                End If
                Dim Folders As List(Of FolderInfo) = client.GetFolders()
                For Each Fd As FolderInfo In Folders
                    ' Folders that cannot be selected are skipped, as are those carrying the
                    ' XAllMail or All flag.
                    If Fd.CanSelect And (Not Fd.Flags.Contains(FolderFlag.XAllMail) And Not Fd.Flags.Contains(FolderFlag.All)) Then
                        Dim FolderBC As New OBRIVIA.Utilities.General.BaseCollection
                        FolderBC.Add("TablePK", Fd.Name)
                        ' The display text is the full name with every " \ " and "$@@$" substring
                        ' removed, e.g. "Work \ Old" becomes "WorkOld", while TablePK keeps the
                        ' raw name unchanged.
                        FolderBC.Add("TableDS", Fd.Name.Replace(" \ ", "").Replace("$@@$", ""))
                        FoldersBC.Add(FolderBC)
                    End If
                Next
                client.Close()
            End Using


            ' A single FormAction is returned, and an account with no qualifying folders still
            ' succeeds with an empty item list.
            folderOption.newSqlItems = FoldersBC
            Ret.Success = True
            Return New List(Of OBRIVIA.Processing.ProcessManager.FormAction)({folderOption})

        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Registers one IMAP folder, identified by its full name, in the FFLDRS folder table of the
    ''' current account. It logs in the same way as SetFolders, fetches the whole folder list once
    ''' and hands it to RegisterFolder, which also registers missing ancestors. A Folder name absent
    ''' from the server's list writes nothing and still reports success.
    ''' </summary>
    Public Shared Function NewFolder(ByVal Entity As OBRIVIA.Objects.EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal Folder As String) As Boolean
        Dim dm As OBRIVIA.Data.DataManager = New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Impersonator As New OBRIVIA.Security.Impersonate()
        Try
            Dim MyMailSettings As OBRIVIA.Security.EmailAccount = Ret.ConfToken.UserSecurity.EmailAccountSettings
            If MyMailSettings Is Nothing Then
                Throw New ArgumentException("No hay una cuenta de correo asociada al usuario.")
            End If

            Using client As New Imap()
                client.Connect(MyMailSettings.PopImapHost, MyMailSettings.PopImapPort, MyMailSettings.UseSSL)
                If MyMailSettings.AuthTypeId = "BASIC" Then
                    client.UseBestLogin(MyMailSettings.UserName, MyMailSettings.MailPassword)
                Else
                    Dim Tk As String = getMailToken(MyMailSettings.MailAccountId)
                    client.LoginOAUTH2(MyMailSettings.UserName, Tk)
                End If
                ' The complete list is passed rather than the single folder, because
                ' RegisterFolder searches it again for each parent it has to add.
                RegisterFolder(MyMailSettings, client.GetFolders(), Folder, dm)
                client.Close()
            End Using


            Ret.Success = True
            Return True
        Catch ex As Exception
            If dm.InTrans Then
                dm.RollbackTrans()
            End If
            Ret.LastException = ex
            Ret.Success = False
            Return False
        Finally
            dm.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes the folder named folder through cpMailFolderUpd, handling its ancestors first. For a
    ''' folder C under B under A, with only A already stored, the call for C finds B missing,
    ''' recurses to store B (whose parent A exists) and then stores C. It matches on the full Name
    ''' only, never adds anything absent from infoList, and writes every entry whose Name matches. A
    ''' failed stored call throws with the DataManager's last error message.
    ''' </summary>
    Private Shared Function RegisterFolder(ByVal account As OBRIVIA.Security.EmailAccount, ByVal infoList As IReadOnlyCollection(Of FolderInfo), ByVal folder As String, ByVal dm As OBRIVIA.Data.DataManager) As Boolean
        For Each info As FolderInfo In infoList

            If info.Name = folder Then
                Dim ItemBC As New OBRIVIA.Utilities.General.BaseCollection

                ItemBC("MailAccountId") = account.MailAccountId
                ItemBC("TablePK") = info.Name
                ' Unlike SetFolders, the display text here starts from ShortName rather than the
                ' full name, with the same two substrings stripped.
                ItemBC("TableDS") = info.ShortName.Replace(" \ ", "").Replace("$@@$", "")
                ItemBC("isInbox") = info.IsInbox
                ItemBC("isSent") = info.Flags.Contains(FolderFlag.Sent)
                ' Drafts are never flagged, whatever the server reports; inbox, sent and
                ' selectable come from FolderInfo.
                ItemBC("isDraft") = False
                ItemBC("isSelectable") = info.CanSelect
                ' The parent is stored by its full name, the same value it gets as TablePK when it
                ' is itself registered.
                ItemBC("ParentId") = If(info.Parent Is Nothing, Nothing, info.Parent.Name)
                If info.Parent IsNot Nothing Then
                    ' The parent's TablePK is looked up among this account's folders. When the
                    ' lookup yields 0, the parent is registered first by the recursive call.
                    If dm.GetValue("select 1 from FFLDRS where MailAccountId = @MailAccountId and TablePK = @TablePK", New OBRIVIA.Utilities.General.BaseCollection From {{"MailAccountId", account.MailAccountId}, {"TablePK", info.Parent.Name}}) = 0 Then
                        If RegisterFolder(account, infoList, info.Parent.Name, dm) Then
                            If Not dm.ExecuteStored("cpMailFolderUpd", ItemBC) Then
                                Throw New Exception(dm.LastException.Message)
                            End If
                        End If
                    Else
                        If Not dm.ExecuteStored("cpMailFolderUpd", ItemBC) Then
                            Throw New Exception(dm.LastException.Message)
                        End If
                    End If
                Else
                    If Not dm.ExecuteStored("cpMailFolderUpd", ItemBC) Then
                        Throw New Exception(dm.LastException.Message)
                    End If
                End If
            End If
        Next

        ' Every path that does not throw returns True, so callers see failures only as exceptions.
        Return True
    End Function


#End Region


#Region "Sending"

    ''' <summary>
    ''' Sends a new message from the current user's account through Sending.SendEmail, tied to the
    ''' record given by ObjectName and ObjectId. It follows the pattern shared by the sending
    ''' actions: account check, one transaction on a private DataManager, impersonation for the
    ''' duration of the call and a commit if the transaction is still open. Any exception triggers a
    ''' rollback and is stored in Ret.LastException, and cleanup runs in Finally.
    ''' </summary>
    Public Shared Function SendEmail(ByVal Entity As OBRIVIA.Objects.EntityCollection, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal ObjectName As String, ByVal ObjectId As String, ByVal [To] As String, ByVal Subject As String, ByVal Mode As String, Optional ByVal CC As Object = Nothing, Optional ByVal Body As Object = Nothing, Optional ByVal Attachments As Object = Nothing) As Boolean
        Dim DataManager As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Impersonator As New OBRIVIA.Security.Impersonate()
        Try
            Dim MyMailSettings As OBRIVIA.Security.EmailAccount = Ret.ConfToken.UserSecurity.EmailAccountSettings
            If MyMailSettings Is Nothing Then
                Throw New ArgumentException("No hay una cuenta de correo asociada al usuario.")
            End If
            DataManager.BeginTrans()
            Impersonator.startImpersonation()
            ' Ret is passed into the callee, but Success is set to True afterwards whenever no
            ' exception escapes, whatever the callee left in it.
            Sending.SendEmail(ObjectName, ObjectId, MyMailSettings, [To], Subject, Mode, Ret, CC, Body, Attachments, DataManager)
            If DataManager.InTrans Then
                DataManager.CommitTrans()
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            ' The exception may be raised before any transaction was opened, for example by the
            ' account check, hence the InTrans guard.
            If DataManager.InTrans Then
                DataManager.RollbackTrans()
            End If
            Ret.LastException = ex
            Ret.Success = False
            Return False
        Finally
            Impersonator.undoImpersonation()
            DataManager.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper as SendEmail, but the callee also receives MessageId, the message being
    ''' answered; To is passed unchanged to Sending.ReplyEmail.
    ''' </summary>
    Public Shared Function ReplyEmail(ByVal Entity As OBRIVIA.Objects.EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal ObjectName As String, ByVal ObjectId As String, ByVal MessageId As String, ByVal [To] As String, ByVal Subject As String, ByVal Mode As String, Optional ByVal CC As Object = Nothing, Optional ByVal Body As Object = Nothing, Optional ByVal Attachments As Object = Nothing) As Boolean
        Dim DataManager As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Impersonator As New OBRIVIA.Security.Impersonate()
        Try
            Dim MyMailSettings As OBRIVIA.Security.EmailAccount = Ret.ConfToken.UserSecurity.EmailAccountSettings
            If MyMailSettings Is Nothing Then
                Throw New ArgumentException("No hay una cuenta de correo asociada al usuario.")
            End If
            DataManager.BeginTrans()
            Impersonator.startImpersonation()
            Sending.ReplyEmail(ObjectName, ObjectId, MyMailSettings, MessageId, [To], Subject, Mode, Ret, CC, Body, Attachments, DataManager)
            If DataManager.InTrans Then
                DataManager.CommitTrans()
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            If DataManager.InTrans Then
                DataManager.RollbackTrans()
            End If
            Ret.LastException = ex
            Ret.Success = False
            Return False
        Finally
            Impersonator.undoImpersonation()
            DataManager.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper as ReplyEmail; the recipients arrive in ToAll and go to Sending.ReplyAllEmail
    ''' inside one transaction under impersonation.
    ''' </summary>
    Public Shared Function ReplyAllEmail(ByVal Entity As OBRIVIA.Objects.EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal ObjectName As String, ByVal ObjectId As String, ByVal MessageId As String, ByVal ToAll As String, ByVal Subject As String, ByVal Mode As String, Optional ByVal CC As Object = Nothing, Optional ByVal Body As Object = Nothing, Optional ByVal Attachments As Object = Nothing) As Boolean
        Dim DataManager As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Impersonator As New OBRIVIA.Security.Impersonate()
        Try
            Dim MyMailSettings As OBRIVIA.Security.EmailAccount = Ret.ConfToken.UserSecurity.EmailAccountSettings
            If MyMailSettings Is Nothing Then
                Throw New ArgumentException("No hay una cuenta de correo asociada al usuario.")
            End If
            DataManager.BeginTrans()
            Impersonator.startImpersonation()
            Sending.ReplyAllEmail(ObjectName, ObjectId, MyMailSettings, MessageId, ToAll, Subject, Mode, Ret, CC, Body, Attachments, DataManager)
            If DataManager.InTrans Then
                DataManager.CommitTrans()
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            If DataManager.InTrans Then
                DataManager.RollbackTrans()
            End If
            Ret.LastException = ex
            Ret.Success = False
            Return False
        Finally
            Impersonator.undoImpersonation()
            DataManager.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the messages in MessageIds through Sending.DeleteEmail. The list is forwarded
    ''' unsplit together with Mode, and Ret is not passed to the callee, so the outcome is reported
    ''' only through the Success flag and LastException set here.
    ''' </summary>
    Public Shared Function DeleteEmail(ByVal Entity As OBRIVIA.Objects.EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal ObjectName As String, ByVal ObjectId As String, ByVal MessageIds As String, ByVal Mode As String) As Boolean
        Dim DataManager As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Impersonator As New OBRIVIA.Security.Impersonate()
        Try
            Dim MyMailSettings As OBRIVIA.Security.EmailAccount = Ret.ConfToken.UserSecurity.EmailAccountSettings
            If MyMailSettings Is Nothing Then
                Throw New ArgumentException("No hay una cuenta de correo asociada al usuario.")
            End If
            DataManager.BeginTrans()
            Impersonator.startImpersonation()
            Sending.DeleteEmail(ObjectName, ObjectId, MyMailSettings, MessageIds, Mode, DataManager)
            If DataManager.InTrans Then
                DataManager.CommitTrans()
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            If DataManager.InTrans Then
                DataManager.RollbackTrans()
            End If
            Ret.LastException = ex
            Ret.Success = False
            Return False
        Finally
            Impersonator.undoImpersonation()
            DataManager.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fetches one attachment, named by SafeFileName, of message MessageId into a temporary file
    ''' and asks the browser to download it through the downloadTempFile JavaScript function, inside
    ''' the same transaction and impersonation pattern as the sending actions.
    ''' </summary>
    Public Shared Function DownloadAttachment(ByVal Entity As OBRIVIA.Objects.EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal MessageId As String, ByVal SafeFileName As String, ByVal Mode As String) As Boolean
        Dim DataManager As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Impersonator As New OBRIVIA.Security.Impersonate()
        Try
            Dim MyMailSettings As OBRIVIA.Security.EmailAccount = Ret.ConfToken.UserSecurity.EmailAccountSettings
            If MyMailSettings Is Nothing Then
                Throw New ArgumentException("No hay una cuenta de correo asociada al usuario.")
            End If
            DataManager.BeginTrans()
            Impersonator.startImpersonation()
            Dim TempFile As String
            ' Only the value "DB" reads the stored copy through the DataManager; any other value,
            ' empty included, fetches it over IMAP with the account settings.
            If Mode = "DB" Then
                TempFile = Sending.DownloadAttachmentBD(MessageId, SafeFileName, DataManager)
            Else
                TempFile = Sending.DownloadAttachmentImap(MyMailSettings, MessageId, SafeFileName, DataManager)
            End If

            If DataManager.InTrans Then
                DataManager.CommitTrans()
            End If
            ' The temporary path is turned into a browser URL with ResolveUrl and placed in single
            ' quotes; JSCode is set only after the callee has returned and the commit has run.
            Ret.JSCode = String.Format("downloadTempFile('{0}')", Ret.ConfToken.ResolveUrl(TempFile))
            Ret.Success = True
            Return True
        Catch ex As Exception
            If DataManager.InTrans Then
                DataManager.RollbackTrans()
            End If
            Ret.LastException = ex
            Ret.Success = False
            Return False
        Finally
            Impersonator.undoImpersonation()
            DataManager.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards message MessageId to To through Sending.ForwardEmail. Attachs is an extra Boolean
    ''' passed to the callee alongside the optional CC, Body and Attachments, and error handling and
    ''' transaction scope match SendEmail.
    ''' </summary>
    Public Shared Function ForwardEmail(ByVal Entity As OBRIVIA.Objects.EntityObject, ByRef Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal ObjectName As String, ByVal ObjectId As String, ByVal MessageId As String, ByVal [To] As String, ByVal Subject As String, ByVal Mode As String, ByVal Attachs As Boolean, Optional ByVal CC As Object = Nothing, Optional ByVal Body As Object = Nothing, Optional ByVal Attachments As Object = Nothing) As Boolean
        Dim DataManager As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Impersonator As New OBRIVIA.Security.Impersonate()
        Try
            Dim MyMailSettings As OBRIVIA.Security.EmailAccount = Ret.ConfToken.UserSecurity.EmailAccountSettings
            If MyMailSettings Is Nothing Then
                Throw New ArgumentException("No hay una cuenta de correo asociada al usuario.")
            End If
            DataManager.BeginTrans()
            Impersonator.startImpersonation()
            Sending.ForwardEmail(ObjectName, ObjectId, MyMailSettings, MessageId, [To], Subject, Mode, Ret, Attachs, CC, Body, Attachments, DataManager)
            If DataManager.InTrans Then
                DataManager.CommitTrans()
            End If
            Ret.Success = True
            Return True
        Catch ex As Exception
            If DataManager.InTrans Then
                DataManager.RollbackTrans()
            End If
            Ret.LastException = ex
            Ret.Success = False
            Return False
        Finally
            Impersonator.undoImpersonation()
            DataManager.Close()
        End Try
    End Function

#End Region

#Region "Account"
    ''' <summary>
    ''' Saves the current user's mail account settings and then verifies them. The user's cMailUsers
    ''' row, found by UserId, decides whether a new sEmailAccounts record is inserted or the linked
    ''' one is updated; after an insert, the new MailAccountId is written back to that user row.
    ''' Caches are then cleared. A BASIC account is tested by reading unread mail, and any other
    ''' AuthTypeId goes through getAuthMail.
    ''' </summary>
    Public Shared Function SetUserMailAccount(ByVal Entity As OBRIVIA.Objects.EntityObject, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper, ByVal Account As String, ByVal MailPassword As String, ByVal PopImapHost As String, ByVal PopImapPort As Integer, ByVal SMTPHost As String, ByVal SMTPPort As Integer, ByVal UserName As String, ByVal UseSSL As Boolean, ByVal UseTLS As Boolean, ByVal UseSTARTTLS As Boolean, ByVal VisibleName As String, ByVal MailAuthId As String, Optional ByVal MailAccountEndpoint As Object = "") As Boolean
        Try
            Dim AuthMail As New Processes.AuthMail
            Dim UserEntity As New OBRIVIA.Objects.EntityObject("cMailUsers", String.Format("UserId = '{0}'", Ret.ConfToken.UserSecurity.UserId), Ret.ConfToken)
            Dim MailUser As OBRIVIA.Objects.EntityObject
            ' A blank MailAccountId on the user row means no account is linked yet, so an empty
            ' entity is created for insertion.
            If Util.IsBlank(UserEntity("MailAccountId")) Then
                MailUser = New OBRIVIA.Objects.EntityObject("sEmailAccounts", Entity.ConfToken)
            Else
                MailUser = New OBRIVIA.Objects.EntityObject("sEmailAccounts", "MailAccountId = '" & UserEntity("MailAccountId") & "'", Entity.ConfToken)
            End If
            MailUser("SourceAccount") = Account
            MailUser("MailPassword") = MailPassword
            MailUser("PopImapHost") = PopImapHost
            MailUser("PopImapPort") = PopImapPort
            MailUser("SMTPHost") = SMTPHost
            MailUser("SMTPPort") = SMTPPort
            MailUser("UserName") = UserName
            MailUser("UseSSL") = UseSSL
            MailUser("UseTLS") = UseTLS
            MailUser("UseSTARTTLS") = UseSTARTTLS
            MailUser("VisibleName") = VisibleName
            ' The optional endpoint defaults to an empty string, and checkMailToken returns
            ' AuthSuccess False for an account whose MailAccountEndpointId is blank.
            MailUser("MailAccountEndpointId") = MailAccountEndpoint
            MailUser("AuthTypeId") = MailAuthId
            ' The MailAccountId read from MailUser after a successful insert is copied onto the
            ' user row; if Insert returns False, the user row is left unchanged.
            If MailUser.IsNew Then
                If MailUser.Insert(True, Nothing, Nothing) Then
                    UserEntity("MailAccountId") = MailUser("MailAccountId")
                    UserEntity.Update(True, Nothing, Nothing)
                End If
            Else
                ' Si existe se hace Update
                MailUser.Update(True, Nothing, Nothing)
            End If
            'Limpiar caché
            Caching.MyCache.Clear()
            ' Clearing happens before verification, so the test below and later requests start
            ' without cached account data.
            OBRIVIA.Web.MySession.Clear()
            'Si está autenticado por basic Verificar las credenciales accediendo a la bandeja de entrada
            If MailUser("AuthTypeId") = "BASIC" Then
                ' On a successful test the JavaScript posts back 'AccountUp' and calls
                ' MailPooling. On failure nothing here touches Ret, so the result is whatever
                ' TestGetUnreadMails left in Ret.Success.
                If Reception.TestGetUnreadMails(Nothing, MailUser("MailAccountId"), Ret) Then
                    Ret.Success = True
                    Ret.JSCode = "doAjaxPostBack('AccountUp',''); MailPooling();"
                End If
            Else
                ' For non-BASIC accounts, getAuthMail returns ReAuth JavaScript when no access
                ' token is stored; otherwise it returns the result of a token refresh, with
                ' AuthJSCode left Nothing.
                AuthMail = getAuthMail(MailUser("MailAccountId"), Ret.ConfToken.UserSecurity.UserId)
                Ret.JSCode = AuthMail.AuthJSCode
                Ret.Success = AuthMail.AuthSuccess
            End If
            Return Ret.Success
        Catch ex As Exception
            Ret.LastException = ex
            Ret.Success = False
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts the entity through its standard insert process after checking CanInsert, then clears
    ''' the cache and session on success. A refused permission returns False with a critical
    ''' localized exception but leaves Ret.Success untouched; a failed insert copies
    ''' Entity.LastException to Ret.
    ''' </summary>
    Public Shared Function InsertMailAccount(ByVal Entity As OBRIVIA.Objects.EntityObject, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Try
            If Not Entity.CanInsert Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("No está permitido insertar en esta entidad", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
                Return False
            End If
            If Entity.InsertProcess(Entity.TableName, OBRIVIA.Objects.Settings.ObjectSettings.eUpdateType.Standard, "") Then
                'Limpiar caché
                Caching.MyCache.Clear()
                OBRIVIA.Web.MySession.Clear()
                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.LastException = Entity.LastException
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Update counterpart of InsertMailAccount, with the same permission check, cache clearing and
    ''' error reporting; UpdateProcess takes no table name.
    ''' </summary>
    Public Shared Function UpdateMailAccount(ByVal Entity As OBRIVIA.Objects.EntityObject, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Try
            If Not Entity.CanUpdate Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("No está permitido actualizar en esta entidad", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
                Return False
            End If
            If Entity.UpdateProcess(OBRIVIA.Objects.Settings.ObjectSettings.eUpdateType.Standard, "") Then
                'Limpiar caché
                Caching.MyCache.Clear()
                OBRIVIA.Web.MySession.Clear()
                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.LastException = Entity.LastException
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Delete counterpart of InsertMailAccount, gated by CanDelete and passing Entity.TableName to
    ''' DeleteProcess.
    ''' </summary>
    Public Shared Function DeleteMailAccount(ByVal Entity As OBRIVIA.Objects.EntityObject, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Try
            If Not Entity.CanDelete Then
                Ret.LastException = New OBRIVIA.Exceptions.LocalizedException("No está permitido eliminar en esta entidad", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
                Return False
            End If
            If Entity.DeleteProcess(Entity.TableName, OBRIVIA.Objects.Settings.ObjectSettings.eUpdateType.Standard, "") Then
                'Limpiar caché
                Caching.MyCache.Clear()
                OBRIVIA.Web.MySession.Clear()
                Ret.Success = True
                Return True
            Else
                Ret.Success = False
                Ret.LastException = Entity.LastException
                Return False
            End If
        Catch ex As Exception
            Ret.Success = False
            Ret.LastException = ex
            Return False
        End Try
    End Function
#End Region

#Region "Endpoints and Tokens"
    ''' <summary>
    ''' Decides whether the account needs user consent or just a token refresh, using provider data
    ''' from getMailUserInfo. When cMailUsers has no access token for this account and its
    ''' TokenType, the authorization endpoint template is filled in and returned as ReAuth
    ''' JavaScript with AuthSuccess True. True here means the redirect is ready, not that
    ''' authorization is complete. Otherwise AuthSuccess is the refresh result.
    ''' </summary>
    Public Shared Function getAuthMail(ByVal MailAccountId As String, ByVal UserId As String) As AuthMail
        Dim dm As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim oAuthMail As New AuthMail
        Dim MailHelper As MailHelper = getMailUserInfo(MailAccountId)
        If Util.IsBlank(dm.GetValue($"SELECT AccessToken FROM cMailUsers WHERE MailAccountId = '{MailAccountId.Replace("'", "''")}' AND TokenType = '{MailHelper.TokenType.Replace("'", "''")}'", Nothing)) Then
            Select Case MailHelper.AccountTypeId
                Case "OFFICE365"
                    ' For OFFICE365 the {Accounts}, {ClientId}, {Redirect_Uri} and {MailAccountId}
                    ' placeholders are replaced; with TenantId "t1" and ClientId "c1",
                    ' "{Accounts}/authorize?client_id={ClientId}" becomes
                    ' "t1/authorize?client_id=c1".
                    MailHelper.AuthorizationEndpoint = MailHelper.AuthorizationEndpoint.Replace("{Accounts}", MailHelper.TenantId).Replace("{ClientId}", MailHelper.ClientId).Replace("{Redirect_Uri}", GetWebmailPath() & "AuthCallback.aspx").Replace("{MailAccountId}", MailAccountId)
                Case "GMAIL"
                    ' GMAIL fills {Scopes} and a fresh {guid} instead of {Accounts}; any other
                    ' AccountTypeId leaves the template unchanged, placeholders included.
                    MailHelper.AuthorizationEndpoint = MailHelper.AuthorizationEndpoint.Replace("{ClientId}", MailHelper.ClientId).Replace("{Redirect_Uri}", GetWebmailPath() & "AuthCallback.aspx").Replace("{Scopes}", MailHelper.Scopes).Replace("{guid}", Guid.NewGuid().ToString()).Replace("{MailAccountId}", MailAccountId)
            End Select
            ' The URL is placed inside single quotes without escaping, so it must not contain a
            ' quote character.
            oAuthMail.AuthJSCode = "ReAuth('" & MailHelper.AuthorizationEndpoint & "');"
            oAuthMail.AuthSuccess = True
        Else
            oAuthMail.AuthSuccess = refreshMailToken(MailAccountId, UserId)
        End If
        dm.Close()
        Return oAuthMail

    End Function

    ''' <summary>
    ''' Returns the base URL to which AuthCallback.aspx is appended. A non-blank WEBMAILPATH setting
    ''' is returned unchanged, so it must end with "/"; otherwise the URL is built from the current
    ''' request's scheme and authority plus the application path.
    ''' </summary>
    Public Shared Function GetWebmailPath() As String
        If Config.AppSettings.Contains("WEBMAILPATH") AndAlso Not Util.IsBlank(Config.AppSettings("WEBMAILPATH").Value) Then
            Return Config.AppSettings("WEBMAILPATH").Value
        Else
            ' An application at the site root gives the authority followed by "/", while
            ' ApplicationPath "/mail" gives the authority followed by "/mail/"; this branch needs
            ' a current HTTP request.
            Return OBRIVIA.Web.HttpContextManager.Current.Request.Url.GetLeftPart(UriPartial.Authority) & IIf(OBRIVIA.Web.HttpContextManager.Current.Request.ApplicationPath = "/", "", OBRIVIA.Web.HttpContextManager.Current.Request.ApplicationPath).ToString() & "/"
        End If
    End Function
    ''' <summary>
    ''' Overload that takes the user id from Ret's security context.
    ''' </summary>
    Public Shared Function refreshMailToken(ByVal MailAccountId As String, ByVal Ret As OBRIVIA.Processing.ProcessManager.ProcessHelper) As Boolean
        Return refreshMailToken(MailAccountId, Ret.ConfToken.UserSecurity.UserId)

    End Function
    ''' <summary>
    ''' Exchanges the stored refresh token for a new access token and saves it through
    ''' cpMailUserUpd. BASIC accounts return True without any request; for other accounts it POSTs a
    ''' form-encoded refresh_token grant with the client id and secret to the provider's token
    ''' endpoint. Only an HTTP 200 reply whose JSON has access_token leads to a write, and the
    ''' result is then what ExecuteStored returns. Exceptions go to ThrowLocalizedException.
    ''' </summary>
    Public Shared Function refreshMailToken(ByVal MailAccountId As String, ByVal UserId As String) As Boolean
        Dim dm As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Try
            Dim MailAccount As New OBRIVIA.Security.EmailAccount(MailAccountId)
            If MailAccount.AuthTypeId = "BASIC" Then
                Return True
            End If
            Dim mailHelper As MailHelper = getMailUserInfo(MailAccountId)
            ' The refresh token is matched by both MailAccountId and the provider's TokenType,
            ' with single quotes doubled in each.
            Dim oRefreshToken = dm.GetValue($"SELECT RefreshToken FROM cMailUsers WHERE MailAccountId = '{MailAccountId.Replace("'", "''")}' AND TokenType = '{mailHelper.TokenType.Replace("'", "''")}'", Nothing)
            Select Case mailHelper.AccountTypeId
                Case "OFFICE365"
                    ' Only OFFICE365 needs the tenant substituted into the token endpoint; other
                    ' account types use TokenEndpoint as stored.
                    mailHelper.TokenEndpoint = mailHelper.TokenEndpoint.Replace("{Accounts}", mailHelper.TenantId)
            End Select
            ' String.Format is called with no arguments, so any brace placeholder left in the
            ' endpoint makes it throw a FormatException.
            Dim Client As New RestClient(String.Format(mailHelper.TokenEndpoint))
            Dim request As New RestRequest(Method.POST)
            request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
            request.AddParameter("client_id", mailHelper.ClientId)
            request.AddParameter("grant_type", "refresh_token")
            ' scope is sent only for OFFICE365; for other types the form carries just client_id,
            ' grant_type, refresh_token and client_secret.
            If mailHelper.AccountTypeId = "OFFICE365" Then
                request.AddParameter("scope", mailHelper.Scopes)
            End If
            request.AddParameter("refresh_token", oRefreshToken)
            request.AddParameter("client_secret", mailHelper.ClientSecret)

            Dim response As IRestResponse = Client.Execute(request)

            If response.StatusCode = Net.HttpStatusCode.OK Then
                Dim Tokens = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(response.Content)
                ' A 200 reply without access_token returns False and writes nothing.
                If Not Tokens.ContainsKey("access_token") Then Return False
                Dim Row As New OBRIVIA.Utilities.General.BaseCollection
                Row.Add("PkUserMail", UserId)
                Row.Add("TokenType", mailHelper.TokenType)
                Row.Add("accessToken", Tokens.Item("access_token").ToString())
                ' A new refresh_token is read and stored only for OFFICE365, where its absence
                ' throws a KeyNotFoundException that the Catch handles; for other types the update
                ' row has no refresh token.
                If mailHelper.AccountTypeId = "OFFICE365" Then
                    Row.Add("refreshToken", Tokens.Item("refresh_token").ToString())
                End If
                ' The reply must also contain scope and expires_in, otherwise Item throws and the
                ' Catch handles it.
                Row.Add("scopes", Tokens.Item("scope").ToString())
                ' Expiry is local time plus expires_in seconds: a reply with 3600 received at
                ' 10:00:00 stores 11:00:00.
                Row.Add("expiryDate", DateAdd(DateInterval.Second, Tokens.Item("expires_in"), Date.Now))
                Row.Add("MailAccountId", MailAccountId)
                Return dm.ExecuteStored("cpMailUserUpd", Row)
            End If
            ' Any status other than 200 OK, including other 2xx codes, returns False and leaves
            ' the stored tokens untouched.
            Return False
        Catch ex As Exception
            OBRIVIA.Exceptions.LocalizedException.ThrowLocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
            Return False
        Finally
            dm.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored access token for the account, or whatever GetValue yields when none
    ''' exists. It first reads the account's TokenType through cpMailUserGet, taking the last row's
    ''' value, which is empty when the call fails or returns no rows. It then selects AccessToken
    ''' for that account and type and returns it as stored, with no expiry check or refresh.
    ''' </summary>
    Public Shared Function getMailToken(ByVal MailAccountId As String) As String
        Dim dm As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Try
            Dim type As String = ""
            Dim dt As New DataTable
            Dim stParams As New OBRIVIA.Utilities.General.BaseCollection
            stParams.Add("MailAccountId", MailAccountId)
            If dm.ExecuteStoredResult("cpMailUserGet", stParams, dt) Then
                For Each dr As DataRow In dt.Rows
                    type = dr("TokenType").ToString()
                Next
            End If
            Return dm.GetValue($"SELECT AccessToken FROM cMailUsers WHERE MailAccountId = '{MailAccountId.Replace("'", "''")}' AND TokenType = '{type.Replace("'", "''")}'", Nothing)
        Catch ex As Exception
            OBRIVIA.Exceptions.LocalizedException.ThrowLocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
            Return False
        Finally
            dm.Close()
        End Try
    End Function

    ''' <summary>
    ''' Variant that takes the account from the global session's configuration token instead of a
    ''' parameter; otherwise identical to the overload below.
    ''' </summary>
    Public Shared Function getMailUserInfo() As MailHelper
        Dim dm As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Ret As New MailHelper
        Dim dt As New DataTable
        Dim stParams As New OBRIVIA.Utilities.General.BaseCollection
        stParams.Add("MailAccountId", OBRIVIA.Web.GlobalVars.ConfToken.UserSecurity.EmailAccountSettings.MailAccountId)
        If dm.ExecuteStoredResult("cpMailUserGet", stParams, dt) Then
            ' The rows are already in dt, so the connection is closed before they are read. Fields
            ' stay Nothing when the procedure fails or returns no rows, and with several rows the
            ' last one wins.
            dm.Close()
            For Each dr As DataRow In dt.Rows
                Ret.TenantId = dr("TenantId").ToString()
                Ret.ClientId = dr("ClientId").ToString()
                Ret.ClientSecret = dr("ClientSecret").ToString()
                Ret.AuthorizationEndpoint = dr("AuthorizationEndpoint").ToString()
                Ret.TokenEndpoint = dr("TokenEndpoint").ToString()
                Ret.Scopes = dr("Scopes").ToString()
                Ret.AccountTypeId = dr("AccountTypeId").ToString()
                Ret.AccountType = dr("AccountType").ToString()
                Ret.TokenType = dr("TokenType").ToString()
            Next
            Return Ret
        Else
            dm.Close()
            Return Ret
        End If
    End Function
    ''' <summary>
    ''' Loads the provider settings (tenant, client id and secret, endpoint templates, scopes,
    ''' account type and token type) for MailAccountId from cpMailUserGet into a new MailHelper.
    ''' getAuthMail and refreshMailToken edit the returned endpoints in place, and those edits are
    ''' never written back.
    ''' </summary>
    Public Shared Function getMailUserInfo(ByVal MailAccountId As String) As MailHelper
        Dim dm As New OBRIVIA.Data.DataManager(DataBaseConnection.DefaultConnection, False, Nothing)
        Dim Ret As New MailHelper
        Dim dt As New DataTable
        Dim stParams As New OBRIVIA.Utilities.General.BaseCollection
        stParams.Add("MailAccountId", MailAccountId)
        If dm.ExecuteStoredResult("cpMailUserGet", stParams, dt) Then
            dm.Close()
            For Each dr As DataRow In dt.Rows
                Ret.TenantId = dr("TenantId").ToString()
                Ret.ClientId = dr("ClientId").ToString()
                Ret.ClientSecret = dr("ClientSecret").ToString()
                Ret.AuthorizationEndpoint = dr("AuthorizationEndpoint").ToString()
                Ret.TokenEndpoint = dr("TokenEndpoint").ToString()
                Ret.Scopes = dr("Scopes").ToString()
                Ret.AccountTypeId = dr("AccountTypeId").ToString()
                Ret.AccountType = dr("AccountType").ToString()
                Ret.TokenType = dr("TokenType").ToString()
            Next
            Return Ret
        Else
            dm.Close()
            Return Ret
        End If
    End Function
#End Region

#Region "AuthHelper"
    ''' <summary>
    ''' Checks whether an OAuth account has a token record. No account, a blank
    ''' MailAccountEndpointId or AuthTypeId "BASIC" give AuthSuccess False. An OAuth account with no
    ''' stored access token gets getAuthMail's result; otherwise AuthSuccess is True without any
    ''' expiry check or refresh.
    ''' </summary>
    Public Shared Function checkMailToken(ByVal EmailAccount As OBRIVIA.Security.EmailAccount, ByVal userid As String) As AuthMail
        Dim oAuthMail As New AuthMail
        oAuthMail.AuthSuccess = True
        If EmailAccount Is Nothing OrElse Util.IsBlank(EmailAccount.MailAccountEndpointId) OrElse EmailAccount.AuthTypeId = "BASIC" Then
            oAuthMail.AuthSuccess = False
            Return oAuthMail
        End If
        If Util.IsBlank(getMailToken(EmailAccount.MailAccountId)) Then
            Return getAuthMail(EmailAccount.MailAccountId, userid)
        End If
        Return oAuthMail
    End Function

#End Region

End Class
