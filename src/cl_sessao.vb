''' <summary>
''' Holds one session's state in memory: the user's id, name and level, database connection details,
''' licence and demo flags, an ini file path, sector access and the company in use. Each property
''' reads or writes its own backing field with no validation, conversion or side effects. Other code
''' fills the values and later reads them back; nothing here loads or saves them.
''' </summary>
Public Class cl_sessao

#Region "Atributos"

    ''' <summary>
    ''' String fields start as String.Empty rather than Nothing, so a getter read before any set
    ''' returns an empty string.
    ''' </summary>
    Private myUserId As String = String.Empty
    Private myUserName As String = String.Empty
    ''' <summary>
    ''' Stays 0 until a caller assigns a level; the setter accepts any Integer, negative included.
    ''' </summary>
    Private myUserNivel As Integer = 0
    ''' <summary>
    ''' Stored independently of Servidor, SqlUser, SqlPassword and NomeBaseDados: changing those
    ''' does not rebuild this string, so callers must keep them consistent.
    ''' </summary>
    Private myConnectionString As String = String.Empty
    ''' <summary>
    ''' A new instance reports not licensed and demo on; the two flags are separate fields, and
    ''' setting one never changes the other.
    ''' </summary>
    Private myLicenciado As Boolean = False
    Private myVersaoDemo As Boolean = True
    Private myServidor As String = String.Empty
    Private mySqlUser As String = String.Empty
    Private mySqlPassword As String = String.Empty
    Private myNomeBaseDados As String = String.Empty
    Private myFicheiroIni As String = String.Empty
    Private myAcessoSectores As String = String.Empty
    Private myEmpresa As String = String.Empty
    Private myEmpresa_Nome As String = String.Empty

#End Region

#Region "Propriedades"

    Public Property User_Id() As String
        Get
            Return myUserId
        End Get
        Set(value As String)
            ' Any value is accepted, including Nothing, which then replaces the empty default that
            ' callers might rely on.
            myUserId = value
        End Set
    End Property

    Public Property User_Name() As String
        Get
            Return myUserName
        End Get
        Set(value As String)
            myUserName = value
        End Set
    End Property

    Public Property User_Nivel() As Integer
        Get
            Return myUserNivel
        End Get
        Set(value As Integer)
            myUserNivel = value
        End Set
    End Property

    Public Property ConnectionString() As String
        Get
            Return myConnectionString
        End Get
        Set(value As String)
            myConnectionString = value
        End Set
    End Property

    Public Property Licenciado() As Boolean
        Get
            Return myLicenciado
        End Get
        Set(value As Boolean)
            myLicenciado = value
        End Set
    End Property

    Public Property VersaoDemo() As Boolean
        Get
            Return myVersaoDemo
        End Get
        Set(value As Boolean)
            myVersaoDemo = value
        End Set
    End Property

    Public Property Servidor() As String
        Get
            Return myServidor
        End Get
        Set(value As String)
            myServidor = value
        End Set
    End Property

    Public Property NomeBaseDados() As String
        Get
            Return myNomeBaseDados
        End Get
        Set(value As String)
            myNomeBaseDados = value
        End Set
    End Property

    Public Property SqlUser() As String
        Get
            Return mySqlUser
        End Get
        Set(value As String)
            mySqlUser = value
        End Set
    End Property

    Public Property SqlPassword() As String
        Get
            Return mySqlPassword
        End Get
        Set(value As String)
            mySqlPassword = value
        End Set
    End Property

    Public Property FicheiroIni() As String
        Get
            Return myFicheiroIni
        End Get
        Set(value As String)
            myFicheiroIni = value
        End Set
    End Property

    Public Property AcessoSectores() As String
        Get
            Return myAcessoSectores
        End Get
        Set(value As String)
            myAcessoSectores = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by myEmpresa, not a field with a matching name; Empresa_Uso_Nome likewise uses
    ''' myEmpresa_Nome.
    ''' </summary>
    Public Property Empresa_Uso() As String
        Get
            Return myEmpresa
        End Get
        Set(value As String)
            myEmpresa = value
        End Set
    End Property

    Public Property Empresa_Uso_Nome() As String
        Get
            Return myEmpresa_Nome
        End Get
        Set(value As String)
            myEmpresa_Nome = value
        End Set
    End Property

#End Region

End Class
