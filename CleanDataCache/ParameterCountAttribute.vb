''' <summary>
''' The least and the most parameters that a Mode enum member takes on the command line.
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public NotInheritable Class ParameterCountAttribute
    Inherits Attribute

    Public Sub New(ByVal minCount As Integer, ByVal maxCount As Integer)
        Me.MinCount = minCount
        Me.MaxCount = maxCount
    End Sub

    Public ReadOnly Property MinCount As Integer
    Public ReadOnly Property MaxCount As Integer
End Class
