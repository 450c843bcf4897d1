/*
 * Wraps the generated Firefly endpoint client so callers get KWS response objects and simple
 * true/false/list results instead of service beans. The login methods go through DoLogin, which
 * keeps the returned session id in SessionId. Later calls put that id into their requests, so a
 * login has to succeed before they can work. Every service call runs inside Call, which turns the
 * returned error code, or any thrown exception, into one WebProxyErrorCode and returns the bean
 * only on NoError. The private blob helpers carry files between disk and the service, and each
 * public Read/Update/Create/Delete/Rename method is one of those helpers bound to a blob kind.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.ServiceModel;
using KWSClasses;
using WebServiceProxy.FFProxy;

namespace WebServiceProxy
{
    /// <summary>
    /// IWebServiceApi over the generated FireflyEndpointClient. A successful login keeps the
    /// session id that every later call sends. The user's files travel as client blobs: each is
    /// saved under an owner (the user, or the site for toolbar sets), a kind and a name, and the
    /// service counts its versions; saving no data deletes one.
    /// </summary>
    public class WebServiceApi : IWebServiceApi
    {
        /// <summary>The appSettings key that holds the service's address.</summary>
        public const string AddressSetting = "FireflyEndpointAddress";
        /// <summary>
        /// Used when the appSettings has no FireflyEndpointAddress entry at all.
        /// </summary>
        public const string DefaultAddress = "http://localhost:8731/FireflyEndpoint";

        /// <summary>
        /// The blob kinds. For the kinds that hold a single blob per owner, the same string also
        /// serves as the blob's name.
        /// </summary>
        private const string PREFERENCES = "Preferences";
        private const string PAGE_INFO = "PageInfo";
        private const string LOCAL_PAGE_INFO = "LocalPageInfo";
        private const string OCR_CORRECTIONS = "OCRCorrections";
        private const string PRONUNCIATIONS = "Pronunciations";
        private const string WORD_LIST = "WordList";
        private const string TOOLBAR_SET = "ToolbarSet";
        private const string MOD_UI_TOOLBAR_SET = "ModUIToolbarSet";

        /// <summary>
        /// Created by the constructor and set to null by Dispose. After that, a call's lambda
        /// throws on the null reference inside Call, so the call just fails as UnexpectedException.
        /// </summary>
        private FireflyEndpointClient _client;

        /// <summary>Uses the address in the appSettings, or the default one.</summary>
        public WebServiceApi()
            : this(ConfigurationManager.AppSettings[AddressSetting] ?? DefaultAddress)
        {
        }

        public WebServiceApi(string address)
        {
            // Both quotas are raised to 64 * 1024 * 1024 = 67,108,864 bytes. Blob data travels as
            // byte arrays inside the message, so both the message size and the reader's array
            // length must allow it.
            var binding = new BasicHttpBinding { MaxReceivedMessageSize = 64 * 1024 * 1024 };
            binding.ReaderQuotas.MaxArrayLength = 64 * 1024 * 1024;
            _client = new FireflyEndpointClient(binding, new EndpointAddress(address));
        }

        /// <summary>
        /// Set only by a successful login, and cleared by Logout or when Call sees
        /// SessionHasExpired. While it is null, requests are sent with a null session id.
        /// </summary>
        public string SessionId { get; private set; }
        /// <summary>
        /// UserAgent and the two version numbers are read when each login request is built, so set
        /// them before calling a login method.
        /// </summary>
        public string UserAgent { get; set; }
        public int MajorVersionNumber { get; set; }
        public int MinorVersionNumber { get; set; }

        public void Dispose()
        {
            if (_client == null)
                return;
            try
            {
                // A faulted channel is aborted rather than closed. If Close throws a
                // CommunicationException, the catch aborts instead.
                if (_client.State == CommunicationState.Faulted)
                    _client.Abort();
                else
                    _client.Close();
            }
            catch (CommunicationException)
            {
                _client.Abort();
            }
            // With the field null, a second Dispose returns at once.
            _client = null;
        }

        #region Session

        public KWSLoginResponse Login(string i_User, string i_Password, KWSLoginRequestLicenseType i_LT)
        {
            return DoLogin(() => _client.Login(new loginRequestBean { userName = i_User, password = i_Password, licenseType = (int)i_LT, userAgent = UserAgent, clientVersion = ClientVersion }));
        }

        public KWSLoginResponse LoginSSO(KWSLoginRequestLicenseType i_LT)
        {
            return DoLogin(() => _client.LoginSSO(new loginSSORequestBean { licenseType = (int)i_LT, userAgent = UserAgent, clientVersion = ClientVersion }));
        }

        public KWSLoginResponse LoginDesktopSSOUser(KWSLoginRequestLicenseType i_LT, int ssoTypeId, string tenantId, string ssoToken)
        {
            // Without an id token, the request carries null for it.
            return LoginDesktopSSOUser(i_LT, ssoTypeId, tenantId, ssoToken, null);
        }

        public KWSLoginResponse LoginDesktopSSOUser(KWSLoginRequestLicenseType i_LT, int ssoTypeId, string tenantId, string ssoToken, string idToken)
        {
            return DoLogin(() => _client.LoginDesktopSSOUser(DesktopSSORequest(i_LT, ssoTypeId, tenantId, ssoToken, idToken)));
        }

        public KWSLoginResponse LoginDesktopSSOUserFromAuthToken(KWSLoginRequestLicenseType i_LT, int ssoTypeId, string ssoToken)
        {
            return LoginDesktopSSOUserFromAuthToken(i_LT, ssoTypeId, ssoToken, null);
        }

        public KWSLoginResponse LoginDesktopSSOUserFromAuthToken(KWSLoginRequestLicenseType i_LT, int ssoTypeId, string ssoToken, string idToken)
        {
            // This login form has no tenant, so the request's tenantId is null.
            return DoLogin(() => _client.LoginDesktopSSOUserFromAuthToken(DesktopSSORequest(i_LT, ssoTypeId, null, ssoToken, idToken)));
        }

        public KWSKeepAliveResponse KeepSessionAlive()
        {
            var response = new KWSKeepAliveResponse();
            // Only the error code and message are kept. A SessionHasExpired answer here also
            // clears SessionId.
            Call(() => _client.KeepSessionAlive(Session()), response);
            return response;
        }

        /// <summary>The session ends here whatever the service answers.</summary>
        public KWSLogoutResponse Logout()
        {
            var response = new KWSLogoutResponse();
            // Session() is built inside the lambda while SessionId still holds the id, so the
            // logout request carries it. The id is cleared on the next line whatever the outcome.
            Call(() => _client.Logout(Session()), response);
            SessionId = null;
            return response;
        }

        /// <summary>
        /// For example, major 3 and minor 12 give "3.12".
        /// </summary>
        private string ClientVersion => string.Format("{0}.{1}", MajorVersionNumber, MinorVersionNumber);

        private loginDesktopSSORequestBean DesktopSSORequest(KWSLoginRequestLicenseType licenseType, int ssoTypeId, string tenantId, string ssoToken, string idToken)
        {
            return new loginDesktopSSORequestBean { licenseType = (int)licenseType, ssoTypeId = ssoTypeId, tenantId = tenantId, ssoToken = ssoToken, idToken = idToken, userAgent = UserAgent, clientVersion = ClientVersion };
        }

        private KWSLoginResponse DoLogin(Func<loginResponseBean> login)
        {
            var response = new KWSLoginResponse();
            // Call returns a bean only on NoError, and a null bean maps to UnexpectedException, so
            // bean is non-null whenever response.Success is true.
            loginResponseBean bean = Call(login, response);
            if (response.Success)
            {
                SessionId = bean.sessionId;
                response.SessionId = bean.sessionId;
                response.UserId = bean.userId;
                response.DisplayName = bean.displayName;
            }
            return response;
        }

        /// <summary>
        /// Built fresh on each call, so it always reads the current SessionId.
        /// </summary>
        private requestBean Session() => new requestBean { sessionId = SessionId };

        /// <summary>
        /// Makes the call and maps its outcome: the service's error code, or UnexpectedException
        /// when the call itself fails in any way. An expired session is forgotten.
        /// </summary>
        private T Call<T>(Func<T> call, KWSResponse response = null) where T : responseBean
        {
            T result = null;
            WebProxyErrorCode error;
            string message;
            try
            {
                result = call();
                // A null result, or an errorCode the enum doesn't define, becomes
                // UnexpectedException. Otherwise the service's own code is used as it stands.
                error = result == null ? WebProxyErrorCode.UnexpectedException
                    : Enum.IsDefined(typeof(WebProxyErrorCode), result.errorCode) ? (WebProxyErrorCode)result.errorCode : WebProxyErrorCode.UnexpectedException;
                message = result?.errorMessage;
            }
            catch (Exception e)
            {
                error = WebProxyErrorCode.UnexpectedException;
                // Any exception from the call, whether transport, fault or null client, lands here
                // with its message kept.
                message = e.Message;
            }
            // Forgetting an expired session makes later calls send a null id.
            if (error == WebProxyErrorCode.SessionHasExpired)
                SessionId = null;
            if (response != null)
            {
                response.ErrorCode = error;
                response.ErrorMessage = message;
            }
            // Callers without a response object read success as a non-null result.
            return error == WebProxyErrorCode.NoError ? result : null;
        }

        #endregion

        #region Data points

        public bool LogDataPoints(List<List<string>> i_DPs)
        {
            // Each data point becomes one string array. No response object is passed, so any error
            // only shows as false.
            return Call(() => _client.LogDataPoints(new logDataPointRequestBean { sessionId = SessionId, dataPoints = i_DPs.Select(dp => dp.ToArray()).ToArray() })) != null;
        }

        public bool LogDataPoints(KWSDataPoint[] i_DPs)
        {
            // The name goes first. For example, Name "x" with Values ["a","b"] is sent as
            // ["x","a","b"].
            return LogDataPoints(i_DPs.Select(dp => new[] { dp.Name }.Concat(dp.Values).ToList()).ToList());
        }

        public bool LogClientUpdateDataPoint(KWSClientUpdateDataPoint[] dataPoints)
        {
            // The fields of each update are sent in this fixed order: product, edition, from
            // version, to version, outcome.
            var updates = dataPoints.Select(u => new[] { u.Product, u.Edition, u.FromVersion, u.ToVersion, u.Outcome }).ToArray();
            return Call(() => _client.LogClientUpdates(new logClientUpdateRequestBean { sessionId = SessionId, updates = updates })) != null;
        }

        #endregion

        #region Client blobs

        private bool SaveBlob(string ownerId, string blobType, string name, byte[] data)
        {
            // Passing null data deletes the blob, which the Delete and Rename methods rely on.
            return Call(() => _client.SaveClientBlob(new saveClientBlobRequestBean { sessionId = SessionId, ownerId = ownerId, blobType = blobType, name = name, data = data })) != null;
        }

        /// <summary>Saves the file under the name given, or else its name without extension.</summary>
        private bool SaveFile(string ownerId, string blobType, string fileName, string name = null)
        {
            // A missing file gives false without calling the service. Without a name,
            // "C:\lists\Fruits.txt" is saved as "Fruits". The file is read before SaveBlob runs,
            // so a read error is thrown to the caller, not mapped by Call.
            return File.Exists(fileName) && SaveBlob(ownerId, blobType, name ?? Path.GetFileNameWithoutExtension(fileName), File.ReadAllBytes(fileName));
        }

        /// <summary>The blob's data, or null when there is none.</summary>
        private byte[] FindBlob(string ownerId, string blobType, string name)
        {
            findClientBlobResponseBean blob = Call(() => _client.FindClientBlob(new findClientBlobRequestBean { sessionId = SessionId, ownerId = ownerId, blobType = blobType, name = name }));
            // A found blob with null data becomes an empty array, so an empty blob stays distinct
            // from a missing one (null).
            return blob != null && blob.found ? blob.data ?? new byte[0] : null;
        }

        /// <summary>Writes the blob into the file; false when there is none.</summary>
        private bool ReadBlob(string ownerId, string blobType, string name, string fileName)
        {
            byte[] data = FindBlob(ownerId, blobType, name);
            if (data == null)
                return false;
            // An existing file is overwritten.
            File.WriteAllBytes(fileName, data);
            return true;
        }

        private findClientDataResponseBean FindBlobs(string ownerId, string blobType, string name = null)
        {
            return Call(() => _client.FindClientData(new findClientDataRequestBean { sessionId = SessionId, ownerId = ownerId, blobType = blobType, name = name }));
        }

        private List<string> ListBlobs(string ownerId, string blobType)
        {
            // A failed call and an owner with no blobs both give an empty list.
            return FindBlobs(ownerId, blobType)?.names?.ToList() ?? new List<string>();
        }

        /// <summary>The blob's version, or -1 when there is none.</summary>
        private int BlobVersion(string ownerId, string blobType, string name)
        {
            findClientDataResponseBean found = FindBlobs(ownerId, blobType, name);
            // Only the first entry of versions is read. Both failure and not-found give -1.
            return found?.versions != null && found.versions.Length > 0 ? found.versions[0] : -1;
        }

        private bool RenameBlob(string ownerId, string blobType, string oldName, string newName)
        {
            byte[] data = FindBlob(ownerId, blobType, oldName);
            // The steps are read the old blob, save it under the new name, then delete the old
            // one, and each runs only if the one before succeeded. If the delete fails, the data
            // stays under both names and the result is false.
            return data != null && SaveBlob(ownerId, blobType, newName, data) && SaveBlob(ownerId, blobType, oldName, null);
        }

        /// <summary>
        /// PreferencesFileName is the local path read from or written to. The blob name is always
        /// the kind itself, so each user has one preferences blob.
        /// </summary>
        public bool ReadPreferences(string UserID, string PreferencesFileName) => ReadBlob(UserID, PREFERENCES, PREFERENCES, PreferencesFileName);
        public int ReadPreferencesVersionNumber(string UserID) => BlobVersion(UserID, PREFERENCES, PREFERENCES);
        public bool UpdatePreferences(string UserID, string PreferencesFileName) => SaveFile(UserID, PREFERENCES, PreferencesFileName, PREFERENCES);

        public bool ReadPageInfo(string UserID, string PreferencesFileName) => ReadBlob(UserID, PAGE_INFO, PAGE_INFO, PreferencesFileName);
        public int ReadPageInfoVersionNumber(string UserID) => BlobVersion(UserID, PAGE_INFO, PAGE_INFO);
        public bool UpdatePageInfo(string UserID, string PreferencesFileName) => SaveFile(UserID, PAGE_INFO, PreferencesFileName, PAGE_INFO);

        public bool ReadLocalPageInfo(string UserID, string PreferencesFileName) => ReadBlob(UserID, LOCAL_PAGE_INFO, LOCAL_PAGE_INFO, PreferencesFileName);
        public int ReadLocalPageInfoVersionNumber(string UserID) => BlobVersion(UserID, LOCAL_PAGE_INFO, LOCAL_PAGE_INFO);
        public bool UpdateLocalPageInfo(string UserId, string PreferencesFileName) => SaveFile(UserId, LOCAL_PAGE_INFO, PreferencesFileName, LOCAL_PAGE_INFO);

        public bool ReadOCRCorrections(string UserID, string OCRCorrectionsFileName) => ReadBlob(UserID, OCR_CORRECTIONS, OCR_CORRECTIONS, OCRCorrectionsFileName);
        public int ReadOCRCorrectionsVersionNumber(string UserID) => BlobVersion(UserID, OCR_CORRECTIONS, OCR_CORRECTIONS);
        public bool UpdateOCRCorrections(string UserID, string OCRCorrectionsFileName) => SaveFile(UserID, OCR_CORRECTIONS, OCRCorrectionsFileName, OCR_CORRECTIONS);

        /// <summary>Pronunciations are kept per voice engine, named by the file.</summary>
        public bool UpdatePronunciations(string UserID, string PronunciationsFileName) => SaveFile(UserID, PRONUNCIATIONS, PronunciationsFileName);
        /// <summary>
        /// Saving names the blob after the file without its extension, while reading looks it up by
        /// VoiceEngineName. The file's name therefore has to match the engine's name for a later
        /// read to find it.
        /// </summary>
        public bool ReadPronunciations(string UserID, string VoiceEngineName, string VoiceEngineFileName) => ReadBlob(UserID, PRONUNCIATIONS, VoiceEngineName, VoiceEngineFileName);
        public List<string> ReadVoiceEngines(string UserID) => ListBlobs(UserID, PRONUNCIATIONS);
        public int ReadVoiceEngineVersionNumber(string UserID, string VoiceEngineName) => BlobVersion(UserID, PRONUNCIATIONS, VoiceEngineName);

        /// <summary>
        /// Create and Update are the same save, because saving under an existing name replaces that
        /// blob.
        /// </summary>
        public bool CreateWordList(string UserID, string WordListFileName) => SaveFile(UserID, WORD_LIST, WordListFileName);
        public bool UpdateWordList(string UserID, string WordListFileName) => SaveFile(UserID, WORD_LIST, WordListFileName);
        public bool ReadWordList(string UserID, string WordList, string WordListFileName) => ReadBlob(UserID, WORD_LIST, WordList, WordListFileName);
        public List<string> ReadWordLists(string UserID) => ListBlobs(UserID, WORD_LIST);
        public int ReadWordListVersionNumber(string UserID, string WordList) => BlobVersion(UserID, WORD_LIST, WordList);
        /// <summary>
        /// Saving null data is how a blob is deleted.
        /// </summary>
        public bool DeleteWordList(string UserID, string WordListName) => SaveBlob(UserID, WORD_LIST, WordListName, null);
        public bool RenameWordList(string UserID, string OldWordListName, string NewWordListName) => RenameBlob(UserID, WORD_LIST, OldWordListName, NewWordListName);

        /// <summary>Toolbar sets belong to the site rather than to a user.</summary>
        public bool CreateToolbarSet(string SiteID, string ToolbarSetName, string ToolbarSetFileName) => SaveFile(SiteID, TOOLBAR_SET, ToolbarSetFileName, ToolbarSetName);
        /// <summary>
        /// SiteID is used as the owner, so every user of the site shares these toolbar sets.
        /// </summary>
        public bool ReadToolbarSet(string SiteID, string ToolbarSetName, string ToolbarSetFileName) => ReadBlob(SiteID, TOOLBAR_SET, ToolbarSetName, ToolbarSetFileName);
        public List<string> ReadToolbarSets(string SiteID) => ListBlobs(SiteID, TOOLBAR_SET);
        public bool DeleteToolbarSet(string SiteID, string ToolbarSetName) => SaveBlob(SiteID, TOOLBAR_SET, ToolbarSetName, null);

        /// <summary>
        /// Unlike toolbar sets, these belong to the user, and their blob name comes from the file
        /// name without its extension.
        /// </summary>
        public bool CreateModUIToolbarSet(string i_UserID, string i_ModUIToolbarSetFileName) => SaveFile(i_UserID, MOD_UI_TOOLBAR_SET, i_ModUIToolbarSetFileName);
        public bool UpdateModUIToolbarSet(string i_UserID, string i_ModUIToolbarSetFileName) => SaveFile(i_UserID, MOD_UI_TOOLBAR_SET, i_ModUIToolbarSetFileName);
        public bool ReadModUIToolbarSet(string i_UserID, string i_ModUIToolbarSet, string i_ModUIToolbarSetFileName) => ReadBlob(i_UserID, MOD_UI_TOOLBAR_SET, i_ModUIToolbarSet, i_ModUIToolbarSetFileName);
        public List<string> ReadModUIToolbarSets(string i_UserID) => ListBlobs(i_UserID, MOD_UI_TOOLBAR_SET);
        public int ReadModUIToolbarSetVersionNumber(string i_UserID, string i_ModUIToolbarSet) => BlobVersion(i_UserID, MOD_UI_TOOLBAR_SET, i_ModUIToolbarSet);
        public bool DeleteModUIToolbarSet(string i_UserID, string i_ModUIToolbarSetName) => SaveBlob(i_UserID, MOD_UI_TOOLBAR_SET, i_ModUIToolbarSetName, null);
        /// <summary>
        /// Works like RenameWordList, including leaving both names in place when the final delete
        /// fails.
        /// </summary>
        public bool RenameModUIToolbarSet(string i_UserID, string i_OldModUIToolbarSetName, string i_NewModUIToolbarSetName) => RenameBlob(i_UserID, MOD_UI_TOOLBAR_SET, i_OldModUIToolbarSetName, i_NewModUIToolbarSetName);

        #endregion
    }
}
