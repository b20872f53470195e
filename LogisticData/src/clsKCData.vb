Imports Logistic.General
Imports System.Data.SqlClient

''' <summary>
''' The Try/Finally pattern is the same in each method: a fresh connection from
''' GeneralFunctions.ConnString runs one parameterised statement on Deklaracija keyed by
''' BrojDokumenta, and the command and connection are closed and disposed in Finally, so no
''' connection outlives a call.
''' </summary>
Public Class clsKCData

    ''' <summary>
    ''' Counts the Deklaracija rows with this BrojDokumenta whose RUB1P3 is 'KC' and returns True
    ''' for any nonzero count. For example, two matching rows give 2 and True, and no rows give 0
    ''' and False.
    ''' </summary>
    Public Function ProveriDeklaracijuZaKC(ByVal brojDokumenta As String) As Boolean
        Dim conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = conn
            conn.Open()

            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT COUNT(*) FROM Deklaracija WHERE BrojDokumenta = @DocNo AND RUB1P3 = 'KC'"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@DocNo", SqlDbType.VarChar).Value = brojDokumenta

            ' COUNT(*) always returns exactly one row, so ExecuteScalar never yields Nothing here
            ' and the conversion to Integer always has a number.
            Dim BrojDeklaracija = CType(cmd.ExecuteScalar, Integer)
            If BrojDeklaracija = 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' Callers get a plain Exception carrying only the original message, so they cannot
            ' catch SqlException by type.
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Updates every Deklaracija row with this BrojDokumenta. The affected row count is not
    ''' checked, so an unknown number changes nothing and raises no error.
    ''' </summary>
    Public Sub KCDostavljen(ByVal brojDokumenta As String)
        Dim conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = conn
            conn.Open()

            cmd.CommandType = CommandType.Text
            cmd.CommandText = "UPDATE Deklaracija SET KCStatus = 2 WHERE BrojDokumenta = @DocNo"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@DocNo", SqlDbType.VarChar).Value = brojDokumenta


            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same rows as KCDostavljen and differs only in the value stored. Calling the two
    ''' in turn just overwrites KCStatus, because the current status is never checked.
    ''' </summary>
    Public Sub KCNijeDostavljen(ByVal brojDokumenta As String)
        Dim conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = conn
            conn.Open()

            cmd.CommandType = CommandType.Text
            cmd.CommandText = "UPDATE Deklaracija SET KCStatus = 1 WHERE BrojDokumenta = @DocNo"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@DocNo", SqlDbType.VarChar).Value = brojDokumenta


            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

End Class
