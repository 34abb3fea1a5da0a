-- Demo data for the start and the tests, loaded by services.sh with the psql variables it sets:
-- a user with a mailbox on the IMAP stand-in and one without rights, the two OAuth providers
-- (pointing at the OAuth stand-in), a business object with mail settings, and a mail template.
INSERT INTO sUsers (UserId, UserName, FirstName, LastName, Email) VALUES
    ('1', 'demo', 'Demo', 'User', :'mail_user'),
    ('2', 'guest', 'Guest', 'User', 'guest@obrivia.test')
ON CONFLICT (UserId) DO UPDATE SET Email = EXCLUDED.Email;

INSERT INTO sRights (UserId, TableName, CanInsert, CanUpdate, CanDelete)
VALUES ('1', 'sEmailAccounts', true, true, true)
ON CONFLICT DO NOTHING;

INSERT INTO cMailUsers (UserId) VALUES ('1'), ('2') ON CONFLICT DO NOTHING;

INSERT INTO sMailAccountEndpoints (MailAccountEndpointId, AccountTypeId, AccountType, TenantId, ClientId,
    ClientSecret, AuthorizationEndpoint, TokenEndpoint, Scopes, TokenType) VALUES
    ('O365', 'OFFICE365', 'Office 365', 'demo-tenant', :'oauth_client_id', :'oauth_client_secret',
     :'oauth_url' || '/{Accounts}/oauth2/v2.0/authorize?client_id={ClientId}&response_type=code&redirect_uri={Redirect_Uri}&scope=offline_access%20IMAP.AccessAsUser.All&state={MailAccountId}',
     :'oauth_url' || '/{Accounts}/oauth2/v2.0/token', 'offline_access IMAP.AccessAsUser.All SMTP.Send', 'O365'),
    ('GMAIL', 'GMAIL', 'Gmail', NULL, :'oauth_client_id', :'oauth_client_secret',
     :'oauth_url' || '/o/oauth2/auth?client_id={ClientId}&redirect_uri={Redirect_Uri}&response_type=code&scope={Scopes}&access_type=offline&state={guid}:{MailAccountId}',
     :'oauth_url' || '/token', 'https://mail.google.com/', 'GMAIL')
ON CONFLICT (MailAccountEndpointId) DO UPDATE SET ClientId = EXCLUDED.ClientId,
    ClientSecret = EXCLUDED.ClientSecret, AuthorizationEndpoint = EXCLUDED.AuthorizationEndpoint,
    TokenEndpoint = EXCLUDED.TokenEndpoint;

CREATE TABLE IF NOT EXISTS Customers (Code text PRIMARY KEY, Name text, Email text);
INSERT INTO Customers VALUES ('C001', 'Acme Ltd', 'buyer@acme.test') ON CONFLICT DO NOTHING;
INSERT INTO createdEntities (Name, EmailField, DomainFilter, KeyProperty, MailPath)
VALUES ('Customers', 'Email', false, 'Code', '/Mails/Customers') ON CONFLICT DO NOTHING;

INSERT INTO MailTemplate (TemplateName, Subject, TemplateBody) VALUES ('Welcome', 'Welcome to OBRIVIA',
    '<html><body><p>Hello <$ActualUser.FirstName$>,</p><p>~RPT~</p><p>Customer: <$name$> (<$code$>)</p></body></html>')
ON CONFLICT DO NOTHING;
