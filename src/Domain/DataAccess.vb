Imports System.Configuration
Imports MySqlConnector

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Runs the layer's queries on the database that the connection string CAS names.
    ''' </summary>
    Friend Module DataAccess

        ''' <summary>
        ''' Returns the rows of Sql. Parameters come in pairs: a name such as "@PtNo", then its value.
        ''' </summary>
        Friend Function GetTable(ByVal Sql As String, ByVal ParamArray Parameters() As Object) As DataTable
            Dim dt As New DataTable
            Using oCon As New MySqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                Using oCmd As New MySqlCommand(Sql, oCon)
                    For i As Integer = 0 To Parameters.Length - 1 Step 2
                        oCmd.Parameters.AddWithValue(Parameters(i), Parameters(i + 1))
                    Next
                    Using oAdapter As New MySqlDataAdapter(oCmd)
                        oAdapter.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function

    End Module

End Namespace
