' Stand-in for Geral.Lista, the pick-list dialog of the maker's own library Geral, which can't be
' had here: a modal window that shows a table's rows and gives back the row the user picks.
Namespace Geral

    Public Class Lista
        Inherits Form

        Public Titulo As String = String.Empty
        Public LarguraDaJanela As Integer = 400
        Public ReadOnly Property Grelha As New Syncfusion.Grouping.GridGroupingControl

        Public Sub New()
            Dim btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim btnCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            Grelha.Dock = DockStyle.Fill
            Grelha.ReadOnly = True
            Grelha.AllowUserToAddRows = False
            Grelha.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            Grelha.MultiSelect = False
            Controls.Add(Grelha)
            Controls.Add(btnOk)
            Controls.Add(btnCancelar)
            AcceptButton = btnOk
            CancelButton = btnCancelar
            StartPosition = FormStartPosition.CenterParent
            AddHandler Grelha.CellDoubleClick, Sub() DialogResult = DialogResult.OK
            AddHandler Grelha.KeyDown, AddressOf Grelha_KeyDown
        End Sub

        Private Sub Grelha_KeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                e.Handled = True
                DialogResult = DialogResult.OK
            End If
        End Sub

        ' Mostra as linhas de dt na grelha, que fica com as suas colunas
        Public Sub Lista_Prepara(ByVal dt As DataTable)
            ' Colunas feitas aqui, que a grelha não refaz ao abrir a janela
            Grelha.AutoGenerateColumns = False
            For Each c As DataColumn In dt.Columns
                Grelha.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.ColumnName, .HeaderText = c.ColumnName, .DataPropertyName = c.ColumnName})
            Next
            Grelha.DataSource = dt
        End Sub

        ' A linha escolhida, ou Nothing quando a janela é cancelada
        Public Function Lista_Mostra() As Syncfusion.Grouping.Record
            Text = Titulo
            Width = LarguraDaJanela
            If ShowDialog() <> DialogResult.OK OrElse Grelha.CurrentRow Is Nothing Then Return Nothing
            Return New Syncfusion.Grouping.Record(Grelha.CurrentRow.DataBoundItem)
        End Function

    End Class

End Namespace
