/*
 * Holds the substitute sounds stored at one phonetic trie node as a list without duplicates, in
 * the order they were first added.
 */
using System;
using System.Collections.Generic;

namespace Welnemex.WordPredictionCommonCode
{
    public class PhoneticMapPayload
    {
        #region Member Variables

        List<string> _substitueSounds;

        #endregion Member Variables

        #region Properties

        public List<string> SubstitueSounds
        {
            get
            {
                if (_substitueSounds == null)
                    _substitueSounds = new List<string>();

                return _substitueSounds;
            }
        }

        #endregion Properties

        #region Operations

        /// <summary>
        /// Trims before the duplicate check, so " f" and "f" count as one entry. A null sound
        /// throws NullReferenceException at Trim.
        /// </summary>
        public void AddSubstitueSound(string sound)
        {
            sound = sound.Trim();

            if (!SubstitueSounds.Contains(sound))
                SubstitueSounds.Add(sound);
        }

        #endregion Operations
    }
}
