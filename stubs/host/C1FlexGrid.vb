' Stand-in for ComponentOne's C1FlexGrid: the ticket grid's cells, row 0 the header and the last row the empty entry row.
Namespace C1.Win.C1FlexGrid
  Public Class C1FlexGrid
    Public Rows As New List(Of Object())

    Default Public Property Item(ByVal row As Integer, ByVal col As Integer) As Object
      Get
        Return Rows(row)(col)
      End Get
      Set(ByVal value As Object)
        Rows(row)(col) = value
      End Set
    End Property
  End Class
End Namespace
