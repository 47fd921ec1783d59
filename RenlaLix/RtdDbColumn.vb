''' <summary>
''' Column of a database-backed topic table that caches its resolved database column and whether its
''' name was found missing from the database, so that lookup runs at most once.
''' </summary>
Class RtdDbColumn
    Inherits RtdColumn

    Private _DatabaseColumn As dbColumn

    Friend Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Friend Property DatabaseColumn() As dbColumn
        Get
            Return _DatabaseColumn
        End Get
        Set(value As dbColumn)
            _DatabaseColumn = value
        End Set
    End Property

    Private _NotExists As Boolean

    Friend Property NotExists() As Boolean
        Get
            Return _NotExists
        End Get
        Set(value As Boolean)
            _NotExists = value
        End Set
    End Property

End Class
