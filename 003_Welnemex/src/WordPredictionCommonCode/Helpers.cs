/*
 * Extension methods that merge key/value pairs into an existing dictionary without overwriting
 * anything. A pair is added only when its key is absent, so entries already in dest, and earlier
 * pairs in additions, win over later ones. A null additions argument leaves dest unchanged.
 */
using System.Collections.Generic;
using System.Linq;

// ReSharper disable once CheckNamespace
namespace Welnemex.WordPredictionCommonCode
{
    public static class Helpers
    {
        public static void AddRange<T, S>(this IDictionary<T, S> dest, IDictionary<T, S> additions)
        {
            if (additions == null)
            {
                return;
            }

            foreach (var key in additions)
            {
                // A key that is already present, or was added earlier in this loop, is skipped, so
                // Add never meets a duplicate.
                if (!(dest.ContainsKey(key.Key)))
                {
                    dest.Add(key.Key, key.Value);
                }
            }
        }

        public static void AddRange<T, S>(this IDictionary<T, S> dest, IEnumerable<KeyValuePair<T, S>> additions)
        {
            if (additions == null)
            {
                return;
            }

            foreach (var key in additions)
            {
                if (!(dest.ContainsKey(key.Key)))
                {
                    dest.Add(key.Key, key.Value);
                }
            }
        }

        /// <summary>
        /// This overload is chosen for sorted input such as OrderResults output; pairs are added in
        /// sorted order.
        /// </summary>
        public static void AddRange<T, S>(this IDictionary<T, S> dest, IOrderedEnumerable<KeyValuePair<T, S>> additions)
        {
            if (additions == null)
            {
                return;
            }

            foreach (var key in additions)
            {
                if (!(dest.ContainsKey(key.Key)))
                {
                    dest.Add(key.Key, key.Value);
                }
            }
        }
    }
}
