' Holds application-wide state: the shared session object, the application's name and number, and
' the alert box colours.
Imports System.Drawing

Module Variaveis
    Public mySession As cl_sessao
    ' Variáveis do sistema - infromações mínimas
    Public Const sNomeAplicacao As String = "Exportar para XML"
    Public Const iNumeroAplicacao As Integer = 41
    Public myboxAlertBackColor As Color = Color.FromArgb(0, 115, 198)
    Public myboxAlertForeColor As Color = Color.White
End Module
