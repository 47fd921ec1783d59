using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using Microsoft.Office.Interop.Excel;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RenlaLix.Tests
{
    /// <summary>
    /// Drives an RtdServer as Excel does, on response files that it writes into the data cache.
    /// </summary>
    internal sealed class RtdHost : IRTDUpdateEvent, IDisposable
    {
        internal readonly RtdServer Server = new RtdServer();
        private readonly AutoResetEvent Signal = new AutoResetEvent(false);
        private readonly Dictionary<int, object> Latest = new Dictionary<int, object>();
        private int NextTopicID;

        /// <summary>The server under test keeps its data cache in a LocalApplicationData of the test run's own.</summary>
        static RtdHost() { Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())); }

        internal RtdHost() { Server.ServerStart(this); }

        public void UpdateNotify() { Signal.Set(); }

        /// <summary>Connects the topic and waits until it shows the expected value.</summary>
        internal void Expect(string topic, object expected)
        {
            Array strings = topic.Split(',');
            bool getNewValues = true;
            int id = NextTopicID++;
            Latest[id] = Server.ConnectData(id, ref strings, ref getNewValues);
            DateTime deadline = DateTime.Now.AddSeconds(10);
            while (!Equals(Latest[id], expected))
            {
                Assert.True(DateTime.Now < deadline, topic + ": expected " + expected + ", got " + Latest[id]);
                Signal.WaitOne(500);
                int count = 0;
                var data = (object[,])Server.RefreshData(ref count);
                for (int i = 0; i < count; i++)
                    Latest[(int)data[0, i]] = data[1, i];
            }
        }

        internal static void WriteCache(string fileName, string text)
        {
            RtdConfiguration.LoadConfiguration();
            File.WriteAllText(Path.Combine(RtdConfiguration.DataCacheDirectory, fileName), text);
        }

        /// <summary>Runs a plug-in's parser on the text, as the server does.</summary>
        internal static int Parse(IDataProvider provider, string text, IDictionary<string, object> values, params string[] keys)
        {
            string fileName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            File.WriteAllText(fileName, text);
            return provider.GetDataFromFile(new List<string>(keys), values, fileName);
        }

        public void Dispose() { Server.ServerTerminate(); }
    }
}
