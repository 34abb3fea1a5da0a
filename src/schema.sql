-- OBRIVIA.Mails: the module's tables and procedures (PostgreSQL). Safe to load again:
-- tables are created when missing, procedures replaced.
SET client_min_messages = warning;

-- Mail settings of the platform's business objects (Mail.GetConfigObj); MailPath is the folder
-- under which the files of an object's mails are written.
CREATE TABLE IF NOT EXISTS createdEntities (
    Name text PRIMARY KEY,
    EmailField text,
    DomainFilter boolean NOT NULL DEFAULT false,
    KeyProperty text,
    MailPath text
);

CREATE TABLE IF NOT EXISTS MailTemplate (
    TemplateName text PRIMARY KEY,
    Subject text,
    TemplateBody text
);

-- OAuth providers of mail accounts; the endpoints hold the placeholders that Processes fills.
CREATE TABLE IF NOT EXISTS sMailAccountEndpoints (
    MailAccountEndpointId text PRIMARY KEY,
    AccountTypeId text NOT NULL,
    AccountType text,
    TenantId text,
    ClientId text,
    ClientSecret text,
    AuthorizationEndpoint text,
    TokenEndpoint text,
    Scopes text,
    TokenType text
);

CREATE SEQUENCE IF NOT EXISTS sEmailAccounts_seq;
CREATE TABLE IF NOT EXISTS sEmailAccounts (
    MailAccountId text PRIMARY KEY DEFAULT nextval('sEmailAccounts_seq')::text,
    SourceAccount text,
    MailPassword text,
    PopImapHost text,
    PopImapPort integer,
    SMTPHost text,
    SMTPPort integer,
    UserName text,
    UseSSL boolean NOT NULL DEFAULT false,
    UseTLS boolean NOT NULL DEFAULT false,
    UseSTARTTLS boolean NOT NULL DEFAULT false,
    VisibleName text,
    MailAccountEndpointId text,
    AuthTypeId text
);

-- A platform user's mail account and its OAuth tokens.
CREATE TABLE IF NOT EXISTS cMailUsers (
    UserId text PRIMARY KEY,
    MailAccountId text,
    TokenType text,
    AccessToken text,
    RefreshToken text,
    Scopes text,
    ExpiryDate timestamp
);

-- Folders registered from the forms (Processes.NewFolder).
CREATE TABLE IF NOT EXISTS FFLDRS (
    MailAccountId text NOT NULL,
    TablePK text NOT NULL,
    TableDS text,
    isInbox boolean NOT NULL DEFAULT false,
    isSent boolean NOT NULL DEFAULT false,
    isDraft boolean NOT NULL DEFAULT false,
    isSelectable boolean NOT NULL DEFAULT true,
    ParentId text,
    PRIMARY KEY (MailAccountId, TablePK)
);

-- Folder tree read from IMAP (Reception.ListFolders) and each folder's sync state.
CREATE TABLE IF NOT EXISTS MailFolders (
    MailAccountId text NOT NULL,
    ImapFolder text NOT NULL,
    FolderId text,
    IsInbox boolean NOT NULL DEFAULT false,
    IsSent boolean NOT NULL DEFAULT false,
    IsOutbox boolean NOT NULL DEFAULT false,
    CanSelect boolean NOT NULL DEFAULT true,
    Parent text,
    Sync boolean NOT NULL DEFAULT false,
    SyncError boolean NOT NULL DEFAULT false,
    SyncMessage text,
    LastSync timestamp,
    PRIMARY KEY (MailAccountId, ImapFolder)
);

-- Stored mails; MessageId is the module's own key, HeaderMessageId the Message-ID header.
CREATE TABLE IF NOT EXISTS Emails (
    MessageId text PRIMARY KEY,
    HeaderMessageId text,
    Uid bigint NOT NULL DEFAULT 0,
    MailDate timestamp,
    Subject text NOT NULL DEFAULT '',
    BodyHtml text NOT NULL DEFAULT '',
    BodyText text NOT NULL DEFAULT '',
    BodyRtf text,
    InReplyTo text,
    PartialId text,
    Importance text,
    MimeVersion text,
    RcptTo text,
    ReturnPath text,
    MailAccountId text,
    ImapFolder text,
    IsForward boolean NOT NULL DEFAULT false,
    IsReply boolean NOT NULL DEFAULT false,
    IsPartial boolean NOT NULL DEFAULT false,
    IsEncrypted boolean NOT NULL DEFAULT false,
    IsSigned boolean NOT NULL DEFAULT false,
    IsLinked boolean NOT NULL DEFAULT false,
    HasAttachments boolean NOT NULL DEFAULT false,
    FromAddress text,
    FromName text,
    MailTo text,
    MailCC text,
    Seen boolean NOT NULL DEFAULT false
);

CREATE TABLE IF NOT EXISTS EmailAttachments (
    Id serial PRIMARY KEY,
    MessageId text NOT NULL REFERENCES Emails ON DELETE CASCADE,
    AttachmentId text,
    SafeFileName text,
    ContentType text,
    Path text,
    Size bigint,
    IsImage boolean NOT NULL DEFAULT false
);

CREATE TABLE IF NOT EXISTS EmailLinks (
    MessageId text NOT NULL REFERENCES Emails ON DELETE CASCADE,
    ObjectName text NOT NULL,
    ObjectId text NOT NULL,
    ImapFolder text,
    PRIMARY KEY (MessageId, ObjectName, ObjectId)
);

-- One element of the mail list that SyncDownloadMails hands to EmailSave (the Mails class).
DO $$ BEGIN
    CREATE TYPE EmailSaveRow AS (
        MessageId text, HeaderMessageId text, Uid bigint, MailDate timestamp, Subject text,
        BodyHtml text, BodyText text, BodyRtf text, InReplyTo text, PartialId text, Importance text,
        MimeVersion text, RcptTo text, ReturnPath text, MailAccountId text, FolderId text,
        IsForward boolean, IsReply boolean, IsPartial boolean, IsEncrypted boolean, IsSigned boolean,
        IsLinked boolean, HasAttachments boolean, FromAddress text, FromName text, MailTo text,
        MailCC text, Seen boolean);
EXCEPTION WHEN duplicate_object THEN NULL;
END $$;

-- Provider settings of an account (a row with nulls when it has no endpoint).
CREATE OR REPLACE FUNCTION cpMailUserGet(MailAccountId text)
RETURNS TABLE (TenantId text, ClientId text, ClientSecret text, AuthorizationEndpoint text,
               TokenEndpoint text, Scopes text, AccountTypeId text, AccountType text, TokenType text)
LANGUAGE sql AS $$
    SELECT e.TenantId, e.ClientId, e.ClientSecret, e.AuthorizationEndpoint, e.TokenEndpoint,
           e.Scopes, e.AccountTypeId, e.AccountType, e.TokenType
    FROM sEmailAccounts a
    LEFT JOIN sMailAccountEndpoints e ON e.MailAccountEndpointId = a.MailAccountEndpointId
    WHERE a.MailAccountId = $1
$$;

-- Stores refreshed tokens; the refresh token is kept when none is given.
CREATE OR REPLACE PROCEDURE cpMailUserUpd(PkUserMail text, TokenType text, accessToken text,
    scopes text, expiryDate timestamp, MailAccountId text, refreshToken text DEFAULT NULL)
LANGUAGE sql AS $$
    INSERT INTO cMailUsers AS u (UserId, MailAccountId, TokenType, AccessToken, RefreshToken, Scopes, ExpiryDate)
    VALUES ($1, $6, $2, $3, $7, $4, $5)
    ON CONFLICT (UserId) DO UPDATE SET MailAccountId = EXCLUDED.MailAccountId,
        TokenType = EXCLUDED.TokenType, AccessToken = EXCLUDED.AccessToken,
        RefreshToken = COALESCE(EXCLUDED.RefreshToken, u.RefreshToken),
        Scopes = EXCLUDED.Scopes, ExpiryDate = EXCLUDED.ExpiryDate
$$;

CREATE OR REPLACE PROCEDURE cpMailFolderUpd(MailAccountId text, TablePK text, TableDS text,
    isInbox boolean, isSent boolean, isDraft boolean, isSelectable boolean, ParentId text DEFAULT NULL)
LANGUAGE sql AS $$
    INSERT INTO FFLDRS (MailAccountId, TablePK, TableDS, isInbox, isSent, isDraft, isSelectable, ParentId)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8)
    ON CONFLICT (MailAccountId, TablePK) DO UPDATE SET TableDS = EXCLUDED.TableDS,
        isInbox = EXCLUDED.isInbox, isSent = EXCLUDED.isSent, isDraft = EXCLUDED.isDraft,
        isSelectable = EXCLUDED.isSelectable, ParentId = EXCLUDED.ParentId
$$;

CREATE OR REPLACE PROCEDURE EmailSaveFolder(MailAccountId text, ImapFolder text, FolderId text,
    IsInbox boolean, IsSent boolean, IsOutbox boolean, CanSelect boolean, Parent text DEFAULT NULL)
LANGUAGE sql AS $$
    INSERT INTO MailFolders (MailAccountId, ImapFolder, FolderId, IsInbox, IsSent, IsOutbox, CanSelect, Parent)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8)
    ON CONFLICT (MailAccountId, ImapFolder) DO UPDATE SET FolderId = EXCLUDED.FolderId,
        IsInbox = EXCLUDED.IsInbox, IsSent = EXCLUDED.IsSent, IsOutbox = EXCLUDED.IsOutbox,
        CanSelect = EXCLUDED.CanSelect, Parent = EXCLUDED.Parent
$$;

-- Saves downloaded mails; a mail already stored for the same account, folder and uid is skipped.
CREATE OR REPLACE PROCEDURE EmailSave(mailList json)
LANGUAGE sql AS $$
    INSERT INTO Emails (MessageId, HeaderMessageId, Uid, MailDate, Subject, BodyHtml, BodyText, BodyRtf,
        InReplyTo, PartialId, Importance, MimeVersion, RcptTo, ReturnPath, MailAccountId, ImapFolder,
        IsForward, IsReply, IsPartial, IsEncrypted, IsSigned, IsLinked, HasAttachments, FromAddress,
        FromName, MailTo, MailCC, Seen)
    SELECT m.MessageId, m.HeaderMessageId, m.Uid, m.MailDate, COALESCE(m.Subject, ''),
        COALESCE(m.BodyHtml, ''), COALESCE(m.BodyText, ''), m.BodyRtf, m.InReplyTo, m.PartialId,
        m.Importance, m.MimeVersion, m.RcptTo, m.ReturnPath, m.MailAccountId, m.FolderId,
        COALESCE(m.IsForward, false), COALESCE(m.IsReply, false), COALESCE(m.IsPartial, false),
        COALESCE(m.IsEncrypted, false), COALESCE(m.IsSigned, false), COALESCE(m.IsLinked, false),
        COALESCE(m.HasAttachments, false), m.FromAddress, m.FromName, m.MailTo, m.MailCC,
        COALESCE(m.Seen, false)
    FROM json_populate_recordset(NULL::EmailSaveRow, $1) m
    WHERE NOT EXISTS (SELECT 1 FROM Emails e WHERE e.MailAccountId = m.MailAccountId
                      AND e.ImapFolder = m.FolderId AND e.Uid = m.Uid AND m.Uid > 0)
$$;

-- Stores one mail fetched to be linked to an object (Reception.DownloadEmail).
CREATE OR REPLACE PROCEDURE EmailDownload(MessageId text, Uid bigint, MailDate timestamp, BodyHtml text,
    RcptTo text, ReturnPath text, MailAccountId text, ImapFolder text, IsForward boolean, IsReply boolean,
    IsPartial boolean, IsEncrypted boolean, IsSigned boolean, IsLinked boolean, HasAttachments boolean,
    Seen boolean, HeaderMessageId text DEFAULT NULL, Subject text DEFAULT '', BodyText text DEFAULT '',
    BodyRtf text DEFAULT NULL, InReplyTo text DEFAULT NULL, PartialId text DEFAULT NULL,
    Importance text DEFAULT NULL, MimeVersion text DEFAULT NULL, FromAddress text DEFAULT NULL,
    FromName text DEFAULT NULL, MailTo text DEFAULT NULL, MailCC text DEFAULT NULL)
LANGUAGE sql AS $$
    INSERT INTO Emails (MessageId, Uid, MailDate, BodyHtml, RcptTo, ReturnPath, MailAccountId, ImapFolder,
        IsForward, IsReply, IsPartial, IsEncrypted, IsSigned, IsLinked, HasAttachments, Seen,
        HeaderMessageId, Subject, BodyText, BodyRtf, InReplyTo, PartialId, Importance, MimeVersion,
        FromAddress, FromName, MailTo, MailCC)
    VALUES ($1, $2, $3, COALESCE($4, ''), $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16,
        $17, COALESCE($18, ''), COALESCE($19, ''), $20, $21, $22, $23, $24, $25, $26, $27, $28)
$$;

CREATE OR REPLACE PROCEDURE EmailSaveAttachment(MessageId text, AttachmentId text, SafeFileName text,
    ContentType text, Path text, Size bigint, IsImage boolean)
LANGUAGE sql AS $$
    INSERT INTO EmailAttachments (MessageId, AttachmentId, SafeFileName, ContentType, Path, Size, IsImage)
    VALUES ($1, $2, $3, $4, $5, $6, $7)
$$;

CREATE OR REPLACE PROCEDURE EmailLink(MessageId text, ObjectName text, ObjectId text, ImapFolder text DEFAULT NULL)
LANGUAGE sql AS $$
    INSERT INTO EmailLinks (MessageId, ObjectName, ObjectId, ImapFolder) VALUES ($1, $2, $3, $4)
    ON CONFLICT DO NOTHING;
    UPDATE Emails SET IsLinked = true WHERE MessageId = $1;
$$;

CREATE OR REPLACE PROCEDURE EmailUnlink(MessageIds text, ObjectName text, ObjectId text)
LANGUAGE sql AS $$
    DELETE FROM EmailLinks WHERE MessageId = $1 AND ObjectName = $2 AND ObjectId = $3;
    UPDATE Emails e SET IsLinked = EXISTS (SELECT 1 FROM EmailLinks l WHERE l.MessageId = e.MessageId)
    WHERE e.MessageId = $1;
$$;

CREATE OR REPLACE PROCEDURE EmailDelete(MessageIds text)
LANGUAGE sql AS $$
    DELETE FROM Emails WHERE MessageId = $1
$$;
