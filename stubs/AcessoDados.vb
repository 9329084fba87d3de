' Stand-in for Geral.AcessoDados, the data layer of the maker's own library Geral, which can't be
' had here. It runs the SQL it is handed on the SQL Server stand-in, MariaDB in sql_mode MSSQL,
' through MySqlConnector, after rewriting the SQL Server forms that MariaDB does not take.
Namespace Geral

    Public Class AcessoDados

        Public Property ConectionString As String = String.Empty

        ' Enche uma DataTable com o resultado; um erro chega a quem chama
        Public Function DataTable_Get(ByVal sSql As String) As DataTable
            Dim dt As New DataTable
            Using cn As MySqlConnection = AbreLigacao()
                Dim da As New MySqlDataAdapter(Converte(sSql), cn)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ' Corre todas as instruções numa transacção: True se confirmada, False se desfeita
        Public Function ExecutaSqlEmTransacao(ByVal lSql As List(Of String)) As Boolean
            Try
                Using cn As MySqlConnection = AbreLigacao()
                    Dim tr As MySqlTransaction = cn.BeginTransaction()
                    Try
                        For Each sSql As String In lSql
                            Dim cmd As New MySqlCommand(Converte(sSql), cn, tr)
                            cmd.ExecuteNonQuery()
                        Next
                        tr.Commit()
                    Catch
                        tr.Rollback()
                        Throw
                    End Try
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Function AbreLigacao() As MySqlConnection
            Dim cn As New MySqlConnection(ConectionString)
            cn.Open()
            Dim cmd As New MySqlCommand("SET SESSION sql_mode = 'MSSQL'", cn)
            cmd.ExecuteNonQuery()
            Return cn
        End Function

        ' O que o modo MSSQL do MariaDB não aceita do SQL Server
        Private Shared Function Converte(ByVal sSql As String) As String
            Const sNome As String = "\[(?:[^\]]|\]\])*\]"
            Dim o As RegexOptions = RegexOptions.IgnoreCase
            sSql = Regex.Replace(sSql, "\[dbo\]\.", "", o)
            sSql = Regex.Replace(sSql, "\[nvarchar\]\(max\)", "longtext", o)
            sSql = Regex.Replace(sSql, "\[(nvarchar|int|smallint|datetime)\]", "$1", o)
            sSql = Regex.Replace(sSql, "\bCLUSTERED\b|\bWITH\s*\([^)]*\)|\b(TEXTIMAGE_)?ON\s+\[PRIMARY\]", "", o)
            sSql = Regex.Replace(sSql, "\bADD\s+CONSTRAINT\s+" & sNome & "\s*DEFAULT\s*(\(.*\))\s*FOR\s*(" & sNome & ")", "ALTER COLUMN $2 SET DEFAULT $1", o)
            Return sSql
        End Function

    End Class

End Namespace
