Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Runs parameterised SQL on the database named by the ConnectionString setting. Parameters
    ''' are given as name, value pairs, referred to as @name in the SQL and sent as text.
    ''' </summary>
    Friend Class DataAccess

        ' Age and sex of the patient p, as printed (e.g. 36Y/F), and the default currency's name.
        Public Const PatientAge As String = "date_part('year', age(p.ptd_dob))::int || 'Y/' || p.ptc_sex"
        Public Const DefaultCurrency As String = "(SELECT currancy FROM currency WHERE cuc_default = 'Y' LIMIT 1)"

        Public Shared Function GetDataTable(ByVal sql As String, ByVal ParamArray parameters() As Object) As DataTable
            Dim table As New DataTable
            Using connection As New NpgsqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
                Using command As New NpgsqlCommand(sql, connection)
                    For i As Integer = 0 To parameters.Length - 1 Step 2
                        command.Parameters.Add(parameters(i), NpgsqlTypes.NpgsqlDbType.Text).Value = If(parameters(i + 1) Is Nothing, DBNull.Value, parameters(i + 1).ToString())
                    Next
                    Using adapter As New NpgsqlDataAdapter(command)
                        adapter.Fill(table)
                    End Using
                End Using
            End Using
            Return table
        End Function

        Public Shared Function GetValue(ByVal sql As String, ByVal ParamArray parameters() As Object) As Object
            Dim table As DataTable = GetDataTable(sql, parameters)
            If table.Rows.Count = 0 Then
                Return Nothing
            End If
            Return table.Rows(0)(0)
        End Function

    End Class

End Namespace
