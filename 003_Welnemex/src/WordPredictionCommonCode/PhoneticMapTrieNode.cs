/*
 * Stores phonetic sounds in a character trie, where a node carries a PhoneticMapPayload if a sound
 * ends there. AddSubstitueSounds builds paths through FindOrInjectNode, which links each new node
 * to its parent so that DeleteSound can prune empty branches upward. GetSubstitueSounds finds
 * loaded sounds that the start of a word can match. It tries each prefix length between the
 * shortest and longest sound added, walks the trie letter by letter in any case, collects whole
 * subtrees with EnumerateAllSounds, and keeps only keys the word starts with. The length bounds
 * live on the node that AddSubstitueSounds is called on.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Welnemex.WordPredictionCommonCode
{
    public class PhoneticMapTrieNode : IEnumerable<KeyValuePair<char, PhoneticMapTrieNode>>
    {
        #region Properties

        public char Letter { get; private set; }

        public int NextLevelCount { get { return _nextLevel.Count; } }

        public PhoneticMapPayload Payload { get; set; }

        public bool HasSubstitueSounds { get { return Payload != null && Payload.SubstitueSounds.Count > 0; } }

        #endregion Properties

        #region Member Variables

        Dictionary<char, PhoneticMapTrieNode> _nextLevel = new Dictionary<char, PhoneticMapTrieNode>();
        PhoneticMapTrieNode _parent;
        /// <summary>
        /// These hold the longest and shortest trimmed sound added through this node. The minimum
        /// starts at int.MaxValue so that the first sound added sets it; while nothing has been
        /// added, the loop in GetSubstitueSounds never runs.
        /// </summary>
        int _maxSoundLength;
        int _minSoundLength = int.MaxValue;

        #endregion Member Variables

        #region Construction

        public PhoneticMapTrieNode() { }

        public PhoneticMapTrieNode(char c) { this.Letter = c; }

        #endregion Construction

        public PhoneticMapTrieNode this[char c]
        {
            get
            {
                PhoneticMapTrieNode letterNode = null;
                return (_nextLevel.TryGetValue(c, out letterNode)) ? letterNode : null;
            }
            set
            {
                if (_nextLevel.ContainsKey(c))
                    _nextLevel[c] = value;
                else
                    _nextLevel.Add(c, value);
            }
        }

        /// <summary>
        /// Follows s one child at a time from this node. It returns null as soon as a letter is
        /// missing, and returns this node itself for an empty string.
        /// </summary>
        public PhoneticMapTrieNode this[string s]
        {
            get
            {
                PhoneticMapTrieNode letterNode = this;

                foreach (char letter in s)
                {
                    letterNode = letterNode[letter];

                    if (letterNode == null)
                        break;
                }

                return letterNode;
            }
        }

        #region helpers

        public IEnumerator<KeyValuePair<char, PhoneticMapTrieNode>> GetEnumerator() { return _nextLevel.GetEnumerator(); }

        System.Collections.IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        /// <summary>
        /// Creates missing nodes along sound and sets their _parent, which DeleteSound depends on.
        /// Nodes added directly through the char indexer get no parent.
        /// </summary>
        PhoneticMapTrieNode FindOrInjectNode(string sound)
        {
            PhoneticMapTrieNode letterNode = this;

            foreach (char letter in sound)
            {
                if (letterNode[letter] == null)
                    letterNode[letter] = new PhoneticMapTrieNode(letter) { _parent = letterNode };

                letterNode = letterNode[letter];
            }

            return letterNode;
        }

        /// <summary>
        /// Consumes suffix one letter at a time, while prefix records the letters actually
        /// followed. At each level it tries the letter as given, then its lower- and upper-case
        /// forms if they differ, so "Ph" from the root can follow both 'P' and 'p'. When suffix
        /// runs out, every sound under the reached node is collected, so matching "p" also returns
        /// "ph" and "pt" if those are loaded.
        /// </summary>
        void GetMatchingSounds(string suffix, string prefix, ref IDictionary<string, PhoneticMapPayload> results)
        {
            if (suffix.Length == 0)
            {
                EnumerateAllSounds(prefix, ref results);
                return;
            }

            string letter = suffix.Substring(0, 1);
            string lowerLetter = letter.ToLower();
            string upperLetter = letter.ToUpper();
            string rest = suffix.Substring(1);

            if (_nextLevel.ContainsKey(letter[0]))
                _nextLevel[letter[0]].GetMatchingSounds(rest, prefix + letter, ref results);

            if (!lowerLetter.Equals(letter) && _nextLevel.ContainsKey(lowerLetter[0]))
                _nextLevel[lowerLetter[0]].GetMatchingSounds(rest, prefix + lowerLetter, ref results);

            if (!upperLetter.Equals(letter) && _nextLevel.ContainsKey(upperLetter[0]))
                _nextLevel[upperLetter[0]].GetMatchingSounds(rest, prefix + upperLetter, ref results);
        }

        internal void EnumerateAllSounds(string prefix, ref IDictionary<string, PhoneticMapPayload> results)
        {
            // Only nodes with a payload become results, and a key already present keeps its first
            // payload. Children are visited in sorted char order, so results are added depth-first
            // in alphabetical order.
            if (Payload != null && !results.ContainsKey(prefix))
                results.Add(prefix, Payload);

            List<char> letters = _nextLevel.Keys.ToList();
            letters.Sort();

            foreach (char letter in letters)
            {
                PhoneticMapTrieNode nextLetterNode = _nextLevel[letter];

                nextLetterNode.EnumerateAllSounds(prefix + nextLetterNode.Letter.ToString(), ref results);
            }
        }

        /// <summary>
        /// Clears the length bounds, parent link and letter on every node below, then drops the
        /// children. The Payload of this node itself is left as it is.
        /// </summary>
        public void Reset()
        {
            _maxSoundLength = 0;
            _minSoundLength = int.MaxValue;
            _parent = null;
            Letter = '\0';

            foreach (PhoneticMapTrieNode node in _nextLevel.Values)
                node.Reset();

            _nextLevel.Clear();
        }

        /// <summary>
        /// Counts only nodes that have a payload, so empty nodes left behind by DeleteSound are not
        /// counted.
        /// </summary>
        public int LoadedSoundsCount()
        {
            IDictionary<string, PhoneticMapPayload> payloads = new Dictionary<string, PhoneticMapPayload>();

            EnumerateAllSounds(string.Empty, ref payloads);

            return payloads.Count;
        }

        #endregion helpers

        #region Operations

        public void AddSubstitueSounds(string sound, List<string> substitueSounds)
        {
            if (string.IsNullOrEmpty(sound))
                return;

            // A sound made only of whitespace trims to empty, so FindOrInjectNode returns this
            // node and the payload is attached here.
            sound = sound.Trim();

            if (sound.Length > _maxSoundLength)
                _maxSoundLength = sound.Length;

            if (sound.Length < _minSoundLength)
                _minSoundLength = sound.Length;

            PhoneticMapTrieNode letterNode = FindOrInjectNode(sound);

            if (letterNode == null)
                throw new System.IO.InvalidDataException("AddSubstitueSounds - Failed to find or inject trie word node.");

            // The payload is created even when substitueSounds is null, so the sound counts as
            // loaded with no substitutes.
            if (letterNode.Payload == null)
                letterNode.Payload = new PhoneticMapPayload();

            if (substitueSounds == null)
                return;

            foreach (string substitueSound in substitueSounds)
                letterNode.Payload.AddSubstitueSound(substitueSound.Trim());
        }

        public void DeleteSound(string sound)
        {
            if (string.IsNullOrEmpty(sound))
                return;

            PhoneticMapTrieNode letterNode = this[sound];

            if (letterNode == null || letterNode.Payload == null)
                return;

            letterNode.Payload = null;

            PhoneticMapTrieNode parentNode = letterNode._parent;

            // Prunes upward only along single-child chains. For a trie holding only "ph", deleting
            // it removes 'h' from 'p', then 'p' from the root. A parent with two or more children
            // stops the loop, and the emptied node stays in place without a payload.
            while (parentNode != null && parentNode._nextLevel.Count == 1)
            {
                PhoneticMapTrieNode childNode = parentNode._nextLevel.First().Value;

                if (childNode.Payload == null && childNode._nextLevel.Count == 0)
                    parentNode._nextLevel.Clear();
                else
                    break;

                letterNode = parentNode;
                parentNode = parentNode._parent;
            }
        }

        public void GetSubstitueSounds(string sound, ref IDictionary<string, PhoneticMapPayload> results)
        {
            if (string.IsNullOrEmpty(sound))
                return;

            IDictionary<string, PhoneticMapPayload> substitues = new Dictionary<string, PhoneticMapPayload>();

            // Prefix lengths run from the shortest to the longest loaded sound, capped by the word
            // length. With sounds of length 1 and 2 loaded, "phone" is searched as "p" and then as
            // "ph".
            int maxLength = sound.Length > _maxSoundLength ? _maxSoundLength : sound.Length;

            for (int i = _minSoundLength; i <= maxLength; ++i)
                GetMatchingSounds(sound.Substring(0, i), string.Empty, ref substitues);

            // An enumerated subtree can hold longer sounds such as "pho", so only keys that sound
            // starts with are passed to Helpers.AddRange.
            Helpers.AddRange(results, substitues.Where(x => sound.StartsWith(x.Key)));
        }

        #endregion Operations
    }
}
