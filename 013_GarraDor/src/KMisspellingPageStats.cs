/*
 * Keeps one word count per page number, so word totals can be summed across pages and a page's
 * figure replaced or dropped when that page is checked again.
 */
using System;
using System.Collections.Generic;
namespace GarraDor
{
	public class KMisspellingOnePageStats
	{
		private int pageNumber;
		private int wordCount;
		private int misspellingCount;

		public int PageNumber
		{
			get {return pageNumber;}
		}
		public int WordCount
		{
			get {return wordCount;}
			set {wordCount = value;}
		}
		public int MisspellingCount
		{
			get { return misspellingCount; }
			set { misspellingCount = value; }
		}

		public KMisspellingOnePageStats(int pageNumber)
		{
			this.pageNumber = pageNumber;
		}
	}
	public class KMisspellingPageStats
	{
        private Dictionary<int, KMisspellingOnePageStats> dictKMisspellingPageStats = new Dictionary<int,KMisspellingOnePageStats>();

		/// <summary>
		/// Replaces any entry already held for the same page number, so adding a page twice counts
		/// only its latest word count.
		/// </summary>
		public void AddPage( int pageNumber, int nWordCount )
		{
			KMisspellingOnePageStats stat = new KMisspellingOnePageStats(pageNumber);

			stat.WordCount = nWordCount;
			dictKMisspellingPageStats[pageNumber] = stat;
		}
		public void RemovePage( int pageNumber )
		{
			// Removing a page that is not held does nothing.
			if ( dictKMisspellingPageStats.ContainsKey( pageNumber ))
			{
				dictKMisspellingPageStats.Remove(pageNumber);
			}
		}
        /// <summary>
        /// Summed afresh on each read, so it always matches the pages currently held.
        /// </summary>
        public int TotalWords
        {
            get
            {
                int totalWords = 0;
                foreach(var pair in dictKMisspellingPageStats)
                {
                    var pageStat = pair.Value;
                    totalWords = totalWords + pageStat.WordCount;
                }
                return totalWords;
            }
        }
        /// <summary>
        /// Returns a header line with the page count, then one line per page in the dictionary's
        /// enumeration order.
        /// </summary>
        public List<string> GetDebugContentLines()
        {
            List<string> lines = new List<string>();
            lines.Add(string.Format("KMisspellingPageStats has {0} pages.",dictKMisspellingPageStats.Count));
            foreach(var pair in dictKMisspellingPageStats)
            {
                var pageStat = pair.Value;
                string line = string.Format("Page [{0}] word count: [{1}]",pair.Key,pageStat.WordCount);
                lines.Add(line);
            }
            return lines;
        }
    }

}
