/*
 * Handles file-system chores for the rest of the program: special-folder lookups, copy and delete
 * helpers that report success as a bool instead of throwing, creation of unique temp files, and
 * sorted listings of a directory's files and subfolders. CopyFile uses DeleteFile to remove a
 * read-only target first, and Delete passes a path to DeleteFile or DeleteDirectory depending on
 * what the path is. IncludeHiddenFiles is the only state; GetFilesEx and GetSubdirectories read
 * it, so set it before listing. Copy and delete results are confirmed by checking afterwards
 * whether the file exists.
 */
using System;
using System.Collections.Generic;
using System.IO;
namespace GarraDor
{
    public class KDirectoryManager
    {
        /// <summary>
        /// When false, which is its default, hidden files and folders are left out of GetFiles,
        /// GetFilesEx and GetSubdirectories.
        /// </summary>
        public bool IncludeHiddenFiles { get; set; }
        public string GetSettingsDirectory()
        {
            return System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        }
        public string GetCommonSettingsDirectory()
        {
            return System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        }
        public string GetDocumentDirectory()
        {
            return System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
        }
        public string GetCommonDocumentDirectory()
        {
            return System.Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
        }
        public string GetWindowsDirectory()
        {
            return System.Environment.GetFolderPath(Environment.SpecialFolder.Windows);
        }

        /// <summary>
        /// Returns false at once when the source is missing. An existing destination is removed
        /// through DeleteFile first, because File.Copy without overwrite throws when the target
        /// exists; if that delete fails, no copy is tried.
        /// </summary>
        public bool CopyFile(string sourceFilename,string destFilename)
        {
            if (!File.Exists(sourceFilename))
            {
                return false;
            }
            bool bSuccess = true;
            if(File.Exists(destFilename))
            {
                bSuccess = DeleteFile(destFilename);
            }
            if (bSuccess)
            {
                try
                {
                    File.Copy(sourceFilename, destFilename);
                }
                catch (Exception)
                {
                    bSuccess = false;
                }
            }
            // This check decides the result: success requires the destination to exist after the
            // copy.
            if (!File.Exists(destFilename))
            {
                bSuccess = false;
            }
            return bSuccess;
        }

        /// <summary>
        /// Creates an empty file in the user's temp folder, named "KES" plus four digits plus the
        /// extension, and returns its full path, so the name is reserved before the caller writes
        /// to it. A null or empty extension becomes "tmp".
        /// </summary>
        public string GetTempFileName(string extension)
        {
            string tempPath = Path.GetTempPath();
            long ticks = DateTime.Now.Ticks;
            bool done = false;
            string tempFileName = null;
            int attemptLoopCounter = 0;
            if(extension == null)
            {
                extension = "tmp";
            }
            else if(extension.Length == 0)
            {
                extension = "tmp";
            }
            while(done == false)
            {
                attemptLoopCounter = attemptLoopCounter + 1;
                // Bounds the loop, so a full or unwritable temp folder raises an exception instead
                // of retrying forever.
                if(attemptLoopCounter > 9000)
                {
                    throw new Exception("Unable to create temp file in 10000 attempts.");
                }
                // The zero padding guarantees at least four characters for Substring. Example:
                // ticks ending in ...51234 give the leaf "KES1234.tmp"; a collision raises ticks
                // to ...51235 and tries "KES1235.tmp".
                string ticksString = "00000000" + ticks.ToString();
                int strLength = ticksString.Length;
                string leaf = string.Format("KES{0}.{1}", ticksString.Substring(strLength - 4), extension);
                bool ok = false;
                try
                {
                    tempFileName = Path.Combine(tempPath,leaf);
                    if (!File.Exists(tempFileName))
                    {
                        // FileMode.CreateNew throws IOException if the name was taken between the
                        // Exists check and here, and the loop then moves on to the next number.
                        var stream = File.Open(tempFileName, FileMode.CreateNew);
                        stream.Close();
                        ok = true;
                    }
                }
                catch (IOException)
                {
                    ok = false;
                }
                if(ok)
                {
                    done = true;
                }
                else
                {
                    // try with a different number
                    ticks = ticks + 1;
                }
            }
            return tempFileName;
        }


        /// <summary>
        /// Returns names only, without paths, sorted with the default string comparer; filtering is
        /// the same as in GetFilesEx.
        /// </summary>
        public List<string> GetFiles(string rootDirectory, string pattern)
        {
            List<FileInfo> files = GetFilesEx(rootDirectory, pattern);
            List<string> filesList = new List<string>();
            foreach(FileInfo file in files)
            {
                filesList.Add(file.Name);
            }
            filesList.Sort();
            return filesList;
        }
        /// <summary>
        /// Lists only the top level of rootDirectory that matches the wildcard pattern, and drops
        /// hidden files unless IncludeHiddenFiles is set. Errors from DirectoryInfo, such as a
        /// missing directory, reach the caller.
        /// </summary>
        public List<FileInfo> GetFilesEx(string rootDirectory, string pattern)
        {
            DirectoryInfo dirInfo = new DirectoryInfo(rootDirectory);
            FileInfo[] files = dirInfo.GetFiles(pattern, SearchOption.TopDirectoryOnly);
            List<FileInfo> filesList = new List<FileInfo>();
            foreach (FileInfo file in files)
            {
                bool match = true;
                if(!IncludeHiddenFiles)
                {
                    match = match && (!file.Attributes.HasFlag(FileAttributes.Hidden));
                }
                if(match)
                {
                    filesList.Add(file);
                }
            }
            return filesList;
        }

        public List<string> GetSubdirectories(string rootDirectory)
        {
            DirectoryInfo dirInfo = new DirectoryInfo(rootDirectory);
            DirectoryInfo[] directories = dirInfo.GetDirectories("*", SearchOption.TopDirectoryOnly);
            List<string> subdirs = new List<string>();
            foreach (DirectoryInfo subDir in directories)
            {
                // Takes the last path segment, so the list holds leaf folder names.
                string subDirName = Path.GetFileName(subDir.FullName);
                bool match = true;
                if(match)
                {
                    if(!IncludeHiddenFiles)
                    {
                        if(subDir.Attributes.HasFlag(FileAttributes.Hidden))
                        {
                            match = false;
                        }
                    }
                }
                if(match)
                {
                    // Skips the relative entries "." and "..", so only real child folders are
                    // returned.
                    if(subDirName.Equals(".") || subDirName.Equals(".."))
                    {
                        match = false;
                    }
                }
                if(match)
                {
                    subdirs.Add(subDirName);
                }
            }
            subdirs.Sort();
            return subdirs;
        }

        /// <summary>
        /// Deletes the directory and everything under it; any exception, including a missing
        /// directory, gives false.
        /// </summary>
        public bool DeleteDirectory(string directory)
        {
            bool bSuccess = false;
            try
            {
                System.IO.Directory.Delete(directory, true);
                bSuccess = true;
            }
            catch (Exception)
            {
                bSuccess = false;
            }
            return bSuccess;
        }

        /// <summary>
        /// Returns false when the path is neither an existing directory nor an existing file.
        /// </summary>
        public bool Delete(string fileOrDirectoryName)
        {
            if (Directory.Exists(fileOrDirectoryName))
            {
                return DeleteDirectory(fileOrDirectoryName);
            }
            else if (File.Exists(fileOrDirectoryName))
            {
                return DeleteFile(fileOrDirectoryName);
            }
            return false;
        }
        /// <summary>
        /// Returns false for a missing file. If the first delete throws, it is retried only when
        /// the file is read-only, after that flag is cleared; the outer catch handles any exception
        /// from the retry.
        /// </summary>
        public bool DeleteFile(string fileName)
        {
            bool bSuccess = false;
            if(!File.Exists(fileName))
            {
                return false;
            }
            try
            {
                try
                {
                    File.Delete(fileName);
                    bSuccess = true;
                }
                catch (Exception)
                {
                    FileAttributes attributes = File.GetAttributes(fileName);
                    if (attributes.HasFlag(FileAttributes.ReadOnly))
                    {
                        attributes = RemoveAttribute(attributes, FileAttributes.ReadOnly);
                        File.SetAttributes(fileName, attributes);
                        File.Delete(fileName);
                        bSuccess = true;
                    }
                }
            }
            catch (Exception)
            {
                bSuccess = false;
            }
            // This existence check decides the result, so a delete that seemed to succeed but left
            // the file in place still returns false.
            if (File.Exists(fileName))
            {
                bSuccess = false;
            }
            return bSuccess;
        }
        /// <summary>
        /// Clears only the given bit and keeps the others; for example, ReadOnly|Archive becomes
        /// Archive.
        /// </summary>
        private FileAttributes RemoveAttribute(FileAttributes fileAttributes, FileAttributes flag)
        {
            return fileAttributes & ~flag;
        }
    }
}
