''' <summary>
''' Exports the result of a stored SQL query to an XML file as one saved definition per file type
''' describes, optionally uploads that file by FTP, and logs each run. On load the form makes sure a
''' session exists (reading the ini file when there is none), puts the company name in the title and
''' creates the definition and log tables with their column defaults when they are missing. The list
''' button fills the type box, and the export button reads that type's definition, runs its SQL,
''' builds the text row by row through ValorXML, writes and uploads it, then stores one log row and
''' shows it in the grid. Errors are shown through MostraAlerta, and export hides that label again
''' at its start.
''' </summary>
Public Class FrmExportarXML

    Private Sub FrmExportarXML_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim B As New Cl_Dados_Geral
        Dim dt As DataTable

        Try
            ' The ini file is read only when no session exists yet, so a session set up
            ' beforehand, as the tests do, is used unchanged.
            If mySession Is Nothing Then LerSessao()

            dt = B.LerEmpresa
            ' Only the first company row is used; an empty result makes Rows(0) throw, and the
            ' Catch below shows that message.
            mySession.Empresa_Uso = transformaEmString(dt.Rows(0)("Codigo"))
            mySession.Empresa_Uso_Nome = transformaEmString(dt.Rows(0)("Nome"))
            Me.Text = sNomeAplicacao & " - " & mySession.Empresa_Uso_Nome

            ' Cria as tabelas que faltam, com os valores por omissão
            If B.NaoExisteTabela("isi_TabXML_Defs") Then
                ' AndAlso stops at the first step that returns False, so the defaults are not
                ' attempted on a table that could not be created; XML_RowOrder ends up defaulting
                ' to "N" and NumC to 0.
                If Not (B.CriaTabela_Defs AndAlso B.Constraint_Defs("XML_RowOrder", "N", 1) AndAlso B.Constraint_Defs("NumC", "0", 2)) Then
                    MostraAlerta("Não foi possível criar a tabela isi_TabXML_Defs")
                End If
            End If
            If B.NaoExisteTabela("isi_TabXML_Log") Then
                If Not (B.CriaTabela_Log AndAlso B.Constraint_Log("OK", "N", 1) AndAlso B.Constraint_Log("NumC", "0", 2) AndAlso B.Constraint_Log("NumL", "0", 2)) Then
                    MostraAlerta("Não foi possível criar a tabela isi_TabXML_Log")
                End If
            End If
        Catch ex As Exception
            MostraAlerta(ex.Message)
        End Try
        B = Nothing
    End Sub

    ' Lê a sessão do ficheiro de configuração: o 1º argumento, ou TabelaXML.ini junto ao programa
    Private Sub LerSessao()
        Dim i As Integer
        Dim sValor As String

        mySession = New cl_sessao
        ' A path given as the first command-line argument replaces the ini file next to the
        ' executable; a missing file makes ReadAllLines throw into Load's Catch.
        If My.Application.CommandLineArgs.Count > 0 Then
            mySession.FicheiroIni = My.Application.CommandLineArgs(0)
        Else
            mySession.FicheiroIni = IO.Path.Combine(Application.StartupPath, "TabelaXML.ini")
        End If

        For Each sLinha As String In IO.File.ReadAllLines(mySession.FicheiroIni)
            i = sLinha.IndexOf("=")
            ' Lines without "=", or starting with it, are skipped; splitting at the first "="
            ' keeps later ones in the value, so "SqlPassword=a=b" gives "a=b". Unknown keys are
            ' ignored and a repeated key keeps its last value.
            If i > 0 Then
                sValor = sLinha.Substring(i + 1).Trim
                Select Case sLinha.Substring(0, i).Trim
                    Case "Servidor" : mySession.Servidor = sValor
                    Case "NomeBaseDados" : mySession.NomeBaseDados = sValor
                    Case "SqlUser" : mySession.SqlUser = sValor
                    Case "SqlPassword" : mySession.SqlPassword = sValor
                End Select
            End If
        Next
        mySession.ConnectionString = "Server=" & mySession.Servidor & ";Database=" & mySession.NomeBaseDados & ";User Id=" & mySession.SqlUser & ";Password=" & mySession.SqlPassword
    End Sub

    Private Sub MostraAlerta(ByVal sMsg As String)
        lblAlerta.BackColor = myboxAlertBackColor
        lblAlerta.ForeColor = myboxAlertForeColor
        lblAlerta.Text = sMsg
        lblAlerta.Visible = True
    End Sub

    Private Sub btnLista_Click(sender As Object, e As EventArgs) Handles btnLista.Click
        Dim L As New cl_Listas
        ' Ficheiros returns an empty string when the list is cancelled.
        Dim sTipo As String = L.Ficheiros

        ' Cancelada a lista, o tipo fica como estava
        If sTipo <> "" Then TpFich_XML.Text = sTipo
        L = Nothing
    End Sub

    Private Sub btnExportar_Click(sender As Object, e As EventArgs) Handles btnExportar.Click
        Dim B As New Cl_Dados_Geral
        Dim sTipo As String = Trim(TpFich_XML.Text)
        Dim dtDef As DataTable
        Dim dt As DataTable
        Dim dtLog As New DataTable
        Dim dInicio As DateTime = Now
        Dim oFim As Object = DBNull.Value
        Dim iId As Integer
        Dim iNumC As Integer
        Dim iNumL As Integer = 0
        Dim sOk As String = "N"
        Dim sMsgErro As String = String.Empty

        ' Hiding the label first means any alert left visible afterwards belongs to this export.
        lblAlerta.Visible = False
        Try
            ' The type is trimmed, so a blank one also stops here; neither this exit nor the one
            ' for a missing definition writes a log row.
            If sTipo = "" Then
                MostraAlerta("Indique o tipo de ficheiro XML")
                Exit Sub
            End If
            dtDef = B.LerStored(sTipo)
            If dtDef.Rows.Count = 0 Then
                MostraAlerta("Não existe a definição do tipo " & sTipo)
                Exit Sub
            End If
            Dim def As DataRow = dtDef.Rows(0)
            ' Every definition field is read from the first row as a string through this helper.
            Dim Campo As Func(Of String, String) = Function(sCol) transformaEmString(def(sCol))
            iNumC = TransformaEmInteiro(def("NumC"))
            ' The new Id is the highest Id already logged for this type plus one; with no rows the
            ' query gives 0, so the first run gets 1. It is fixed before exporting so that a
            ' failed run is logged too.
            iId = TransformaEmInteiro(B.GetPrxIdLog(sTipo).Rows(0)("Id")) + 1

            ' Failures in the query, the file write or the upload land in this inner Catch, so the
            ' run is still logged, with Ok "N" and an empty Fim.
            Try
                Dim ad As New Geral.AcessoDados
                ad.ConectionString = mySession.ConnectionString.ToString
                dt = ad.DataTable_Get(Campo("Cmd_SQL"))
                ad = Nothing

                Dim sb As New System.Text.StringBuilder
                sb.Append(Campo("XML_Header") & vbCrLf)
                ' Each row is iLin1, the optional 1-based number, iLin2, the NumC elements, then
                ' fLin and CRLF; with iLin1 '<Artigo n="' and iLin2 '">', row 0 opens as <Artigo
                ' n="1">.
                For i As Integer = 0 To dt.Rows.Count - 1
                    sb.Append(Campo("XML_iLin1"))
                    If Campo("XML_RowOrder") = "S" Then sb.Append(i + 1)
                    sb.Append(Campo("XML_iLin2"))
                    For n As Integer = 1 To iNumC
                        ' Cn names both the XML element and the result column it reads, so a
                        ' column missing from the query throws and the run fails.
                        Dim sCol As String = Campo("C" & n)
                        sb.Append("<" & sCol & ">" & ValorXML(dt.Rows(i)(sCol), Campo("T" & n)) & "</" & sCol & ">")
                    Next
                    sb.Append(Campo("XML_fLin") & vbCrLf)
                Next
                sb.Append(Campo("XML_Footer") & vbCrLf)

                Dim sFich As String = IO.Path.Combine(Campo("LocalDir"), Campo("NomeFich_XML"))
                ' The file is overwritten and written as UTF-8 without a byte-order mark.
                IO.File.WriteAllText(sFich, sb.ToString, New System.Text.UTF8Encoding(False))
                ' NumL is only set once the file exists, so an upload failure logs the row count
                ' with Ok "N".
                iNumL = dt.Rows.Count

                ' Envia por FTP quando a definição indica o servidor
                If Campo("FTP_Host") <> "" Then
                    Dim sEndereco As String = Campo("FTP_Protocolo") & "://" & Campo("FTP_Host")
                    If Campo("FTP_Port") <> "" Then sEndereco = sEndereco & ":" & Campo("FTP_Port")
                    If Campo("FTP_RemoteDir") <> "" Then sEndereco = sEndereco & "/" & Campo("FTP_RemoteDir").Trim("/"c)
                    My.Computer.Network.UploadFile(sFich, sEndereco & "/" & Campo("NomeFich_XML"), Campo("FTP_User"), Campo("FTP_Pass"))
                End If

                ' The end time and Ok "S" are set only after every step, upload included, has
                ' succeeded.
                oFim = Now
                sOk = "S"
            Catch ex As Exception
                ' The log keeps at most 200 characters of the message, while the label shows all
                ' of it.
                sMsgErro = Strings.Left(ex.Message, 200)
                MostraAlerta(ex.Message)
            End Try

            ' The log columns are typed Object so that DBNull can be stored in Fim for a failed
            ' run.
            For Each sCol As String In {"TpFich_XML", "Id", "Inicio", "Fim", "NumC", "NumL", "Ok", "MsgErro"}
                dtLog.Columns.Add(sCol, GetType(Object))
            Next
            dtLog.Rows.Add(sTipo, iId, dInicio, oFim, iNumC, iNumL, sOk, sMsgErro)
            ' EscreveLog returns False when, for instance, the type and Id are already logged.
            If Not B.EscreveLog(dtLog) Then MostraAlerta("Não foi possível escrever o log do tipo " & sTipo)
            ' The grid shows only this run's log row.
            dgvLog.DataSource = B.LerRegistoLog(sTipo, iId)
        Catch ex As Exception
            MostraAlerta(ex.Message)
        End Try
        B = Nothing
    End Sub

    ' O valor de uma coluna convertido pelo seu tipo (Inteiro, Double ou texto), pronto para XML
    Private Function ValorXML(ByVal oValor As Object, ByVal sTipo As String) As String
        Dim sValor As String

        ' "Inteiro" writes a whole number (a decimal 1.00 gives "1"), and "Double" uses the
        ' invariant culture so 2.5 gives "2.5" under any regional setting; other types are written
        ' as text.
        Select Case sTipo
            Case "Inteiro" : sValor = CStr(TransformaEmInteiro(oValor))
            Case "Double" : sValor = TransformaEmDouble(oValor).ToString(Globalization.CultureInfo.InvariantCulture)
            Case Else : sValor = transformaEmString(oValor)
        End Select
        ' Escape turns XML special characters into entities, so Tom & "Jerry" becomes Tom &amp;
        ' &quot;Jerry&quot;.
        Return Security.SecurityElement.Escape(sValor)
    End Function

End Class
