/*
 * Fetches and reads Yahoo Finance chart JSON of weekly prices for a symbol and turns it into named
 * quote values. A subclass supplies the URL template, and the base class builds the cache file
 * name and the URL from keys[0]. GetDataFromFile reads that file and parses it into rows ordered
 * newest first. It then branches on keys[1]: "TradingDay" lists the row dates, a short number
 * averages volume over that many weeks, and otherwise a date selects one row plus the one before
 * it, with no date meaning the newest row. GetDataKey may rewrite keys[1] in place into the
 * "yyyy-MM-dd HH:mm" form that the date branch parses, and a static set shared by all instances
 * tracks files deleted because they held no rows.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Microsoft.VisualBasic.CompilerServices;
namespace RenlaLix
{
    /// <summary>
    /// Supplies only the URL template; reading, parsing and value mapping come from the base class.
    /// </summary>
    public class YahooFinanceHistoricalWeeks : YahooFinanceHistoricalBase
    {
        public YahooFinanceHistoricalWeeks()
        {
        }
        /// <summary>
        /// GetDataUrl fills the {0} placeholder with the symbol; the query asks for five years of
        /// weekly bars with timestamps.
        /// </summary>
        internal override String UrlFormat()
        {
            return "https://query1.finance.yahoo.com/v7/finance/chart/{0}?range=5y&interval=1wk&indicators=quote&includeTimestamps=true";
        }
    }

    /// <summary>
    /// Subclasses choose the URL template, while key building, file reading, JSON parsing and value
    /// mapping are shared here.
    /// </summary>
    public abstract class YahooFinanceHistoricalBase : IDataProvider3
    {
        /// <summary>
        /// Must return a composite format string with a single {0} slot, since GetDataUrl formats
        /// it with keys[0] alone.
        /// </summary>
        internal abstract String UrlFormat();
        /// <summary>
        /// Each row pairs a canonical value name (column 0) with an alternate spelling (column 1),
        /// and several spellings can share one canonical name.
        /// </summary>
        static String[,] ColumnSynonyms = { { "AverageVolume", "Average Volume" },
                                            { "AverageVolume", "AvgVolume" },
                                            { "AverageVolume", "Avg Volume" },
                                            { "AverageVolume", "AvgVol" },
                                            { "AverageVolume", "Avg Vol" },

                                            { "PrevOpen", "Previous Open" },
                                            { "PrevOpen", "PreviousOpen" },
                                            { "PrevOpen", "Prev Open" },
                                            { "PrevHigh", "Previous High" },
                                            { "PrevHigh", "PreviousHigh" },
                                            { "PrevHigh", "Prev High" },
                                            { "PrevLow", "Previous Low" },
                                            { "PrevLow", "PreviousLow" },
                                            { "PrevLow", "Prev Low" },
                                            { "PrevClose", "Previous Close" },
                                            { "PrevClose", "PreviousClose" },
                                            { "PrevClose", "Prev Close" },
                                            { "PrevVolume", "Previous Volume" },
                                            { "PrevVolume", "PreviousVolume" },
                                            { "PrevVolume", "Prev Volume" },
                                            { "PrevDate", "Previous Date" },
                                            { "PrevDate", "PreviousDate" },
                                            { "PrevDate", "Prev Date" },
                                            { "PrevAdjClose", "Previous Adj Close" },
                                            { "PrevAdjClose", "Previous AdjClose" },
                                            { "PrevAdjClose", "PreviousAdjClose" },
                                            { "PrevAdjClose", "Prev Adj Close" },
                                            { "PrevAdjClose", "Prev AdjClose" },

                                            { "ChangeInPercent", "Change in Percent" },
                                            { "ChangeInPercent", "PercentChange" },
                                            { "ChangeInPercent", "Percent Change" },
                                            { "ChangeInPercent", "ChangePercent" },
                                            { "ChangeInPercent", "Change Percent" },
                                            { "ChangeInPercent", "% Change" },

                                            { "AdjClose", "Adj Close" },

                                            { "AdjChange", "Adj Change" },

                                            { "AdjChangeInPercent", "Adj Change in Percent" },
                                            { "AdjChangeInPercent", "AdjChange in Percent" },
                                            { "AdjChangeInPercent", "PercentAdjChange" },
                                            { "AdjChangeInPercent", "Percent Adj Change" },
                                            { "AdjChangeInPercent", "Percent AdjChange" },
                                            { "AdjChangeInPercent", "AdjChangePercent" },
                                            { "AdjChangeInPercent", "Adj Change Percent" },
                                            { "AdjChangeInPercent", "AdjChange Percent" },
                                            { "AdjChangeInPercent", "% Adj Change" },
                                            { "AdjChangeInPercent", "% AdjChange" } };

        /// <summary>
        /// Shared by every instance and subclass and compared ignoring case, it holds files deleted
        /// because they parsed to no rows, so a second empty read of the same file is not deleted
        /// again and returns -1 instead of -10.
        /// </summary>
        static HashSet<String> DeletedDataFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        protected YahooFinanceHistoricalBase()
        {
        }

        /// <summary>
        /// Normalizes keys[1] in place on the caller's list. A list with one key, an empty second
        /// key, "0", or text already in the minute pattern is left as it is.
        /// </summary>
        private static void UpdateTradeDate(IList<String> keys)
        {
            DateTime dt = DateTime.MinValue;
            Double serialDt = 0.0;
            if (keys.Count != 1)
            {
                if (!String.IsNullOrEmpty(keys[1]))
                {
                    if (keys[1] != "0")
                    {
                        // Only the exact pattern with invariant digits passes here, so a date
                        // without its time part fails and goes on to the numeric test.
                        if (!DateTime.TryParseExact(keys[1], "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out dt))
                        {
                            // Text that is neither the date pattern nor a number is replaced with
                            // the current local time written in the same pattern.
                            if (Double.TryParse(keys[1], NumberStyles.Float, CultureInfo.InvariantCulture, out serialDt))
                            {
                                if (serialDt < 10000.0)
                                {
                                    serialDt = (serialDt / 5.0) * 7.0;
                                    if (serialDt <= 365.0)
                                        dt = DateTime.Now.AddDays(-365.0);
                                    else if (serialDt < 730.0)
                                        dt = DateTime.Now.AddDays(-366.0);
                                    else
                                        dt = DateTime.Now.AddDays(-serialDt - 1);
                                }
                                else
                                {
                                    // Numbers of 10000 or more are read as OLE Automation dates
                                    // and written back in the minute pattern, which
                                    // GetDataFromFile can parse; a fraction of .5, for example,
                                    // gives 12:00 on that day.
                                    dt = DateTime.FromOADate(serialDt);
                                    keys[1] = dt.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture);
                                }
                            }
                            else
                                keys[1] = DateTime.Now.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Accepts the settings and ignores them.
        /// </summary>
        public void Initialize(IDictionary<String, Object> settings)
        {
        }

        /// <summary>
        /// Adds each alternate spelling as a key mapped to its canonical name, overwriting any
        /// entry already under that spelling; a null dictionary is ignored.
        /// </summary>
        public void GetSynonyms(IDictionary<String, String> synonyms)
        {
            if (synonyms != null)
            {
                for (int i = 0; i < ColumnSynonyms.GetLength(0); i++)
                    synonyms[ColumnSynonyms[i, 1]] = ColumnSynonyms[i, 0];
            }
        }

        /// <summary>
        /// Returns null when no symbol is given. Otherwise keys[1] may be rewritten through
        /// UpdateTradeDate unless it asks for trading days, and the file is named after the symbol
        /// alone, so every request for one symbol shares one file whatever keys[1] holds.
        /// </summary>
        public String GetDataKey(IList<String> keys)
        {
            String result;
            if (keys == null || keys.Count == 0 || String.IsNullOrEmpty(keys[0]))
                result = null;
            else
            {
                // The "TradingDay" test ignores case, as in GetDataFromFile.
                if (keys.Count <= 1 || (!String.Equals(keys[1], "TradingDay", StringComparison.OrdinalIgnoreCase)))
                    UpdateTradeDate(keys);
                result = String.Format(CultureInfo.InvariantCulture, "{0}.json", keys[0]);
            }
            return result;
        }

        /// <summary>
        /// Returns null without a symbol; otherwise it returns the subclass template with keys[0]
        /// in its {0} slot.
        /// </summary>
        public String GetDataUrl(IList<String> keys)
        {
            String result;
            if (keys == null || keys.Count == 0 || String.IsNullOrEmpty(keys[0]))
                result = null;
            else
            {
                result = String.Format(CultureInfo.InvariantCulture, UrlFormat(), keys[0]);
            }
            return result;
        }

        /// <summary>
        /// Returns 0 on success. It returns -1 for bad arguments, an unparseable date or count, or
        /// a second empty read of a file. It returns -10 when the file text is missing or a file
        /// first parses to no rows.
        /// </summary>
        public Int32 GetDataFromFile(IList<String> keys, IDictionary<String, Object> values, String fileName)
        {
            Int32 result;
            if (keys == null || keys.Count == 0 || values == null || String.IsNullOrEmpty(fileName))
                result = -1;
            else
            {
                String text = GetFileText(fileName);
                // The count branch needs exactly two keys and a second key of under five
                // characters that sorts after "0" ordinally, such as "52" since '5' > '0'. Full
                // dates are longer, and "0" itself is not greater, so both fall to the last
                // branch.
                if (String.IsNullOrEmpty(text))
                    result = -10;
                else if (keys.Count > 1 && String.Equals(keys[1], "TradingDay", StringComparison.OrdinalIgnoreCase))
                    result = GetTradingDates(text, values);
                else if (keys.Count == 2 && String.CompareOrdinal(keys[1], "0") > 0 && keys[1].Length < 5)
                    result = GetAggregates(text, keys, values);
                else
                {
                    // MinValue remains when there is no second key, when it is empty, or when it
                    // is "0", and AddKnownValues then uses the newest row.
                    DateTime dt = DateTime.MinValue;
                    if (keys.Count != 1)
                    {
                        if (!String.IsNullOrEmpty(keys[1]))
                        {
                            if (keys[1] != "0")
                            {
                                // No numeric fallback exists here, so a serial number must already
                                // have been rewritten into this pattern or the call returns -1.
                                if (!DateTime.TryParseExact(keys[1], "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, out dt))
                                {
                                    result = -1;
                                    return result;
                                }
                            }
                        }
                    }
                    var rows = new List<IDictionary<String, Object>>();
                    ParseHistoricalPrices(text, rows);
                    // A file with no usable rows is deleted once. If Delete throws, the name is
                    // not recorded, so the next empty read tries the delete again and again
                    // returns -10.
                    if (rows.Count == 0)
                    {
                        if (!(DeletedDataFiles.Contains(fileName)))
                        {
                            try
                            {
                                System.IO.File.Delete(fileName);
                                DeletedDataFiles.Add(fileName);
                            }
                            catch (Exception)
                            {
                            }

                            result = -10;
                        }
                        else
                            result = -1;
                    }
                    else
                    {
                        // A successful parse clears the record, so a later empty read of the same
                        // name deletes the file again.
                        DeletedDataFiles.Remove(fileName);
                        values["Symbol"] = keys[0];
                        AddKnownValues(values, rows, dt);
                        result = 0;
                    }
                }
            }
            return result;
        }


        /// <summary>
        /// Expects a non-empty list ordered newest first, as ParseHistoricalPrices builds it and
        /// GetDataFromFile checks. It picks the newest row dated on or before dt, fills the current
        /// values from that row and fills the Prev values from the next, older row.
        /// </summary>
        private static void AddKnownValues(IDictionary<String, Object> values, IList<IDictionary<String, Object>> list, DateTime dt)
        {
            Int32 index = -1;
            if (DateTime.Compare(dt, DateTime.MinValue) == 0)
            {
                index = 0;
                dt = Conversions.ToDate(list[index]["date"]);
            }
            else
            {
                for (int i = 0; i < list.Count; i++)
                {
                    // Stops at the first row not later than dt. With rows 3, 2, 1 (newest first)
                    // and dt between the dates of 2 and 3, index becomes 1.
                    if (DateTime.Compare(Conversions.ToDate(list[i]["date"]), dt) <= 0)
                    {
                        index = i;
                        break;
                    }
                }

                // No data for specified date
                if (index == -1)
                {
                    // Every row is later than dt, so only the flag is set and no prices are
                    // written.
                    values["rtd_StaticValues"] = 1;
                    return;
                }

                // Get previous date if current data is missing for specified date
                if (DateTime.Compare(Conversions.ToDate(list[index]["date"]), dt) != 0)
                {
                    // The match must equal the row's stored timestamp exactly, seconds included. A
                    // requested time between bars therefore reports only that time as Date and the
                    // nearest earlier bar's date as PrevDate.
                    values["Date"] = dt;
                    values["PrevDate"] = Conversions.ToDate(list[index]["date"]);
                    values["rtd_StaticValues"] = 1;
                    return;
                }
            }

            // Get current data
            var row = list[index];
            values["Date"] = row["date"];
            values["Open"] = row["open"];
            values["High"] = row["high"];
            values["Low"] = row["low"];
            values["Close"] = row["close"];
            values["Volume"] = row["volume"];
            values["AdjClose"] = row["adjClose"];

            // The oldest row has no predecessor, so the Prev and change values stay unset for it.
            if (index != list.Count - 1)
            {
                // Get prev data
                var prevRow = list[index + 1];
                values["PrevDate"] = prevRow["date"];
                values["PrevOpen"] = prevRow["open"];
                values["PrevHigh"] = prevRow["high"];
                values["PrevLow"] = prevRow["low"];
                values["PrevClose"] = prevRow["close"];
                values["PrevVolume"] = prevRow["volume"];
                values["PrevAdjClose"] = prevRow["adjClose"];

                var prevClose = Conversions.ToDouble(prevRow["close"]);
                if (prevClose != 0.0)
                {
                    var close = Conversions.ToDouble(row["close"]);
                    values["Change"] = close - prevClose;
                    // Stored as a fraction, not a percentage: a close of 110 after 100 gives 0.1.
                    // A previous close of 0 leaves both change values unset.
                    values["ChangeInPercent"] = close / prevClose - 1.0;
                }

                var prevAdjClose = Conversions.ToDouble(prevRow["adjClose"]);
                if (prevAdjClose != 0.0)
                {
                    // Computed like the plain change; with no adjclose list in the JSON these
                    // equal the plain close values.
                    var adjClose = Conversions.ToDouble(row["adjClose"]);
                    values["AdjChange"] = adjClose - prevAdjClose;
                    values["AdjChangeInPercent"] = adjClose / prevAdjClose - 1.0;
                }
            }
        }

        /// <summary>
        /// Makes up to three read attempts (attempt 0, 1, 2) and returns null if all fail. File and
        /// directory not found are IOException subclasses caught earlier, so only other IO errors,
        /// such as a file in use, wait 100 ms before retrying. The other listed errors retry at
        /// once, and unlisted exceptions propagate.
        /// </summary>
        private static String GetFileText(String fileName)
        {
            String result;
            if (String.IsNullOrEmpty(fileName))
                result = null;
            else
            {
                Int32 attempt = 0;
                do
                {
                    try
                    {
                        result = System.IO.File.ReadAllText(fileName);
                        return result;
                    }
                    catch (System.IO.FileNotFoundException)
                    {
                    }
                    catch (System.IO.DirectoryNotFoundException)
                    {
                    }
                    catch (NotSupportedException)
                    {
                    }
                    catch (UnauthorizedAccessException)
                    {
                    }
                    catch (System.Security.SecurityException)
                    {
                    }
                    catch (System.IO.IOException)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    attempt += 1;
                }
                while (attempt <= 2);
                result = null;
            }
            return result;
        }

        /// <summary>
        /// Relies on row lookups ignoring case, so "Volume" and "Date" find the lowercase keys that
        /// ParseHistoricalPrices stores.
        /// </summary>
        private static Int32 GetAggregates(String text, IList<String> keys, IDictionary<String, Object> values)
        {
            Int32 i = default;
            Int32 result;
            Int32 weeks = 0;
            // A second key that passed the ordinal test but is not an integer, such as letters,
            // ends here with -1.
            if (!Int32.TryParse(keys[1], NumberStyles.Integer, CultureInfo.InvariantCulture, out weeks))
                result = -1;
            else
            {
                var rows = new List<IDictionary<String, Object>>();
                ParseHistoricalPrices(text, rows);
                Int64 totalVol = 0L;
                foreach (var row in rows)
                {
                    totalVol += Conversions.ToLong(row["Volume"]);
                    i += 1;
                    // The newest weeks are summed; when fewer rows exist, all are summed and i
                    // stays below weeks.
                    if (i == weeks)
                        break;
                }

                // Reached when the file parsed to no rows at all.
                if (i == 0)
                    result = -1;
                else
                {
                    // Date is that of the oldest week counted. AverageVolume is set only when all
                    // the weeks asked for were found, yet 0 is returned either way, so callers
                    // check Day against them.
                    values["Date"] = rows[i - 1]["Date"];
                    values["Day"] = i;
                    if (i < weeks)
                        result = 0;
                    else
                    {
                        // With weeks 4 and newest volumes 100, 200, 300 and 400, totalVol is 1000,
                        // Day is 4 and AverageVolume is 250.
                        values["AverageVolume"] = (Double)totalVol / i;
                        result = 0;
                    }
                }
            }
            return result;
        }


        /// <summary>
        /// Stores each row date under the keys "1", "2", and so on, with "1" the newest, since the
        /// rows come newest first.
        /// </summary>
        private static Int32 GetTradingDates(String text, IDictionary<String, Object> values)
        {
            var list = new List<IDictionary<String, Object>>();
            ParseHistoricalPrices(text, list);
            Int32 index = default;
            foreach (var row in list)
            {
                index += 1;
                values[index.ToString("D", CultureInfo.InvariantCulture)] = row["Date"];  // TradeDate is DateTime
            }

            // Counts the whole dictionary, so entries present before the call also make the result
            // 0.
            return values.Count == 0 ? -1 : 0;
        }


        /// <summary>
        /// Parses the text with JsonHelper, using its finance typed-value conversion, then reads
        /// the parsed object through the overload below.
        /// </summary>
        internal static void ParseHistoricalPrices(String content, List<IDictionary<String, Object>> table)
        {
            ParseHistoricalPrices(JsonHelper.ParseJson(content, JsonHelper.GetJsonFinanceTypedValue), table);
        }

        /// <summary>
        /// Reads chart.result[0]: its timestamp list, plus parallel open, high, low, close and
        /// volume lists under indicators.quote[0]. It appends one case-insensitive row per
        /// timestamp, walking from the last index so that table[0] is the newest bar. Nothing is
        /// added when either the timestamps or the opens are missing.
        /// </summary>
        internal static void ParseHistoricalPrices(Object json, List<IDictionary<String, Object>> table)
        {
            var timestamps = JsonHelper.GetJsonList(json, "chart", "result", 0, "timestamp");

            if (timestamps != null)
            {
                var opens = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "open");
                var highs = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "high");
                var lows = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "low");
                var closes = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "close");
                var volumes = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "volume");
                // The adjusted close list; without it the close list stands in.
                var adjcloses = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "adjclose", 0, "adjclose") ?? closes;
                if (opens != null)
                {
                    // The Unix epoch is shifted by meta.gmtoffset seconds, so stamps are UTC plus
                    // that offset. For example, timestamp 86400 with offset -18000 gives 19:00 on
                    // 1970-01-01.
                    DateTime dt = new DateTime(1970, 1, 1);
                    var gmtOffset = JsonHelper.GetJsonObject(json, "chart", "result", 0, "meta", "gmtoffset");
                    if (gmtOffset != null)
                        dt = dt.AddSeconds(Conversions.ToDouble(gmtOffset));
                    int n;
                    for (n = timestamps.Count - 1; n >= 0; n -= 1)
                    {
                        DateTime stamp = dt.AddSeconds(Conversions.ToInteger(timestamps[n]));
                        // A bar is dropped only when open, high, low and close are all 0 or null.
                        // Any one value keeps it, and the other fields are copied as they are,
                        // nulls included.
                        if (0.Equals(opens[n]) || opens[n] is null) // null if trading halted
                        {
                            if (0.Equals(highs[n]) || highs[n] is null)
                            {
                                if (0.Equals(lows[n]) || lows[n] is null)
                                {
                                    if (0.Equals(closes[n]) || closes[n] is null)
                                        continue;
                                }
                            }
                        }
                        // Every list is read at the timestamp's position n. The keys are
                        // lowercase, but the dictionary ignores case for the capitalized lookups
                        // elsewhere.
                        table.Add(new Dictionary<String, Object>(StringComparer.OrdinalIgnoreCase) { { "date", stamp }, { "open", opens[n] }, { "high", highs[n] }, { "low", lows[n] }, { "close", closes[n] }, { "volume", volumes[n] }, { "adjClose", adjcloses[n] } });
                    }
                }
            }
        }
    }
}
