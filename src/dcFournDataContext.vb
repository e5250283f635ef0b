Imports System.ComponentModel
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions

''' <summary>
''' LINQ to SQL context mapped by attributes to the Detail database. PrepareProdList uses its
''' FournMags table to turn supplier names into ids.
''' </summary>
<Database(Name:="Detail")> _
Public Class dcFournDataContext
  Inherits System.Data.Linq.DataContext

  ''' <summary>
  ''' A single attribute mapping source shared by every instance.
  ''' </summary>
  Private Shared mappingSource As MappingSource = New AttributeMappingSource()

  Public Sub New()
    ' Reads the connection string from application settings, while PrepareProdList passes
    ' gDBConfigMgr.cxString instead.
    MyBase.New(My.MySettings.Default.DetailConnectionString, mappingSource)
  End Sub

  Public Sub New(ByVal connection As String)
    MyBase.New(connection, mappingSource)
  End Sub

  Public Sub New(ByVal connection As System.Data.IDbConnection)
    MyBase.New(connection, mappingSource)
  End Sub

  Public Sub New(ByVal connection As String, ByVal mappingSource As MappingSource)
    MyBase.New(connection, mappingSource)
  End Sub

  Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As MappingSource)
    MyBase.New(connection, mappingSource)
  End Sub

  Public ReadOnly Property FournMags() As System.Data.Linq.Table(Of FournMag)
    Get
      ' GetTable returns a queryable table, and queries on it run only when enumerated, such as by
      ' First.
      Return Me.GetTable(Of FournMag)()
    End Get
  End Property
End Class
