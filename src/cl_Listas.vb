''' <summary>
''' Shows the file types from Cl_Dados_Geral.ListaFicheiros in a Geral.Lista picker and returns the
''' TpFich_XML of the chosen record, or an empty string when no value is obtained.
''' </summary>
Public Class cl_Listas

    Public Function Ficheiros() As String
        Dim B As New Cl_Dados_Geral
        Dim r As Syncfusion.Grouping.Record
        Dim dt As New DataTable
        Dim sRetorno As String = String.Empty

        Dim o As New Geral.Lista

        Try
            dt = B.ListaFicheiros

            o.Titulo = "Lista de Tipos Fich. XML"
            o.LarguraDaJanela = 403
            o.Lista_Prepara(dt)
            ' Column 0 is the only column ListaFicheiros returns; at 350 wide it fits inside the
            ' 403-wide window.
            o.Grelha.TableDescriptor.Columns.Item(0).Width = 350
            o.Grelha.TableDescriptor.Columns.Item(0).HeaderText = "Tipo Ficheiro XML"

            r = o.Lista_Mostra

            ' If Lista_Mostra returns no record, GetValue throws and the catch turns that into an
            ' empty string. Any failure in loading the list ends the same way.
            sRetorno = r.GetValue("TpFich_XML").ToString
        Catch ex As Exception
            sRetorno = ""
        End Try
        o = Nothing
        B = Nothing
        Return sRetorno
    End Function

End Class
