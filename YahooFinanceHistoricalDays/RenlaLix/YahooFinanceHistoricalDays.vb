' Daily Yahoo Finance provider that requests five years of one-day bars, refreshed every 360
' units.
Namespace RenlaLix
''' <summary>
''' Provider Yahoo Finance Historical Days
''' </summary>
''' <remarks>
''' </remarks>
Public Class YahooFinanceHistoricalDays
  Inherits Galtario.Rtd.Providers.YahooFinanceHistoricalBase

  Friend Overrides Function UrlFormat() As String
    ' {0} receives the symbol from GetDataUrl.
    Return "https://query1.finance.yahoo.com/v7/finance/chart/{0}?range=5y&interval=1d&indicators=quote&includeTimestamps=true"
  End Function

  Friend Overrides Function DefaultRefreshInterval() As Integer
    Return 360
  End Function
End Class

End Namespace
