' Stand-in for the few parts of Syncfusion's grid library (paid, served by no registry here) that
' TabelaXML and the Geral stand-in use, built on Windows Forms' DataGridView.
Namespace Syncfusion.Grouping

    Public Class GridGroupingControl
        Inherits DataGridView

        Public ReadOnly Property TableDescriptor As GridTableDescriptor
            Get
                Return New GridTableDescriptor(Columns)
            End Get
        End Property

    End Class

    Public Class GridTableDescriptor

        Public ReadOnly Columns As DataGridViewColumnCollection

        Public Sub New(ByVal colunas As DataGridViewColumnCollection)
            Columns = colunas
        End Sub

    End Class

    ' A linha escolhida numa grelha
    Public Class Record

        Private ReadOnly myLinha As DataRowView

        Public Sub New(ByVal linha As DataRowView)
            myLinha = linha
        End Sub

        Public Function GetValue(ByVal sNome As String) As Object
            Return myLinha(sNome)
        End Function

    End Class

End Namespace
