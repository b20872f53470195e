' Stands in for SQL Server (see README): placeholder entry point until the TDS listener lands.
Module Program
    Sub Main(args As String())
    End Sub
End Module
