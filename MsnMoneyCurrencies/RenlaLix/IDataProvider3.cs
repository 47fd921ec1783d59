/*
 * Extends the provider contract further with a call that fills a dictionary of column-name
 * synonyms.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
namespace RenlaLix
{
    [ComVisible(true), Guid("58451B0E-10A7-44E4-B91A-A06E42A95579")]
    public interface IDataProvider3 : IDataProvider2
    {
        void GetSynonyms(IDictionary<string, string> synonyms);
    }
}
