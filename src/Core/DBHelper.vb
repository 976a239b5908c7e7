Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Data access of the EMR screens: the connection string "EMR" of Web.config; the values are handed in order as @p0, @p1 ...
    ''' </summary>
    Public Class DBHelper

        ''' <summary>
        ''' Opens a connection from the "EMR" connection string; the caller owns it and must dispose
        ''' it, as GetDataTable does with Using.
        ''' </summary>
        Public Shared Function Connect() As NpgsqlConnection
            Dim con As NpgsqlConnection = New NpgsqlConnection(ConfigurationManager.ConnectionStrings("EMR").ConnectionString)
            con.Open()
            Return con
        End Function

        Public Shared Function Command(ByVal con As NpgsqlConnection, ByVal Sql As String, ByVal ParamArray Values() As Object) As NpgsqlCommand
            Dim cmd As NpgsqlCommand = New NpgsqlCommand(Sql, con)
            For i As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, If(Values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Public Shared Function GetDataTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim dt As DataTable = New DataTable()
            ' The connection closes on leaving the block, while the filled table stays usable; a
            ' query with no rows gives an empty table.
            Using con As NpgsqlConnection = Connect()
                Dim da As NpgsqlDataAdapter = New NpgsqlDataAdapter(Command(con, Sql, Values))
                da.Fill(dt)
            End Using
            Return dt
        End Function

    End Class

End Namespace
