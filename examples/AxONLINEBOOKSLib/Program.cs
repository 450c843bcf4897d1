using System;
using System.Windows.Forms;
using AxONLINEBOOKSLib;

// Places AxOnlineBooksCtrl on a form and calls it. With no ActiveX control behind it, each call
// reports the wrapper's InvalidActiveXStateException.
class Program
{
    [STAThread]
    static void Main()
    {
        var form = new Form { Text = "OnlineBooks" };
        var books = new AxOnlineBooksCtrl();
        books.LookForBooksDone += (s, e) => Console.WriteLine("look for books done: " + e.errorCode);
        form.Controls.Add(books);
        Console.WriteLine("placed on the form: " + (books.Parent == form));
        Call("IsEncryptedBookshare", () => books.IsEncryptedBookshare("book.bks"));
        Call("BookSites", () => books.BookSites);
        new AxOnlineBooksCtrlEventMulticaster(books).LookForBooksDone(null, 0, string.Empty);
    }

    static void Call(string name, Func<object> call)
    {
        try { Console.WriteLine(name + ": " + call()); }
        catch (Exception e) { Console.WriteLine(name + ": " + e.GetType().Name + ": " + e.Message); }
    }
}
