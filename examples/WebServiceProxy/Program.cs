/*
 * Writes a small word list file to a temp folder, then calls the API in session order inside one
 * using block, so it is disposed at the end. The login's UserId feeds every word-list call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using KWSClasses;
using WebServiceProxy;

// Against the running backend stand-in: logs in, keeps the session alive, uploads a word list and
// reads it back into another file, lists the word lists, logs data points and logs out; then a
// wrong password.
class Program
{
    static void Main(string[] args)
    {
        // Without arguments, the user is "reader" with the password "secret".
        string user = args.Length > 0 ? args[0] : "reader", password = args.Length > 1 ? args[1] : "secret";
        string folder = Path.Combine(Path.GetTempPath(), "webserviceproxy-example");
        Directory.CreateDirectory(folder);
        string wordList = Path.Combine(folder, "Animals.kwl");
        File.WriteAllText(wordList, "WordList file version 1\ncat; a small pet\n");

        using (IWebServiceApi api = new WebServiceApi { UserAgent = "example", MajorVersionNumber = 20, MinorVersionNumber = 19 })
        {
            KWSLoginResponse login = api.Login(user, password, KWSLoginRequestLicenseType.StandAlone);
            Console.WriteLine("login: {0}, session {1}", login.ErrorCode, api.SessionId);
            Console.WriteLine("keep alive: {0}", api.KeepSessionAlive().ErrorCode);
            Console.WriteLine("upload word list: {0}", api.CreateWordList(login.UserId, wordList));
            string copy = Path.Combine(folder, "Animals copy.kwl");
            // The list is asked for by "Animals", the uploaded file's name without its extension.
            // The second value is True only when the downloaded copy's text equals the original
            // exactly.
            Console.WriteLine("read it back: {0}, same text: {1}", api.ReadWordList(login.UserId, "Animals", copy), File.ReadAllText(copy) == File.ReadAllText(wordList));
            Console.WriteLine("word lists: {0} (version {1})", string.Join(", ", api.ReadWordLists(login.UserId)), api.ReadWordListVersionNumber(login.UserId, "Animals"));
            Console.WriteLine("log data points: {0}", api.LogDataPoints(new List<List<string>> { new List<string> { "WordListUploaded", "Animals" } }));
            Console.WriteLine("logout: {0}", api.Logout().ErrorCode);
            // Called after Logout, this prints what the API reports once the session has ended.
            Console.WriteLine("keep alive after logout: {0}", api.KeepSessionAlive().ErrorCode);
            // Appending "x" makes the password differ from the one that logged in above.
            Console.WriteLine("wrong password: {0}", api.Login(user, password + "x", KWSLoginRequestLicenseType.StandAlone).ErrorCode);
        }
    }
}
