/*
 * Two kinds of test cover the currency, weekly-history and options plug-ins. The "Serves" tests
 * write responses into the data cache with RtdHost.WriteCache and then poll topics through a live
 * RtdServer. The other tests pass text straight to a provider's GetDataFromFile through
 * RtdHost.Parse and check its return code and the values it fills. The static builders make the
 * response text. A provider gives different results for identical calls in turn, so it carries
 * state between calls, and the order of calls within a test matters.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Xunit;

namespace RenlaLix.Tests
{
    /// <summary>
    /// The C# plug-ins: each job through RtdServer on response files in the data cache, then the
    /// parser rules that the jobs rest on.
    /// </summary>
    public class CSharpPlugInTests
    {
        /// <summary>
        /// Each parse gets a fresh case-insensitive map, so a test sees only the keys that one call
        /// filled.
        /// </summary>
        static Dictionary<string, object> NewValues() => new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Builds one quote element. Substring(0, 3) needs a symbol of at least three characters,
        /// and Bid is "N/A" so the null case gets tested.
        /// </summary>
        static string Quote(string symbol, string last) =>
            "<quote symbol=\"" + symbol + "\"><Symbol>" + symbol + "</Symbol><Name>" + symbol.Substring(0, 3) + "/USD</Name><LastTradePriceOnly>" + last +
            "</LastTradePriceOnly><LastTradeDate>12/14/2026</LastTradeDate><LastTradeTime>4:00pm</LastTradeTime><Change>0.0100</Change><ChangeinPercent>+0.92%</ChangeinPercent>" +
            "<YearLow>1.0000</YearLow><YearHigh>1.2000</YearHigh><Bid>N/A</Bid></quote>";

        /// <summary>
        /// Holds two pairs, EUR at 1.1000 and GBP at 1.3000, with the same year range of 1.0000 to
        /// 1.2000.
        /// </summary>
        static readonly string CurrenciesXml = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><query><results>" + Quote("EURUSD=X", "1.1000") + Quote("GBPUSD=X", "1.3000") + "</results></query>";

        /// <summary>
        /// Builds two bars whose second close is lastClose. The adjusted closes 90 and 95 sit in
        /// their own series, apart from the plain closes.
        /// </summary>
        static string ChartJson(string lastClose) =>
            "{\"chart\":{\"result\":[{\"meta\":{\"gmtoffset\":0},\"timestamp\":[1796947200,1797206400],\"indicators\":{\"quote\":[{\"open\":[99.0,101.0],\"high\":[101.0,106.0]," +
            "\"low\":[98.0,100.0],\"close\":[100.0," + lastClose + "],\"volume\":[1000,2000]}],\"adjclose\":[{\"adjclose\":[90.0,95.0]}]}}],\"error\":null}}";

        /// <summary>
        /// Strike, last and open interest are written as raw JSON numbers, so callers pass them
        /// already formatted.
        /// </summary>
        static string Contract(string code, string strike, string last, string openInterest) =>
            "{\"contractSymbol\":\"" + code + "\",\"strike\":" + strike + ",\"lastPrice\":" + last + ",\"change\":0.25,\"bid\":1.2,\"ask\":1.3,\"volume\":50,\"openInterest\":" + openInterest + ",\"impliedVolatility\":0.3}";

        /// <summary>
        /// Has two calls, at strike 10 with the given last and at 12.5, and one put at 10. The
        /// codes put the strike at a thousand times its value in eight digits, so 12.5 becomes
        /// 00012500.
        /// </summary>
        static string OptionsJson(string symbol, string last) =>
            "{\"optionChain\":{\"result\":[{\"underlyingSymbol\":\"" + symbol + "\",\"options\":[{\"calls\":[" + Contract(symbol + "261218C00010000", "10.0", last, "1000") + "," +
            Contract(symbol + "261218C00012500", "12.5", "0.5", "200") + "],\"puts\":[" + Contract(symbol + "261218P00010000", "10.0", "0.8", "300") + "]}]}]}}";

        /// <summary>
        /// The header row names the columns that each data row's cells map to, in order. The second
        /// data row is GBP at 1.30, with 1.40 and 1.20 as its 52-week high and low.
        /// </summary>
        static string CurrencyPage(string eurPrice) =>
            "<div class=\"tblheaderrow\"><p>Currency</p><p>Price</p><p>Change</p><p>Change%</p><p>52 Week High</p><p>52 Week Low</p></div>\r\n<div class=\"mjcurrncs-data\">" +
            "<div class=\"mcrow\"><p>Euro</p><p>EUR/USD</p><p>" + eurPrice + "</p><p>0.01</p><p>0.91%</p><p>1.20</p><p>1.00</p></div>" +
            "<div class=\"mcrow\"><p>British Pound</p><p>GBP/USD</p><p>1.30</p><p>-0.02</p><p>-1.52%</p><p>1.40</p><p>1.20</p></div></div><div class=\"currncs-ad\"></div>";

        [Fact]
        public void YahooFinanceCurrenciesServesTwoPairs()
        {
            // The cache file has to exist before the host starts, so that the server reads this
            // response rather than fetching one.
            RtdHost.WriteCache("YahooFinanceCurrencies.xml", CurrenciesXml);
            using (var host = new RtdHost())
            {
                // Both "EURUSD" and "GBP/USD" are accepted as topic names. "Last" is expected to
                // show the quoted price 1.1, and "Year High" shows 1.2000 as 1.2.
                host.Expect("YahooFinanceCurrencies,EURUSD,Last", 1.1);
                host.Expect("YahooFinanceCurrencies,GBP/USD,Last", 1.3);
                host.Expect("YahooFinanceCurrencies,GBP/USD,Year High", 1.2);
            }
        }

        [Fact]
        public void YahooFinanceCurrenciesBatchesPairsAndDropsMissingOnes()
        {
            var provider = new YahooFinanceCurrencies();
            var eur = new List<string> { "EUR/USD" };
            // GetDataKey rewrites the key in place as well as returning the cache key, so eur[0]
            // becomes "EURUSD=X".
            Assert.Equal("xml", provider.GetDataKey(eur));
            Assert.Equal("EURUSD=X", eur[0]);
            provider.GetDataKey(new List<string> { "GBP-USD" });
            // The URL holds both pairs, so the provider collects pairs across GetDataKey calls.
            // %22 is the URL-encoded double quote.
            Assert.Contains("(%22EURUSD=X%22,%22GBPUSD=X%22)", provider.GetDataUrl(eur));

            var values = NewValues();
            Assert.Equal(0, RtdHost.Parse(provider, CurrenciesXml, values, "EURUSD=X"));
            // "+0.92%" is parsed as a fraction: 0.92 / 100 = 0.0092.
            Assert.Equal(0.0092, (double)values["ChangeinPercent"], 10);
            // The separate date "12/14/2026" and time "4:00pm" join into one DateTime at 16:00.
            Assert.Equal(new DateTime(2026, 12, 14, 16, 0, 0), values["LastTradeDateTime"]);
            Assert.Equal("EUR_USD", values["Symbol4"]);
            Assert.Equal("1.0000 - 1.2000", values["52-Week Range"]);
            // "N/A" comes out as null, not as a string.
            Assert.Null(values["Bid"]);

            // A pair that the query named comes back once more, then is dropped as static.
            provider.GetDataKey(new List<string> { "JPYUSD" });
            provider.GetDataUrl(eur);
            // The first miss for JPYUSD=X returns -10, and the second returns -1 with
            // rtd_StaticValues set to 1. After that the pair is gone from the URL.
            Assert.Equal(-10, RtdHost.Parse(provider, CurrenciesXml, NewValues(), "JPYUSD=X"));
            values = NewValues();
            Assert.Equal(-1, RtdHost.Parse(provider, CurrenciesXml, values, "JPYUSD=X"));
            Assert.Equal(1, values["rtd_StaticValues"]);
            Assert.DoesNotContain("JPYUSD", provider.GetDataUrl(eur));

            // A miss after a hit is retried once more; a price may come in exponent notation.
            string eurOnly = "<query><results>" + Quote("EURUSD=X", "1.1E0") + "</results></query>";
            Assert.Equal(-10, RtdHost.Parse(provider, eurOnly, NewValues(), "GBPUSD=X"));
            Assert.Equal(0, RtdHost.Parse(provider, CurrenciesXml, NewValues(), "GBPUSD=X"));
            Assert.Equal(-10, RtdHost.Parse(provider, eurOnly, NewValues(), "GBPUSD=X"));
            values = NewValues();
            Assert.Equal(0, RtdHost.Parse(provider, eurOnly, values, "EURUSD=X"));
            // "1.1E0" parses to the double 1.1.
            Assert.Equal(1.1, values["LastTradePriceOnly"]);

            // A missing file gives -10 rather than throwing.
            Assert.Equal(-10, provider.GetDataFromFile(new List<string> { "EURUSD=X" }, NewValues(), Path.Combine(Path.GetTempPath(), "missing.xml")));
        }

        [Fact]
        public void HistoricalWeeksServesTwoSymbols()
        {
            // The history cache is one file per symbol, named with the symbol.
            RtdHost.WriteCache("YahooFinanceHistoricalWeeks.MSFT.json", ChartJson("105.0"));
            RtdHost.WriteCache("YahooFinanceHistoricalWeeks.IBM.json", ChartJson("110.0"));
            using (var host = new RtdHost())
            {
                host.Expect("YahooFinanceHistoricalWeeks,MSFT,Close", 105.0);
                // A dated topic matches the bar at 2026-12-14 00:00 and gives its close of 110.
                // "Prev Close" is the earlier bar's close of 100.
                host.Expect("YahooFinanceHistoricalWeeks,IBM,2026-12-14 00:00,Close", 110.0);
                host.Expect("YahooFinanceHistoricalWeeks,IBM,Prev Close", 100.0);
            }
        }

        [Fact]
        public void HistoricalWeeksAggregatesAndDates()
        {
            var provider = new YahooFinanceHistoricalWeeks();
            var values = NewValues();
            Assert.Equal(0, RtdHost.Parse(provider, ChartJson("105.0"), values, "MSFT", "2"));
            Assert.Equal(1500.0, values["AverageVolume"]);
            Assert.Equal(2, values["Day"]);
            Assert.Equal(new DateTime(2026, 12, 11), values["Date"]);

            // The adjusted close comes from its own series.
            values = NewValues();
            Assert.Equal(0, RtdHost.Parse(provider, ChartJson("105.0"), values, "MSFT"));
            Assert.Equal(95.0, values["AdjClose"]);

            values = NewValues();
            Assert.Equal(0, RtdHost.Parse(provider, ChartJson("105.0"), values, "MSFT", "TradingDay"));
            Assert.Equal(new DateTime(2026, 12, 14), values["1"]);

            values = NewValues();
            // A time between the two bars gets the earlier bar as PrevDate and is marked static.
            Assert.Equal(0, RtdHost.Parse(provider, ChartJson("105.0"), values, "MSFT", "2026-12-12 00:00"));
            Assert.Equal(new DateTime(2026, 12, 11), values["PrevDate"]);
            Assert.Equal(1, values["rtd_StaticValues"]);

            // A date given without its time gives -1.
            Assert.Equal(-1, RtdHost.Parse(provider, ChartJson("105.0"), NewValues(), "MSFT", "2026-12-14"));
            // A null result gives -10.
            Assert.Equal(-10, RtdHost.Parse(provider, "{\"chart\":{\"result\":null}}", NewValues(), "MSFT"));
        }

        [Fact]
        public void YahooFinanceOptionsServesTwoSymbols()
        {
            RtdHost.WriteCache("YahooFinanceOptions.MSFT-261218.json", OptionsJson("MSFT", "1.25"));
            RtdHost.WriteCache("YahooFinanceOptions.IBM-261218.json", OptionsJson("IBM", "2.25"));
            using (var host = new RtdHost())
            {
                host.Expect("YahooFinanceOptions,MSFT261218C00010000,Last", 1.25);
                host.Expect("YahooFinanceOptions,IBM,2026-12-18,10,C,Last", 2.25);
                // Expect compares with object Equals, so a boxed int 300 would not equal a long.
                // The open interest has to be given as 300L.
                host.Expect("YahooFinanceOptions,IBM,2026-12-18,10,P,Open Interest", 300L);
            }
        }

        [Fact]
        public void YahooFinanceOptionCodesAndExpiryDates()
        {
            var provider = new YahooFinanceOptions();
            // The expiry 261218 in the option code becomes the date parameter of the options URL.
            Assert.Equal("http://query1.finance.yahoo.com/v7/finance/options/MSFT?date=1797552000", provider.GetDataUrl(new List<string> { "MSFT261218C00010000" }));

            var values = NewValues();
            // Symbol, "2026-12-18", strike "10" and "CALL" resolve to the same code as in
            // OptionsJson. Mark is 1.25, which is both the last price and the midpoint of bid 1.2
            // and ask 1.3.
            Assert.Equal(0, RtdHost.Parse(provider, OptionsJson("MSFT", "1.25"), values, "MSFT", "2026-12-18", "10", "CALL"));
            Assert.Equal("MSFT261218C00010000", values["OptionCode"]);
            Assert.Equal(1.25, (double)values["Mark"], 10);
            // "Strike+1" is the next strike above, 12.5.
            Assert.Equal(12.5, values["Strike+1"]);

            // A strike between two others reports its neighbours and the nearer one.
            values = NewValues();
            Assert.Equal(0, RtdHost.Parse(provider, OptionsJson("MSFT", "1.25"), values, "MSFT", "261218", "11", "C"));
            Assert.Equal(10.0, values["Strike-1"]);
            Assert.Equal(12.5, values["Strike+0"]);
            // Strike 11 lies 1 from 10 and 1.5 from 12.5, so the nearer strike "Strike~0" is 10.
            Assert.Equal(10.0, values["Strike~0"]);
            Assert.Equal(1, values["rtd_StaticValues"]);

            // A strike above all others has the one below as its neighbour and the nearest.
            values = NewValues();
            Assert.Equal(0, RtdHost.Parse(provider, OptionsJson("MSFT", "1.25"), values, "MSFT", "261218", "15", "C"));
            // Strike 15 is above every strike, so the nearest one is the top strike, 12.5.
            Assert.Equal(12.5, values["Strike~0"]);
            Assert.Equal(1, values["rtd_StaticValues"]);

            // An options page keeps its expiry dates beside the cache file.
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            string page = Path.Combine(dir, "YahooFinanceOptions.MSFT-261218.json");
            File.WriteAllText(page, "<select><option data-selectbox-link=\"/q/op?s=MSFT&amp;date=1797552000\" value=\"1797552000\">December 18, 2026</option></select>");
            // An HTML page passed as the cache file gives 0. Its expiry options are written as
            // yymmdd=value lines to expdates.txt in the same directory, and the page itself is
            // deleted.
            Assert.Equal(0, provider.GetDataFromFile(new List<string> { "MSFT261218C00010000" }, NewValues(), page));
            Assert.Equal("261218=1797552000", File.ReadAllText(Path.Combine(dir, "expdates.txt")).Trim());
            Assert.False(File.Exists(page));

            // Empty text gives -10.
            Assert.Equal(-10, RtdHost.Parse(provider, "", NewValues(), "MSFT261218C00010000"));
        }

        [Fact]
        public void MsnMoneyCurrenciesServesTwoPairs()
        {
            RtdHost.WriteCache("MsnMoneyCurrencies.major.htm", CurrencyPage("1.10"));
            using (var host = new RtdHost())
            {
                host.Expect("MsnMoneyCurrencies,EURUSD,Last", 1.1);
                // "GBP-USD" is accepted as well. "Price" and "Year Low" map to the row's cells
                // 1.30 and 1.20.
                host.Expect("MsnMoneyCurrencies,GBP-USD,Price", 1.3);
                host.Expect("MsnMoneyCurrencies,GBP-USD,Year Low", 1.2);
            }
        }

        [Fact]
        public void MsnMoneyCurrencyPairs()
        {
            var provider = new MsnMoneyCurrencies();
            var keys = new List<string> { "EUR_USD=X" };
            // The key is rewritten to "EUR/USD", and every pair shares the one page "major.htm".
            Assert.Equal("major.htm", provider.GetDataKey(keys));
            Assert.Equal("EUR/USD", keys[0]);

            var values = NewValues();
            Assert.Equal(0, RtdHost.Parse(provider, CurrencyPage("1.10"), values, "EUR/USD"));
            // "0.91%" becomes 0.0091.
            Assert.Equal(0.0091, (double)values["Change%"], 10);
            Assert.Equal("EURUSD=X", values["Symbol5"]);
            // 1.10 minus the 52-week low of 1.00 gives 0.1.
            Assert.Equal(0.1, (double)values["Change from 52-Week Low"], 10);
            // The price of 1.10 minus the change of 0.01 gives 1.09.
            Assert.Equal(1.09, (double)values["PreviousClose"], 10);

            // A row's cells past the headers have no name, a price may come in exponent notation,
            // and a page without its data section has no pairs.
            values = NewValues();
            // An extra cell "x" past the last header still parses, with return code 0.
            Assert.Equal(0, RtdHost.Parse(provider, CurrencyPage("1.1E0").Replace("<p>1.00</p></div>", "<p>1.00</p><p>x</p></div>"), values, "EUR/USD"));
            Assert.Equal(1.1, values["Price"]);
            // Without the "mjcurrncs-data" section the page gives -10.
            Assert.Equal(-10, RtdHost.Parse(provider, CurrencyPage("1.10").Replace("mjcurrncs-data", "x"), NewValues(), "EUR/USD"));

            // A pair that the page lacks is fetched once more, then taken as static.
            Assert.Equal(-10, RtdHost.Parse(provider, CurrencyPage("1.10"), NewValues(), "CHF/USD"));
            values = NewValues();
            // The second miss for CHF/USD returns 0 rather than -1 and is flagged as static.
            Assert.Equal(0, RtdHost.Parse(provider, CurrencyPage("1.10"), values, "CHF/USD"));
            Assert.Equal(1, values["rtd_StaticValues"]);
        }
    }
}
