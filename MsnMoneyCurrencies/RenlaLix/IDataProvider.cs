/*
 * Declares a COM-visible contract that maps symbol keys to a data key, a source address and values
 * parsed from a downloaded file.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
namespace RenlaLix
{
    [ComVisible(true), Guid("58451B0E-10A7-44E4-B91A-A06E42A95575")]
    public interface IDataProvider
    {
        string GetDataKey(IList<string> keys);
        int GetDataFromFile(IList<string> keys, IDictionary<string, object> values, string fileName);
        string GetDataUrl(IList<string> keys);
    }
}
