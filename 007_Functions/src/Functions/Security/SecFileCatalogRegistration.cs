/*
 * Builds a descriptor for each of ten secure-file model types and hands each one to
 * SecFileCatalog.Register, so that one catalog can create, load, save, list and locate any of
 * them. Each callback makes a fresh model instance on every call, so between a Load and a later
 * Save no state is kept except the object the caller passes back in. Save casts that object to its
 * own model type and passes the object's current property values, by position, to that type's
 * saveConfig. It then returns the outcome as an (ok, message) pair. The Fields arrays only
 * describe form fields: member name, label, group, order and flags. Nothing in this method reads
 * them.
 */
using MelnoRo.Localizations;

namespace Functions.Security;

/// <summary>
/// Registers every secure-file (*File.cs) type with the SecFileCatalog.
///
/// The existing *File.cs types remain the single source of truth: every
/// callback delegates to their own load/save/list methods.  The catalog
/// only adds metadata.
/// </summary>
public static class SecFileCatalogRegistration
{
    /// <summary>
    /// The ten Register calls here are this method's only effect, so the catalog holds none of
    /// these types until it runs. If the method runs again, the same ten kinds of descriptor are
    /// passed to Register again, and Register decides how duplicates are handled.
    /// </summary>
    public static void RegisterAll()
    {
        // This entry sets the pattern that the entries below repeat. Load turns a false from
        // getObject(k, true) into null, so callers never get a model that failed to load. Save
        // casts obj directly, so passing any other model type throws InvalidCastException. This
        // saveConfig returns only a bool, so a failure is reported with the generic
        // SecFiles_Err_SaveConfigFalse text and a success with an empty string. The arguments are
        // positional and follow saveConfig's parameter order (proxy, TRU page, endpoint, user,
        // pass), not the field Order. PathOf repeats the folder literal, so a change to Folder
        // must be made there too.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "Thuban", DisplayName = "Thuban", ModelType = typeof(SecFileThuban), Folder = "Thuban",
            Create = () => new SecFileThuban(),
            Load = k => { var m = new SecFileThuban(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileThuban)obj; bool ok = m.saveConfig(k, m.ThubanProxyServer, m.ThubanTruPreviousPage, m.ThubanEndPoint, m.ThubanUser, m.ThubanPass); return (ok, ok ? "" : ckLocalizations.SecFiles_Err_SaveConfigFalse); },
            List = () => new SecFileThuban().getList(),
            PathOf = k => SecFileFunctions.FilePath("Thuban", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "ThubanEndPoint", Label = "Endpoint", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 10, Required = true },
                new SecFileFieldSpec { Property = "ThubanProxyServer", Label = "Proxy", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 20 },
                new SecFileFieldSpec { Property = "ThubanTruPreviousPage", Label = "TRU previous page", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 30 },
                new SecFileFieldSpec { Property = "ThubanUser", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_User, "Txt.SecFiles_Lbl_User"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 10, Secret = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "ThubanPass", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Password, "Txt.SecFiles_Lbl_Password"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 20, Secret = true, Required = true, Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_ThubanEcb, "Txt.SecFiles_Help_ThubanEcb") },
            }
        });

        // Order numbering restarts in each Group. AmazonRegion is 10 under Connection, and
        // AmazonAccessKey is also 10 under Credentials, so Order only ranks fields within their
        // group. Save passes access key, secret key and then region, which is saveConfig's
        // parameter order and not the field layout. The Property strings must spell the same
        // members that Save reads. The compiler does not check these strings, so renaming a model
        // member leaves its string here out of step.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "Amazon", DisplayName = "Amazon S3", ModelType = typeof(SecFileAmazon), Folder = "Amazon",
            Create = () => new SecFileAmazon(),
            Load = k => { var m = new SecFileAmazon(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileAmazon)obj; bool ok = m.saveConfig(k, m.AmazonAccessKey, m.AmazonSecretKey, m.AmazonRegion); return (ok, ok ? "" : ckLocalizations.SecFiles_Err_SaveConfigFalse); },
            List = () => new SecFileAmazon().getList(),
            PathOf = k => SecFileFunctions.FilePath("Amazon", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "AmazonRegion", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Region, "Txt.SecFiles_Lbl_Region"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 10, Required = true },
                new SecFileFieldSpec { Property = "AmazonAccessKey", Label = "Access key", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 10, Secret = true, Required = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "AmazonSecretKey", Label = "Secret key", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 20, Secret = true, Required = true },
            }
        });

        // SecFileName is shown first (Order 1) in the Identity group and is ReadOnly. Save never
        // passes it to saveConfig, so anything in that field does not reach the saved file through
        // this descriptor. TypeKey and Folder are both "DralanexAPI", while the model class is
        // SecFileDralanex, so the folder name comes from the literal and not from the class name.
        // User and password are both Secret and Required, but only the user field sets Kind =
        // Text.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "DralanexAPI", DisplayName = "Dralanex API", ModelType = typeof(SecFileDralanex), Folder = "DralanexAPI",
            Create = () => new SecFileDralanex(),
            Load = k => { var m = new SecFileDralanex(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileDralanex)obj; bool ok = m.saveConfig(k, m.DralanexEndpoint, m.UserId, m.UserPass); return (ok, ok ? "" : ckLocalizations.SecFiles_Err_SaveConfigFalse); },
            List = () => new SecFileDralanex().getList(),
            PathOf = k => SecFileFunctions.FilePath("DralanexAPI", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "SecFileName", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Name, "Txt.SecFiles_Lbl_Name"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Identity, "Txt.SecFiles_Grp_Identity"), Order = 1, ReadOnly = true, Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_FilledBySaveConfig, "Txt.SecFiles_Help_FilledBySaveConfig") },
                new SecFileFieldSpec { Property = "DralanexEndpoint", Label = "Endpoint", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 10, Required = true },
                new SecFileFieldSpec { Property = "UserId", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_User, "Txt.SecFiles_Lbl_User"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 10, Secret = true, Required = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "UserPass", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Password, "Txt.SecFiles_Lbl_Password"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 20, Secret = true, Required = true },
            }
        });

        // DisplayName is localized here through SecFileTxt.S, like the labels, unlike the fixed
        // English names of the entries above. ConectionString is the only field in this method
        // with Kind = Password, which it pairs with Secret = true. Other secret fields use Kind =
        // Text or leave Kind unset, so Secret and Kind are separate flags. The spellings
        // ConectionType and ConectionString must stay as written because they match the model
        // members that Save reads.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "Database", DisplayName = SecFileTxt.S(ckLocalizations.SecFiles_Type_Database, "Txt.SecFiles_Type_Database"), ModelType = typeof(SecFileDatabase), Folder = "Database",
            Create = () => new SecFileDatabase(),
            Load = k => { var m = new SecFileDatabase(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileDatabase)obj; bool ok = m.saveConfig(k, m.ConectionType, m.ConectionString); return (ok, ok ? "" : ckLocalizations.SecFiles_Err_SaveConfigFalse); },
            List = () => new SecFileDatabase().getList(),
            PathOf = k => SecFileFunctions.FilePath("Database", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "ConectionType", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_ConnectionType, "Txt.SecFiles_Lbl_ConnectionType"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 10, Required = true },
                new SecFileFieldSpec { Property = "ConectionString", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_ConnectionString, "Txt.SecFiles_Lbl_ConnectionString"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 20, Secret = true, Required = true, Kind = SecFileFieldKind.Password, Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_DbFullValue, "Txt.SecFiles_Help_DbFullValue") },
            }
        });

        // The connType Combo writes its Choices as value=text entries separated by '|'. The values
        // are 0, 2 and 5, shown as Integrated, NetworkCredentials and Online. Save passes six
        // values in the order connType, tokenEndpoint, defaultAADAppId, siteEndpoint, userId,
        // userPwd. This differs from the field Order, where siteEndpoint is 20 and tokenEndpoint
        // is 30, so reordering the form does not change what saveConfig receives. Only
        // siteEndpoint is Required; none of the credential fields is.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "Sharepoint", DisplayName = "SharePoint", ModelType = typeof(SecFileSharepoint), Folder = "Sharepoint",
            Create = () => new SecFileSharepoint(),
            Load = k => { var m = new SecFileSharepoint(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileSharepoint)obj; bool ok = m.saveConfig(k, m.connType, m.tokenEndpoint, m.defaultAADAppId, m.siteEndpoint, m.userId, m.userPwd); return (ok, ok ? "" : ckLocalizations.SecFiles_Err_SaveConfigFalse); },
            List = () => new SecFileSharepoint().getList(),
            PathOf = k => SecFileFunctions.FilePath("Sharepoint", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "connType", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_ConnectionType, "Txt.SecFiles_Lbl_ConnectionType"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 10, Kind = SecFileFieldKind.Combo, Choices = "0=0 - Integrated|2=2 - NetworkCredentials|5=5 - Online" },
                new SecFileFieldSpec { Property = "siteEndpoint", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Site, "Txt.SecFiles_Lbl_Site"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 20, Required = true },
                new SecFileFieldSpec { Property = "tokenEndpoint", Label = "Token endpoint", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 30 },
                new SecFileFieldSpec { Property = "defaultAADAppId", Label = "App ID (Azure AD)", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 10, Secret = true, Kind = SecFileFieldKind.Text, Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_AzureAppIdPublic, "Txt.SecFiles_Help_AzureAppIdPublic") },
                new SecFileFieldSpec { Property = "userId", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_User, "Txt.SecFiles_Lbl_User"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 20, Secret = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "userPwd", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Password, "Txt.SecFiles_Lbl_Password"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 30, Secret = true },
            }
        });

        // From this entry on, saveConfig takes a ref string. Save starts err as empty and returns
        // whatever message saveConfig leaves in it, instead of the generic localized failure text
        // used above. ok and err are returned unchanged, and nothing here ties one to the other,
        // so callers should test ok. secretKey is passed before endpoint, the reverse of the field
        // layout.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "OpenAI", DisplayName = "OpenAI", ModelType = typeof(SecFileOpenAi), Folder = "OpenAI",
            Create = () => new SecFileOpenAi(),
            Load = k => { var m = new SecFileOpenAi(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileOpenAi)obj; string err = ""; bool ok = m.saveConfig(k, m.secretKey, m.endpoint, ref err); return (ok, err); },
            List = () => new SecFileOpenAi().getList(),
            PathOf = k => SecFileFunctions.FilePath("OpenAI", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "endpoint", Label = "Endpoint", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 10, Required = true },
                new SecFileFieldSpec { Property = "secretKey", Label = "API key", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 10, Secret = true, Required = true },
            }
        });

        // The method Combo lists plain entries without the value=text form used by SharePoint. The
        // fields fall into three groups, Connection, Application and Credentials, and Order
        // restarts at 10 in each. Save passes seven model values after the key. clientSecret sits
        // between appId and redirectUri in the call, even though the form shows it under
        // Credentials, so follow saveConfig's argument order when adding a member.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "Azure", DisplayName = "Azure AD / Graph", ModelType = typeof(SecFileAzure), Folder = "Azure",
            Create = () => new SecFileAzure(),
            Load = k => { var m = new SecFileAzure(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileAzure)obj; string err = ""; bool ok = m.saveConfig(k, m.method, m.tenantId, m.appId, m.clientSecret, m.redirectUri, m.userID, m.userPass, ref err); return (ok, err); },
            List = () => new SecFileAzure().getList(),
            PathOf = k => SecFileFunctions.FilePath("Azure", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "method", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Method, "Txt.SecFiles_Lbl_Method"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 10, Kind = SecFileFieldKind.Combo, Choices = "AcquireTokenForClient|AcquireTokenByUsernamePassword|GetClientAppTokenUserInteractive" },
                new SecFileFieldSpec { Property = "tenantId", Label = "Tenant ID", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Application, "Txt.SecFiles_Grp_Application"), Order = 10, Secret = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "appId", Label = "App ID", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Application, "Txt.SecFiles_Grp_Application"), Order = 20, Secret = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "redirectUri", Label = "Redirect URI", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Application, "Txt.SecFiles_Grp_Application"), Order = 30, Secret = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "clientSecret", Label = "Client secret", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 10, Secret = true },
                new SecFileFieldSpec { Property = "userID", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_UserRopc, "Txt.SecFiles_Lbl_UserRopc"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 20, Secret = true, Kind = SecFileFieldKind.Text, Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_Ropc, "Txt.SecFiles_Help_Ropc") },
                new SecFileFieldSpec { Property = "userPass", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_PasswordRopc, "Txt.SecFiles_Lbl_PasswordRopc"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 30, Secret = true },
            }
        });

        // The headers field uses Kind = Headers and a ListAdapter. A single
        // SecFileApiHeadersAdapter is built here when the descriptor is registered and kept in the
        // spec, so everything that reads this spec shares it rather than getting one per model.
        // url is both Required and Secret, and json is Multiline text. Save passes url, headers,
        // json, while the form puts url and json under Connection and headers under Credentials.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "API", DisplayName = SecFileTxt.S(ckLocalizations.SecFiles_Type_GenericApi, "Txt.SecFiles_Type_GenericApi"), ModelType = typeof(SecFileAPI), Folder = "API",
            Create = () => new SecFileAPI(),
            Load = k => { var m = new SecFileAPI(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileAPI)obj; string err = ""; bool ok = m.saveConfig(k, m.url, m.headers, m.json, ref err); return (ok, err); },
            List = () => new SecFileAPI().getList(),
            PathOf = k => SecFileFunctions.FilePath("API", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "url", Label = "URL", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 10, Required = true, Secret = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "json", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_JsonBody, "Txt.SecFiles_Lbl_JsonBody"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 20, Secret = true, Multiline = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "headers", Label = "Headers", Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 10, Secret = true, Kind = SecFileFieldKind.Headers, ListAdapter = new SecFileApiHeadersAdapter(), Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_ApiHeaders, "Txt.SecFiles_Help_ApiHeaders") },
            }
        });

        // ServerType is a required Combo. In each entry, the part before '=' is SFTP, FTP or SCP,
        // and the part after names the protocol with its usual port. EnableSsl is a Checkbox and
        // CertificatePath is a plain field, both under Connection and neither Required. Of all the
        // fields here, only protocol, server and user are marked Required. Save passes ServerType,
        // ServerName, UserName, Password, EnableSsl, CertificatePath in saveConfig's parameter
        // order rather than the display Order.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "SFTP", DisplayName = "FTP / SFTP", ModelType = typeof(SecFileSftp), Folder = "SFTP",
            Create = () => new SecFileSftp(),
            Load = k => { var m = new SecFileSftp(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileSftp)obj; string err = ""; bool ok = m.saveConfig(k, m.ServerType, m.ServerName, m.UserName, m.Password, m.EnableSsl, m.CertificatePath, ref err); return (ok, err); },
            List = () => new SecFileSftp().getList(),
            PathOf = k => SecFileFunctions.FilePath("SFTP", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "ServerType", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Protocol, "Txt.SecFiles_Lbl_Protocol"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 10, Required = true, Kind = SecFileFieldKind.Combo, Choices = "SFTP=SFTP (SSH, puerto 22)|FTP=FTP (puerto 21)|SCP=SCP (SSH, puerto 22)", Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_SftpPort, "Txt.SecFiles_Help_SftpPort") },
                new SecFileFieldSpec { Property = "ServerName", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Server, "Txt.SecFiles_Lbl_Server"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 20, Required = true },
                new SecFileFieldSpec { Property = "EnableSsl", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_UseSsl, "Txt.SecFiles_Lbl_UseSsl"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 30, Kind = SecFileFieldKind.Checkbox, Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_SftpSsl, "Txt.SecFiles_Help_SftpSsl") },
                new SecFileFieldSpec { Property = "CertificatePath", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_CertificateKey, "Txt.SecFiles_Lbl_CertificateKey"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Connection, "Txt.SecFiles_Grp_Connection"), Order = 40, Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_SftpCertPath, "Txt.SecFiles_Help_SftpCertPath") },
                new SecFileFieldSpec { Property = "UserName", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_User, "Txt.SecFiles_Lbl_User"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 10, Secret = true, Required = true, Kind = SecFileFieldKind.Text },
                new SecFileFieldSpec { Property = "Password", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Password, "Txt.SecFiles_Lbl_Password"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Credentials, "Txt.SecFiles_Grp_Credentials"), Order = 20, Secret = true },
            }
        });

        // This is the last entry, a generic secret made of a Secret Value and a Description, both
        // Required and grouped under Value with Orders 10 and 20. Description is Multiline and is
        // the only field of this type not flagged Secret. Save follows the ref err pattern of the
        // later types and passes Value and then Description.
        SecFileCatalog.Register(new SecFileTypeDescriptor
        {
            TypeKey = "Internal", DisplayName = SecFileTxt.S(ckLocalizations.SecFiles_Type_GenericSecret, "Txt.SecFiles_Type_GenericSecret"), ModelType = typeof(SecFileInternal), Folder = "Internal",
            Create = () => new SecFileInternal(),
            Load = k => { var m = new SecFileInternal(); return m.getObject(k, true) ? m : null; },
            Save = (obj, k) => { var m = (SecFileInternal)obj; string err = ""; bool ok = m.saveConfig(k, m.Value, m.Description, ref err); return (ok, err); },
            List = () => new SecFileInternal().getList(),
            PathOf = k => SecFileFunctions.FilePath("Internal", k),
            Fields = new[]
            {
                new SecFileFieldSpec { Property = "Value", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_Secret, "Txt.SecFiles_Lbl_Secret"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Value, "Txt.SecFiles_Grp_Value"), Order = 10, Secret = true, Required = true, Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_InternalValue, "Txt.SecFiles_Help_InternalValue") },
                new SecFileFieldSpec { Property = "Description", Label = SecFileTxt.S(ckLocalizations.SecFiles_Lbl_WhatFor, "Txt.SecFiles_Lbl_WhatFor"), Group = SecFileTxt.S(ckLocalizations.SecFiles_Grp_Value, "Txt.SecFiles_Grp_Value"), Order = 20, Required = true, Multiline = true, Help = SecFileTxt.S(ckLocalizations.SecFiles_Help_InternalDescription, "Txt.SecFiles_Help_InternalDescription") },
            }
        });
    }
}
