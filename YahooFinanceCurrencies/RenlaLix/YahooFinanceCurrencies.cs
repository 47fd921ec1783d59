/*
 * Supplies exchange quotes for pairs such as "EUR/USD" by batching every requested pair into one
 * Yahoo query and reading each pair back out of the returned XML. GetDataKey normalizes a symbol
 * and registers it. GetDataUrl builds and caches the query from all registered pairs and records
 * them as queried. GetDataFromFile parses one pair from the downloaded file, retires pairs missing
 * twice in a row, and adds derived fields. The three sets and the cached query are shared between
 * these calls and are only touched under SymbolsLock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Globalization;
using System.Xml;

namespace RenlaLix
{
    public class YahooFinanceCurrencies : IDataProvider3
    {
        /// <summary>
        /// Pairs whose last parse found nothing; one more miss retires them.
        /// </summary>
        private HashSet<string> MissedCurrencies = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private HashSet<string> ActiveCurrencies = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Pairs already placed in a built query, so misses before a pair was ever queried are not
        /// counted.
        /// </summary>
        private HashSet<string> UrlCurrencies = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Cached symbol list for the URL; null or empty forces GetDataUrl to rebuild it.
        /// </summary>
        private string CurrencyQuery;
        private object SymbolsLock = new object();

        /// <summary>
        /// Type name per XML column, handed to XmlHelper.AddXmlValue. Keys compare
        /// case-insensitively, so "ChangeinPercent" matches "ChangeInPercent".
        /// </summary>
        private static Dictionary<string, string> ColumnTypes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            {"Symbol","String"},
            {"Name","String"},
            {"Change","Double"},
            {"Open","Double"},
            {"DaysHigh", "Double"},
            {"DaysLow", "Double"},
            {"YearHigh", "Double"},
            {"YearLow", "Double"},
            {"Bid", "Double"},
            {"Ask", "Double"},
            {"ChangeInPercent","Percent"},
            {"LastTradePriceOnly","Double"},
            {"PreviousClose","Double"},
            {"LastTradeDate","DateTime"},
            {"LastTradeTime","TimeSpan"},
        };

        /// <summary>
        /// Each row is a canonical name, then an alias. Some canonical names, such as "52-Week
        /// Range" and "DaysRange", are fields written by AddKnownValues rather than XML columns.
        /// </summary>
        private static string[,] ColumnSynonyms =
        {
            {"Name","Company Name"},
            {"Name","CompanyName"},
            {"LastTradeDateTime","Last Trade DateTime"},
            {"LastTradeDate","Last Trade Date"},
            {"LastTradeTime","Last Trade Time"},
            {"LastTradePriceOnly","Last" },
            {"LastTradePriceOnly","Price" },
            {"PreviousClose","Previous Close"},
            {"PreviousClose","Prev Close"},
            {"PreviousClose","PrevClose"},
            {"ChangeinPercent","Percent Change"},
            {"ChangeinPercent","PercentChange"},
            {"ChangeinPercent","Change in Percent"},
            {"ChangeinPercent","ChangePercent"},
            {"ChangeinPercent","Change%"},
            {"ChangeinPercent","% Change"},
            {"YearHigh","Year High"},
            {"YearLow","Year Low"},
            {"YearHigh","52WeekHigh"},
            {"YearLow","52WeekLow"},
            {"YearHigh","52-Week High"},
            {"YearLow","52-Week Low"},
            {"YearHigh","52 Week High"},
            {"YearLow","52 Week Low"},
            {"DaysHigh","High"},
            {"DaysLow","Low"},
            {"DaysRange","Days Range"},
            {"52-Week Range","YearRange"},
            {"52-Week Range","Year Range"},
            {"52-Week Range","52WeekRange"},
            {"Change from 52-Week High","ChangeFromYearHigh"},
            {"Change from 52-Week Low","ChangeFromYearLow"},
            {"Change from 52-Week High","ChangeFrom52WeekHigh"},
            {"Change from 52-Week Low","ChangeFrom52WeekLow"},
            {"% Change from 52-Week High","PercentChangeFromYearHigh"},
            {"% Change from 52-Week Low","PercentChangeFromYearLow"},
            {"% Change from 52-Week High","%ChangeFrom52WeekHigh"},
            {"% Change from 52-Week Low","%ChangeFrom52WeekLow"},
            {"% Change from 52-Week High","PercentChangeFrom52WeekHigh"},
            {"% Change from 52-Week Low","PercentChangeFrom52WeekLow"}
        };

        public YahooFinanceCurrencies()
        {
        }

        public void Initialize(IDictionary<string, object> settings)
        {
            // nothing to do here
        }

        /// <summary>
        /// Flips rows into alias-to-canonical entries; a null dictionary is ignored.
        /// </summary>
        public void GetSynonyms(IDictionary<string, string> synonyms)
        {
            if (synonyms != null)
            {
                for (int i = 0; i <= ColumnSynonyms.GetLength(0) - 1; i++)
                {
                    synonyms[ColumnSynonyms[i, 1]] = ColumnSynonyms[i, 0];
                }
            }

        }

        /// <summary>
        /// Rewrites keys[0] in place unless it already ends with "=X" in any case, so "EUR/USD",
        /// "EUR-USD" and "EUR_USD" all become "EURUSD=X". Every symbol shares the data key "xml". A
        /// pair new to ActiveCurrencies clears the cached query so it joins the next URL.
        /// </summary>
        public string GetDataKey(IList<string> keys)
        {
            if (keys is null || keys.Count == 0 || string.IsNullOrEmpty(keys[0]))
                return null;

            if (!keys[0].EndsWith("=X", StringComparison.OrdinalIgnoreCase))
            {
                keys[0] = keys[0].Replace("/", "").Replace("-", "").Replace("_", "") + "=X";
            }
            lock (SymbolsLock)
            {
                if (!ActiveCurrencies.Contains(keys[0]))
                {
                    ActiveCurrencies.Add(keys[0]);
                    CurrencyQuery = null;
                }
            }
            return "xml";
        }
        public string GetDataUrl(IList<string> keys)
        {
            if (keys is null || keys.Count == 0 || string.IsNullOrEmpty(keys[0]))
                return null;

            string query;
            lock (SymbolsLock)
            {
                // Rebuilt only after a pair is added or dropped. With no active pairs the query
                // stays empty and is rebuilt on every call.
                if (string.IsNullOrEmpty(CurrencyQuery))
                {
                    var q = new StringBuilder();
                    // Symbols are wrapped in URL-encoded quotes and comma-joined, so EURUSD=X and
                    // GBPUSD=X give %22EURUSD=X%22,%22GBPUSD=X%22. Each one is recorded as
                    // queried.
                    foreach (var sym in ActiveCurrencies.ToArray())
                    {
                        UrlCurrencies.Add(sym);
                        if (q.Length > 0)
                            q.Append(",");
                        q.Append("%22");
                        q.Append(sym);
                        q.Append("%22");
                    }
                    CurrencyQuery = q.ToString();
                }
                query = CurrencyQuery;
            }
            // Selects the same fields ColumnTypes lists, for the symbols put at {0}.
            const string url = "http://query.yahooapis.com/v1/public/yql?q=select%20Symbol,Name,LastTradeDate,LastTradeTime,LastTradePriceOnly,Change,ChangeinPercent,Open,DaysLow,DaysHigh,YearLow,YearHigh,PreviousClose,Bid,Ask%20from%20yahoo.finance.quotes%20where%20symbol%20in%20({0})&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys";
            return string.Format(CultureInfo.InvariantCulture, url, query);
        }


        /// <summary>
        /// Takes exactly one key, the normalized symbol. Returns -1 for bad arguments or a retired
        /// pair, -10 when the file cannot be opened or lacks the pair, and 0 with values filled.
        /// </summary>
        public int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName)
        {
            if (keys == null || keys.Count == 0 || keys.Count > 1 || values is null || string.IsNullOrEmpty(fileName))
                return -1;

            XmlTextReader xmlReader = XmlHelper.GetXmlTextReader(fileName);
            if (xmlReader == null)
                return -10;
            // The reader is closed even if parsing throws.
            try
            {
                GetValues(xmlReader, keys[0], values, ColumnTypes);
            }
            finally
            {
                xmlReader.Close();
            }

            // An empty result means the symbol was not in the file. A pair that was never queried
            // waits for a new file. The first miss after querying is recorded and retried. A
            // second miss in a row removes the pair and marks its values static.
            if (values.Count == 0)
            {
                lock (SymbolsLock)
                {
                    if (!UrlCurrencies.Contains(keys[0]))
                    {
                        return -10;
                    }
                    if (!MissedCurrencies.Contains(keys[0]))
                    {
                        MissedCurrencies.Add(keys[0]);
                        return -10;
                    }
                    ActiveCurrencies.Remove(keys[0]); // give up, remove from ActiveCurrencies
                    UrlCurrencies.Remove(keys[0]);
                    MissedCurrencies.Remove(keys[0]);
                    CurrencyQuery = null;
                    values["rtd_StaticValues"] = 1;
                    return -1;
                }
            }
            // A hit resets the miss record, so only two consecutive misses retire a pair.
            lock (SymbolsLock)
                MissedCurrencies.Remove(keys[0]);
            AddKnownValues(keys, values);
            return 0;

        }

        /// <summary>
        /// A quote's Symbol text may come after its other fields, so each quote's fields are
        /// gathered into tempValues and cleared at the next quote until the symbol matches,
        /// ignoring case. Reading stops at the quote after the match. Values are filled only on a
        /// match, and each text node is stored under the latest element name.
        /// </summary>
        static private void GetValues(XmlTextReader reader, string symbol, IDictionary<string, object> values, IDictionary<string, string> columnTypes)
        {
            string columnName = null;
            bool isSymbol = false;
            bool foundStock = false;
            bool done = false;
            var tempValues = new Dictionary<string, object>();
            while (!done && reader.Read())
            {
                switch (reader.NodeType)
                {
                    case XmlNodeType.Element:
                        {
                            columnName = reader.Name;
                            if (string.Equals(columnName, "quote", StringComparison.Ordinal))
                            {
                                if (foundStock)
                                {
                                    // Leaves the switch; the loop then ends because done is set.
                                    done = true;   // we got the info we need
                                    break;
                                }
                                else
                                    tempValues.Clear();
                            }
                            else
                                isSymbol = string.Equals(columnName, "Symbol", StringComparison.Ordinal);
                            // Self-closing elements have no text node, so they are stored here
                            // with null.
                            if (reader.IsEmptyElement)
                            {
                                // this is an empty element, add it
                                XmlHelper.AddXmlValue(tempValues, columnTypes, columnName, null);
                            }
                            break;
                        }

                    case XmlNodeType.Text:
                        {
                            if (isSymbol && string.Equals(reader.Value, symbol, StringComparison.OrdinalIgnoreCase))
                                foundStock = true;
                            XmlHelper.AddXmlValue(tempValues, columnTypes, columnName, reader.Value);
                            break;
                        }
                }
            }
            if (foundStock)
            {
                foreach (var kvp in tempValues)
                    values[kvp.Key] = kvp.Value;
            }
        }

        /// <summary>
        /// Each derived field overwrites any existing key of the same name.
        /// </summary>
        private static void AddKnownValues(IList<string> keys, IDictionary<string, object> values)
        {
            // Strips separators and "=X" (in either case) to leave the bare pair, for example "EURUSD".
            string sym = keys[0].Replace("/", "").Replace("-", "").Replace("_", "");
            if (sym.EndsWith("=X", StringComparison.OrdinalIgnoreCase))
                sym = sym.Remove(sym.Length - 2);

            // At least six characters are needed to split after the third: "EURUSD" gives
            // "EUR/USD", "EUR-USD", "EUR_USD" and "EURUSD=X".
            if (sym.Length >= 6)
            {
                values["Symbol1"] = sym;
                values["Symbol2"] = sym.Insert(3, "/");
                values["Symbol3"] = sym.Insert(3, "-");
                values["Symbol4"] = sym.Insert(3, "_");
                values["Symbol5"] = sym + "=X";
            }

            // Date plus time of day, whether the time was stored as a DateTime or a TimeSpan;
            // other types leave it unset.
            if (values.ContainsKey("LastTradeDate") && values.ContainsKey("LastTradeTime") && values["LastTradeDate"] is DateTime)
            {
                if (values["LastTradeTime"] is DateTime)
                {
                    values["LastTradeDateTime"] = ((DateTime)values["LastTradeDate"]).Add(((DateTime)values["LastTradeTime"]).TimeOfDay);
                }
                else if (values["LastTradeTime"] is TimeSpan)
                {
                    values["LastTradeDateTime"] = ((DateTime)values["LastTradeDate"]).Add((TimeSpan)values["LastTradeTime"]);
                }
            }

            double last, yearLow, yearHigh;
            object oLast = null, oYearLow = null, oYearHigh = null, oDaysHigh = null, oDaysLow = null;

            values.TryGetValue("LastTradePriceOnly", out oLast);

            // A positive YearLow also avoids dividing by zero. For example, last 1.10 and low 1.00
            // give change 0.10 and fraction 0.10.
            if (values.TryGetValue("YearLow", out oYearLow) && oYearLow != null && Conversions.ToDouble(oYearLow) > 0d && oLast != null)
            {
                yearLow = Conversions.ToDouble(oYearLow);
                last = Conversions.ToDouble(oLast);
                values["Change from 52-Week Low"] = last - yearLow;
                values["% Change from 52-Week Low"] = (last - yearLow) / yearLow;
            }

            // Last 1.10 and high 1.25 give -0.15 and -0.12.
            if (values.TryGetValue("YearHigh", out oYearHigh) && oYearHigh != null && Conversions.ToDouble(oYearHigh) > 0d && oLast != null)
            {
                yearHigh = Conversions.ToDouble(oYearHigh);
                last = Conversions.ToDouble(oLast);
                values["Change from 52-Week High"] = (last - yearHigh);
                values["% Change from 52-Week High"] = (last - yearHigh) / yearHigh;
            }

            // Written whenever both exist, even if not positive, as four-decimal text: 1.05 and
            // 1.25 give "1.0500 - 1.2500".
            if (oYearLow != null && oYearHigh != null)
                values["52-Week Range"] = string.Format(CultureInfo.InvariantCulture, "{0} - {1}", Conversions.ToDouble(oYearLow).ToString("F4", CultureInfo.InvariantCulture), Conversions.ToDouble(oYearHigh).ToString("F4", CultureInfo.InvariantCulture));

            if (values.TryGetValue("DaysLow", out oDaysLow) && values.TryGetValue("DaysHigh", out oDaysHigh))
                values["DaysRange"] = string.Format(CultureInfo.InvariantCulture, "{0} - {1}", Conversions.ToDouble(oDaysLow).ToString("F4", CultureInfo.InvariantCulture), Conversions.ToDouble(oDaysHigh).ToString("F4", CultureInfo.InvariantCulture));

            // add PreviousClose
            object oChange = null;
            // Both values must be boxed doubles, so an int Change is skipped. For example, last
            // 1.10 and change 0.02 give 1.08, replacing any parsed PreviousClose. A zero result is
            // not stored.
            if (oLast != null && oLast is double && values.TryGetValue("Change", out oChange) && oChange != null && oChange is double)
            {
                var prev = Conversions.ToDouble(oLast) - Conversions.ToDouble(oChange);
                if (prev != 0d)
                    values["PreviousClose"] = prev;
            }
        }
    }
}
