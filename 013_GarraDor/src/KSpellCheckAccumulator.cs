/*
 * Accumulates spell-check results for a document checked page by page. Each distinct misspelling
 * is identified by word, tag and language and holds a list of page and position occurrences; page
 * word counts are kept in a KMisspellingPageStats. Adding pages and occurrences updates the
 * running totals directly. Removing a word or clearing a page marks the totals stale, and the
 * count properties recompute them on their next read. Summaries with first location and frequency
 * are built on demand from the occurrence lists and can be sorted alphabetically or by frequency.
 */
using System;
using System.Collections.Generic;
using System.Linq;
namespace GarraDor
{
    public class KMisspelledWord
    {
        public string Word {get;private set;}
        public int Tag { get; private set; }
        public int Lang { get; private set; }
        public KMisspelledWord(string word, int tag, int lang)
        {
            Word = word;
            Tag = tag;
            Lang = lang;
        }
        /// <summary>
        /// Joins the three fields with '|': word "teh", tag 3 and lang 1 give "teh|3|1".
        /// </summary>
        public string GetDictionaryKey()
        {
            return string.Format("{0}|{1}|{2}", Word, Tag, Lang );
        }
        public string GetDebugText()
        {
            return string.Format("Word: [{0}] tag: [{1}] lang: [{2}].",Word, Tag, Lang );
        }
    }
    /// <summary>
    /// A snapshot taken when the summary is built; it does not follow later changes to the word's
    /// occurrences.
    /// </summary>
    public class KMisspelledWordSummary
	{
		public int FirstPage { get; private set; }
        public int FirstPos { get; private set; }
        public int OccurrenceCount { get; private set; }
        public KMisspelledWord MisspelledWord { get; private set; }

        public string Word
        {
            get {return MisspelledWord.Word;}
        }
        public int Tag
        {
            get {return MisspelledWord.Tag;}
        }
        public int Lang
        {
            get { return MisspelledWord.Lang; }
        }
        /// <summary>
        /// Static wrappers, so the instance comparisons can be passed to List.Sort as Comparison
        /// delegates.
        /// </summary>
        static public int Compare(KMisspelledWordSummary objA, KMisspelledWordSummary objB)
		{
			return objA.CompareTo( objB );
		}
		static public int CompareToForSortByFrequencyDescenting(KMisspelledWordSummary objA, KMisspelledWordSummary objB)
		{
			return objA.CompareToForSortByFrequencyDescenting( objB );
		}
        public KMisspelledWordSummary(KMisspelledWord misspelledWord, int firstPage, int firstPos, int occurrenceCount)
		{
			MisspelledWord = misspelledWord;
            FirstPage = firstPage;
            FirstPos = firstPos;
            OccurrenceCount = occurrenceCount;
		}
        // default sort is alphabetic, then language, then tag
		public int CompareTo( KMisspelledWordSummary misspelledWordSummary)
		{
			// string.CompareTo compares using the current culture.
			int result = MisspelledWord.Word.CompareTo(misspelledWordSummary.Word);
			if(result == 0)
			{
				result = MisspelledWord.Lang.CompareTo( misspelledWordSummary.Lang );
			}
			if(result == 0)
			{
                result = MisspelledWord.Tag.CompareTo(misspelledWordSummary.Tag);
			}
			return result;
		}
        public int CompareToForSortByFrequencyDescenting(KMisspelledWordSummary objKMisspelledWordSummary)
		{
            // Negating the count comparison puts higher counts first: for counts 5 and 2,
            // 5.CompareTo(2) is 1 and the negated -1 sorts the 5 ahead. Ties fall back to word,
            // language and tag.
            int result = -OccurrenceCount.CompareTo(objKMisspelledWordSummary.OccurrenceCount);
			if(result == 0)
			{
                result = MisspelledWord.Word.CompareTo(objKMisspelledWordSummary.Word);
			}
			if(result == 0)
			{
                result = MisspelledWord.Lang.CompareTo(objKMisspelledWordSummary.Lang);
			}
			if(result == 0)
			{
                result = MisspelledWord.Tag.CompareTo(objKMisspelledWordSummary.Tag);
			}
			return result;
		}
        public string GetDebugText()
        {
            return string.Format("Word: [{0}] FirstPage: {1} FirstPos {2} Freq {3}", MisspelledWord.GetDebugText(),
                FirstPage, FirstPos, OccurrenceCount );
        }
	}
    public class KMisspellingLocation
    {
        public int Page { get; private set; }
        public int Pos { get; private set; }
        public KMisspellingLocation(int nPage, int nPos)
        {
            Page = nPage;
            Pos = nPos;
        }
        public string GetDebugText()
        {
            return string.Format("Page: {0} Pos: {1}", Page, Pos );
        }
    }
	/// <summary>
	/// Holds every recorded location of one misspelled word in the order added; duplicate locations
	/// are kept.
	/// </summary>
	public class KMisspelledWordDetail
	{
        public KMisspelledWord MisspelledWord { get; private set; }
        private List<KMisspellingLocation> misspellingLocations = new List<KMisspellingLocation>();
        public KMisspelledWordDetail(KMisspelledWord misspelledWord)
        {
            MisspelledWord = misspelledWord;
        }
        public void AddOccurrence(KMisspellingLocation misspellingLocation)
		{
            misspellingLocations.Add(misspellingLocation);
		}
        public void RemovePage(int page)
		{
            // Loops over a copy so entries can be removed from the list during the loop; every
            // location on the page is removed.
            foreach(var misspellingLocation in misspellingLocations.ToList())
            {
                if(misspellingLocation.Page == page)
                {
                    misspellingLocations.Remove(misspellingLocation);
                }
            }
		}
        public bool HasOccurrences()
        {
            if(misspellingLocations.Count > 0)
            {
                return true;
            }
            return false;
        }
		/// <summary>
		/// Finds the earliest location by page, then by position. Example: for (3,10), (2,50),
		/// (2,7) it takes (3,10), then (2,50) for its smaller page, then (2,7) for its smaller
		/// position on the same page. With no locations, the result is page 0, position 0 and count
		/// 0.
		/// </summary>
		private void GetStats(out int firstPage, out int firstPos, out int occurrenceCount )
		{
            bool first = true;
            firstPage = 0;
            firstPos = 0;
            occurrenceCount = misspellingLocations.Count;
            foreach (var misspellingLocation in misspellingLocations)
            {
                if (first)
                {
                    firstPage = misspellingLocation.Page;
                    firstPos = misspellingLocation.Pos;
                    first = false;
                }
                else if (misspellingLocation.Page < firstPage)
                {
                    firstPage = misspellingLocation.Page;
                    firstPos = misspellingLocation.Pos;
                }
                else if ((misspellingLocation.Page == firstPage) && (misspellingLocation.Pos < firstPos))
                {
                    firstPos = misspellingLocation.Pos;
                }
            }
		}
        /// <summary>
        /// Builds a new summary from the current locations on each read.
        /// </summary>
        public KMisspelledWordSummary MisspelledWordSummary
        {
            get
            {
                int firstPage;
                int firstPos;
                int occurrenceCount;
                GetStats(out firstPage, out firstPos, out occurrenceCount);
                return new KMisspelledWordSummary(MisspelledWord, firstPage, firstPos, occurrenceCount);
            }
        }
        public int OccurrenceCount
        {
            get { return misspellingLocations.Count; }
        }
		public List<string> GetDebugLines()
		{
			List<string> linesList = new List<string>();
			
            linesList.Add(string.Format("Word: {0}", MisspelledWord.GetDebugText()));

            foreach(var misspellingLocation in misspellingLocations)
            {
                linesList.Add( string.Format("Location: [{0}]", misspellingLocation.GetDebugText() ));
            }
			return linesList;
		}
	}
	public class KSpellCheckAccumulator
	{
        /// <summary>
        /// Keyed by GetDictionaryKey, so the same word with a different tag or language is a
        /// separate entry.
        /// </summary>
        Dictionary<string, KMisspelledWordDetail> mispellings = new Dictionary<string, KMisspelledWordDetail>();
		int misspelledWordsCount;
        int misspellingOccurrencesCount;
        int totalWordsCount;

		/// <summary>
		/// When false, the three counters below are stale, and the public count properties call
		/// RecalcOverallStats before returning them.
		/// </summary>
		bool areOverallStatsValid = true;

		KMisspellingPageStats misspellingPageStats = new KMisspellingPageStats();

        public int MisspelledWordsCount
 		{
 			get
 			{
				if(!areOverallStatsValid)
				{
					RecalcOverallStats( );
				}
				return misspelledWordsCount;
 			}
 		}
        public int MisspellingOccurrencesCount
        {
            get
            {
                if (!areOverallStatsValid)
                {
                    RecalcOverallStats();
                }
                return misspellingOccurrencesCount;
            }
        }
        public int TotalWordsCount
        {
            get
            {
                if (!areOverallStatsValid)
                {
                    RecalcOverallStats();
                }
                return totalWordsCount;
            }
        }
		public KSpellCheckAccumulator()
		{
		}
		public void Clear()
		{
			// Returns the object to its freshly built state: empty collections, zero counters, and
			// counters marked valid.
			mispellings = new Dictionary<string, KMisspelledWordDetail>( );
			misspellingPageStats = new KMisspellingPageStats();
		 	misspelledWordsCount = 0;
            misspellingOccurrencesCount = 0;
            totalWordsCount = 0;
			areOverallStatsValid = true;
		}
		/// <summary>
		/// Rebuilds all three counters from the current misspellings and page stats, then marks
		/// them valid.
		/// </summary>
		public void RecalcOverallStats( )
		{
			misspelledWordsCount = mispellings.Count;
            totalWordsCount = misspellingPageStats.TotalWords;
            misspellingOccurrencesCount = 0;
            foreach (var pair in mispellings)
            {
                KMisspelledWordDetail misspelledWordDetail = pair.Value;
                misspellingOccurrencesCount = misspellingOccurrencesCount + misspelledWordDetail.OccurrenceCount;
            }
            areOverallStatsValid = true;
		}
        public void AddPage(int nPageNumber, int nWordCount )
		{
            misspellingPageStats.AddPage(nPageNumber, nWordCount);
            // A running sum kept without marking the counters stale; RecalcOverallStats replaces
            // it with the page stats' total.
            totalWordsCount = totalWordsCount + nWordCount;
		}
		public void AddMisspellingOccurrence(string word, int tag, int lang, int page, int pos)
		{
			KMisspelledWord misspelledWord = new KMisspelledWord(word, tag, lang);
            string key = misspelledWord.GetDictionaryKey();
            KMisspellingLocation misspellingLocation = new KMisspellingLocation(page, pos);
            // Only the first occurrence of a key adds to the distinct-word count; every call adds
            // one occurrence.
            if (!mispellings.ContainsKey(key))
            {
                mispellings[key] = new KMisspelledWordDetail(misspelledWord);
                misspelledWordsCount++;
            }
            mispellings[key].AddOccurrence(misspellingLocation);
            misspellingOccurrencesCount++;
        }
		/// <summary>
		/// Removes the word along with all its occurrences. An unknown word changes nothing but
		/// still marks the counters stale.
		/// </summary>
		public void RemoveMisspellingWord(string word, int tag, int lang )
		{
            KMisspelledWord misspelledWord = new KMisspelledWord(word, tag, lang);
            string key = misspelledWord.GetDictionaryKey();
            if (mispellings.ContainsKey( key))
            {
                mispellings.Remove(key);
            }
			areOverallStatsValid = false;
		}
        public void ClearPage(int page)
		{
			// For now do the easy thing - no optimization - assume the dictionaries are not too large.
            misspellingPageStats.RemovePage(page);
			// Loops over a copy so entries can be removed during the loop; a word whose only
			// occurrences were on this page is removed entirely.
			foreach(var pair in mispellings.ToList())
			{
                string key = pair.Key;
                KMisspelledWordDetail misspelledWordDetail = pair.Value;
                misspelledWordDetail.RemovePage(page);
                if (misspelledWordDetail.HasOccurrences() == false)
                {
                    mispellings.Remove(key);
                }
			}
			areOverallStatsValid = false;
		}
        /// <summary>
        /// Builds a fresh summary for each word. The list is re-sorted after each addition, so it
        /// is returned ordered by descending frequency. An empty accumulator gives an empty list.
        /// </summary>
        public List<KMisspelledWordSummary> GetMisspelledWordSummariesSortedByFrequencyDescending()
		{
            List<KMisspelledWordSummary> misspelledWordSummariesSortedByFrequencyDescending = new List<KMisspelledWordSummary>();
            foreach(var pair in mispellings)
            {
                KMisspelledWordDetail misspelledWordDetail = pair.Value;
                KMisspelledWordSummary misspelledWordSummary = misspelledWordDetail.MisspelledWordSummary;
                misspelledWordSummariesSortedByFrequencyDescending.Add(misspelledWordSummary);
                misspelledWordSummariesSortedByFrequencyDescending.Sort(KMisspelledWordSummary.CompareToForSortByFrequencyDescenting);
            }
            return misspelledWordSummariesSortedByFrequencyDescending;
		}
		/// <summary>
		/// Computes all three figures directly from the current data, without using the cached
		/// counters or their valid flag.
		/// </summary>
		public void GetStats( out int totalWordCount, out int misspelledWordCount, out int misspellingOccurrenceCount )
		{
            totalWordCount = misspellingPageStats.TotalWords;
            misspelledWordCount = mispellings.Count;
            misspellingOccurrenceCount = 0;
            foreach (var pair in mispellings)
            {
                KMisspelledWordDetail misspelledWordDetail = pair.Value;
                misspellingOccurrenceCount += misspelledWordDetail.OccurrenceCount;
            }
		}
		public List<string> GetDebugContentLines()
		{
            // The page lines come first, followed by each word's lines.
            List<string> lines = misspellingPageStats.GetDebugContentLines();

            foreach(var pair in mispellings)
            {
                KMisspelledWordDetail misspelledWordDetail = pair.Value;
                // Each word's block starts with its dictionary key, followed by the word and its
                // locations.
                lines.Add(string.Format("dictionary key: [{0}]", pair.Key));
                lines.AddRange(misspelledWordDetail.GetDebugLines());
            }
			return lines;
		}
	}
}
