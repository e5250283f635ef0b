' Stand-in for the till's SQL Server database (Syvoza.slConnect.defs): a SQLite file through Mono.Data.Sqlite,
' behind a connection that turns LINQ to SQL's "SELECT TOP (n) ..." into SQLite's "SELECT ... LIMIT n".
Namespace Syvoza.slConnect.defs
  Public Class gDBConfigMgr
    Public Shared dbPath As String = "detail.db"

    Public Shared Function cxString() As IDbConnection
      Dim isNew As Boolean = Not IO.File.Exists(dbPath)
      Dim cx As New cSqliteConnection("Data Source=" & dbPath)
      If isNew Then
        cx.Open()
        With cx.CreateCommand()
          .CommandText = "
CREATE TABLE FournMag(id int PRIMARY KEY, raison_sociale text);
CREATE TABLE CarteFidel(id int PRIMARY KEY, intitule int, nom text, prenom text, moisNaiss int, anneeNaiss int,
  mobile text, tel text, email text, adr text, adr2 text, cp text, ville text, numInterne text);
CREATE TABLE FidElite_CarteFidel(idCarteFidel int PRIMARY KEY, program text);
INSERT INTO FournMag VALUES (10, 'LANNERIA TEXTILE'), (11, 'LANNERIA ACCESSOIRES'), (20, 'TISSAGE DU NORD');
INSERT INTO CarteFidel VALUES
  (1, 2, 'MARTIN', 'Julie', 315, 1980, '0612345678', '0298000001', 'julie.martin@exemple.fr', '3 rue du Port', '', '29200', 'Brest', '2900000000011'),
  (2, 1, 'LE GALL', 'Yann', NULL, NULL, '', '', '', '', '', '29000', 'Quimper', '2900000000028'),
  (3, 0, '', '', NULL, NULL, '', '', '', '', '', '', '', '2900000000035'),
  (4, 3, 'DUPONT', 'Anne', 1107, NULL, '', '', '', '', '', '', '', '2900000000042');"
          .ExecuteNonQuery()
        End With
        cx.Close()
      End If
      Return cx
    End Function
  End Class

  Public Class cSqliteConnection
    Inherits DbConnection
    Friend cx As DbConnection = DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection()

    Public Overrides Property ConnectionString() As String
    ''' <summary>
    ''' These three report fixed empty strings, where SqlConnection gives the database name, the
    ''' server name and the server version.
    ''' </summary>
    Public Overrides ReadOnly Property Database() As String = ""
    Public Overrides ReadOnly Property DataSource() As String = ""
    Public Overrides ReadOnly Property ServerVersion() As String = ""

    Public Sub New(ByVal connectionString As String)
      Me.ConnectionString = connectionString
      cx.ConnectionString = connectionString
    End Sub

    Public Overrides ReadOnly Property State() As ConnectionState
      Get
        Return cx.State
      End Get
    End Property

    Public Overrides Sub ChangeDatabase(ByVal name As String)
      cx.ChangeDatabase(name)
    End Sub

    Public Overrides Sub Open()
      cx.Open()
    End Sub

    Public Overrides Sub Close()
      cx.Close()
    End Sub

    Protected Overrides Function BeginDbTransaction(ByVal level As IsolationLevel) As DbTransaction
      Return New cSqliteTransaction With {.cn = Me, .tx = cx.BeginTransaction(level)}
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
      Return New cSqliteCommand With {.cn = Me, .cmd = cx.CreateCommand()}
    End Function
  End Class

  Public Class cSqliteTransaction
    Inherits DbTransaction
    Friend cn As cSqliteConnection
    Friend tx As DbTransaction

    Protected Overrides ReadOnly Property DbConnection() As DbConnection
      Get
        Return cn
      End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel() As IsolationLevel
      Get
        Return tx.IsolationLevel
      End Get
    End Property

    Public Overrides Sub Commit()
      tx.Commit()
    End Sub

    Public Overrides Sub Rollback()
      tx.Rollback()
    End Sub
  End Class

  Public Class cSqliteCommand
    Inherits DbCommand
    Friend cn As DbConnection
    Friend cmd As DbCommand
    Private tx As DbTransaction

    Public Overrides Property CommandText() As String
      Get
        Return cmd.CommandText
      End Get
      Set(ByVal value As String)
        cmd.CommandText = Text.RegularExpressions.Regex.Replace(value, "^SELECT TOP \((\d+)\)(.*)$", "SELECT$2 LIMIT $1", Text.RegularExpressions.RegexOptions.Singleline)
      End Set
    End Property

    Public Overrides Property CommandTimeout() As Integer
    Public Overrides Property CommandType() As CommandType
    Public Overrides Property UpdatedRowSource() As UpdateRowSource
    Public Overrides Property DesignTimeVisible() As Boolean

    Protected Overrides Property DbConnection() As DbConnection
      Get
        Return cn
      End Get
      Set(ByVal value As DbConnection)
        cn = value
      End Set
    End Property

    Protected Overrides Property DbTransaction() As DbTransaction
      Get
        Return tx
      End Get
      Set(ByVal value As DbTransaction)
        tx = value
        cmd.Transaction = If(value Is Nothing, Nothing, CType(value, cSqliteTransaction).tx)
      End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection() As DbParameterCollection
      Get
        Return cmd.Parameters
      End Get
    End Property

    ''' <summary>
    ''' Cancel and Prepare do nothing here, whereas SqlCommand tries to cancel a running command or
    ''' to prepare it on the server.
    ''' </summary>
    Public Overrides Sub Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
      Return cmd.CreateParameter()
    End Function

    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
      Return cmd.ExecuteReader(behavior)
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
      Return cmd.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
      Return cmd.ExecuteScalar()
    End Function
  End Class
End Namespace
