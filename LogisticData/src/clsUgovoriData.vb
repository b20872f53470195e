' Reads contract data: either the full Ugovor list as an untyped table, or one contract together
' with its UgovorCene, Ugovor_VrstaUsluge, Ugovor_OrgJed and UgovorenaKamata rows as a typed
' DSUgovor. Neither method opens the connection itself; each Fill opens and closes it.
Imports System.Data.SqlClient
Imports Logistic.General
Imports Logistic.Documents

Public Class clsUgovoriData

    ''' <summary>
    ''' Returns every Ugovor row, ordered by BrojUgovora, in a table named Ugovor.
    ''' </summary>
    Public Function UcitajUgovore() As DataTable
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand
        Dim adp As New SqlDataAdapter
        Dim dt As New DataTable("Ugovor")

        comm.Connection = conn

        Try
            comm.CommandText = "SELECT * FROM Ugovor ORDER BY BrojUgovora"
            adp.SelectCommand = comm
            adp.Fill(dt)

            Return dt
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs five queries on the same UgovorID, one for each table of DSUgovor; an unknown id leaves
    ''' every table empty. The Integer id is sent as BigInt.
    ''' </summary>
    Public Function DajUgovor(ByVal UgovorID As Integer) As DSUgovor
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand
        Dim adp As New SqlDataAdapter
        Dim ds As New DSUgovor

        comm.Connection = conn

        Try
            comm.CommandText = "SELECT * FROM Ugovor WHERE UgovorID = @UgovorID"
            comm.Parameters.Clear()
            comm.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = UgovorID
            adp.SelectCommand = comm
            adp.Fill(ds.Ugovor)

            comm.CommandText = "SELECT * FROM UgovorCene WHERE UgovorID = @UgovorID"
            ' The parameter is rebuilt before each query with the same value, so every table is
            ' filtered by the one id.
            comm.Parameters.Clear()
            comm.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = UgovorID
            adp.SelectCommand = comm
            adp.Fill(ds.UgovorCene)

            comm.CommandText = "SELECT * FROM Ugovor_VrstaUsluge WHERE UgovorID = @UgovorID"
            comm.Parameters.Clear()
            comm.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = UgovorID
            adp.SelectCommand = comm
            adp.Fill(ds.Ugovor_VrstaUsluge)

            comm.CommandText = "SELECT * FROM Ugovor_OrgJed WHERE UgovorID = @UgovorID"
            comm.Parameters.Clear()
            comm.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = UgovorID
            adp.SelectCommand = comm
            adp.Fill(ds.Ugovor_OrgJed)

            comm.CommandText = "SELECT * FROM UgovorenaKamata WHERE UgovorID = @UgovorID"
            comm.Parameters.Clear()
            comm.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = UgovorID
            adp.SelectCommand = comm
            adp.Fill(ds.UgovorenaKamata)

            Return ds
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

End Class
