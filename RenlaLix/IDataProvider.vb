' COM-imported data provider interfaces, each version extending the previous one. The first builds
' a data key and a URL from row keys and parses a file into values; the second adds Initialize
' with settings; the third adds filling a synonym map.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

<ComImport(),
 Guid("58451B0E-10A7-44E4-B91A-A06E42A95575")>
Public Interface IDataProvider
  Function GetDataKey(keys As IList(Of String)) As String
  ''' <summary>
  ''' WebDataManager treats a 0 result as success and, when reading a cache file, treats -10 as a
  ''' reason to download.
  ''' </summary>
  Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer
  Function GetDataUrl(keys As IList(Of String)) As String
End Interface

<ComImport(),
 Guid("58451B0E-10A7-44E4-B91A-A06E42A95578")>
Public Interface IDataProvider2
  Inherits IDataProvider
  Sub Initialize(settings As IDictionary(Of String, Object))
End Interface

<ComImport(),
 Guid("58451B0E-10A7-44E4-B91A-A06E42A95579")>
Public Interface IDataProvider3
  Inherits IDataProvider2
  Sub GetSynonyms(synonyms As IDictionary(Of String, String))
End Interface
