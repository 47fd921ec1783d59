/*
 * Reads a saved currency page for one exchange-rate symbol and turns its table row into named
 * values. GetDataKey normalizes the symbol in keys[0] to the "ABC/XYZ" form in place and returns
 * one file name for every symbol, and GetDataUrl returns one page address for every symbol.
 * GetDataFromFile reads the file through ProviderHelper, has ParseText pick the row whose symbol
 * cell matches keys[0], then has AddKnownValues add aliases and derived figures. GetDataKey
 * rewrites keys[0], so a caller that passes the same list on to GetDataFromFile matches rows by
 * the rewritten symbol. The static DeletedDataFiles set carries failure state across calls and
 * instances.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
namespace RenlaLix
{
    public class MsnMoneyCurrencies : IDataProvider3
    {
        /// <summary>
        /// Holds symbols whose file parsed to nothing and was deleted, compared without regard to
        /// case. A second empty parse for such a symbol returns static values instead of deleting
        /// again, and a good parse removes the symbol.
        /// </summary>
        private static HashSet<string> DeletedDataFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Each row pairs a canonical column name (index 0) with an alternative name (index 1), and
        /// several alternatives may share one canonical name.
        /// </summary>
        private static string[,] ColumnSynonyms = new string[,]
        {
      {
        "Name",
        "Company Name"
      },
      {
        "Name",
        "CompanyName"
      },
      {
        "Price",
        "Last"
      },
      {
        "PreviousClose",
        "PrevClose"
      },
      {
        "PreviousClose",
        "Prev Close"
      },
      {
        "PreviousClose",
        "Previous Close"
      },
      {
        "Change%",
        "Change in Percent"
      },
      {
        "Change%",
        "ChangeInPercent"
      },
      {
        "Change%",
        "PercentChange"
      },
      {
        "Change%",
        "Percent Change"
      },
      {
        "Change%",
        "ChangePercent"
      },
      {
        "Change%",
        "Change Percent"
      },
      {
        "52 Week High",
        "Year High"
      },
      {
        "52 Week Low",
        "Year Low"
      },
      {
        "52 Week High",
        "YearHigh"
      },
      {
        "52 Week Low",
        "YearLow"
      },
      {
        "52 Week High",
        "52WeekHigh"
      },
      {
        "52 Week Low",
        "52WeekLow"
      },
      {
        "52 Week High",
        "52-Week High"
      },
      {
        "52 Week Low",
        "52-Week Low"
      },
      {
        "52-Week Range",
        "YearRange"
      },
      {
        "52-Week Range",
        "Year Range"
      },
      {
        "52-Week Range",
        "52WeekRange"
      },
      {
        "Change from 52-Week High",
        "ChangeFromYearHigh"
      },
      {
        "Change from 52-Week Low",
        "ChangeFromYearLow"
      },
      {
        "Change from 52-Week High",
        "ChangeFrom52WeekHigh"
      },
      {
        "Change from 52-Week Low",
        "ChangeFrom52WeekLow"
      },
      {
        "% Change from 52-Week High",
        "PercentChangeFromYearHigh"
      },
      {
        "% Change from 52-Week Low",
        "PercentChangeFromYearLow"
      },
      {
        "% Change from 52-Week High",
        "%ChangeFrom52WeekHigh"
      },
      {
        "% Change from 52-Week Low",
        "%ChangeFrom52WeekLow"
      },
      {
        "% Change from 52-Week High",
        "PercentChangeFrom52WeekHigh"
      },
      {
        "% Change from 52-Week Low",
        "PercentChangeFrom52WeekLow"
      }
        };
        /// <summary>
        /// Needs no setup, so the settings are ignored.
        /// </summary>
        public void Initialize(IDictionary<string, object> settings)
        {
        }
        public void GetSynonyms(IDictionary<string, string> synonyms)
        {
            if (synonyms != null)
            {
                for (int i = 0; i < ColumnSynonyms.GetLength(0); i++)
                {
                    // Keys the dictionary by the alternative name so it maps to its canonical
                    // name, overwriting any entry already under that key.
                    synonyms[ColumnSynonyms[i, 1]] = ColumnSynonyms[i, 0];
                }
            }
        }
        public string GetDataKey(IList<string> keys)
        {
            string result;
            if (keys == null || keys.Count == 0 || string.IsNullOrEmpty(keys[0]))
            {
                result = null;
            }
            else
            {
                // Removes "/", "-", "_" and "=X", then puts "/" after the third character; for
                // example "EUR-USD" and "EURUSD=X" both become "EUR/USD". A cleaned key shorter
                // than three characters makes Insert throw.
                keys[0] = keys[0].Replace("/", "").Replace("-", "").Replace("_", "").Replace("=X", "").Insert(3, "/");
                // All symbols share this one file name, so they are told apart only when the file
                // is parsed.
                result = "major.htm";
            }
            return result;
        }
        /// <summary>
        /// Uses the same guard as GetDataKey and returns one fixed page address whatever the
        /// symbol.
        /// </summary>
        public string GetDataUrl(IList<string> keys)
        {
            string result;
            if (keys == null || keys.Count == 0 || string.IsNullOrEmpty(keys[0]))
            {
                result = null;
            }
            else
            {
                result = "http://www.msn.com/en-us/money/currencyconverter";
            }
            return result;
        }
        /// <summary>
        /// Returns -1 for bad arguments, including more than one key, -10 when the file is empty or
        /// yields no data, and 0 when values were filled.
        /// </summary>
        public int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName)
        {
            int result;
            if (keys == null || keys.Count == 0 || keys.Count > 1 || values == null || string.IsNullOrEmpty(fileName))
            {
                result = -1;
            }
            else
            {
                string fileText = ProviderHelper.GetFileText(fileName);
                if (string.IsNullOrEmpty(fileText))
                {
                    result = -10;
                }
                else
                {
                    ParseText(fileText, keys[0], values);
                    values["Symbol"] = keys[0];
                    // With an empty dictionary on entry, fewer than two entries means the parse
                    // added nothing beyond Symbol.
                    if (values.Count < 2)
                    {
                        if (!DeletedDataFiles.Contains(keys[0]))
                        {
                            try
                            {
                                // On the first empty parse for a symbol the file is deleted and
                                // -10 returned. If Delete throws, the symbol is not recorded, so
                                // the next empty parse tries the delete again.
                                File.Delete(fileName);
                                DeletedDataFiles.Add(keys[0]);
                            }
                            catch (Exception)
                            {
                            }
                            result = -10;
                        }
                        else
                        {
                            // On a repeated empty parse the call succeeds with only Symbol and
                            // this marker.
                            values["rtd_StaticValues"] = 1;
                            result = 0;
                        }
                    }
                    else
                    {
                        // A good parse clears the symbol so a later empty parse deletes the file
                        // again.
                        DeletedDataFiles.Remove(keys[0]);
                        AddKnownValues(keys, values);
                        result = 0;
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Collects header texts, then one list of up to ten cell texts per table row, and writes
        /// the cells of the first row matching the symbol into values. Values is left untouched
        /// when there are fewer than six headers or no rows.
        /// </summary>
        private static void ParseText(string text, string symbol, IDictionary<string, object> values)
        {
            List<string> headers = new List<string>();
            List<List<string>> rows = new List<List<string>>();
            // Header cells are the <p> elements between the "tblheaderrow" marker and the next
            // "</div>". Text between '>' and the next '<' is taken, with line breaks removed and
            // &nbsp; turned into spaces.
            int pos = text.IndexOf("tblheaderrow", StringComparison.Ordinal);
            // Shared by both loops; the row loop stops taking cells once no further '<' is found.
            int closePos = 0;
            if (pos >= 0)
            {
                pos = text.IndexOf("<p", pos, StringComparison.Ordinal);
                int endPos = text.IndexOf("</div>", pos, StringComparison.Ordinal);
                // Header collection stops at the first "<p" past the header block's "</div>", or
                // at once if that "</div>" is missing.
                while (pos >= 0 && pos < endPos)
                {
                    pos = text.IndexOf('>', pos) + 1;
                    closePos = text.IndexOf('<', pos);
                    string header = text.Substring(pos, closePos - pos).Replace("\r\n", "").Replace("&nbsp;", " ").Trim();
                    headers.Add(header);
                    pos = text.IndexOf("<p", pos + 1, StringComparison.Ordinal);
                }
                pos = text.IndexOf("mjcurrncs-data", StringComparison.Ordinal);
                // A page without the data section has no rows.
                pos = pos < 0 ? -1 : text.IndexOf("mcrow", pos, StringComparison.Ordinal);
                // Marks where the last row ends; if it is missing, the last row is still added but
                // with no cells.
                int adPos = text.IndexOf("currncs-ad", StringComparison.Ordinal);
                while (pos >= 0)
                {
                    List<string> cells = new List<string>();
                    // Searches from pos + 1 so the marker of the current row is not found again;
                    // -1 means this is the last row.
                    endPos = text.IndexOf("mcrow", pos + 1, StringComparison.Ordinal);
                    // The first cell of the row; if there is none, pos becomes -1 and the row
                    // stays empty.
                    pos = text.IndexOf("<p", pos, StringComparison.Ordinal);
                    checked
                    {
                        int rowEnd = (endPos < 0) ? adPos : endPos;
                        while (closePos >= 0 && pos > 0 && pos < rowEnd && cells.Count < 10)
                        {
                            pos = text.IndexOf('>', pos) + 1;
                            closePos = text.IndexOf('<', pos);
                            string cell = text.Substring(pos, closePos - pos).Replace("\r\n", "").Replace("&nbsp;", " ").Trim();
                            cells.Add(cell);
                            pos = text.IndexOf("<p", pos + 1, StringComparison.Ordinal);
                        }
                        rows.Add(cells);
                        // Moves to the next row marker, and -1 ends the loop after the last row.
                        pos = endPos;
                    }
                }
                if (headers.Count >= 6 && rows.Count != 0)
                {
                    List<string> row = null;
                    checked
                    {
                        int lastRow = rows.Count - 1;
                        for (int i = 0; i <= lastRow; i++)
                        {
                            // A row needs at least seven cells and a second cell equal to the
                            // symbol, ignoring case; the first such row is used.
                            if (rows[i].Count >= 7 && string.Equals(rows[i][1], symbol, StringComparison.OrdinalIgnoreCase))
                            {
                                row = rows[i];
                                break;
                            }
                        }
                        // Renaming the first header and inserting "Symbol" shifts the rest by one.
                        // Six headers h0 to h5 become Name, Symbol, h1 to h5, seven keys, so a
                        // ten-cell row gives lastCell = min(10, 7) - 1 = 6.
                        headers[0] = "Name";
                        headers.Insert(1, "Symbol");
                        if (row != null)
                        {
                            // There is one key per cell; cells past the header list (after the
                            // insert) have no key and are left out.
                            int lastCell = Math.Min(row.Count, headers.Count) - 1;
                            for (int i = 0; i <= lastCell; i++)
                            {
                                string key = headers[i];
                                // The name and symbol cells stay text and the rest go through
                                // ProviderHelper.GetDouble; GetDataFromFile later overwrites
                                // Symbol with keys[0].
                                values[key] = (i < 2) ? row[i] : ProviderHelper.GetDouble(row[i]);
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Runs only after a good parse and adds symbol aliases plus figures derived from Price,
        /// the 52-week bounds and Change.
        /// </summary>
        private static void AddKnownValues(IList<string> keys, IDictionary<string, object> values)
        {
            // For example "EUR/USD" becomes "EURUSD", giving aliases "EUR/USD", "EUR-USD",
            // "EUR_USD" and "EURUSD=X"; a cleaned symbol under six characters gets no aliases.
            string text = keys[0].Replace("/", "").Replace("-", "").Replace("_", "").Replace("=X", "");
            if (text.Length >= 6)
            {
                values["Symbol1"] = text;
                values["Symbol2"] = text.Insert(3, "/");
                values["Symbol3"] = text.Insert(3, "-");
                values["Symbol4"] = text.Insert(3, "_");
                values["Symbol5"] = text + "=X";
            }
            object price = null;
            values.TryGetValue("Price", out price);
            object low = null;
            // The low must be above zero, which keeps the division from being by zero. With price
            // 1.10 and low 1.00 the change is 0.10 and the percentage is stored as the fraction
            // 0.10, not 10.
            if (values.TryGetValue("52 Week Low", out low) && low != null && Conversions.ToDouble(low) > 0.0 && price != null)
            {
                values["Change from 52-Week Low"] = Conversions.ToDouble(price) - Conversions.ToDouble(low);
                values["% Change from 52-Week Low"] = (Conversions.ToDouble(price) - Conversions.ToDouble(low)) / Conversions.ToDouble(low);
            }
            object high = null;
            // The same rule as for the low, so a price below the high gives negative figures.
            if (values.TryGetValue("52 Week High", out high) && high != null && Conversions.ToDouble(high) > 0.0 && price != null)
            {
                values["Change from 52-Week High"] = Conversions.ToDouble(price) - Conversions.ToDouble(high);
                values["% Change from 52-Week High"] = (Conversions.ToDouble(price) - Conversions.ToDouble(high)) / Conversions.ToDouble(high);
            }
            // TryGetValue has set low and high even when the blocks above were skipped, so the
            // range is written whenever both keys exist. With low 1 and high 1.2 it reads "1.0000
            // - 1.2000", always with a '.' decimal point.
            if (low != null && high != null)
            {
                values["52-Week Range"] = string.Format(CultureInfo.InvariantCulture, "{0} - {1}", new object[]
                {
          Conversions.ToDouble(low).ToString("F4", CultureInfo.InvariantCulture),
          Conversions.ToDouble(high).ToString("F4", CultureInfo.InvariantCulture)
                });
            }
            object change = null;
            // Both Price and Change must be held as doubles. With price 1.10 and change 0.02 the
            // previous close is 1.08, and a result of exactly zero is not stored.
            if (price is double && values.TryGetValue("Change", out change) && change is double)
            {
                double previousClose = Conversions.ToDouble(price) - Conversions.ToDouble(change);
                if (previousClose != 0.0)
                {
                    values["PreviousClose"] = previousClose;
                }
            }
        }
    }
}
