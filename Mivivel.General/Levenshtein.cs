/*
 * Computes edit distance by filling the dynamic-programming table row by row, keeping only the
 * previous and current rows and swapping them after each character of s.
 */
using System;

namespace Mivivel.General.StringRoutines
{
    public static class Levenshtein
    {
        /// <summary>
        /// Number of single-character insertions, deletions and substitutions that turn s into t.
        /// </summary>
        public static int LevenshteinDistance(string s, string t)
        {
            // Null counts as empty, so a distance to null is the other string's length.
            s = s ?? string.Empty;
            t = t ?? string.Empty;
            int[] previous = new int[t.Length + 1];
            int[] current = new int[t.Length + 1];
            for (int j = 0; j <= t.Length; j++)
                previous[j] = j;
            for (int i = 1; i <= s.Length; i++)
            {
                current[0] = i;
                for (int j = 1; j <= t.Length; j++)
                {
                    int cost = s[i - 1] == t[j - 1] ? 0 : 1;
                    current[j] = Math.Min(Math.Min(current[j - 1] + 1, previous[j] + 1), previous[j - 1] + cost);
                }
                int[] swap = previous;
                previous = current;
                current = swap;
            }
            // After the last swap, previous holds the final row. For "ab" and "b", previous goes
            // [0,1], [1,1], [2,1], giving 1.
            return previous[t.Length];
        }
    }
}
