/*
 * Helpers that read cached data files and turn the loose strings parsed from them into typed
 * numbers and extra lookup keys. GetFileText reads a file with retries. CheckFileValues uses
 * whether parsing produced any values to choose between deleting the file and waiting, marking the
 * values static, or accepting them. The Add methods enrich a value dictionary in place, and the
 * Get methods convert one string, returning null for placeholder text and the original string when
 * no number can be read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Globalization;
using System.Threading;
using Microsoft.VisualBasic;
using System.Security;

internal class ProviderHelper
{
    /// <summary>
    /// Shared by every caller in the process. It holds files already deleted for parsing to
    /// nothing, so a second empty parse of the same file is treated as final.
    /// </summary>
    static private HashSet<string> DeletedDataFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

    public ProviderHelper()
    {
    }

    /// <summary>
    /// Returns -10 on the first empty result for a file, after trying to delete it. A later empty
    /// result for the same file returns 0 with rtd_StaticValues set to 1. A non-empty result
    /// returns 1.
    /// </summary>
    static internal int CheckFileValues(string fileName, IDictionary<string, object> values)
    {
        if (values.Count == 0)
        {
            if (!DeletedDataFiles.Contains(fileName))
            {
                try
                {
                    File.Delete(fileName);
                    // The name is recorded only after a successful delete, so a file that could
                    // not be deleted is tried again next time.
                    DeletedDataFiles.Add(fileName);
                }
                catch (Exception)
                {
                }
                // we deleted the data file, wait for it to replaced
                return -10;
            }
            values["rtd_StaticValues"] = 1;
            return 0;
        }
        // Good data clears the record, so a later empty result starts the delete-and-wait cycle
        // again.
        DeletedDataFiles.Remove(fileName);
        return 1;   // data is good
    }

    static internal string GetFileText(string fileName)
    {
        if (string.IsNullOrEmpty(fileName))
            return null;

        // Three attempts; null after all fail or for a null or empty name. FileNotFoundException
        // and DirectoryNotFoundException derive from IOException, so they must be caught before
        // it; only other IO errors get the 100 ms pause.
        for (int i = 0; i <= 2; i++)
        {
            try
            {
                return File.ReadAllText(fileName);
            }
            catch (FileNotFoundException)
            {
                // don't sleep, just try again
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
                // sleep and try again
                Thread.Sleep(100);
            }
        }
        return null;
    }

    /// <summary>
    /// Each row copies the value under column 0 to the name in column 1, overwriting what is there.
    /// Rows whose source key is absent are skipped.
    /// </summary>
    static internal void AddSynonyms(IDictionary<string, object> values, string[,] synonyms)
    {
        for (int i = 0; i <= synonyms.GetLength(0) - 1; i++)
        {
            if (values.ContainsKey(synonyms[i, 0]))
                values[synonyms[i, 1]] = values[synonyms[i, 0]];
        }
    }

    /// <summary>
    /// For each listed field that holds an int, a double, or a string TryParseNumber accepts, the
    /// number is stored under two more names. For example, "Bid" = "1.5K" adds "Bid$" and "Bid $",
    /// both 1500.0. Ints and doubles are copied unconverted.
    /// </summary>
    static internal void AddNumberValues(IDictionary<string, object> values, IList<string> fields)
    {
        foreach (string key in fields)
        {
            object value = null;
            if (values.TryGetValue(key, out value) && value != null)
            {
                double d = default(double);
                if (value is string)
                {
                    if (TryParseNumber((string)value, ref d))
                    {
                        // we only want to add the $ value if 
                        // there are no spaces in the name
                        if (key.IndexOf(' ') < 0)
                            values[key + "$"] = d;
                        values[key + " $"] = d;
                    }
                }
                else if (value is double || value is int)
                {
                    // we only want to add the $ value if 
                    // there are no spaces in the name
                    if (key.IndexOf(' ') < 0)
                        values[key + "$"] = value;
                    values[key + " $"] = value;
                }
            }
        }
    }

    /// <summary>
    /// Like the overload above but for every entry, and "$" is added even to names with spaces.
    /// </summary>
    static internal void AddNumberValues(IDictionary<string, object> values)
    {
        // Snapshot, so keys can be added during the loop; keys added here are not revisited.
        var pairs = values.ToArray();
        for (int i = 0; i < pairs.Length; i++)
        {
            var kvp = pairs[i];
            double d = default(double);
            if (kvp.Value is string)
            {
                if (TryParseNumber((string)kvp.Value, ref d))
                {
                    values[kvp.Key + "$"] = d;
                    values[kvp.Key + " $"] = d;
                }
            }
            else if (kvp.Value is double || kvp.Value is int)
            {
                values[kvp.Key + "$"] = kvp.Value;
                values[kvp.Key + " $"] = kvp.Value;
            }
        }
    }

    /// <summary>
    /// "Prev Close" also becomes "PrevClose". Only a space after the first character counts, and an
    /// existing key is never replaced.
    /// </summary>
    internal static void AddNameWithoutSpaces(IDictionary<string, object> values)
    {
        var pairs = values.ToArray();
        for (int i = 0; i < pairs.Length; i++)
        {
            var kvp = pairs[i];
            if (kvp.Key.IndexOf(' ') > 0)
            {
                string key = kvp.Key.Replace(" ", "");
                if (!values.ContainsKey(key))
                    values[key] = kvp.Value;
            }
        }
    }


    static internal void RemoveFields(IDictionary<string, object> values, IList<string> fields)
    {
        foreach (string key in fields)
        {
            values.Remove(key);
        }
    }



    /// <summary>
    /// A double when TryParseNumber succeeds, otherwise the input unchanged, null and empty
    /// included.
    /// </summary>
    static internal object GetNumberValue(string value)
    {
        if (string.IsNullOrEmpty(value))
            return value;

        double d = default(double);
        if (TryParseNumber(value, ref d))
        {
            return d;
        }
        return value;
    }

    /// <summary>
    /// Strips one case-sensitive suffix and scales the rest: B by 1e9, M by 1e6, K by 1e3, T by
    /// 1e12, % by 0.01. So "2.5M" gives 2500000 and "12%" gives 0.12. Invariant culture with
    /// NumberStyles.Number accepts thousands separators and signs but not exponents. The value must
    /// not be null.
    /// </summary>
    static internal bool TryParseNumber(string value, ref double v)
    {
        double multiplier = 1;
        if (value.EndsWith("B", StringComparison.Ordinal))
        {
            multiplier = 1000000000;
            value = value.Remove(value.Length - 1);
        }
        else if (value.EndsWith("M", StringComparison.Ordinal))
        {
            multiplier = 1000000;
            value = value.Remove(value.Length - 1);
        }
        else if (value.EndsWith("K", StringComparison.Ordinal))
        {
            multiplier = 1000;
            value = value.Remove(value.Length - 1);
        }
        else if (value.EndsWith("T", StringComparison.Ordinal))
        {
            multiplier = 1000000000000;
            value = value.Remove(value.Length - 1);
        }
        else if (value.EndsWith("%", StringComparison.Ordinal))
        {
            multiplier = .01;
            value = value.Remove(value.Length - 1);
        }
        if (double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out v))
        {
            v = v * multiplier;
            return true;
        }
        return false;
    }

    /// <summary>
    /// Null for empty input and the placeholders "N/A", "NaN" and "-"; otherwise a double,
    /// exponents allowed.
    /// </summary>
    static internal object GetDouble(string value)
    {
        if (string.IsNullOrEmpty(value)
            || string.Equals(value, "N/A", StringComparison.Ordinal)
            || string.Equals(value, "NaN", StringComparison.Ordinal)
            || string.Equals(value, "-", StringComparison.Ordinal)
            )
            return null;

        double d = 0;
        if (double.TryParse(value, NumberStyles.Number | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out d))
        {
            return d;
        }
        else
        {
            // Percent fallback: "2.5%" fails the first parse, then 2.5 / 100 gives 0.025. Text
            // still unparsed comes back as the string.
            if (double.TryParse(value.Replace("%", ""), NumberStyles.Number | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out d))
            {
                return d / 100;
            }
            else
            {
                return value;
            }
        }
    }

    /// <summary>
    /// Always divides by 100, so "2.5" and "2.5%" both give 0.025.
    /// </summary>
    static internal object GetPercent(string value)
    {
        if (string.IsNullOrEmpty(value)
            || string.Equals(value, "N/A", StringComparison.Ordinal)
            || string.Equals(value, "NaN", StringComparison.Ordinal)
            || string.Equals(value, "-", StringComparison.Ordinal)
            )
            return null;

        double d = 0;
        if (double.TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, out d))
        {
            return d / 100;
        }
        else
        {
            return value;
        }
    }
    /// <summary>
    /// Int first, then long, so "3,000,000,000" returns a long. Decimals fail both and return the
    /// string.
    /// </summary>
    static internal object GetInteger(string value)
    {
        if (string.IsNullOrEmpty(value)
            || string.Equals(value, "N/A", StringComparison.Ordinal)
            || string.Equals(value, "NaN", StringComparison.Ordinal)
            || string.Equals(value, "-", StringComparison.Ordinal)
            )
            return null;

        int i = 0;
        long j = 0;
        if (int.TryParse(value, NumberStyles.AllowThousands | NumberStyles.AllowLeadingSign | NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite, CultureInfo.InvariantCulture, out i))
        {
            return i;
        }
        else
        {
            if (long.TryParse(value, NumberStyles.AllowThousands | NumberStyles.AllowLeadingSign | NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite, CultureInfo.InvariantCulture, out j))
            {
                return j;
            }
            else
            {
                return value;
            }
        }
    }

}
