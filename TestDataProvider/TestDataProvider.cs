/*
 * Implements the provider chain with fixed answers: any non-empty key list gets the same key and
 * URL, and GetDataFromFile fills the caller's dictionary with a per-symbol call counter, the time
 * and a quote built from the current second.
 */
using System;
using System.Collections.Generic;

namespace RenlaLix
{
    public class TestDataProvider : IDataProvider3
    {
        /// <summary>
        /// Maps each first key to its count of successful GetDataFromFile calls on this instance.
        /// </summary>
        Dictionary<string, int> Versions;

        public TestDataProvider()
        {
            Versions = new Dictionary<string, int>();
        }

        public void Initialize(IDictionary<string, object> settings)
        {
            // Do nothing.
        }

        public void GetSynonyms(IDictionary<string, string> synonyms)
        {
            // Do nothing
        }

        public string GetDataKey(IList<string> keys)
        {
            if (keys == null || keys.Count == 0)
                return null;

            return "test-data";
        }

        public string GetDataUrl(IList<string> keys)
        {
            if (keys == null || keys.Count == 0)
                return null;

            return "test-data.xml";
        }

        public int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName)
        {
            if (keys == null || keys.Count == 0)
                return -1;

            if (values == null)
                return -1;

            if (String.IsNullOrEmpty(fileName))
                return -1;

            // Assume the key is a symbol.
            int version;

            // An unseen symbol starts at 0, so its first call reports Version 1.
            if (!Versions.TryGetValue(keys[0], out version))
                version = 0;
            version++;
            Versions[keys[0]] = version;

            DateTime dt = DateTime.Now;
            values["Symbol"] = keys[0];
            values["Version"] = version;
            values["Time"] = dt;
            // At second 30, Bid is 20.30 and Ask 20.35.
            values["Bid"] = 20 + dt.Second / 100.0;
            values["Ask"] = 20 + dt.Second / 100.0 + 0.05;

            return 0;
        }
    }
}
