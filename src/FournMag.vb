Imports System.Data.Linq.Mapping

''' <summary>
''' Maps supplier rows, an id with its company name, for LINQ to SQL queries.
''' </summary>
<Table(Name:="FournMag")> _
Public Class FournMag
  <Column(IsPrimaryKey:=True)> Public id As Integer
  <Column()> Public raison_sociale As String
End Class
