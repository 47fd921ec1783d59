/*
 * Static helpers turn text read from data files into typed values in a string-keyed dictionary.
 * GetFileText reads a file with a few retries. CheckFileValues then judges the parsed dictionary,
 * using a static set of file names that is shared by every caller. AddSynonyms, both
 * AddNumberValues overloads and AddNameWithoutSpaces add derived keys next to the existing ones,
 * and RemoveFields drops keys. TryParseNumber, GetNumberValue, GetDouble, GetPercent and
 * GetInteger convert text with the invariant culture. The last three map "N/A", "NaN", "-" and
 * empty text to null.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.IO;
using System.Security;
using System.Threading;
using Microsoft.VisualBasic;

/// <summary>
/// All members are static, and DeletedDataFiles is the only state they keep.
/// </summary>
internal class ProviderHelper
{
    /// <summary>
    /// Keyed by file name, separate from the per-symbol set in MsnMoneyCurrencies.
    /// </summary>
    private static HashSet<string> DeletedDataFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Returns -10 after the first empty read of a file (and deletes it), 0 with a static marker on
    /// later empty reads, and 1 when values exist.
    /// </summary>
    internal static int CheckFileValues(string fileName, IDictionary<string, object> values)
    {
        int result;
        if (values.Count == 0)
        {
            // The set ignores case, so "A.json" and "a.json" count as one file.
            if (!DeletedDataFiles.Contains(fileName))
            {
                try
                {
                    File.Delete(fileName);
                    // The name is added only after Delete succeeds, so a failed delete is tried
                    // again on the next empty read.
                    DeletedDataFiles.Add(fileName);
                }
                catch (Exception)
                {
                }
                // -10 is returned even when the delete threw.
                result = -10;
            }
            else
            {
                // Writing this marker into the caller's dictionary means its Count is no longer
                // zero afterwards.
                values["rtd_StaticValues"] = 1;
                result = 0;
            }
        }
        else
        {
            // Good data clears the name, so a later empty copy of the same file is deleted again.
            DeletedDataFiles.Remove(fileName);
            result = 1;
        }
        return result;
    }
    internal static string GetFileText(string fileName)
    {
        if (string.IsNullOrEmpty(fileName))
        {
            return null;
        }
        // Makes at most three attempts. It waits 100 ms only after a general IOException, such as
        // a locked file. Missing-file and access errors fall through without waiting, and all of
        // them still retry.
        int attempt = 0;
        do
        {
            try
            {
                return File.ReadAllText(fileName);
            }
            catch (FileNotFoundException)
            {
            }
            catch (DirectoryNotFoundException)
            {
            }
            catch (NotSupportedException)
            {
            }
            catch (UnauthorizedAccessException)
            {
            }
            catch (SecurityException)
            {
            }
            catch (IOException)
            {
                Thread.Sleep(100);
            }
            // attempt goes 0, 1, 2, so there are three reads, and a final IOException still sleeps
            // 100 ms before null is returned.
            attempt++;
        }
        while (attempt <= 2);
        return null;
    }
    internal static void AddSynonyms(IDictionary<string, object> values, string[,] synonyms)
    {
        // Column 0 is the source key and column 1 the target. Rows whose source is absent are
        // skipped, and a later row with the same target overwrites an earlier one.
        for (int i = 0; i < synonyms.GetLength(0); i++)
        {
            if (values.ContainsKey(synonyms[i, 0]))
            {
                values[synonyms[i, 1]] = values[synonyms[i, 0]];
            }
        }
    }
    internal static void AddNumberValues(IDictionary<string, object> values, IList<string> fields)
    {
        foreach (string field in fields)
        {
            object value = null;
            double number;
            // Missing fields and null values are skipped. Boxed types other than double and int,
            // such as long, get no "$" keys.
            if (values.TryGetValue(field, out value) && value != null)
            {
                if (value is string)
                {
                    if (TryParseNumber((string)value, out number))
                    {
                        // Names with no space get both "X$" and "X $". Names with spaces get only
                        // "X $".
                        if (field.IndexOf(' ') < 0)
                        {
                            // For example, field "Price" holding "12.5K" gets "Price$" = 12500 and
                            // "Price $" = 12500.
                            values[field + "$"] = number;
                        }
                        values[field + " $"] = number;
                    }
                }
                else
                {
                    // The boxed value is stored as it is, so an int stays an int rather than
                    // becoming a double.
                    if (value is double || value is int)
                    {
                        if (field.IndexOf(' ') < 0)
                        {
                            values[field + "$"] = value;
                        }
                        values[field + " $"] = value;
                    }
                }
            }
        }
    }
    internal static void AddNumberValues(IDictionary<string, object> values)
    {
        // Takes a snapshot first, because the dictionary is written to inside the loop.
        KeyValuePair<string, object>[] pairs = values.ToArray();
        checked
        {
            for (int i = 0; i < pairs.Length; i++)
            {
                KeyValuePair<string, object> pair = pairs[i];
                // Every key in the snapshot is handled, including names with spaces. A key that
                // already ends in "$", such as "Price$", gains "Price$$" and "Price$ $".
                if (pair.Value is string)
                {
                    double number;
                    if (TryParseNumber((string)pair.Value, out number))
                    {
                        values[pair.Key + "$"] = number;
                        values[pair.Key + " $"] = number;
                    }
                }
                else
                {
                    if (pair.Value is double || pair.Value is int)
                    {
                        values[pair.Key + "$"] = pair.Value;
                        values[pair.Key + " $"] = pair.Value;
                    }
                }
            }
        }
    }
    internal static void AddNameWithoutSpaces(IDictionary<string, object> values)
    {
        KeyValuePair<string, object>[] pairs = values.ToArray();
        checked
        {
            for (int i = 0; i < pairs.Length; i++)
            {
                KeyValuePair<string, object> pair = pairs[i];
                // Index greater than 0 skips keys that begin with a space. An existing key without
                // spaces is never overwritten.
                if (pair.Key.IndexOf(' ') > 0)
                {
                    // For example, "Mkt Cap" becomes "MktCap". When two spaced keys collapse to
                    // the same name, the first one in the snapshot wins.
                    string name = pair.Key.Replace(" ", "");
                    if (!values.ContainsKey(name))
                    {
                        values[name] = pair.Value;
                    }
                }
            }
        }
    }
    internal static void RemoveFields(IDictionary<string, object> values, IList<string> fields)
    {
        foreach (string key in fields)
        {
            // Removing an absent key just returns false, so fields not present are ignored.
            values.Remove(key);
        }
    }
    internal static object GetNumberValue(string value)
    {
        object result;
        double number;
        // The result is either a double or the unchanged input, so null and empty text pass
        // straight through.
        if (string.IsNullOrEmpty(value))
        {
            result = value;
        }
        else
        {
            if (TryParseNumber(value, out number))
            {
                result = number;
            }
            else
            {
                result = value;
            }
        }
        return result;
    }
    /// <summary>
    /// NumberStyles.Number allows white space, signs, thousands separators and a decimal point, but
    /// no exponent. So "1,200K" gives 1200000, "3 M" gives 3000000, and "1e3" fails. On failure v
    /// is 0.
    /// </summary>
    internal static bool TryParseNumber(string value, out double v)
    {
        bool result = false;
        double factor = 1.0;
        // Only one suffix is removed, and the check is case-sensitive: "2.5M" gives 2500000 and
        // "5%" gives 0.05. The value must not be null.
        if (value.EndsWith("B", StringComparison.Ordinal))
        {
            factor = 1000000000.0;
            value = value.Remove(value.Length - 1);
        }
        else
        {
            if (value.EndsWith("M", StringComparison.Ordinal))
            {
                factor = 1000000.0;
                value = value.Remove(value.Length - 1);
            }
            else
            {
                if (value.EndsWith("K", StringComparison.Ordinal))
                {
                    factor = 1000.0;
                    value = value.Remove(value.Length - 1);
                }
                else
                {
                    if (value.EndsWith("T", StringComparison.Ordinal))
                    {
                        factor = 1000000000000.0;
                        value = value.Remove(value.Length - 1);
                    }
                    else
                    {
                        if (value.EndsWith("%", StringComparison.Ordinal))
                        {
                            factor = 0.01;
                            value = value.Remove(value.Length - 1);
                        }
                    }
                }
            }
        }
        // The factor applies after parsing, so "-5%" gives -0.05.
        if (double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out v))
        {
            v *= factor;
            result = true;
        }
        return result;
    }
    internal static object GetDouble(string value)
    {
        object result;
        double number = 0.0;
        // The placeholder checks are case-sensitive, so "n/a" is not null; it fails both parses
        // and comes back as text.
        if (string.IsNullOrEmpty(value) || string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal) || string.Equals(value, "-", StringComparison.Ordinal))
        {
            result = null;
        }
        else
        {
            // Unlike TryParseNumber, exponents are allowed here but letter suffixes are not.
            // "2.5M" is returned as text.
            if (double.TryParse(value, NumberStyles.Number | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out number))
            {
                result = number;
            }
            else
            {
                // A second try for percent text: "1.5%" gives 0.015.
                if (double.TryParse(value.Replace("%", ""), NumberStyles.Number | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out number))
                {
                    result = number / 100.0;
                }
                else
                {
                    result = value;
                }
            }
        }
        return result;
    }
    internal static object GetPercent(string value)
    {
        object result;
        double number = 0.0;
        if (string.IsNullOrEmpty(value) || string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal) || string.Equals(value, "-", StringComparison.Ordinal))
        {
            result = null;
        }
        else
        {
            // The division by 100 happens whether or not a "%" was present, so "12" and "12%" both
            // give 0.12.
            if (double.TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, out number))
            {
                result = number / 100.0;
            }
            else
            {
                result = value;
            }
        }
        return result;
    }
    internal static object GetInteger(string value)
    {
        object result;
        int intValue = 0;
        long longValue = 0L;
        // No decimal point is allowed, so "1.5" fails both parses and is returned as text.
        // "3,000,000,000" overflows int and becomes a long.
        if (string.IsNullOrEmpty(value) || string.Equals(value, "N/A", StringComparison.Ordinal) || string.Equals(value, "NaN", StringComparison.Ordinal) || string.Equals(value, "-", StringComparison.Ordinal))
        {
            result = null;
        }
        else
        {
            // Falls back to long only when the value does not fit in an int. Otherwise the
            // original text is returned.
            if (int.TryParse(value, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out intValue))
            {
                result = intValue;
            }
            else
            {
                if (long.TryParse(value, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out longValue))
                {
                    result = longValue;
                }
                else
                {
                    result = value;
                }
            }
        }
        return result;
    }
}
