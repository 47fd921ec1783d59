using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;

/// <summary>
/// Reads a downloaded XML file and stores its element texts as typed values.
/// </summary>
internal static class XmlHelper
{
    /// <summary>
    /// A reader over the file's text, or null when the file is missing or can't be read.
    /// </summary>
    internal static XmlTextReader GetXmlTextReader(string fileName)
    {
        string text = ProviderHelper.GetFileText(fileName);
        if (string.IsNullOrEmpty(text))
            return null;
        // External resources named in the file are not resolved.
        return new XmlTextReader(new StringReader(text)) { XmlResolver = null };
    }

    /// <summary>
    /// Stores the text under the column's name, converted by the column's type; a column that
    /// columnTypes does not list keeps the text as it is. Text that does not convert gives null.
    /// </summary>
    internal static void AddXmlValue(IDictionary<string, object> values, IDictionary<string, string> columnTypes, string columnName, string text)
    {
        string type;
        if (!columnTypes.TryGetValue(columnName, out type))
        {
            values[columnName] = text;
            return;
        }
        DateTime date;
        switch (type)
        {
            case "Double":
                values[columnName] = ProviderHelper.GetDouble(text);
                break;
            case "Percent":
                values[columnName] = ProviderHelper.GetPercent(text);
                break;
            case "DateTime":
                // e.g. 12/14/2026
                values[columnName] = DateTime.TryParseExact(text, "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out date) ? (object)date : null;
                break;
            case "TimeSpan":
                // e.g. 4:00pm
                values[columnName] = DateTime.TryParseExact(text, "h:mmtt", CultureInfo.InvariantCulture, DateTimeStyles.None, out date) ? (object)date.TimeOfDay : null;
                break;
            default:
                values[columnName] = text ?? string.Empty;
                break;
        }
    }
}
