''' <summary>
''' Reads and writes SQL Server data for XML file definitions and their run log: it reads the
''' Empresa table, checks whether a table exists, creates the isi_TabXML_Defs and isi_TabXML_Log
''' tables, adds default constraints to them, reads definitions, and reads and writes log rows.
''' Every method builds its SQL as a string and opens its own Geral.AcessoDados on
''' mySession.ConnectionString. Reads return the DataTable from DataTable_Get, and changes return
''' the Boolean from ExecutaSqlEmTransacao, so no state is kept between calls. The Constraint_*
''' methods can only succeed once the matching CriaTabela_* has created the table. Log Ids are
''' numbered separately for each TpFich_XML, and GetPrxIdLog reads the current maximum.
''' </summary>
Public Class Cl_Dados_Geral

    Public Function LerEmpresa() As DataTable
        Dim dt As DataTable
        Dim sSql As String = String.Empty

        ' Returns every row and column of Empresa with no filter or order, so the caller gets
        ' whatever the table holds.
        sSql = " Select  * "
        sSql = sSql & " From Empresa "

        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        dt = ad.DataTable_Get(sSql)
        ad = Nothing
        Return dt
    End Function

    Public Function NaoExisteTabela(ByVal sTabela As String) As Boolean
        Dim sSQL As String = String.Empty
        Dim dt As DataTable
        Try
            'Verifica se ja existe a tabela
            sSQL = "SELECT COUNT(TABLE_CATALOG) AS Contador "
            sSQL = sSQL & " FROM            INFORMATION_SCHEMA.TABLES "
            ' Single quotes in the name are doubled so that a name such as O'X stays inside the
            ' literal. The match is on TABLE_NAME only, so a table with that name in any schema
            ' counts.
            sSQL = sSQL & " WHERE        (TABLE_TYPE = 'BASE TABLE') AND (TABLE_NAME = '" & Replace(sTabela, "'", "''") & "')"

            Dim ad As New Geral.AcessoDados
            ad.ConectionString = mySession.ConnectionString.ToString
            dt = ad.DataTable_Get(sSQL)
            ' COUNT always returns one row, so the zero-row branch only guards an empty result
            ' from DataTable_Get. The count itself decides the result, for example 0 gives True
            ' and 1 gives False.
            If dt.Rows.Count = 0 Then
                Return True
            Else
                If dt.Rows(0)("Contador") = 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            dt = Nothing
            Return False
        End Try
    End Function

    Public Function CriaTabela_Defs() As Boolean
        Dim sSQL As String = String.Empty
        Dim Qry As Boolean = False
        Dim lSQL As New List(Of String)

        ' The primary key on TpFich_XML allows one definition row per file type. Alongside it sit
        ' 30 C/T column pairs (C1–C30 as nvarchar(50), T1–T30 as nvarchar(10)), NumC as a
        ' smallint, the XML template texts, FTP settings and LocalDir.
        sSQL = "CREATE TABLE [dbo].[isi_TabXML_Defs]("
        sSQL = sSQL & " [TpFich_XML] [nvarchar](50) Not NULL,"
        sSQL = sSQL & " [NomeFich_XML] [nvarchar](100) NULL,"
        sSQL = sSQL & "  [Cmd_SQL] [nvarchar](max) NULL,"
        sSQL = sSQL & "      [NumC] [smallint] NULL,"

        sSQL = sSQL & " [C1] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T1] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C2] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T2] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C3] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T3] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C4] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T4] [nvarchar](10) NULL,"

        sSQL = sSQL & " [C5] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T5] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C6] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T6] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C7] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T7] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C8] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T8] [nvarchar](10) NULL,"

        sSQL = sSQL & " [C9] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T9] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C10] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T10] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C11] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T11] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C12] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T12] [nvarchar](10) NULL,"

        sSQL = sSQL & " [C13] [nvarchar](50) NULL,"
        sSQL = sSQL & "   [T13] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C14] [nvarchar](50) NULL,"
        sSQL = sSQL & " [T14] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C15] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T15] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C16] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T16] [nvarchar](10) NULL,"

        sSQL = sSQL & " [C17] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T17] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C18] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T18] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C19] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T19] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C20] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T20] [nvarchar](10) NULL,"

        sSQL = sSQL & " [C21] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T21] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C22] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T22] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C23] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T23] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C24] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T24] [nvarchar](10) NULL,"

        sSQL = sSQL & " [C25] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T25] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C26] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T26] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C27] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T27] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C28] [nvarchar](50) NULL,"
        sSQL = sSQL & "   [T28] [nvarchar](10) NULL, "

        sSQL = sSQL & " [C29] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T29] [nvarchar](10) NULL,"
        sSQL = sSQL & "    [C30] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [T30] [nvarchar](10) NULL,"

        sSQL = sSQL & " [XML_Header] [nvarchar](max) NULL,"
        sSQL = sSQL & "    [XML_iLin1] [nvarchar](max) NULL,"
        ' XML_RowOrder holds at most one character.
        sSQL = sSQL & "    [XML_RowOrder] [nvarchar](1) NULL,"
        sSQL = sSQL & "    [XML_iLin2] [nvarchar](max) NULL,"
        sSQL = sSQL & "   [XML_fLin] [nvarchar](max) NULL, [XML_Footer] [nvarchar](max) NULL,"

        sSQL = sSQL & " [FTP_Host] [nvarchar](max) NULL,"
        sSQL = sSQL & "  [FTP_Protocolo] [nvarchar](10) NULL,"
        sSQL = sSQL & "   [FTP_Port] [nvarchar](50) NULL,"
        sSQL = sSQL & "    [FTP_RemoteDir] [nvarchar](max) NULL,"
        sSQL = sSQL & "    [FTP_User] [nvarchar](max) NULL,"
        sSQL = sSQL & "    [FTP_Pass] [nvarchar](max) NULL,"

        sSQL = sSQL & " [LocalDir] [nvarchar](max) NULL,"

        sSQL = sSQL & " Constraint [PK_isi_TabXML_Defs] PRIMARY KEY CLUSTERED "
        sSQL = sSQL & " ("
        sSQL = sSQL & " [TpFich_XML] Asc "
        sSQL = sSQL & " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
        sSQL = sSQL & " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

        ' The whole CREATE TABLE is one statement, so the table is either created in full or not
        ' at all. Running it on an existing table fails and returns the executor's False.
        lSQL.Add(sSQL)
        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        Qry = ad.ExecutaSqlEmTransacao(lSQL)
        ad = Nothing
        Return Qry
    End Function

    Public Function CriaTabela_Log() As Boolean
        Dim sSQL As String = String.Empty
        Dim Qry As Boolean = False
        Dim lSQL As New List(Of String)
        ' The composite key (TpFich_XML, Id) lets each file type keep its own Id sequence, which
        ' is why GetPrxIdLog and LerRegistoLog always filter on both.
        sSQL = " CREATE TABLE [dbo].[isi_TabXML_Log]( "
        sSQL = sSQL & " [TpFich_XML] [nvarchar](50) Not NULL,"
        sSQL = sSQL & "    [Id] [Int] Not NULL,"
        sSQL = sSQL & "    [Inicio] [DateTime] NULL,"
        sSQL = sSQL & "    [Fim] [DateTime] NULL,"
        sSQL = sSQL & " [NumC] [smallint] NULL,"
        sSQL = sSQL & " [NumL] [Int] NULL,"
        sSQL = sSQL & " [OK] [nvarchar](1) NULL,"
        ' MsgERRO is limited to 200 characters, so longer messages written by EscreveLog will not
        ' fit.
        sSQL = sSQL & " [MsgERRO] [nvarchar](200) NULL, "
        sSQL = sSQL & " Constraint [PK_isi_TabXML_Log] PRIMARY KEY CLUSTERED "
        sSQL = sSQL & " ("
        sSQL = sSQL & " [TpFich_XML] Asc,"
        sSQL = sSQL & " [Id] ASC"
        sSQL = sSQL & " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
        sSQL = sSQL & " ) ON [PRIMARY]"
        lSQL.Add(sSQL)

        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        Qry = ad.ExecutaSqlEmTransacao(lSQL)
        ad = Nothing
        Return Qry
    End Function

    Public Function Constraint_Log(ByVal sCol As String, ByVal sValor As String, ByVal iTipo As Short) As Boolean
        Dim sSQL As String = String.Empty
        Dim Qry As Boolean = False
        Dim lSQL As New List(Of String)

        ' iTipo 1 wraps sValor in quotes as a string literal with doubled single quotes, and iTipo
        ' 2 places sValor into DEFAULT ( ) unchanged, as an SQL expression. Any other value leaves
        ' sSQL as String.Empty, and that empty string is still added and executed.
        If iTipo = 1 Then
            ' The constraint name is built from the column, for example sCol "OK" gives
            ' DF_isi_TabXML_Log_OK. Each "]" is doubled so the name stays inside its bracketed
            ' identifier. Adding the same column twice fails because the name already exists.
            sSQL = "ALTER TABLE [dbo].[isi_TabXML_Log] ADD  CONSTRAINT [DF_isi_TabXML_Log_" & Replace(sCol, "]", "]]") & "]  DEFAULT ('" & Replace(sValor, "'", "''") & "') FOR [" & Replace(sCol, "]", "]]") & "]"
        ElseIf iTipo = 2 Then
            sSQL = "ALTER TABLE [dbo].[isi_TabXML_Log] ADD  CONSTRAINT [DF_isi_TabXML_Log_" & Replace(sCol, "]", "]]") & "]  DEFAULT (" & sValor & ") FOR [" & Replace(sCol, "]", "]]") & "]"
        End If
        lSQL.Add(sSQL)

        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        Qry = ad.ExecutaSqlEmTransacao(lSQL)
        ad = Nothing
        Return Qry
    End Function

    Public Function Constraint_Defs(ByVal sCol As String, ByVal sValor As String, ByVal iTipo As Short) As Boolean
        Dim sSQL As String = String.Empty
        Dim Qry As Boolean = False
        Dim lSQL As New List(Of String)

        ' Works the same way as Constraint_Log but targets isi_TabXML_Defs and uses the
        ' DF_isi_TabXML_Defs_ name prefix.
        If iTipo = 1 Then
            sSQL = "ALTER TABLE [dbo].[isi_TabXML_Defs] ADD  CONSTRAINT [DF_isi_TabXML_Defs_" & Replace(sCol, "]", "]]") & "]  DEFAULT ('" & Replace(sValor, "'", "''") & "') FOR [" & Replace(sCol, "]", "]]") & "]"
        ElseIf iTipo = 2 Then
            sSQL = "ALTER TABLE [dbo].[isi_TabXML_Defs] ADD  CONSTRAINT [DF_isi_TabXML_Defs_" & Replace(sCol, "]", "]]") & "]  DEFAULT (" & sValor & ") FOR [" & Replace(sCol, "]", "]]") & "]"
        End If
        lSQL.Add(sSQL)

        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        Qry = ad.ExecutaSqlEmTransacao(lSQL)
        ad = Nothing
        Return Qry
    End Function

    Public Function LerStored(ByVal sNomeStored As String) As DataTable
        Dim dt As DataTable
        Dim sSql As String = String.Empty

        ' Because TpFich_XML is the primary key of isi_TabXML_Defs, the result has one row for a
        ' known type and none for an unknown one.
        sSql = "Select * from isi_TabXML_Defs where TpFich_XML='" & Replace(sNomeStored, "'", "''") & "'"

        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        dt = ad.DataTable_Get(sSql)
        ad = Nothing
        Return dt
    End Function

    Public Function GetPrxIdLog(ByVal sNomeStored As String) As DataTable
        Dim dt As DataTable
        Dim sSql As String = String.Empty

        ' COALESCE turns the NULL from MAX over no rows into 0, so the result always has one row.
        ' For example, Ids 1, 2 and 5 give 5, and a type with no log gives 0.
        sSql = "Select coalesce(Max(Id),0) as Id from isi_TabXML_Log where TpFich_XML='" & Replace(sNomeStored, "'", "''") & "'"

        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        dt = ad.DataTable_Get(sSql)
        ad = Nothing
        Return dt
    End Function

    Public Function LerRegistoLog(ByVal sNomeStored As String, ByVal PrxId As Long) As DataTable
        Dim dt As DataTable
        Dim sSql As String = String.Empty

        ' Filters on the log's key, the type and the Id.
        sSql = "Select * from isi_TabXML_Log where TpFich_XML='" & Replace(sNomeStored, "'", "''") & "' and Id=" & CStr(PrxId) & ""

        ' PrxId is written as a bare number, so the match is numeric and needs no quoting.
        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        dt = ad.DataTable_Get(sSql)
        ad = Nothing
        Return dt
    End Function

    Public Function EscreveLog(ByVal dtIn As DataTable) As Boolean
        Dim sSQL As String = String.Empty
        Dim Qry As Boolean = False
        Dim lSQL As New List(Of String)

        ' Builds one INSERT per row and sends them all in a single ExecutaSqlEmTransacao call. An
        ' empty dtIn sends an empty list.
        For Each itm As DataRow In dtIn.Rows

            sSQL = " INSERT INTO isi_TabXML_Log "
            sSQL = sSQL & " (TpFich_XML,Id ,Inicio,Fim,NumC, NumL,Ok,MsgErro)"
            sSQL = sSQL & " VALUES "
            sSQL = sSQL & "("
            ' dtIn must have columns named TpFich_XML, Id, Inicio, Fim, NumC, NumL, Ok and
            ' MsgErro.
            sSQL = sSQL & "'" & Replace(itm("TpFich_XML").ToString, "'", "''") & "' ,"
            sSQL = sSQL & itm("Id") & " ,"
            ' The sortable form (yyyy-MM-ddTHH:mm:ss) reads the same under any date order; it drops fractional seconds.
            sSQL = sSQL & "'" & Format(itm("Inicio"), "s") & "' ,"
            ' Only Fim is checked for DBNull, so a run that has not finished is stored with a NULL
            ' end time.
            If IsDBNull(itm("Fim")) Then
                sSQL = sSQL & "  null ,"
            Else
                sSQL = sSQL & "'" & Format(itm("Fim"), "s") & "' ,"
            End If
            ' NumC and NumL are placed in the SQL without quotes, as numeric literals.
            sSQL = sSQL & "" & itm("NumC") & " ,"
            sSQL = sSQL & "" & itm("NumL") & " ,"
            ' ToString on DBNull gives an empty string, so a missing Ok or MsgErro is stored as ''
            ' and not as NULL.
            sSQL = sSQL & "'" & Replace(itm("Ok").ToString, "'", "''") & "' ,"
            sSQL = sSQL & "'" & Replace(itm("MsgErro").ToString, "'", "''") & "' ) "
            lSQL.Add(sSQL)
        Next

        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        Qry = ad.ExecutaSqlEmTransacao(lSQL)
        ad = Nothing
        Return Qry
    End Function

    Public Function ListaFicheiros() As DataTable
        Dim dt As DataTable
        Dim sSql As String = String.Empty

        ' Returns only the key column, sorted alphabetically. cl_Listas.Ficheiros shows it and
        ' reads back TpFich_XML.
        sSql = "Select TpFich_XML from isi_TabXML_Defs Order by TpFich_XML"

        Dim ad As New Geral.AcessoDados
        ad.ConectionString = mySession.ConnectionString.ToString
        dt = ad.DataTable_Get(sSql)
        ad = Nothing
        Return dt
    End Function

End Class
