''' <summary>
''' Drives the form's buttons from end to end: DefineArtigos builds a two-row Artigos table and a
''' three-column definition of each value type, Exporta fills the type and clicks export, and
''' RespondeALista answers the modal pick-list. The file written is compared with sEsperado, and the
''' log is read from the grid or the table. Cases cover row numbering, a regional setting with a
''' decimal comma, a failing query, a blank or unknown type, and an FTP upload that succeeds and
''' then fails.
''' </summary>
Public Class TestesExportar
    Inherits Base

    ''' <summary>
    ''' Codigo goes through "Inteiro" (1.00 becomes 1), Preco through "Double" with a decimal point,
    ''' and Nome is escaped; CRLF follows the header, each row and the footer.
    ''' </summary>
    Private Const sEsperado As String = "<Artigos>" & vbCrLf &
        "<Artigo n=""1""><Codigo>1</Codigo><Preco>2.5</Preco><Nome>Tom &amp; &quot;Jerry&quot;</Nome></Artigo>" & vbCrLf &
        "<Artigo n=""2""><Codigo>2</Codigo><Preco>10</Preco><Nome>B</Nome></Artigo>" & vbCrLf &
        "</Artigos>" & vbCrLf

    ' Uma definição de três colunas, uma de cada tipo, sobre a tabela Artigos de duas linhas
    Private Shared Sub DefineArtigos(ByVal sTipo As String, ByVal sCmd As String, ByVal sOrdem As String)
        Executa("CREATE TABLE IF NOT EXISTS Artigos (Codigo decimal(5,2), Preco double, Nome varchar(50))")
        Executa("INSERT INTO Artigos VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", 1, 2.5, "Tom & ""Jerry""", 2, 10, "B")
        ' XML_iLin1 ends in an opening quote and XML_iLin2 closes it, so the row number lands
        ' inside the n attribute; LocalDir is the test folder, which Base empties.
        Executa("INSERT INTO isi_TabXML_Defs (TpFich_XML, NomeFich_XML, Cmd_SQL, NumC, C1, T1, C2, T2, C3, T3, XML_Header, XML_iLin1, XML_RowOrder, XML_iLin2, XML_fLin, XML_Footer, LocalDir) " &
                "VALUES (@p0, @p1, @p2, 3, 'Codigo', 'Inteiro', 'Preco', 'Double', 'Nome', 'Texto', '<Artigos>', '<Artigo n=""', @p3, '"">', '</Artigo>', '</Artigos>', @p4)",
                sTipo, sTipo & ".xml", sCmd, sOrdem, sPasta)
    End Sub

    Private Shared Sub Exporta(ByVal f As FrmExportarXML, ByVal sTipo As String)
        f.TpFich_XML.Text = sTipo
        ' PerformClick runs the handler synchronously, so the file and log exist when this
        ' returns.
        f.btnExportar.PerformClick()
    End Sub

    ' Carrega no botão da lista e responde à janela: escolhe a linha iLinha, ou cancela com -1
    Private Shared Function RespondeALista(ByVal f As FrmExportarXML, ByVal iLinha As Integer) As List(Of String)
        Dim lVistos As New List(Of String)
        ' The pick-list is modal and btnLista's click does not return until it closes, so a timer
        ' whose ticks run inside the dialog's message loop finds and answers it.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim L As Geral.Lista = Application.OpenForms.OfType(Of Geral.Lista).FirstOrDefault
                               If L Is Nothing Then Exit Sub
                               ' Stopping first keeps a later tick from answering the same dialog
                               ' again.
                               t.Stop()
                               For Each r As DataGridViewRow In L.Grelha.Rows
                                   lVistos.Add(r.Cells(0).Value)
                               Next
                               If iLinha < 0 Then
                                   L.CancelButton.PerformClick()
                               Else
                                   ' Setting the current cell makes that row the list's
                                   ' CurrentRow, which is the row given back.
                                   L.Grelha.CurrentCell = L.Grelha.Rows(iLinha).Cells(0)
                                   L.AcceptButton.PerformClick()
                               End If
                           End Sub
        t.Start()
        f.btnLista.PerformClick()
        t.Dispose()
        Return lVistos
    End Function

    <Fact>
    Public Sub Lista_EscolheOTipoOuCancela()
        Using f As FrmExportarXML = AbreForm()
            Executa("INSERT INTO isi_TabXML_Defs (TpFich_XML) VALUES ('Vendas'), ('Compras')")
            f.TpFich_XML.Text = "Outro"
            ' Cancelling returns the types the list showed, expected in alphabetical order, and
            ' leaves the typed text as it was.
            Assert.Equal({"Compras", "Vendas"}, RespondeALista(f, -1))
            Assert.Equal("Outro", f.TpFich_XML.Text)
            ' Row 1 of the sorted list is "Vendas".
            RespondeALista(f, 1)
            Assert.Equal("Vendas", f.TpFich_XML.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Exportar_EscreveOFicheiroERegistaOLog()
        Dim cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Portuguese formatting uses a decimal comma, so this checks that Preco is still written
        ' as 2.5.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-PT")
        Try
            Using f As FrmExportarXML = AbreForm()
                DefineArtigos("Artigos", "Select * From Artigos Order By Codigo", "S")
                ' A log row for another type must not affect this export's Id, so the grid shows
                ' exactly one row.
                Executa("INSERT INTO isi_TabXML_Log (TpFich_XML, Id) VALUES (@p0, @p1)", "Outro", 1)
                Exporta(f, "Artigos")
                Assert.False(f.lblAlerta.Visible, f.lblAlerta.Text)
                Assert.Equal(sEsperado, IO.File.ReadAllText(IO.Path.Combine(sPasta, "Artigos.xml")))
                Dim dt As DataTable = f.dgvLog.DataSource
                Assert.Equal(1, dt.Rows.Count)
                ' The run is Ok, with 2 rows written and 3 columns defined.
                Assert.Equal("S 2 3", dt.Rows(0)("OK") & " " & dt.Rows(0)("NumL") & " " & dt.Rows(0)("NumC"))
                Assert.NotEqual(DBNull.Value, dt.Rows(0)("Fim"))
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    <Fact>
    Public Sub Exportar_ComErroNoSqlRegistaOErroSemFicheiro()
        Using f As FrmExportarXML = AbreForm()
            ' Querying a missing table fails inside export's inner Try, so no file is written, the
            ' log says "N" with no end time, and its message equals the label, being under 200
            ' characters.
            DefineArtigos("Erro", "Select * From NaoExiste", "S")
            Exporta(f, "Erro")
            Assert.True(f.lblAlerta.Visible)
            Assert.False(IO.File.Exists(IO.Path.Combine(sPasta, "Erro.xml")))
            Dim dt As DataTable = Le("Select * from isi_TabXML_Log")
            Assert.Equal("N", dt.Rows(0)("OK"))
            Assert.Equal(f.lblAlerta.Text, dt.Rows(0)("MsgERRO"))
            Assert.Equal(DBNull.Value, dt.Rows(0)("Fim"))
        End Using
    End Sub

    <Fact>
    Public Sub Exportar_SemNumeroDeOrdem()
        Using f As FrmExportarXML = AbreForm()
            DefineArtigos("Artigos", "Select * From Artigos Order By Codigo", "N")
            Exporta(f, "Artigos")
            ' With XML_RowOrder "N" no number is written, leaving n="" on every row.
            Assert.Equal(sEsperado.Replace("n=""1""", "n=""""").Replace("n=""2""", "n="""""), IO.File.ReadAllText(IO.Path.Combine(sPasta, "Artigos.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub Exportar_TipoVazioOuSemDefinicaoNaoRegista()
        Using f As FrmExportarXML = AbreForm()
            ' " " trims to an empty type and "NaoExiste" has no definition; neither case writes a
            ' log row.
            For Each sTipo As String In {" ", "NaoExiste"}
                Exporta(f, sTipo)
                Assert.True(f.lblAlerta.Visible)
            Next
            Assert.Equal(0, Le("Select * from isi_TabXML_Log").Rows.Count)
        End Using
    End Sub

    ' O servidor de FTP de stubs/services: 127.0.0.1:2121, tabelaxml/tabelaxml, pasta /tmp/tabelaxml-ftp
    <Fact>
    Public Sub Exportar_EnviaPorFtp()
        Dim sRecebido As String = "/tmp/tabelaxml-ftp/Ftp.xml"
        ' Deleting the received file first keeps one from an earlier run from passing the check.
        IO.File.Delete(sRecebido)
        Using f As FrmExportarXML = AbreForm()
            DefineArtigos("Ftp", "Select * From Artigos Order By Codigo", "S")
            ' No remote folder is set, so the file goes to the server's root folder.
            Executa("UPDATE isi_TabXML_Defs SET FTP_Host = @p0, FTP_Protocolo = 'ftp', FTP_Port = '2121', FTP_User = 'tabelaxml', FTP_Pass = 'tabelaxml'", "127.0.0.1")
            Exporta(f, "Ftp")
            Assert.False(f.lblAlerta.Visible, f.lblAlerta.Text)
            Assert.Equal(sEsperado, IO.File.ReadAllText(sRecebido))

            ' With a wrong password the upload fails after the local write, so the second run,
            ' logged as Id 2, has Ok "N".
            Executa("UPDATE isi_TabXML_Defs SET FTP_Pass = 'errada'")
            Exporta(f, "Ftp")
            Assert.True(f.lblAlerta.Visible)
            Assert.Equal("N", Le("Select OK from isi_TabXML_Log where Id = 2").Rows(0)(0))
        End Using
    End Sub

End Class
