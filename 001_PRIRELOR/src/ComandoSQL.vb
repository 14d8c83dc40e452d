Option Strict Off

''' <summary>
''' Every Execute reuses the one SqlCommand in m_Cmd, so its connection, timeout and any transaction
''' set earlier carry over between calls.
''' </summary>
Public Class ComandoSQL

    Dim m_Mensagem As String
    Dim m_MensagemErro As String
    Dim m_Falhou As Boolean

    Dim m_Cmd As SqlClient.SqlCommand
    Dim m_SQL As String

    Public Event OnError(ByVal Mensagem As String)
    Public Event OnExecute(ByVal nRecords As Integer)

    ''' <summary>
    ''' TpConn becomes CommandTimeout, which SqlCommand counts in seconds.
    ''' </summary>
    Public Sub New(ByVal Conn As SqlClient.SqlConnection, ByVal TpConn As Integer)
        Me.m_Cmd = Conn.CreateCommand
        Me.m_Cmd.CommandType = CommandType.Text
        Me.m_Cmd.CommandTimeout = TpConn
    End Sub
    Public Sub New(ByVal Cmd As SqlClient.SqlCommand, ByVal TpConn As Integer)
        Me.m_Cmd = Cmd
        Me.m_Cmd.CommandType = CommandType.Text
        Me.m_Cmd.CommandTimeout = TpConn
    End Sub
    ''' <summary>
    ''' Unlike the other constructors, this one leaves the command's CommandType as it was and only
    ''' binds it to Conn.
    ''' </summary>
    Public Sub New(ByVal Cmd As SqlClient.SqlCommand, ByVal Conn As SqlClient.SqlConnection, ByVal TpConn As Integer)
        Me.m_Cmd = Cmd
        Me.m_Cmd.Connection = Conn
        Me.m_Cmd.CommandTimeout = TpConn
    End Sub

    Public ReadOnly Property Mensagem() As String
        Get
            Mensagem = Me.m_Mensagem
        End Get
    End Property
    Public ReadOnly Property MensagemErro() As String
        Get
            MensagemErro = Me.m_MensagemErro
        End Get
    End Property
    Public ReadOnly Property Falhou() As Boolean
        Get
            Falhou = Me.m_Falhou
        End Get
    End Property

    ''' <summary>
    ''' The transaction stays attached to m_Cmd after this call, so later one-argument Execute calls
    ''' also run inside it.
    ''' </summary>
    Public Function Execute(ByVal CmdSQL As String, ByVal Trans As SqlClient.SqlTransaction) As Integer
        Me.m_Cmd.Transaction = Trans
        Execute = Me.Execute(CmdSQL)
    End Function
    ''' <summary>
    ''' No exception escapes: a failure returns -1 and sets Falhou. ExecuteNonQuery also returns -1
    ''' for statements such as SELECT, so callers tell failure apart through Falhou or OnError.
    ''' </summary>
    Public Function Execute(ByVal CmdSQL As String) As Integer

        m_Mensagem = ""
        m_MensagemErro = ""
        m_Falhou = False

        Try

            Me.m_Cmd.CommandText = CmdSQL

            Execute = Me.m_Cmd.ExecuteNonQuery

            RaiseEvent OnExecute(Execute)

        Catch e As SqlClient.SqlException 'Erro de SQL

            m_Falhou = True
            m_MensagemErro = e.Message
            m_Mensagem = "ERRO (SQL): " & e.Message
            Execute = -1

            RaiseEvent OnError(m_MensagemErro)

        Catch e As Exception 'Erro de Sistema

            m_Falhou = True
            m_MensagemErro = e.Message
            m_Mensagem = "ERRO (SYS): " & e.Message
            Execute = -1

            RaiseEvent OnError(m_MensagemErro)

        End Try

    End Function

End Class
