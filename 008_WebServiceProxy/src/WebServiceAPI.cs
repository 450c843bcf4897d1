/*
 * Declares the error codes and the client contract for a remote service session. Implementations
 * of IWebServiceApi sign in through several login variants, expose the resulting SessionId, keep
 * the session alive and log out. The same contract moves per-user and per-site items (word lists,
 * toolbar sets, preferences, page info, pronunciations, OCR corrections) between the service and
 * local files. Each item kind has separate calls to list, read, update and fetch a version number.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.Security.Cryptography;

using KWSClasses;
using WebServiceProxy.FFProxy;

namespace WebServiceProxy
{
    /// <summary>
    /// Values are explicit and not contiguous (0, 1, 200, 203, 206). Casting any other int still
    /// compiles and yields an unnamed value, so a switch over these codes needs a default branch.
    /// </summary>
    public enum WebProxyErrorCode
    {
        NoError = 0,
        UnexpectedException = 1,
        InvalidUserOrPassword = 200,
        InvalidLicenseType = 203,
        SessionHasExpired = 206
    }

    /// <summary>
    /// Because the contract extends IDisposable, callers should release an instance with Dispose or
    /// a using block.
    /// </summary>
    public interface IWebServiceApi : IDisposable
    {
        /// <summary>
        /// There is only a getter, so callers cannot assign the session id through this contract.
        /// </summary>
        string SessionId { get; }

        string UserAgent { get; set; }

        int MajorVersionNumber { get; set; }

        int MinorVersionNumber { get; set; }

        bool CreateToolbarSet(string SiteID, string ToolbarSetName, string ToolbarSetFileName);

        bool CreateWordList(string UserID, string WordListFileName);

        bool DeleteToolbarSet(string SiteID, string ToolbarSetName);

        bool DeleteWordList(string UserID, string WordListName);

        KWSKeepAliveResponse KeepSessionAlive();

        /// <summary>
        /// These two overloads take the same data points in two shapes: nested string lists or a
        /// typed KWSDataPoint array.
        /// </summary>
        bool LogDataPoints(List<List<string>> i_DPs);
        bool LogDataPoints(KWSDataPoint[] i_DPs);

        /// <summary>
        /// The shorter overload of each pair omits the idToken argument. The FromAuthToken variants
        /// also take no tenantId.
        /// </summary>
        KWSLoginResponse LoginDesktopSSOUser(KWSLoginRequestLicenseType i_LT, int ssoTypeId, string tenantId, string ssoToken);
        KWSLoginResponse LoginDesktopSSOUser(KWSLoginRequestLicenseType i_LT, int ssoTypeId, string tenantId, string ssoToken, string idToken);
        KWSLoginResponse LoginDesktopSSOUserFromAuthToken(KWSLoginRequestLicenseType i_LT, int ssoTypeId, string ssoToken);
        KWSLoginResponse LoginDesktopSSOUserFromAuthToken(KWSLoginRequestLicenseType i_LT, int ssoTypeId, string ssoToken, string idToken);

        bool LogClientUpdateDataPoint(KWSClientUpdateDataPoint[] dataPoints);

        /// <summary>
        /// Takes only a license type and no user credentials, unlike Login.
        /// </summary>
        KWSLoginResponse LoginSSO(KWSLoginRequestLicenseType i_LT);

        KWSLoginResponse Login(string i_User, string i_Password, KWSLoginRequestLicenseType i_LT);

        KWSLogoutResponse Logout();

        bool ReadOCRCorrections(string UserID, string OCRCorrectionsFileName);

        /// <summary>
        /// Each Read...VersionNumber call returns an int, separate from the matching Read call that
        /// takes a file name and returns bool.
        /// </summary>
        int ReadOCRCorrectionsVersionNumber(string UserID);

        bool ReadPageInfo(string UserID, string PreferencesFileName);

        bool ReadLocalPageInfo(string UserID, string PreferencesFileName);

        int ReadPageInfoVersionNumber(string UserID);

        int ReadLocalPageInfoVersionNumber(string UserID);

        bool ReadPreferences(string UserID, string PreferencesFileName);

        int ReadPreferencesVersionNumber(string UserID);

        bool ReadPronunciations(string UserID, string VoiceEngineName, string VoiceEngineFileName);

        bool ReadToolbarSet(string SiteID, string ToolbarSetName, string ToolbarSetFileName);

        List<string> ReadToolbarSets(string SiteID);

        List<string> ReadVoiceEngines(string UserID);

        int ReadVoiceEngineVersionNumber(string UserID, string VoiceEngineName);

        bool ReadWordList(string UserID, string WordList, string WordListFileName);

        List<string> ReadWordLists(string UserID);

        int ReadWordListVersionNumber(string UserID, string WordList);

        /// <summary>
        /// Renaming takes both the old and the new name. Every other word-list call identifies a
        /// list by one name or by a file name.
        /// </summary>
        bool RenameWordList(string UserID, string OldWordListName, string NewWordListName);

        bool UpdateOCRCorrections(string UserID, string OCRCorrectionsFileName);

        bool UpdatePageInfo(string UserID, string PreferencesFileName);

        bool UpdateLocalPageInfo(string UserId, string PreferencesFileName);

        bool UpdatePreferences(string UserID, string PreferencesFileName);

        bool UpdatePronunciations(string UserID, string PronunciationsFileName);

        bool UpdateWordList(string UserID, string WordListFileName);

        /// <summary>
        /// The ModUI toolbar-set calls repeat the word-list set of operations (create, delete,
        /// list, version, read, rename, update). They are keyed by user id rather than site id.
        /// </summary>
        bool CreateModUIToolbarSet(string i_UserID, string i_ModUIToolbarSetFileName);

        bool DeleteModUIToolbarSet(string i_UserID, string i_ModUIToolbarSetName);

        List<string> ReadModUIToolbarSets(string i_UserID);

        int ReadModUIToolbarSetVersionNumber(string i_UserID, string i_ModUIToolbarSet);

        bool ReadModUIToolbarSet(string i_UserID, string i_ModUIToolbarSet, string i_ModUIToolbarSetFileName);

        bool RenameModUIToolbarSet(string i_UserID, string i_OldModUIToolbarSetName, string i_NewModUIToolbarSetName);

        bool UpdateModUIToolbarSet(string i_UserID, string i_ModUIToolbarSetFileName);
    }
}
