/*
 * Reads Yahoo option-chain data for one option contract, named by a list of keys, and maps it into
 * a value dictionary. GetDataKey names a cache file per underlying and expiration, GetDataUrl
 * builds the request for that chain, and GetDataFromFile later parses the downloaded file, as
 * either JSON or an HTML page, by finding the contract's option code in it. When the contract is
 * absent it reports neighbouring strikes instead and may delete the cached file. When it is
 * present it copies the quote fields and derives mark, previous close and percent change. HTML
 * pages also feed a persisted table of expiration dates held in static fields.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace RenlaLix
{
    /// <summary>
    /// Every field is static, so all instances share the cache directory, the deleted-file set and
    /// the expiration-date table.
    /// </summary>
    public class YahooFinanceOptions :
        IDataProvider3
    {
        /// <summary>
        /// Set by Initialize and read by LoadExpirationDates only when ExpDateFileName is still
        /// unset; because it is static, the last Initialize call wins for every instance.
        /// </summary>
        private static string DataCacheDirectory;

        public YahooFinanceOptions()
        {
        }

        /// <summary>
        /// A null dictionary or a missing key leaves the previously stored directory in place
        /// rather than clearing it.
        /// </summary>
        public void Initialize(IDictionary<string, object> settings)
        {
            if ((settings != null)
                && settings.ContainsKey("DataCacheDirectory"))
                DataCacheDirectory = Conversions.ToString(settings["DataCacheDirectory"]);
        }

        /// <summary>
        /// Each row pairs a canonical column name (index 0) with one alternate spelling (index 1);
        /// several rows can share a canonical name.
        /// </summary>
        private static string[,] ColumnSynonyms = 
        {
            { "OptionCode", "Option Code" },
            { "OptionSymbol", "Option Symbol" },
            { "ChangeInPercent", "Change in Percent" },
            { "ChangeInPercent", "PercentChange" },
            { "ChangeInPercent", "Percent Change" },
            { "ChangeInPercent", "ChangePercent" },
            { "ChangeInPercent", "Change Percent" },
            { "ChangeInPercent", "% Change" },
            { "PreviousClose", "PrevClose" },
            { "PreviousClose", "Prev Close" },
            { "PreviousClose", "Previous Close" },
            { "ExpDate", "Exp Date" },
            { "ExpDate", "Expire Date" },
            { "ExpDate", "ExpireDate" },
            { "ExpDate", "Exp" },
            { "ExpDate", "Expiry" },
            { "OpenInt", "Open Int" },
            { "OpenInt", "Open Interest" },
            { "OpenInt", "OpenInterest" },
            { "ImpVol", "Implied Volatility" },
            { "ImpVol", "ImpliedVolatility" },
            { "ImpVol", "Imp Vol" }
        };

        public void GetSynonyms(IDictionary<string, string> synonyms)
        {
            // Maps alternate spelling to canonical name, overwriting any entry already present for
            // that spelling; a null dictionary is ignored.
            if (synonyms != null)
                for (int i = 0; i < ColumnSynonyms.GetLength(0); i++)
                    synonyms[ColumnSynonyms[i, 1]] = ColumnSynonyms[i, 0];
        }

        /// <summary>
        /// Every strike and type of one underlying and expiration share one cache file, so one
        /// download serves them all; the date part is six digits in year, month, day order. Returns
        /// null for empty keys or when no symbol is parsed.
        /// </summary>
        public string GetDataKey(IList<string> keys)
        {
            if ((keys == null)
                || (keys.Count == 0))
                return null;
            string code = null;
            string symbol = null;
            DateTime expDate = default;
            double strike = default;
            string optionType = null;
            OptionHelper.GetOptionParameters(keys, ref code, ref symbol, ref expDate, ref strike, ref optionType);
            if (string.IsNullOrEmpty(symbol))
                return null;
            return OptionHelper.GetStockSymbol(symbol) + "-" + expDate.ToString("yyMMdd", CultureInfo.InvariantCulture) + ".json";
        }

        /// <summary>
        /// Case-insensitive set of cache paths that GetDataFromFile deleted because neither the
        /// contract nor an exact-or-upper neighbour was found; it stops repeated delete attempts,
        /// and a path leaves the set once a file there yields the contract.
        /// </summary>
        private static HashSet<string> DeletedDataFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Returns null on empty keys or a missing symbol; otherwise the result has the underlying
        /// in the path and the expiration as a date parameter.
        /// </summary>
        public string GetDataUrl(IList<string> keys)
        {
            if ((keys == null)
                || (keys.Count == 0))
                return null;
            string code = null;
            string symbol = null;
            DateTime expDate = default;
            double strike = default;
            string optionType = null;
            OptionHelper.GetOptionParameters(keys, ref code, ref symbol, ref expDate, ref strike, ref optionType);
            if (string.IsNullOrEmpty(symbol))
                return null;
            string stockSymbol;
            // A symbol longer than one character that ends in "7" loses that character in the path
            // and also gets the "size=mini" parameter below; a bare "7" is kept as is.
            if ((symbol.Length > 1)
                && symbol.EndsWith("7", StringComparison.Ordinal))
                stockSymbol = symbol.Substring(0, symbol.Length - 1);
            else
                stockSymbol = symbol;
            var queryString = new StringBuilder();
            queryString.Append("http://query1.finance.yahoo.com/v7/finance/options/");
            queryString.Append(stockSymbol);
            string separator = "?";
            // The expiration becomes seconds since the Unix epoch; see GetYahooCodeFromDate.
            string yahooDate = GetYahooCodeFromDate(expDate);
            queryString.Append(separator);
            queryString.Append("date=");
            queryString.Append(yahooDate);
            // After the first parameter the separator switches, so any later parameter is joined
            // with "&".
            separator = "&";
            if ((symbol.Length > 1)
                && symbol.EndsWith("7", StringComparison.Ordinal))
            {
                queryString.Append(separator);
                queryString.Append("size=mini");
            }
            return queryString.ToString();
        }

        /// <summary>
        /// Returns -1 for missing arguments, -10 when the file text is empty, and 0 otherwise,
        /// including when no symbol is parsed or the contract is not in the file.
        /// </summary>
        public int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName)
        {
            if ((keys == null)
                || (keys.Count == 0)
                || (values == null)
                || string.IsNullOrEmpty(fileName))
                return -1;
            string code = null;
            string symbol = null;
            DateTime expDate = default;
            double strike = default;
            string optionType = null;
            OptionHelper.GetOptionParameters(keys, ref code, ref symbol, ref expDate, ref strike, ref optionType);
            if (string.IsNullOrEmpty(symbol))
                return 0;
            string text = ProviderHelper.GetFileText(fileName);
            if (string.IsNullOrEmpty(text))
                return -10;
            // Text starting with "{" is handled as JSON; anything else is handled as an HTML page.
            bool isJson = text.StartsWith("{", StringComparison.Ordinal);
            // Only the HTML page carries the expiration-date option list, so only it updates the
            // shared date table.
            if (!isJson)
                SaveExpirationDates(text, fileName);
            string optionCode = OptionHelper.GetYahooOptionCode(symbol, expDate, strike, optionType);
            int index = text.IndexOf(optionCode, StringComparison.Ordinal);
            // Fallback for symbols containing '%', '^' or '.': leading characters are dropped from
            // the code one at a time, up to symbol.Length - 1 of them, and the first suffix found
            // in the text replaces the code. With a four-character symbol, suffixes starting at
            // offsets 1, 2 and 3 are tried.
            if ((index < 0)
                && (symbol.IndexOfAny(new[] { '%', '^', '.' }) >= 0))
                for (int s = 1; s < symbol.Length; s++)
                {
                    index = text.IndexOf(optionCode.Substring(s), StringComparison.Ordinal);
                    if (index >= 0)
                    {
                        optionCode = optionCode.Substring(s);
                        break;
                    }
                }
            // These are stored before either branch runs because the neighbour-strike search reads
            // values["Strike"].
            values["OptionSymbol"] = symbol;
            values["OptionCode"] = optionCode;
            // One trailing "7" or "1" is removed to give the underlying symbol.
            values["Symbol"] = symbol.EndsWith("7", StringComparison.Ordinal) || symbol.EndsWith("1", StringComparison.Ordinal) ? symbol.Substring(0, symbol.Length - 1) : symbol;
            values["ExpDate"] = expDate;
            values["Strike"] = strike;
            values["Type"] = optionType;
            // Contract not found: neighbours are searched over the whole text. If an exact or
            // upper neighbour was recorded, the static-values flag is set. Otherwise the file is
            // deleted once, any delete error is ignored, and the path is remembered so later calls
            // do not retry.
            if (index < 0)
            {
                if (isJson)
                    FindJsonNeighborStrikes(text, @"""contractSymbol"":""", optionCode, values);
                else
                    FindHtmlNeighborStrikes(text, ">", optionCode, values);
                if (values.ContainsKey("Strike+0") || values.ContainsKey("Strike-0"))
                    values["rtd_StaticValues"] = 1;
                else if (!DeletedDataFiles.Contains(fileName))
                    try
                    {
                        File.Delete(fileName);
                        DeletedDataFiles.Add(fileName);
                    }
                    catch (Exception)
                    {
                    }
                return 0;
            }
            // The contract was found, so the path is dropped from the set and a later miss may
            // delete the file again.
            DeletedDataFiles.Remove(fileName);
            if (isJson)
                GetJsonData(text, index, optionCode, values);
            else
                GetHtmlData(text, index, optionCode, values);

            // Make sure that the strike value is what was requested. This should be found in the file,
            // but if strike doesn't have enough significant digits, then it won't.
            values["Strike"] = strike;
            return 0;
        }

        /// <summary>
        /// Walks back from the match to the nearest "{" and takes text up to the next "}" as the
        /// contract object. It splits that on commas, then on colons and quotes, so "bid":1.25
        /// becomes the name bid and the string "1.25". Raw fields land under their JSON names.
        /// Numeric ones are then re-parsed and copied under canonical names, with bid, ask and
        /// volume overwriting their own keys.
        /// </summary>
        private static void GetJsonData(string text, int index, string optionCode, IDictionary<string, object> values)
        {
            index = text.Substring(0, index).LastIndexOf("{", StringComparison.Ordinal);
            string s = text.Substring(index + 1, text.IndexOf("}", index, StringComparison.Ordinal) - index - 1);
            string[] nameValues = s.Split(',');
            for (int i = 0; i < nameValues.Length; i++)
            {
                // RemoveEmptyEntries drops the empty pieces produced where a quote sits next to a
                // colon.
                string[] nameValue = nameValues[i].Split(new[] { ':', '"' }, StringSplitOptions.RemoveEmptyEntries);
                values[nameValue[0]] = nameValue[1];
            }
            double? last = GetDoubleValue(values, "lastPrice", "Last");
            double? bid = GetDoubleValue(values, "bid");
            double? ask = GetDoubleValue(values, "ask");
            double? change = GetDoubleValue(values, "change", "Change");
            GetDoubleValue(values, "impliedVolatility", "ImpVol");
            GetIntegerValue(values, "volume");
            GetIntegerValue(values, "openInterest", "OpenInt");
            // Mark is the bid/ask midpoint, for example 1.20 and 1.30 give 1.25; if either is
            // missing it is set to 0.
            if (bid.HasValue && ask.HasValue)
                values["Mark"] = (bid.Value + ask.Value) / 2d;
            else
                values["Mark"] = 0;
            // Previous close is last minus change: last 2.50 and change 0.50 give 2.00, and
            // ChangeInPercent becomes 0.25, a fraction rather than a value times 100. A zero
            // previous close skips both, which avoids division by zero.
            if (last.HasValue && change.HasValue)
            {
                double prevClose = last.Value - change.Value;
                if (prevClose != 0d)
                {
                    values["PreviousClose"] = prevClose;
                    values["ChangeInPercent"] = change.Value / prevClose;
                }
            }

            // Find neighboring strikes
            int start = text.Substring(0, index - 1).LastIndexOf("{", StringComparison.Ordinal);
            // The window runs from the previous object through the next one, so the neighbour
            // search sees the adjacent contracts. If no later "}" exists, IndexOf gives -1 and end
            // becomes 0, which the check below catches.
            int end = text.IndexOf("}", index + s.Length + 2, StringComparison.Ordinal) + "}".Length;
            // Fallbacks: with no earlier "{" the window starts at the current object, and with no
            // later "}" it ends at the current object's end.
            if (start < 0)
                start = index;
            if (end < 10)
                end = index + s.Length;
            FindJsonNeighborStrikes(text.Substring(start, end - start), @"""contractSymbol"":""", optionCode, values);
        }

        /// <summary>
        /// Writes the parsed number back under the same key it read.
        /// </summary>
        private static double? GetDoubleValue(IDictionary<string, object> values, string name)
        {
            return GetDoubleValue(values, name, name);
        }

        /// <summary>
        /// Reads the named entry and parses it with invariant culture and NumberStyles.Any, storing
        /// the double under outputName. A missing or unparsable value returns null and leaves
        /// values unchanged.
        /// </summary>
        private static double? GetDoubleValue(IDictionary<string, object> values, string name, string outputName)
        {
            object value = null;
            if (!values.TryGetValue(name, out value))
                return null;
            if (!double.TryParse(Conversions.ToString(value), NumberStyles.Any, CultureInfo.InvariantCulture, out double d))
                return null;
            values[outputName] = d;
            return d;
        }

        private static long? GetIntegerValue(IDictionary<string, object> values, string name)
        {
            return GetIntegerValue(values, name, name);
        }

        /// <summary>
        /// Works like the double version but parses a long, so a value with a non-zero fractional
        /// part does not parse.
        /// </summary>
        private static long? GetIntegerValue(IDictionary<string, object> values, string name, string outputName)
        {
            object value = null;
            if (!values.TryGetValue(name, out value))
                return null;
            if (!long.TryParse(Conversions.ToString(value), NumberStyles.Any, CultureInfo.InvariantCulture, out long i))
                return null;
            values[outputName] = i;
            return i;
        }

        /// <summary>
        /// Backs up from the match to the nearest "&lt;tr" and takes the row through "&lt;/tr&gt;";
        /// the +5 keeps the closing tag. Cells are read by position: 2 last, 3 bid, 4 ask, 5
        /// change, 7 volume, 8 open interest, 9 implied volatility as a percent. With ten or fewer
        /// cells only the neighbour search runs.
        /// </summary>
        private static void GetHtmlData(string text, int index, string optionCode, IDictionary<string, object> values)
        {
            index = text.Substring(0, index).LastIndexOf("<tr", StringComparison.Ordinal);
            string s = text.Substring(index, text.IndexOf("</tr>", index, StringComparison.Ordinal) - index + 5);
            var list = new List<string>();
            ExtractHtmlRowValues(s, list);
            if (list.Count > 9)
            {
                object last = ProviderHelper.GetDouble(list[2]);
                object bid = ProviderHelper.GetDouble(list[3]);
                object ask = ProviderHelper.GetDouble(list[4]);
                object change = ProviderHelper.GetDouble(list[5]);
                values["Last"] = last;
                values["Bid"] = bid;
                values["Ask"] = ask;
                values["Change"] = change;
                values["Volume"] = ProviderHelper.GetInteger(list[7]);
                values["OpenInt"] = ProviderHelper.GetInteger(list[8]);
                values["ImpVol"] = ProviderHelper.GetPercent(list[9]);
                // Unlike the JSON path, Mark is set only when both bid and ask come back as
                // double; otherwise no Mark is written.
                if ((bid is double) && (ask is double)) values["Mark"] = (Conversions.ToDouble(bid) + Conversions.ToDouble(ask)) / 2.0;
                if ((last is double) && (change is double))
                {
                    double prevClose = Conversions.ToDouble(last) - Conversions.ToDouble(change);
                    if (prevClose != 0d)
                    {
                        values["PreviousClose"] = prevClose;
                        values["ChangeInPercent"] = Conversions.ToDouble(change) / prevClose;
                    }
                }
            }

            // Find neighboring strikes
            int start = text.Substring(0, index).LastIndexOf("<tr", StringComparison.Ordinal);
            // The window spans from the previous row through the next one. With no later "</tr>",
            // -1 plus 5 gives 4, which is below 10, so end falls back to the current row's end.
            int end = text.IndexOf("</tr>", index + s.Length + 1, StringComparison.Ordinal) + "</tr>".Length;
            if (start < 0)
                start = index;
            if (end < 10)
                end = index + s.Length;
            FindHtmlNeighborStrikes(text.Substring(start, end - start), ">", optionCode, values);
        }

        /// <summary>
        /// Each "&lt;td" starts a new empty entry, and trimmed text between one tag's "&gt;" and
        /// the next "&lt;" is appended to the last entry. Nested tags in a cell therefore join into
        /// one string: &lt;td&gt;&lt;a&gt;1.25&lt;/a&gt;&lt;/td&gt; gives "1.25". Text before the
        /// first cell is dropped, and scanning stops at "&lt;/tr".
        /// </summary>
        private static void ExtractHtmlRowValues(string s, IList<string> values)
        {
            // Gather cell contents from all of the cells making up this row.
            int tagStart = s.IndexOf('<');
            // Starting one before the first tag means nothing is copied on the first pass.
            int copyStart = tagStart - 1;
            while (tagStart >= 0)
            {
                // Copy any content between the last tag and this one.
                if (tagStart > copyStart + 1)
                    if (values.Count > 0)
                        checked { values[values.Count - 1] += Strings.Trim(s.Substring(copyStart + 1, tagStart - copyStart - 1)); }

                // Start new cell
                string tag = s.Substring(tagStart, 3);
                if (string.CompareOrdinal(tag, "<td") == 0)
                    values.Add(string.Empty);

                // End of row
                string endTag = s.Substring(tagStart, 4);
                if (string.CompareOrdinal(endTag, "</tr") == 0)
                    break;

                // Go to next tag
                copyStart = s.IndexOf('>', tagStart + 1);
                tagStart = s.IndexOf('<', copyStart + 1);
            }
        }

        /// <summary>
        /// JSON uses the same scan, with the contractSymbol key text as the search prefix in place
        /// of "&gt;".
        /// </summary>
        private static void FindJsonNeighborStrikes(string text, string searchBase, string optionCode, IDictionary<string, object> values)
        {
            FindHtmlNeighborStrikes(text, searchBase, optionCode, values);
        }

        /// <summary>
        /// Finds each occurrence of prefix plus code base (the code through its C/P letter) and
        /// compares an equal-length slice with prefix plus full code, ordinally. For equal-length
        /// digit strikes, ordinal order matches numeric order. So in ascending text the last
        /// smaller slice is the lower neighbour, and the loop stops at the first larger one, the
        /// upper neighbour.
        /// </summary>
        private static void FindHtmlNeighborStrikes(string text, string searchBase, string optionCode, IDictionary<string, object> values)
        {
            string optionCodeBase = GetOptionCodeBase(optionCode);
            if (!string.IsNullOrEmpty(optionCodeBase))
            {
                string searchPrefix = searchBase + optionCodeBase;
                string searchString = searchBase + optionCode;
                int baseLength = searchString.Length;
                int index = text.IndexOf(searchPrefix, StringComparison.Ordinal);
                int before = -1;
                int found = -1;
                int after = -1;
                while (index >= 0)
                {
                    string value = text.Substring(index, baseLength);
                    if (string.CompareOrdinal(value, searchString) < 0)
                        before = index;
                    else if (string.CompareOrdinal(value, searchString) > 0)
                    {
                        after = index;
                        break;
                    }
                    else
                        found = index;
                    index = text.IndexOf(searchPrefix, index + 1, StringComparison.Ordinal);
                }
                // Exact match sets Strike-0, Strike+0 and Strike~0 to itself. Otherwise -0 is the
                // lower, +0 the upper and ~0 the nearer. Request 52 with 50 and 55 gives 52-50=2 <
                // 55-52=3, so ~0 is 50, and a tie goes to the upper strike.
                double beforeStrike = default, afterStrike = default;
                if (before >= 0)
                {
                    beforeStrike = GetOptionStrike(text.Substring(before + searchPrefix.Length, optionCode.Length - optionCodeBase.Length));
                    values["Strike-1"] = beforeStrike;
                }
                if (after >= 0)
                {
                    afterStrike = GetOptionStrike(text.Substring(after + searchPrefix.Length, optionCode.Length - optionCodeBase.Length));
                    values["Strike+1"] = afterStrike;
                }
                if (found >= 0)
                {
                    double foundStrike = GetOptionStrike(text.Substring(found + searchPrefix.Length, optionCode.Length - optionCodeBase.Length));
                    values["Strike-0"] = foundStrike;
                    values["Strike+0"] = foundStrike;
                    values["Strike~0"] = foundStrike;
                }
                else
                {
                    // A zero strike means no neighbour or an unparsable one, so only positive
                    // strikes are recorded.
                    if (beforeStrike > 0d)
                        values["Strike-0"] = beforeStrike;
                    if (afterStrike > 0d)
                        values["Strike+0"] = afterStrike;
                    // "Strike" must already be in values; GetDataFromFile stores it before calling
                    // here. With no neighbour above, the one below is the nearest strike.
                    double strike = Conversions.ToDouble(values["Strike"]);
                    if (after < 0 || ((strike - beforeStrike) < (afterStrike - strike)))
                        values["Strike~0"] = beforeStrike;
                    else
                        values["Strike~0"] = afterStrike;
                }
            }
        }

        /// <summary>
        /// Finds the first '1' or '2', then the first 'C' or 'P' at or after it, and returns the
        /// uppercased prefix through that letter. It returns null if there is no digit, or if the
        /// letter is missing or before position 7; a missing letter gives -1, which the same check
        /// catches.
        /// </summary>
        private static string GetOptionCodeBase(string optionCode)
        {
            if (string.IsNullOrEmpty(optionCode))
                return null;
            int i = optionCode.IndexOfAny(new[] { '1', '2' });
            if (i < 0)
                return null;
            i = optionCode.IndexOfAny(new[] { 'C', 'P' }, i);
            if (i < 7)
                return null;
            return optionCode.Substring(0, i + 1).ToUpperInvariant();
        }

        /// <summary>
        /// Parses with the current culture. Without a decimal point, eight digits are divided by
        /// 1000, seven by 100 and six by 10, so "00050000" gives 50; other lengths are used as
        /// parsed, and unparsable text gives 0.
        /// </summary>
        private static double GetOptionStrike(string value)
        {
            if (!double.TryParse(value, out double d))
                return 0d;
            if (value.IndexOf('.') < 0)
                switch (value.Length)
                {
                    case 8:
                        {
                            d = d / 1000d;
                            break;
                        }

                    case 7:
                        {
                            d = d / 100d;
                            break;
                        }

                    case 6:
                        {
                            d = d / 10d;
                            break;
                        }
                }
            return d;
        }

        /// <summary>
        /// Set on the first HTML save to expdates.txt beside that cache file; once set,
        /// LoadExpirationDates uses it and marks the table loaded.
        /// </summary>
        private static string ExpDateFileName { get; set; }

        /// <summary>
        /// Becomes true only when LoadExpirationDates runs with ExpDateFileName already set.
        /// </summary>
        private static bool ExpDatesLoaded;
        /// <summary>
        /// Serialises reading and writing of the expiration-date file.
        /// </summary>
        private static object ExpDatesLock = new object();
        /// <summary>
        /// Keys are yyMMdd strings of each date and values are the page's option value text;
        /// sorting keeps the written file in key order.
        /// </summary>
        private static SortedDictionary<string, string> ExpDates = new SortedDictionary<string, string>();

        /// <summary>
        /// Merges the dates from an HTML page into the table and rewrites the whole file as
        /// key=value lines only when the entry count grew. A changed value under an existing key
        /// alone does not trigger a write.
        /// </summary>
        private static void SaveExpirationDates(string text, string fileName)
        {
            if (!ExpDatesLoaded)
            {
                // The file name must be set before loading so the load reads this same file and
                // sets the loaded flag.
                ExpDateFileName = Path.Combine(Path.GetDirectoryName(fileName), "expdates.txt");
                LoadExpirationDates();
            }
            int count = ExpDates.Count;
            GetExpirationDates(text, ExpDates);
            if (count != ExpDates.Count)
            {
                var sb = new StringBuilder();
                foreach (var kvp in ExpDates)
                {
                    sb.AppendFormat(CultureInfo.InvariantCulture, "{0}={1}", kvp.Key, kvp.Value);
                    sb.AppendLine();
                }

                lock (ExpDatesLock)
                {
                    File.WriteAllText(ExpDateFileName, sb.ToString());
                }
            }
        }

        /// <summary>
        /// Picks the file in order: the explicit name, then the configured cache directory if it
        /// exists, then a fixed folder under local application data. Only the first choice marks
        /// the table as loaded. A later duplicate key overrides an earlier one.
        /// </summary>
        private static void LoadExpirationDates()
        {
            string file;
            if (!string.IsNullOrEmpty(ExpDateFileName))
            {
                file = ExpDateFileName;
                ExpDatesLoaded = true;
            }
            else if (!string.IsNullOrEmpty(DataCacheDirectory)
                     && Directory.Exists(DataCacheDirectory))
                file = Path.Combine(DataCacheDirectory, "expdates.txt");
            else
                file = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), @"Galtario\RealTimeToExcel\DataCache\expdates.txt");

            if (File.Exists(file))
            {
                string[] lines;
                lock (ExpDatesLock)
                {
                    lines = File.ReadAllLines(file);
                }
                foreach (string line in lines)
                {
                    int index = line.IndexOf('=');
                    // A line needs a non-empty key before '=' to be kept.
                    if (index >= 1)
                        ExpDates[line.Substring(0, index)] = line.Substring(index + 1);
                }
            }
        }

        /// <summary>
        /// Scans each &lt;option ...&gt;...&lt;/option&gt; element and keeps those whose markup
        /// contains the quoted "/q/op?s=" link and whose inner text parses as a date under the
        /// current culture. The key is that date as yyMMdd, and the value is the value attribute up
        /// to its closing quote.
        /// </summary>
        private static void GetExpirationDates(string text, IDictionary<string, string> expDates)
        {
            int index = text.IndexOf("<option", StringComparison.Ordinal);
            while (index > 0)
            {
                int indexEnd = text.IndexOf("</option>", index, StringComparison.Ordinal);
                string option = text.Substring(index, indexEnd - index + "</option>".Length);
                int idxValEnd = text.IndexOf('>', index + 1);
                if ((option.IndexOf("\"/q/op?s=", StringComparison.Ordinal) > 0)
                    && (idxValEnd > 0)
                    && DateTime.TryParse(text.Substring(idxValEnd + 1, indexEnd - idxValEnd - 1), out var date))
                {
                    idxValEnd = option.IndexOf("value=\"", StringComparison.Ordinal);
                    if (idxValEnd > 0)
                    {
                        string value = option.Substring(idxValEnd + "value=\"".Length);
                        expDates[date.ToString("yyMMdd", CultureInfo.InvariantCulture)] = value.Substring(0, value.IndexOf('"'));
                    }
                }
                // Resumes the search after the whole current element.
                index = text.IndexOf("<option", index + option.Length, StringComparison.Ordinal);
            }
        }

        /// <summary>
        /// Turns a count of seconds since the Unix epoch into a DateTime with no time-zone
        /// conversion; "86400" gives the epoch plus one day.
        /// </summary>
        private static DateTime GetDateFromYahooCode(string code)
        {
            var epoch = new DateTime(1970, 1, 1);
            int seconds = int.Parse(code, NumberStyles.Integer, CultureInfo.InvariantCulture);
            return epoch.AddSeconds(seconds);
        }

        /// <summary>
        /// Gives the seconds between the date and the Unix epoch in "G" form, ignoring the date's
        /// Kind; the epoch plus one day gives "86400", and a time with fractional seconds yields a
        /// fractional string.
        /// </summary>
        private static string GetYahooCodeFromDate(DateTime date)
        {
            var epoch = new DateTime(1970, 1, 1);
            TimeSpan span = date.Subtract(epoch);
            return span.TotalSeconds.ToString("G", CultureInfo.InvariantCulture);
        }
    }
}
