' Topic table for one database object. It holds the object's configuration, its resolved database
' table and the cached select list, and it creates database-specific rows and columns.
Imports System

Class RtdDbTable
    Inherits RtdTable

    Private _Configuration As RtdDbTableConfiguration
    Public Property Configuration() As RtdDbTableConfiguration
        Get
            Return _Configuration
        End Get
        Set(value As RtdDbTableConfiguration)
            _Configuration = value
        End Set
    End Property

    Private _DatabaseTableName As String
    Friend Property DatabaseTableName() As String
        Get
            Return _DatabaseTableName
        End Get
        Set(value As String)
            _DatabaseTableName = value
        End Set
    End Property

    Private _DatabaseTable As dbTable
    Friend Property DatabaseTable() As dbTable
        Get
            Return _DatabaseTable
        End Get
        Set(value As dbTable)
            _DatabaseTable = value
        End Set
    End Property

    Private _FieldsSql As String
    Friend Property FieldsSql() As String
        Get
            Return _FieldsSql
        End Get
        Set(value As String)
            _FieldsSql = value
        End Set
    End Property

    Friend Sub New(ByVal TableName As String)
        MyBase.New(TableName)
        _TableNameKeyCount = 2
    End Sub

    ''' <summary>
    ''' The keys are the strings after the first two, without the last: six topic strings give the
    ''' keys at positions 2 to 4.
    ''' </summary>
    Public Overrides Function GetTopicKeys(ByRef Strings As System.Array) As System.Array
        Dim keys As Array = Array.CreateInstance(GetType(String), Strings.Length - 3)
        Array.Copy(Strings, 2, keys, 0, Strings.Length - 3)
        Return keys
    End Function

    ''' <summary>
    ''' Clearing FieldsSql makes the next select rebuild its column list so that it includes the new
    ''' column.
    ''' </summary>
    Public Overrides Function CreateColumn(ByVal columnName As String) As RtdColumn
        FieldsSql = Nothing
        Return New RtdDbColumn(columnName)

    End Function

    Public Overrides Function CreateRow(ByVal RowID As String, ByRef Keys As System.Array) As RtdRow
        Return New RtdDbRow(Me, RowID, Keys)
    End Function
End Class
