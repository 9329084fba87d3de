<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Cada teste começa na base de dados tabelaxml_testes de stubs/services, sem as tabelas do programa
Public MustInherit Class Base

    Protected Const sLigacao As String = "Server=localhost;Database=tabelaxml_testes;User Id=tabelaxml_testes;Password=tabelaxml_testes"
    Protected Shared ReadOnly sPasta As String = IO.Path.Combine(IO.Path.GetTempPath, "tabelaxml_testes")

    Protected Sub New()
        mySession = New cl_sessao With {.ConnectionString = sLigacao}
        Executa("DROP TABLE IF EXISTS isi_TabXML_Defs, isi_TabXML_Log, Artigos")
        If IO.Directory.Exists(sPasta) Then IO.Directory.Delete(sPasta, True)
        IO.Directory.CreateDirectory(sPasta)
    End Sub

    ' SQL dos testes, com os valores em @p0, @p1, ...
    Protected Shared Sub Executa(ByVal sSql As String, ParamArray valores() As Object)
        Using cn As New MySqlConnector.MySqlConnection(sLigacao)
            cn.Open()
            Dim cmd As New MySqlConnector.MySqlCommand(sSql, cn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Function Le(ByVal sSql As String) As DataTable
        Dim ad As New Geral.AcessoDados
        ad.ConectionString = sLigacao
        Return ad.DataTable_Get(sSql)
    End Function

    ' O formulário principal, aberto como o programa o abre
    Protected Shared Function AbreForm() As FrmExportarXML
        Dim f As New FrmExportarXML
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ' Uma linha de log como a do programa
    Protected Shared Function LinhaLog(ByVal sTipo As String, ByVal iId As Integer, ByVal oFim As Object, ByVal sMsgErro As String) As DataTable
        Dim dt As New DataTable
        For Each sCol As String In {"TpFich_XML", "Id", "Inicio", "Fim", "NumC", "NumL", "Ok", "MsgErro"}
            dt.Columns.Add(sCol, GetType(Object))
        Next
        dt.Rows.Add(sTipo, iId, New DateTime(2026, 1, 2, 3, 4, 5), oFim, 3, 2, "S", sMsgErro)
        Return dt
    End Function

End Class
