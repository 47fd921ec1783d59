''' <summary>
''' A column of an RTD table, known by the name that the topic's last string gives.
''' </summary>
Friend MustInherit Class RtdColumn
    Friend ReadOnly Property Name As String

    Friend Sub New(ByVal name As String)
        Me.Name = name
    End Sub
End Class
