/*
 * Gives each test its own empty temporary directory, created on construction and deleted with all
 * its contents on Dispose; an IOException during that delete is ignored.
 */
using System;
using System.IO;

namespace CSharpTests
{
    /// <summary>A scratch folder per test, removed afterwards.</summary>
    public sealed class TestFolder : IDisposable
    {
        public string Path { get; } = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "kt-" + Guid.NewGuid().ToString("N"));
        public TestFolder() { Directory.CreateDirectory(Path); }
        public string File(string name, string text = null)
        {
            string path = System.IO.Path.Combine(Path, name);
            // With null text, File only builds the path, so a test can name an output file that
            // the code under test will write.
            if (text != null) System.IO.File.WriteAllText(path, text);
            return path;
        }
        public void Dispose() { try { Directory.Delete(Path, true); } catch (IOException) { } }
    }
}
