' Stand-in for Fid'Elite's web API: answers on http://+:PORT/ from fidelite.txt (programs, offers) and from
' the customers and accounts that saveCustomer makes while it runs.
Imports System.Net

Public Module FidEliteServer
  Private programs As New Dictionary(Of String, String)
  Private offers As New List(Of String())
  Private customers As New List(Of String())
  Private accounts As New List(Of cAccount)

  Private Class cAccount
    Public cuacId, total As Integer
    Public loamId As String
    Public products As New List(Of String)
  End Class

  Sub Main(ByVal args() As String)
    Serve(CInt(args(0)))
  End Sub

  Public Sub Serve(ByVal port As Integer)
    For Each line As String In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "fidelite.txt"))
      Dim f() As String = line.Split(";"c)
      If f.Length = 2 Then programs(f(0)) = f(1) Else offers.Add(f)
    Next
    Dim listener As New HttpListener
    listener.Prefixes.Add("http://+:" & port & "/")
    listener.Start()
    Do
      Dim ctx As HttpListenerContext = listener.GetContext()
      Dim reponse As String
      Try
        reponse = Answer(ctx.Request.Url.Segments.Last(), ctx.Request.QueryString)
      Catch
        reponse = "KO"
      End Try
      Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(reponse)
      ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
      ctx.Response.Close()
    Loop
  End Sub

  Private Function Answer(ByVal name As String, ByVal q As Specialized.NameValueCollection) As String
    If q("login") = "" Then Return "KO"
    Dim sum As Double = Val(Replace(q("sum") & "", ",", "."))
    Select Case name
      Case "getCustomers"
        Dim i As Integer = customers.FindIndex(Function(c) c(11) = q("numCard"))
        Return If(i < 0, "NOCUSTOMER", "OK___" & (i + 1) & "//" & q("numCard"))
      Case "getAccounts"
        If CInt(q("cuacId")) > customers.Count Then Return "KO"
        Dim list = From a In accounts Where a.cuacId = q("cuacId") Select (accounts.IndexOf(a) + 1) & "//" & a.loamId & "//" & programs(a.loamId)
        Return If(list.Any(), "OK___" & String.Join("||", list), "NOACCOUNT")
      Case "getOffers"
        Dim account As cAccount = GetAccount(q)
        Dim list = From o In offers Where o(1) = account.loamId AndAlso sum >= Val(o(5)) Select String.Join("//", o(0), o(2), o(3), o(4))
        Return If(list.Any(), "OK___" & String.Join("||", list), "NOOFFER")
      Case "handlingTransaction"
        Dim account As cAccount = GetAccount(q)
        If q("offeId") <> "" AndAlso Not offers.Any(Function(o) o(0) = q("offeId") AndAlso o(1) = account.loamId) Then Return "KO"
        Dim credit As Integer = Int(sum)
        account.total += credit
        account.products.AddRange(q("productNames").Split(";"c))
        Return "OK___" & credit & "/" & account.total
      Case "saveCustomer"
        Dim data() As String = q("data").Split(New String() {"---"}, StringSplitOptions.None)
        If data.Length <> 12 OrElse data(11) = "" Then Return "KO"
        If data(1) = "" AndAlso data(2) = "" Then Return "NOCAPTURENAME"
        Dim i As Integer = customers.FindIndex(Function(c) c(11) = data(11))
        If i < 0 Then customers.Add(data) : i = customers.Count - 1 Else customers(i) = data
        If Not programs.ContainsKey(q("loamId")) Then Return "KO"
        If Not accounts.Any(Function(a) a.cuacId = i + 1 AndAlso a.loamId = q("loamId")) Then accounts.Add(New cAccount With {.cuacId = i + 1, .loamId = q("loamId")})
        Return "OK"
    End Select
    Return "KO"
  End Function

  Private Function GetAccount(ByVal q As Specialized.NameValueCollection) As cAccount
    Dim account As cAccount = accounts(q("loacId") - 1)
    If account.cuacId <> q("cuacId") Then Throw New ArgumentException("cuacId")
    Return account
  End Function
End Module
