Namespace POSBackOfficeReport

    ''' <summary>
    ''' The page holds one FormatClass and calls nothing on it.
    ''' </summary>
    Public Class FormatClass
    End Class

End Namespace
