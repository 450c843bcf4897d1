/*
 * Holds the settings for a file open or save dialog: titles, filter and filter index, initial and
 * library directories, default extension, and flags for multi-select, overwrite prompt, must-exist
 * and cancel error. It has no behaviour of its own.
 */
namespace GarraDor
{
    public class KFileDialogPreloadState
    {
        public bool IsAllowMultiSelect { get; set; }
        public bool IsOverwritePrompt { get; set; }
        public bool IsFileMustExist { get; set; }
        public string InitDir { get; set; }
        public long FilterIndex { get; set; }
        public string Filter { get; set; }
        public string FileTitle { get; set; }
        public string FileName { get; set; }
        public string DialogTitle { get; set; }
        public string DefaultExt { get; set; }
        public bool CancelError { get; set; }
        public string LibDir { get; set; }
    }
}
