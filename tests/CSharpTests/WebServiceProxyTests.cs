/*
 * Runs the web service proxy against a real backend process. An xUnit class fixture starts the
 * backend once for the test class with three accounts and stops it afterwards, and each test
 * builds a fresh WebServiceApi. The tests follow a session through login, keep-alive, file uploads
 * and downloads, and logout. They also check how login failures map to WebProxyErrorCode values,
 * that session calls fail before login and after logout, and that version numbers, renames and
 * deletes show in later reads.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Threading;
using KWSClasses;
using WebServiceProxy;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The backend stand-in, running for the tests with three users on a port of their own (its
    /// config is a copy of the tests' App.config).
    /// </summary>
    public sealed class FireflyBackendProcess : IDisposable
    {
        /// <summary>
        /// Owned by the fixture: the tests never stop the process, and Dispose kills it.
        /// </summary>
        readonly Process _backend;

        public FireflyBackendProcess()
        {
            // Each argument gives one account as name:password, and the second has one extra
            // field. Standard output is redirected so the constructor can read from it.
            _backend = Process.Start(new ProcessStartInfo("mono", "FireflyBackend.exe ann:pw bob:pw:1 cy:pw")
            {
                WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            });
            // Blocks until the backend prints its first line, so no test sends a request before
            // then. The line's text is not checked.
            _backend.StandardOutput.ReadLine();
        }

        public void Dispose()
        {
            _backend.Kill();
            // Waits at most 5000 ms for the killed process to exit, and does not check the result.
            _backend.WaitForExit(5000);
        }
    }

    /// <summary>
    /// xUnit builds one FireflyBackendProcess for every test in this class and disposes it after
    /// the last one, so all tests share the same backend state.
    /// </summary>
    public class WebServiceProxyTests : IClassFixture<FireflyBackendProcess>
    {
        // The address of the tests' own backend, from the FireflyEndpointAddress setting both read.
        static WebServiceApi Api() => new WebServiceApi() { UserAgent = "tests", MajorVersionNumber = 20, MinorVersionNumber = 19 };

        [Fact]
        public void UserFilesTravelThroughASession()
        {
            using (var folder = new TestFolder())
            using (WebServiceApi api = Api())
            {
                KWSLoginResponse login = api.Login("ann", "pw", KWSLoginRequestLicenseType.StandAlone);
                Assert.True(login.Success, login.ErrorMessage);
                // A successful login stores the returned session id on the api object, which the
                // later session calls rely on.
                Assert.Equal(login.SessionId, api.SessionId);
                Assert.True(api.KeepSessionAlive().Success);

                // The file is written first, and its name without the extension becomes the list
                // name, as the later read of Birds shows.
                Assert.True(api.CreateWordList("ann", folder.File("Birds.kwl", "owl; a bird")));
                // folder.File with no text only names the destination, which ReadWordList is
                // expected to fill with the stored text.
                Assert.True(api.ReadWordList("ann", "Birds", folder.File("copy.kwl")));
                Assert.Equal("owl; a bird", File.ReadAllText(folder.File("copy.kwl")));
                Assert.Contains("Birds", api.ReadWordLists("ann"));
                Assert.True(api.LogDataPoints(new[] { new KWSDataPoint { Name = "WordListSaved", Values = { "Birds" } } }));
                Assert.True(api.LogClientUpdateDataPoint(new[] { new KWSClientUpdateDataPoint { Product = "K3000", ToVersion = "20.19", Outcome = "Complete" } }));

                Assert.True(api.Logout().Success);
                // Logout is expected to clear the stored session id.
                Assert.Null(api.SessionId);
            }
        }

        [Fact]
        public void LoginErrorsMapToTheServiceCodes()
        {
            using (WebServiceApi api = Api())
            {
                // A wrong password and an unknown user give the same code.
                Assert.Equal(WebProxyErrorCode.InvalidUserOrPassword, api.Login("ann", "bad", KWSLoginRequestLicenseType.StandAlone).ErrorCode);
                Assert.Equal(WebProxyErrorCode.InvalidUserOrPassword, api.Login("nobody", "pw", KWSLoginRequestLicenseType.StandAlone).ErrorCode);
                // The second account is refused a StandAlone license but accepted with Network.
                Assert.Equal(WebProxyErrorCode.InvalidLicenseType, api.Login("bob", "pw", KWSLoginRequestLicenseType.StandAlone).ErrorCode);
                // Failed logins leave SessionId unset.
                Assert.Null(api.SessionId);
                Assert.True(api.Login("bob", "pw", KWSLoginRequestLicenseType.Network).Success);
            }
            // Nothing is expected to answer on port 1 of localhost, and the connection failure is
            // expected back as an error code, not as a thrown exception.
            using (var unreachable = new WebServiceApi("http://localhost:1/FireflyEndpoint"))
                Assert.Equal(WebProxyErrorCode.UnexpectedException, unreachable.Login("ann", "pw", KWSLoginRequestLicenseType.StandAlone).ErrorCode);
        }

        [Fact]
        public void SessionCallsNeedALiveSession()
        {
            using (WebServiceApi api = Api())
            {
                // Before any login, keep-alive reports SessionHasExpired and the bool-returning
                // upload gives false. The test assembly is used only as an existing file to send.
                Assert.Equal(WebProxyErrorCode.SessionHasExpired, api.KeepSessionAlive().ErrorCode);
                Assert.False(api.UpdatePreferences("ann", typeof(WebServiceProxyTests).Assembly.Location));
                api.Login("ann", "pw", KWSLoginRequestLicenseType.StandAlone);
                api.Logout();
                // A second Logout after the session has ended also reports SessionHasExpired.
                Assert.Equal(WebProxyErrorCode.SessionHasExpired, api.Logout().ErrorCode);
            }
        }

        [Fact]
        public void VersionsRenamesAndDeletesFollowTheBlobs()
        {
            using (var folder = new TestFolder())
            using (WebServiceApi api = Api())
            {
                // Uses the third account, which no other test touches, so the version counts below
                // start from nothing on the shared backend.
                api.Login("cy", "pw", KWSLoginRequestLicenseType.StandAlone);
                string prefs = folder.File("prefs.ini", "[A]");
                // -1 means nothing is stored yet, and two uploads of the same file give version 2.
                Assert.Equal(-1, api.ReadPreferencesVersionNumber("cy"));
                Assert.False(api.ReadPreferences("cy", folder.File("none.ini")));
                Assert.True(api.UpdatePreferences("cy", prefs));
                Assert.True(api.UpdatePreferences("cy", prefs));
                Assert.Equal(2, api.ReadPreferencesVersionNumber("cy"));

                Assert.True(api.UpdatePronunciations("cy", folder.File("Heather.pron", "tomato=tomahto")));
                // The pronunciation file's name without its extension is expected to be listed as
                // the voice engine.
                Assert.Equal(new[] { "Heather" }, api.ReadVoiceEngines("cy"));
                Assert.True(api.ReadPronunciations("cy", "Heather", folder.File("p.txt")));

                Assert.True(api.CreateModUIToolbarSet("cy", folder.File("Mine.tbs", "x")));
                Assert.True(api.RenameModUIToolbarSet("cy", "Mine", "Ours"));
                Assert.Equal(new[] { "Ours" }, api.ReadModUIToolbarSets("cy"));
                // The old name no longer exists after the rename, so a second rename from it
                // fails.
                Assert.False(api.RenameModUIToolbarSet("cy", "Mine", "Again"));
                Assert.True(api.DeleteModUIToolbarSet("cy", "Ours"));
                Assert.Empty(api.ReadModUIToolbarSets("cy"));

                // Toolbar sets are stored under the first argument, so this one appears under
                // site1 and not under the user.
                Assert.True(api.CreateToolbarSet("site1", "Reading", prefs));
                Assert.Equal(new[] { "Reading" }, api.ReadToolbarSets("site1"));
                Assert.Empty(api.ReadToolbarSets("cy"));
                // Uploading a file that was never written gives false rather than an exception.
                Assert.False(api.CreateWordList("cy", folder.File("missing.kwl")));
            }
        }
    }
}
