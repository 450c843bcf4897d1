/*
 * Drives the WinForms word suggestion popup without user input. It adds words, positions and shows
 * the form, and reaches the private list box and protected Control event methods through
 * reflection to fake key presses and double clicks. The tests cover duplicate words, selection by
 * Enter, number keys and double click, stopping spoken reading with Escape, the three position
 * settings, and the list box's Scroll event when its top item changes.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using WordPredictionSuggestionControl;
using Xunit;

namespace CSharpTests
{
    public class WordPredictionSuggestionControlTests
    {
        static WordPredictionSuggestions Popup(params string[] words)
        {
            var popup = new WordPredictionSuggestions();
            int count = 0;
            // AddWordSuggestion updates the counter through ref; callers of Popup do not see it.
            foreach (string word in words) popup.AddWordSuggestion(word, null, ref count);
            return popup;
        }

        /// <summary>
        /// Reads the private _suggestionsListBox field by name, so renaming that field breaks these
        /// tests at run time, not at compile time.
        /// </summary>
        static CustomListBox List(WordPredictionSuggestions popup) =>
            (CustomListBox)typeof(WordPredictionSuggestions).GetField("_suggestionsListBox", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(popup);

        /// <summary>
        /// Calls a protected On method declared on Control, such as OnKeyDown, as if the event had
        /// come from the user.
        /// </summary>
        static void Raise(Control control, string method, EventArgs args) =>
            typeof(Control).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(control, new object[] { args });

        [Fact]
        public void ShowsEachSuggestedWordOnce()
        {
            using (var popup = new WordPredictionSuggestions())
            {
                int count = 0;
                popup.AddWordSuggestion("there", null, ref count);
                popup.AddWordSuggestion("their", Color.Blue, ref count);
                popup.AddWordSuggestion("there", null, ref count);
                // The repeated there is not added, so the count stops at 2.
                Assert.Equal(2, count);
                popup.PositionSuggestionForm(10, 10, true);
                Assert.True(popup.Visible);
                Assert.Equal(new object[] { "there", "their" }, List(popup).Items.Cast());
                popup.Clear();
                popup.PositionSuggestionForm(10, 10, true);
                // After Clear, positioning leaves the popup hidden.
                Assert.False(popup.Visible);
            }
        }

        [Fact]
        public void EnterAndNumberKeysSelectAWord()
        {
            using (var popup = Popup("one", "two", "three"))
            {
                string selected = null;
                popup.OnWordSelected += (s, e) => selected = e.SelectedWord;
                popup.PositionSuggestionForm(0, 0, true);
                var list = List(popup);
                list.SelectedIndex = 1;
                Raise(list, "OnKeyDown", new KeyEventArgs(Keys.Return));
                Assert.Equal("two", selected);
                // Enter picks the selected item, index 1 (two), and empties the list.
                Assert.Equal(0, list.Items.Count);

                popup.ShowWordSelectionHotKey = true;
                int count = 0;
                foreach (string word in new[] { "a", "b", "c" }) popup.AddWordSuggestion(word, null, ref count);
                popup.PositionSuggestionForm(0, 0, true);
                Raise(list, "OnKeyDown", new KeyEventArgs(Keys.D9));
                // With hot keys on, 9 is beyond the three words, so nothing is picked and selected
                // still holds two.
                Assert.Equal("two", selected);
                Raise(list, "OnKeyDown", new KeyEventArgs(Keys.NumPad3));
                // NumPad3 picks the third word, c.
                Assert.Equal("c", selected);
            }
        }

        [Fact]
        public void EscapeStopsReadingTheVisibleWords()
        {
            using (var popup = Popup("one", "two", "three"))
            {
                var spoken = new System.Collections.Generic.List<string>();
                var list = List(popup);
                // The speaker never answers; Escape is pressed while the first word is spoken.
                popup.SpeakMe = word =>
                {
                    spoken.Add(word);
                    // BeginInvoke queues the Escape to run on the UI thread after SpeakMe returns,
                    // during the message loop below, rather than inside the speaking call.
                    popup.BeginInvoke(new Action(() => Raise(list, "OnKeyDown", new KeyEventArgs(Keys.Escape))));
                };
                popup.PositionSuggestionForm(0, 0, true);
                // Calls the menu item's private Click handler directly, with a null sender.
                typeof(WordPredictionSuggestions).GetMethod("_readVisibleWordsToolStripMenuItem_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(popup, new object[] { null, EventArgs.Empty });
                // Pumps messages for three seconds so that the queued Escape runs; by the end,
                // only the first word may have been spoken.
                for (DateTime end = DateTime.Now.AddSeconds(3); DateTime.Now < end; System.Threading.Thread.Sleep(10))
                    Application.DoEvents();
                Assert.Equal(new[] { "one" }, spoken);
            }
        }

        [Fact]
        public void DoubleClickSelectsTheWordUnderTheMouse()
        {
            using (var popup = Popup("one", "two"))
            {
                string selected = null;
                popup.OnWordSelected += (s, e) => selected = e.SelectedWord;
                popup.PositionSuggestionForm(0, 0, true);
                var list = List(popup);
                list.SelectedIndex = 0;
                Raise(list, "OnMouseDoubleClick", new MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0));
                Assert.Equal("one", selected);
                // Double click with item 0 selected is expected to report one and close the popup.
                Assert.False(popup.Visible);
            }
        }

        [Theory]
        [InlineData(ControlPositionSetting.UnderWord, 100, 130)]
        [InlineData(ControlPositionSetting.AfterWord, 130, 100)]
        [InlineData(ControlPositionSetting.FixedPosition, 7, 9)]
        public void PositionSettingPlacesThePopup(ControlPositionSetting setting, int x, int y)
        {
            using (var popup = Popup("one", "two"))
            {
                popup.PositionSetting = setting;
                popup.FixedPositionLocation = new Point(7, 9);
                // From the word position 100,100: UnderWord puts y at 130, AfterWord puts x at
                // 130, and FixedPosition ignores it and uses 7,9.
                popup.PositionSuggestionForm(100, 100, true);
                Assert.Equal(new Point(x, y), popup.Location);
            }
        }

        [Fact]
        public void ListRaisesScrollWhenItsTopItemChanges()
        {
            using (var form = new Form())
            using (var list = new CustomListBox { Height = 40 })
            {
                // The list is shown on a form, and a height of 40 holds only a few of its 30
                // items, so it can scroll.
                form.Controls.Add(list);
                for (int i = 0; i < 30; i++) list.Items.Add("word" + i);
                form.Show();
                ScrollEventArgs scrolled = null;
                list.Scroll += (s, e) => scrolled = e;
                // Moving the top item to 5 is expected to raise Scroll, with NewValue 5 and
                // SmallIncrement, once messages are pumped and the list is repainted.
                list.TopIndex = 5;
                Application.DoEvents();
                list.Refresh();
                Assert.NotNull(scrolled);
                Assert.Equal(5, scrolled.NewValue);
                Assert.Equal(ScrollEventType.SmallIncrement, scrolled.Type);
            }
        }
    }

    static class ListItems
    {
        /// <summary>
        /// Copies the ObjectCollection into an array so that Assert.Equal can compare the items in
        /// order.
        /// </summary>
        public static object[] Cast(this ListBox.ObjectCollection items)
        {
            var array = new object[items.Count];
            items.CopyTo(array, 0);
            return array;
        }
    }
}
