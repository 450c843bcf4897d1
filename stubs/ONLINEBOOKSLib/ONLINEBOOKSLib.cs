// Stand-in for the OnlineBooks ActiveX control's interop assembly (ONLINEBOOKSLib): only the
// types and members that the AxOnlineBooksCtrl wrapper names, with the signatures it uses. The
// control itself cannot be had here, so nothing implements IOnlineBooksCtrl.
using System;
using System.Runtime.InteropServices;

namespace ONLINEBOOKSLib
{
    [Guid("9e1c3b34-3c53-4f0e-9d4a-6a0b5a1f0001")]
    public interface bookInfo { }

    [Guid("9e1c3b34-3c53-4f0e-9d4a-6a0b5a1f0002")]
    public interface BookInfos { }

    [Guid("9e1c3b34-3c53-4f0e-9d4a-6a0b5a1f0003")]
    public interface BookSite { }

    [Guid("9e1c3b34-3c53-4f0e-9d4a-6a0b5a1f0004")]
    public interface BookSites { }

    [Guid("9e1c3b34-3c53-4f0e-9d4a-6a0b5a1f0005")]
    public interface IOnlineBooksCtrl
    {
        [DispId(1)] BookSites BookSites { get; }
        [DispId(2)] BookSite KESISite { get; }
        [DispId(6)] BookSites MagSites { get; }
        void DecryptBookshareFile(string inputFile, string outputFile, string password, int msTimeout);
        bool IsEncryptedBookshare(string filename);
        BookInfos MergeInfos(BookInfos arg1, BookInfos arg2);
    }

    [Guid("9e1c3b34-3c53-4f0e-9d4a-6a0b5a1f0006")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _IOnlineBooksCtrlEvents
    {
        void LookForBooksDone(BookSite bookSite, int errorCode, string errorMsg);
        void FetchDone(bookInfo bookInfo, ref Array destFileNames, int errorCode, string errorMsg);
        void LookForBooksProgress(BookSite bookSite, int transferred, int downloadSize);
        void FetchProgress(bookInfo bookInfo, int transferred, int downloadSize);
        void SearchDone(BookSite bookSite, BookInfos results, int errorCode, string errorMsg);
        void SearchProgress(BookSite bookSite, int transferred, int downloadSize);
        void RequestLogin(BookSite bookSite, out string userName, out string password, out bool cancel);
        void RequestFormatSelection(bookInfo bookInfo, ref Array formatNames, ref bool cancel, ref int selectionIndex);
        void RequestMemberSelection(bookInfo bookInfo, ref Array memberNames, ref bool cancel, ref int selectionIndex);
    }
}
