''' <summary>
''' Parameterless callback passed to managers at ServerStart and to the WebDataManager constructor.
''' </summary>
Friend Delegate Sub UpdateExcelDelegate()
