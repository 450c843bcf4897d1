using System.Collections.Generic;
using Newtonsoft.Json;

namespace KePubReaderControl
{
    /// <summary>One chapter's title and text.</summary>
    public class ChapterData
    {
        public string Title { get; private set; }
        public string Text { get; private set; }

        public ChapterData(string title, string text)
        {
            ResetData(title, text);
        }

        public void ResetData(string title, string text)
        {
            Title = title;
            Text = text;
        }
    }

    /// <summary>
    /// Splits the reader page's getAllTextByChapter result, a JSON array of {"title", "text"}
    /// objects in reading order, into chapters. Chapters without text are dropped, and a chapter
    /// without a title is named by its number.
    /// </summary>
    public class AudioFileDataManager
    {
        private readonly List<ChapterData> _chapters = new List<ChapterData>();

        private class PageChapter
        {
            public string title { get; set; }
            public string text { get; set; }
        }

        public AudioFileDataManager(string allTextByChapter)
        {
            if (string.IsNullOrWhiteSpace(allTextByChapter))
                return;

            foreach (var chapter in JsonConvert.DeserializeObject<List<PageChapter>>(allTextByChapter) ?? new List<PageChapter>())
            {
                if (chapter == null || string.IsNullOrWhiteSpace(chapter.text))
                    continue;
                string title = string.IsNullOrWhiteSpace(chapter.title) ? string.Format("Chapter {0}", _chapters.Count + 1) : chapter.title.Trim();
                _chapters.Add(new ChapterData(title, chapter.text.Trim()));
            }
        }

        public List<ChapterData> GetChapterData()
        {
            return new List<ChapterData>(_chapters);
        }
    }
}
