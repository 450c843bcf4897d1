using System;
using System.Drawing;
using System.Windows.Forms;
using WordPredictionSuggestionControl;

// Shows the suggestion popup with a few words and prints the word the user selects (Enter,
// double-click or its number key). An argument closes it after that many seconds.
class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        var popup = new WordPredictionSuggestions { ShowWordSelectionHotKey = true };
        int count = 0;
        foreach (string word in new[] { "there", "their", "they're", "then" })
            popup.AddWordSuggestion(word, word == "their" ? Color.Blue : (Color?)null, ref count);
        popup.OnWordSelected += (s, e) => { Console.WriteLine("selected: " + e.SelectedWord); Application.Exit(); };
        popup.PositionSuggestionForm(200, 150, true);
        Console.WriteLine("{0} suggestions shown at {1}", count, popup.Location);
        if (args.Length > 0)
        {
            var timer = new Timer { Interval = int.Parse(args[0]) * 1000 };
            timer.Tick += (s, e) => Application.Exit();
            timer.Start();
        }
        Application.Run();
    }
}
