using System;
using System.Windows.Forms;

namespace KePubReaderControl
{
    public class Utilities
    {
        /// <summary>
        /// Returns the index of the first character of the word at or after idxStart, or -1 when no
        /// word is found.
        /// </summary>
        public static int GetWordStart(string inStr, int idxStart)
        {
            int iLen = inStr.Length;
            // Out-of-range starts are clamped into the string; an empty string gives -1.
            if (idxStart >= iLen)
                idxStart = (iLen - 1);
            if (idxStart < 0)
                idxStart = 0;
            int idx = idxStart;

            for ( ; idx < iLen; idx++)
            {
                char ch = inStr[idx];

                if (ch != ' ' && ch != ' ' && ch != 0x09 && ch != 0x0a && ch != 0x0d && ch != 0x0c)
                {
                    break;  //  found non-whitespace char
                }
            }
            if (idx >= iLen)
            {
                //  in any word-by-word reading mode, it is possible for long strings
                //  of letters to be highlighted, with no following white space. In
                //  that case, we need to backup to find the previous white space
                idx = idxStart;
                if (idx < iLen)
                {
                    // Walks left from idxStart to the nearest non-whitespace character.
                    for ( ; idx >= 0; idx--)
                    {
                        char ch = inStr[idx];

                        if (ch != ' ' && ch != ' ' && ch != 0x09 && ch != 0x0a && ch != 0x0d && ch != 0x0c)
                        {
                            break;  //  found non-whitespace char
                        }
                    }
                }
                if (idx < 0 || idx >= iLen)
                    return -1;
            }
            // When the scan did not move past idxStart, back up to the whitespace before the word.
            if (idx <= idxStart)
            {
                for ( ; idx >= 0; idx--)
                {
                    char ch = inStr[idx];

                    if (ch == ' ' || ch == ' ' || ch == 0x09 || ch == 0x0a || ch == 0x0d || ch == 0x0c)
                    {
                        break;  //  found whitespace char
                    }
                }

                // Turns the whitespace index, or -1 at the string start, into the word's first
                // index.
                idx++;  //  get to first non-whitespace char in word
            }

            return idx;
        }

        /// <summary>
        /// Skips leading whitespace and returns the bounds of the next word; false when startIndex
        /// is out of range or only whitespace remains.
        /// </summary>
        public static bool GetNextWord(string targetString, int startIndex, out int wordStartIndex, out int wordEndIndex, out int nextWordIndex)
        {
            wordStartIndex = -1;
            wordEndIndex = -1;
            nextWordIndex = startIndex;          //  default in case startIndex is beyond string length
            int iStrLength = targetString.Length;

            if (startIndex >= 0 && startIndex < iStrLength)
            {
                while (nextWordIndex < iStrLength)
                {
                    char ch = targetString[nextWordIndex];
                    if (ch == ' ' || ch == ' ' || ch == 0x09 || ch == 0x0d || ch == 0x0a|| ch == 0x0c)
                    {
                        if (wordStartIndex != -1)
                        {
                            // The end index is inclusive: the last non-whitespace character.
                            wordEndIndex = nextWordIndex - 1;
                            break;  //  done!
                        }
                        //  keep looking for first letter of word - skip this whitespace char
                    }
                    else
                    {
                        //  non-whitespace character
                        if (wordStartIndex == -1)
                        {
                            wordStartIndex = nextWordIndex;     //  found start of next word
                        }
                        //  else - just a random char in the middle of the word
                    }
                    nextWordIndex++;
                }

                //  nextWordIndex = either (iStrLength OR first whitespace character after the word, OR
                //                              character after last non-whitespace character in line)
                if (wordStartIndex == -1)
                {
                    return false;   //  end of line is all whitespace
                }

                if (wordEndIndex == -1)
                {
                    // word was at the end of the text
                    wordEndIndex = nextWordIndex - 1;
                }
                return true;
            }

            return false;   //  no next word found
        }

        /// <summary>
        /// Splits a BGR integer as produced by GetBkColor into bytes and returns "RRGGBB"; for
        /// 0x0000FF (red 255) the result is "FF0000".
        /// </summary>
        public static string TranslateColorValueToRGB(int colorValue)
        {
            // custom function to convert from the GetBkColor type value (BGR) to RGB
            int iOriginalValue = colorValue;

            // get the blue color
            int iBlue = 0;
            int iModVal = colorValue / (256 * 256);
            iBlue = iModVal * 256 * 256;
            colorValue -= iBlue;
            iBlue = iBlue / (256 * 256);

            int iGreen = 0;
            iModVal = colorValue / 256;
            iGreen = iModVal * 256;
            colorValue -= iGreen;
            iGreen = iGreen / 256;

            // get the red color
            int iRed = colorValue;

            // Values above 0xFFFFFF or below zero leave a blue part outside 0..255 and can fail
            // this check.
            if ((iBlue * 256 * 256 + iGreen * 256 + iRed) != iOriginalValue)
            {
                throw new ArgumentException("The provided value translated to RGB does not pass the value check.");
            }

            // translate it
            return String.Format("{0:X2}", iRed)
                + String.Format("{0:X2}", iGreen)
                + String.Format("{0:X2}", iBlue);

        }
    }
}
