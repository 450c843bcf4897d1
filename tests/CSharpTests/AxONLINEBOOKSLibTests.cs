/*
 * Checks the AxOnlineBooksCtrl wrapper without a real control. The event multicaster is called
 * directly, the way the ActiveX control calls its event sink. The tests then look at what the
 * wrapper's handlers receive, and at what the handlers' answers put back into the sink's out and
 * ref arguments. Because no control is ever created, the last test expects the wrapper's direct
 * calls to throw.
 */
using System;
using System.Windows.Forms;
using AxONLINEBOOKSLib;
using Xunit;

namespace CSharpTests
{
    public class AxONLINEBOOKSLibTests
    {
        [Fact]
        public void ControlEventsReachTheWrapperWithTheWrapperAsSender()
        {
            var books = new AxOnlineBooksCtrl();
            var sink = new AxOnlineBooksCtrlEventMulticaster(books);
            object sender = null;
            int progress = -1;
            string error = null;
            // Progress becomes a percentage here: 512 of 2048 bytes gives 512 * 100 / 2048 = 25.
            books.FetchProgress += (s, e) => { sender = s; progress = e.transferred * 100 / e.downloadSize; };
            books.SearchDone += (s, e) => error = e.errorMsg;
            sink.FetchProgress(null, 512, 2048);
            sink.SearchDone(null, null, 3, "no results");
            // No handler is attached for LookForBooksDone, so this call only has to return without
            // throwing for the test to pass.
            sink.LookForBooksDone(null, 0, null);
            Assert.Same(books, sender);
            Assert.Equal(25, progress);
            Assert.Equal("no results", error);
        }

        [Fact]
        public void HandlerAnswersAreWrittenBackToTheControl()
        {
            var books = new AxOnlineBooksCtrl();
            var sink = new AxOnlineBooksCtrlEventMulticaster(books);

            // Before any handler is attached, the out arguments still come back set, to null, null
            // and false.
            sink.RequestLogin(null, out string user, out string password, out bool cancel);
            Assert.Equal((null, null, false), (user, password, cancel));

            books.RequestLogin += (s, e) => { e.userName = "reader"; e.password = "secret"; };
            // The handler picks the last format; with the two names passed below, that is index 1.
            books.RequestFormatSelection += (s, e) => { e.selectionIndex = e.formatNames.Length - 1; };
            books.RequestMemberSelection += (s, e) => { e.cancel = true; };
            books.FetchDone += (s, e) => { e.destFileNames = new[] { "renamed.bks" }; };

            sink.RequestLogin(null, out user, out password, out cancel);
            Assert.Equal(("reader", "secret", false), (user, password, cancel));
            Array names = new[] { "DAISY", "BRF" };
            int index = 0;
            // The index starts at 0, so only the handler's answer, written back through the ref
            // argument, can make it 1.
            sink.RequestFormatSelection(null, ref names, ref cancel, ref index);
            Assert.Equal(1, index);
            // The names and index are reused here; only cancel matters, and the member handler
            // sets it.
            sink.RequestMemberSelection(null, ref names, ref cancel, ref index);
            Assert.True(cancel);
            Array files = new[] { "book.bks" };
            sink.FetchDone(null, ref files, 0, null);
            Assert.Equal(new[] { "renamed.bks" }, files);
        }

        [Fact]
        public void CallsWithoutAnAttachedControlThrow()
        {
            var books = new AxOnlineBooksCtrl();
            // A wrapper that was never given an underlying control throws
            // AxHost.InvalidActiveXStateException from its methods and its property getters alike.
            Assert.Throws<AxHost.InvalidActiveXStateException>(() => books.IsEncryptedBookshare("a.bks"));
            Assert.Throws<AxHost.InvalidActiveXStateException>(() => books.MergeInfos(null, null));
            Assert.Throws<AxHost.InvalidActiveXStateException>(() => books.KESISite);
        }
    }
}
