''' <summary>
''' Excel's worksheet error values, as Excel's own CVErr makes them.
''' </summary>
Friend NotInheritable Class ExcelFunctions
    Private Sub New()
    End Sub

    Friend Enum CVErrEnum As Integer
        ErrNA = 2042
    End Enum

    ''' <summary>
    ''' Returns the ErrorWrapper that Excel shows as the given error, e.g. #N/A for ErrNA.
    ''' </summary>
    Friend Shared Function CVErr(ByVal whichError As CVErrEnum) As Object
        Return New ErrorWrapper(&H800A0000 Or whichError)
    End Function
End Class
