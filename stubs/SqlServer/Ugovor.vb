' Stands in for SQL Server (see README): the types the TDS layer (Tds*.vb) and the T-SQL engine
' (Motor*.vb) hand each other. The TDS layer knows nothing of SQL; the engine knows nothing of TDS.

''' <summary>A column of a result set, typed as SQL Server would send it.</summary>
Public Class Kolona
    Public Ime As String
    ''' <summary>SQL Server type name, lower case: int, bigint, smallint, tinyint, bit, decimal, money,
    ''' float, real, datetime, nvarchar, varchar, nchar, char, ntext, text, varbinary, image, timestamp.</summary>
    Public Tip As String
    ''' <summary>Declared length in characters or bytes for (n)(var)char and varbinary; -1 for max.</summary>
    Public Duzina As Integer
    Public Preciznost As Byte = 18
    Public Skala As Byte = 0
    Public DozvoljenNull As Boolean = True
End Class

''' <summary>A parameter of an RPC request, or an output parameter handed back.</summary>
Public Class Parametar
    ''' <summary>With the leading @; empty when the request sent it by position.</summary>
    Public Ime As String
    ''' <summary>SQL Server type name as in Kolona.Tip.</summary>
    Public Tip As String
    Public Duzina As Integer
    Public Preciznost As Byte
    Public Skala As Byte
    ''' <summary>Integer, Long, Short, Byte, Boolean, Decimal, Double, Single, DateTime, String, Byte(), or DBNull.Value.</summary>
    Public Vrednost As Object
    Public Izlazni As Boolean
End Class

''' <summary>One item of what a batch or RPC request produced, in order.</summary>
Public MustInherit Class Izlaz
End Class

Public Class IzlazSkup
    Inherits Izlaz
    Public Kolone As New List(Of Kolona)
    ''' <summary>Each row holds one value per column, same kinds as Parametar.Vrednost.</summary>
    Public Redovi As New List(Of Object())
End Class

''' <summary>End of one statement: rows touched (-1 when no count applies).</summary>
Public Class IzlazBrojRedova
    Inherits Izlaz
    Public Broj As Integer
End Class

''' <summary>An error as SQL Server reports it (number, severity, state, message). Ends the request.</summary>
Public Class IzlazGreska
    Inherits Izlaz
    Public Broj As Integer
    Public Ozbiljnost As Byte = 16
    Public Stanje As Byte = 1
    Public Poruka As String
    Public Linija As Integer = 1
    Public Procedura As String = ""
End Class

''' <summary>Output parameters of an RPC request, after it ran.</summary>
Public Class IzlazParametri
    Inherits Izlaz
    Public Parametri As New List(Of Parametar)
    Public PovratnaVrednost As Integer
End Class

''' <summary>The session's current database changed (USE, or the login's database).</summary>
Public Class IzlazBaza
    Inherits Izlaz
    Public Stara As String
    Public Nova As String
End Class

''' <summary>One client connection's state. The engine keeps what it needs in Stanje.</summary>
Public Class Sesija
    Public Baza As String = "master"
    Public Korisnik As String = ""
    ''' <summary>Engine-owned state (open connection, transaction, @@IDENTITY, ...).</summary>
    Public Stanje As Object
End Class

''' <summary>What the TDS layer calls. One instance serves all connections of the process.</summary>
Public Interface IMotor
    ''' <summary>Login: check the database exists (else an IzlazGreska 4060) and make it current.</summary>
    Function Prijava(sesija As Sesija, baza As String) As List(Of Izlaz)
    ''' <summary>A SQL batch (one or more statements).</summary>
    Function IzvrsiBatch(sesija As Sesija, sql As String) As List(Of Izlaz)
    ''' <summary>An RPC request: a stored procedure by name, or sp_executesql / sp_prepexec etc. by name.</summary>
    Function IzvrsiRpc(sesija As Sesija, procedura As String, parametri As List(Of Parametar)) As List(Of Izlaz)
    ''' <summary>Transaction-manager requests. Rollback really undoes the work.</summary>
    Function ZapocniTransakciju(sesija As Sesija) As List(Of Izlaz)
    Function PotvrdiTransakciju(sesija As Sesija) As List(Of Izlaz)
    Function PonistiTransakciju(sesija As Sesija) As List(Of Izlaz)
    ''' <summary>The connection closed (a rollback of an open transaction included).</summary>
    Sub Zatvori(sesija As Sesija)
End Interface
