/*
 * Declares three COM-visible interfaces, bound through IDispatch only, that form an inheritance
 * chain, so an IDataProvider3 also carries the key, URL and file-loading members and Initialize.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RenlaLix
{
    [ComVisible(true)]
    [Guid("58451B0E-10A7-44E4-B91A-A06E42A95575")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IDataProvider
    {
        string GetDataKey(IList<string> keys);
        int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName);
        string GetDataUrl(IList<string> keys);
    }

    /// <summary>
    /// Extends IDataProvider, so a caller holding an IDataProvider2 can also reach the three
    /// members above.
    /// </summary>
    [ComVisible(true)]
    [Guid("58451B0E-10A7-44E4-B91A-A06E42A95578")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IDataProvider2 : IDataProvider
    {
        void Initialize(IDictionary<string, object> settings);
    }

    [ComVisible(true)]
    [Guid("58451B0E-10A7-44E4-B91A-A06E42A95579")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IDataProvider3 : IDataProvider2
    {
        void GetSynonyms(IDictionary<string, string> synonyms);
    }
}
