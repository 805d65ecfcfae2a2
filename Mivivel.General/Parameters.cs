using System;
using System.Collections.Generic;
using System.Globalization;

namespace Mivivel.General.VB6Interface
{
    /// <summary>
    /// Named values passed between a caller and a converter as a string array of "Name:Value"
    /// fields. Only the first separator splits a field, so a value may itself hold ':' (paths) or
    /// '|' (file lists). Empty array slots are skipped.
    /// </summary>
    public class Parameters
    {
        private readonly List<KeyValuePair<string, string>> m_values = new List<KeyValuePair<string, string>>();

        public Parameters()
        {
        }

        public Parameters(ref string[] fields, string separator)
        {
            if (fields == null)
                return;
            foreach (string field in fields)
            {
                if (string.IsNullOrEmpty(field))
                    continue;
                int pos = field.IndexOf(separator, StringComparison.Ordinal);
                if (pos < 0)
                    SetValue(field, string.Empty);
                else
                    SetValue(field.Substring(0, pos), field.Substring(pos + separator.Length));
            }
        }

        /// <summary>
        /// Replaces the value of an existing name, or appends the name at the end.
        /// </summary>
        public void SetValue(string name, string value)
        {
            int index = m_values.FindIndex(p => p.Key.Equals(name, StringComparison.OrdinalIgnoreCase));
            var pair = new KeyValuePair<string, string>(name, value ?? string.Empty);
            if (index < 0)
                m_values.Add(pair);
            else
                m_values[index] = pair;
        }

        /// <summary>
        /// Returns false and leaves value unchanged when the name is missing.
        /// </summary>
        public bool ParseValue(string name, ref string value)
        {
            int index = m_values.FindIndex(p => p.Key.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (index < 0)
                return false;
            value = m_values[index].Value;
            return true;
        }

        /// <summary>
        /// Numbers are read in the current culture, as the callers write them. A missing name or a
        /// value that is no number returns false and leaves value unchanged.
        /// </summary>
        public bool ParseValue(string name, ref int value)
        {
            return ParseNumber(name, ref value, NumberStyles.Integer, int.TryParse);
        }

        public bool ParseValue(string name, ref uint value)
        {
            return ParseNumber(name, ref value, NumberStyles.Integer, uint.TryParse);
        }

        public bool ParseValue(string name, ref double value)
        {
            return ParseNumber(name, ref value, NumberStyles.Float | NumberStyles.AllowThousands, double.TryParse);
        }

        private delegate bool TryParser<T>(string text, NumberStyles styles, IFormatProvider provider, out T result);

        private bool ParseNumber<T>(string name, ref T value, NumberStyles styles, TryParser<T> tryParse)
        {
            string text = null;
            T result;
            if (!ParseValue(name, ref text) || !tryParse(text, styles, CultureInfo.CurrentCulture, out result))
                return false;
            value = result;
            return true;
        }

        /// <summary>
        /// Writes the fields into the array, growing it when they do not fit; slots after the last
        /// field are cleared.
        /// </summary>
        public void CopyToArray(ref string[] fields, string separator)
        {
            if (fields == null || fields.Length < m_values.Count)
                Array.Resize(ref fields, m_values.Count);
            for (int i = 0; i < fields.Length; i++)
                fields[i] = i < m_values.Count ? m_values[i].Key + separator + m_values[i].Value : null;
        }
    }
}
