''' <summary>
''' Tests the form's startup and the data methods of Cl_Dados_Geral against the test database, where
''' each test starts without the program's tables. They check the table defaults, how
''' table-existence checks behave with and without a connection, duplicate log keys, next-Id
''' numbering per type, and values containing apostrophes.
''' </summary>
Public Class TestesDados
    Inherits Base

    <Fact>
    Public Sub Arranque_CriaAsTabelasComValoresPorOmissaoEMostraAEmpresa()
        ' Opening the form runs Load, which creates both tables; no alert may be shown and the
        ' title must end in the company name.
        Using f As FrmExportarXML = AbreForm()
            Assert.False(f.lblAlerta.Visible, f.lblAlerta.Text)
            Assert.Equal("Exportar para XML - Empresa Exemplo, Lda", f.Text)
        End Using
        ' Only the key columns are inserted so that the defaults fill the rest, which the two
        ' reads below check.
        Executa("INSERT INTO isi_TabXML_Defs (TpFich_XML) VALUES (@p0)", "A")
        Executa("INSERT INTO isi_TabXML_Log (TpFich_XML, Id) VALUES (@p0, @p1)", "A", 1)
        Dim dt As DataTable = Le("Select XML_RowOrder, NumC from isi_TabXML_Defs")
        Assert.Equal("N 0", dt.Rows(0)(0) & " " & dt.Rows(0)(1))
        dt = Le("Select OK, NumC, NumL from isi_TabXML_Log")
        Assert.Equal("N 0 0", dt.Rows(0)(0) & " " & dt.Rows(0)(1) & " " & dt.Rows(0)(2))
    End Sub

    <Fact>
    Public Sub Arranque_SemLigacaoMostraOAlerta()
        ' Appending "x" changes the password at the end of the connection string, so Load's first
        ' query fails and the alert appears in its colours.
        mySession.ConnectionString = sLigacao & "x"
        Using f As FrmExportarXML = AbreForm()
            Assert.True(f.lblAlerta.Visible)
            Assert.NotEqual("", f.lblAlerta.Text)
            Assert.Equal(myboxAlertBackColor, f.lblAlerta.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub NaoExisteTabela_SemTabelaComTabelaEComErro()
        Dim B As New Cl_Dados_Geral
        Assert.True(B.NaoExisteTabela("isi_TabXML_Log"))
        Assert.True(B.CriaTabela_Log)
        Assert.False(B.NaoExisteTabela("isi_TabXML_Log"))
        ' A name containing an apostrophe is simply reported as absent, without an error.
        Assert.True(B.NaoExisteTabela("O'Brien"))
        mySession.ConnectionString = sLigacao & "x"
        ' With a failing connection the check returns False, that is, reports the table as
        ' existing.
        Assert.False(B.NaoExisteTabela("isi_TabXML_Defs"))
    End Sub

    <Fact>
    Public Sub EscreveLog_FimNuloEChaveRepetida()
        Dim B As New Cl_Dados_Geral
        B.CriaTabela_Log()
        Assert.True(B.EscreveLog(LinhaLog("A", 1, DBNull.Value, "")))
        ' A second row with the same type and Id is refused, and the first row, with its empty
        ' Fim, stays the only one.
        Assert.False(B.EscreveLog(LinhaLog("A", 1, Now, "")))
        Dim dt As DataTable = B.LerRegistoLog("A", 1)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(DBNull.Value, dt.Rows(0)("Fim"))
        Assert.Equal(New DateTime(2026, 1, 2, 3, 4, 5), dt.Rows(0)("Inicio"))
    End Sub

    <Fact>
    Public Sub GetPrxIdLog_SemLinhasEComVarias()
        Dim B As New Cl_Dados_Geral
        B.CriaTabela_Log()
        ' An empty log gives 0, so the first export of a type uses Id 1.
        Assert.Equal(0, CInt(B.GetPrxIdLog("A").Rows(0)("Id")))
        For Each iId As Integer In {1, 5, 2}
            B.EscreveLog(LinhaLog("A", iId, Now, ""))
        Next
        B.EscreveLog(LinhaLog("B", 9, Now, ""))
        ' The highest Id for "A" is 5 whatever the order of insertion, and type "B"'s 9 is not
        ' counted.
        Assert.Equal(5, CInt(B.GetPrxIdLog("A").Rows(0)("Id")))
    End Sub

    <Fact>
    Public Sub Aspas_NosValores()
        Dim B As New Cl_Dados_Geral
        B.CriaTabela_Log()
        B.CriaTabela_Defs()
        Executa("INSERT INTO isi_TabXML_Defs (TpFich_XML) VALUES (@p0)", "O'Brien")
        ' The apostrophe must pass through the definition read, the log write and read, and the
        ' next-Id query.
        Assert.Equal(1, B.LerStored("O'Brien").Rows.Count)
        Assert.True(B.EscreveLog(LinhaLog("O'Brien", 1, Now, "it's")))
        Assert.Equal("it's", B.LerRegistoLog("O'Brien", 1).Rows(0)("MsgErro"))
        Assert.Equal(1, CInt(B.GetPrxIdLog("O'Brien").Rows(0)("Id")))
    End Sub

End Class
