' Topic row backed by a database table. It resolves requested column names through the table's
' alias lookup and holds the index chosen to select it, with its Excel keys converted to that
' index's column types.
Imports System.Collections.Generic
Imports System.Data

Class RtdDbRow
    Inherits RtdRow

    Friend Sub New(ByVal table As RtdDbTable, ByVal rowID As String, ByRef keys As Array)
        MyBase.New(table, rowID, keys)
    End Sub

    ''' <summary>
    ''' Returns False before the table's database description is resolved, or when the name matches
    ''' no column. A known column with no loaded value yields True with Nothing, except names ending
    ''' in $, which return False.
    ''' </summary>
    Public Overrides Function GetProviderSpecificData(ByVal columnName As String, ByRef value As Object) As Boolean
        Dim ParentTable As RtdDbTable = DirectCast(Table, RtdDbTable)
        Dim Column As dbColumn = Nothing
        If ParentTable.DatabaseTable Is Nothing Then
            Return False
        ElseIf ParentTable.DatabaseTable.ColumnByNames.TryGetValue(columnName, Column) Then
            If Values.TryGetValue(Column.Name, value) Then
                Return True
            ElseIf columnName.EndsWith("$", StringComparison.Ordinal) Then
                Return False
            Else
                value = Nothing
                Return True
            End If
        Else
            Return False
        End If
    End Function

    Private _DatabaseIndex As dbIndex

    Friend Property DatabaseIndex() As dbIndex
        Get
            Return _DatabaseIndex
        End Get
        Set(value As dbIndex)
            ' Assigning an index rebuilds DatabaseKeys from scratch.
            _DatabaseIndex = value
            DatabaseKeys = New List(Of Object)
            CalculateDatabaseKeys()
        End Set
    End Property

    Private _DatabaseKeys As IList(Of Object)

    Friend Property DatabaseKeys() As IList(Of Object)
        Get
            Return _DatabaseKeys
        End Get
        Set(value As IList(Of Object))
            _DatabaseKeys = value
        End Set
    End Property

    ''' <summary>
    ''' Converts keys by position: an index with two columns and a row with three keys gives two
    ''' converted values, and a row with one key gives one.
    ''' </summary>
    Private Sub CalculateDatabaseKeys()
        For i As Integer = 0 To _DatabaseIndex.Columns.Count - 1
            If i < Keys.Count Then
                DatabaseKeys.Add(dbValue.ExcelValueToDbValue(Keys(i), _DatabaseIndex.Columns(i).DbType))
            End If
        Next
    End Sub
End Class
