/*
 * Extends the provider contract with an Initialize step that receives a settings dictionary.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
namespace RenlaLix
{
    [ComVisible(true), Guid("58451B0E-10A7-44E4-B91A-A06E42A95578")]
    public interface IDataProvider2 : IDataProvider
    {
        void Initialize(IDictionary<string, object> settings);
    }
}
