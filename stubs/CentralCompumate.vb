' Stand-in for CentralCompumate.Net, the maker's data access library for SQL Server (which can't
' be had): Connection, Commander and Recordset over MariaDB through MySqlConnector.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace CentralCompumate.Net

    Public Class Connection
        Private Dados As New Common.DbConnectionStringBuilder
        Friend Db As MySqlConnection

        ''' <summary>
        ''' ADO style, for example "Server=127.0.0.1;Database=crp0001;uid=root;pwd=x".
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return Dados.ConnectionString
            End Get
            Set(value As String)
                Dados.ConnectionString = value
            End Set
        End Property

        Private Function Valor(Chave As String) As String
            If Dados.ContainsKey(Chave) Then Return Dados(Chave)
            Return ""
        End Function

        Public ReadOnly Property Server As String
            Get
                Return Valor("Server")
            End Get
        End Property

        Public ReadOnly Property uid As String
            Get
                Return Valor("uid")
            End Get
        End Property

        Public ReadOnly Property pwd As String
            Get
                Return Valor("pwd")
            End Get
        End Property

        Public ReadOnly Property Database As String
            Get
                Return Valor("Database")
            End Get
        End Property

        ''' <summary>
        ''' Turns the SQL Server names into MariaDB's: X.dbo.Y and X..Y become X.Y, and
        ''' SELECT TOP n ... becomes SELECT ... LIMIT n.
        ''' </summary>
        Friend Shared Function Traduz(SQL As String) As String
            SQL = Regex.Replace(SQL, "\.(dbo)?\.", ".", RegexOptions.IgnoreCase)
            Return Regex.Replace(SQL, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        Friend Function Comando(SQL As String, ParamArray Parametros() As Object) As MySqlCommand
            Comando = New MySqlCommand(Traduz(SQL), Db)
            For I As Integer = 0 To UBound(Parametros)
                Comando.Parameters.AddWithValue("@p" & I, Parametros(I))
            Next
        End Function

        Public Sub Execute(SQL As String)
            Comando(SQL).ExecuteNonQuery()
        End Sub

        Public Sub Close()
            If Not (Db Is Nothing) Then Db.Close()
        End Sub
    End Class

    Public Class Commander
        Public Caminho As String
        Public Servidor As String
        Public Usuario As String
        Public Senha As String

        ''' <summary>
        ''' The working folder, Compumate under the temp folder; it exists from New on.
        ''' </summary>
        Public ReadOnly Property Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "Compumate")

        Public Sub New()
            IO.Directory.CreateDirectory(Path)
        End Sub

        ''' <summary>
        ''' Opens Conn on the database Base; on failure Erro gets the server's message.
        ''' </summary>
        Public Function ConectarBase(Conn As Connection, Base As String, ByRef Erro As String) As Boolean
            Dim Dados As New MySqlConnectionStringBuilder
            Dados.Server = Servidor
            Dados.UserID = Usuario
            Dados.Password = Senha
            Dados.Database = Base
            Try
                Conn.Db = New MySqlConnection(Dados.ConnectionString)
                Conn.Db.Open()
                Return True
            Catch ex As Exception
                Erro = ex.Message
                Return False
            End Try
        End Function

        Public Function ValNull(Valor As Object, Padrao As Object) As Object
            If Valor Is Nothing OrElse IsDBNull(Valor) Then Return Padrao
            Return Valor
        End Function

        ''' <summary>
        ''' The value of a default entry of the EntradaPadrao table, Nothing when absent.
        ''' </summary>
        Public Function BuscaEntradaPadrao(Entrada As String, Conn As Connection) As Object
            Return Conn.Comando("SELECT Valor FROM EntradaPadrao WHERE Entrada = @p0", Entrada).ExecuteScalar()
        End Function
    End Class

    Public Class Recordset
        Public Enum TP
            fc_text
            fc_int
            fc_date
            fc_float
        End Enum

        Private Tabela As New DataTable
        Private Linha As Integer
        Private Campos As New List(Of String)
        Private Valores As New List(Of String)

        ''' <summary>
        ''' Reads every row at once, so the connection is free for other statements.
        ''' </summary>
        Public Sub Open(SQL As String, Conn As Connection, Optional Tipo As Object = Nothing)
            Tabela = New DataTable
            Using Leitor As MySqlDataReader = Conn.Comando(SQL).ExecuteReader()
                Tabela.Load(Leitor)
            End Using
            Linha = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Linha >= Tabela.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            Linha = Linha + 1
        End Sub

        Public ReadOnly Property Fields(Nome As String) As Object
            Get
                Return Tabela.Rows(Linha)(Nome)
            End Get
        End Property

        Default Public ReadOnly Property Item(Nome As String) As Object
            Get
                Return Fields(Nome)
            End Get
        End Property

        Public Sub Clear()
            Campos.Clear()
            Valores.Clear()
        End Sub

        Public Sub Add(Campo As String, Valor As Object, Tipo As TP)
            Dim Texto As String
            If Tipo = TP.fc_int Then
                Texto = CLng(Valor).ToString(CultureInfo.InvariantCulture)
            ElseIf Tipo = TP.fc_float Then
                Texto = If(TypeOf Valor Is String, Val(Valor), CDbl(Valor)).ToString(CultureInfo.InvariantCulture)
            ElseIf Tipo = TP.fc_date Then
                Texto = "'" & CDate(Valor).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            Else
                Texto = "'" & Replace(Replace(CStr(Valor), "\", "\\"), "'", "''") & "'"
            End If
            Campos.Add(Campo)
            Valores.Add(Texto)
        End Sub

        ''' <summary>
        ''' "(col, ...) VALUES (...)" of the fields added since Clear.
        ''' </summary>
        Public Function Insert() As String
            Return "(" & Join(Campos.ToArray(), ", ") & ") VALUES (" & Join(Valores.ToArray(), ", ") & ")"
        End Function
    End Class

End Namespace
