' The till's part: creates the module and calls it as the till does on the customer-card screen and during a sale.
Module Program
  Sub Main(ByVal args() As String)
    ' Arguments are the store id, then either "card" with a card id and a 1-based program number,
    ' or a sale file with optional comma-separated supplier ids.
    MyPoste.IdMag = CInt(args(0))
    Dim fid As New cModExtFidElite
    If args(1) = "card" Then
      Dim programs() As Syvoza.slTools.cListItemStr = fid.GetClientData()
      For i As Integer = 0 To programs.Length - 1
        Console.WriteLine("{0}. {1}", i + 1, programs(i).Value)
      Next
      Console.WriteLine("SaveExtFidelInfo: {0} {1}", fid.SaveExtFidelInfo(CInt(args(2)), programs(CInt(args(3)) - 1).ID), fid.lastError)
      Return
    End If
    If args.Length > 3 Then frmCaisse2.gFournLANNERIA.AddRange(From id In args(3).Split(","c) Select CInt(id))
    Dim fg As New C1.Win.C1FlexGrid.C1FlexGrid
    fg.Rows.Add(New Object() {"idArt", "fournStr", "qte"})
    Dim total As Double
    Dim isReturn As Boolean
    ' Each line is idArt;fournStr;qte;unit price, and the price only feeds the total:
    ' "1001;LANNERIA TEXTILE;2;15" adds 30.
    For Each line As String In IO.File.ReadAllLines(args(2))
      Dim f() As String = line.Split(";"c)
      fg.Rows.Add(New Object() {f(0), f(1), f(2)})
      total += Val(f(2)) * Val(f(3))
      ' A single negative quantity makes the whole sale a return.
      isReturn = isReturn OrElse Val(f(2)) < 0
    Next
    ' The grid keeps the till's shape, with the header row first and an empty entry row last.
    fg.Rows.Add(New Object(2) {})
    fid.InitValues()
    fid.totalTransaction = total
    If isReturn Then
      Console.WriteLine("CanHandleReturn: {0}", fid.CanHandleReturn())
      Return
    End If
    fid.GetFidelId()
    Dim ok As Boolean = fid.GetFidelOffer(0)
    Console.WriteLine("GetFidelOffer: {0} {1}", ok, fid.lastError)
    Console.WriteLine("hasFidelData: {0}, remise: {1} / {2:p}", fid.hasFidelData, fid.remiseMontant, fid.remisePercent)
    If Not (ok AndAlso fid.hasFidelData) Then Return
    ' The percentage is applied before the fixed amount, so 100 with 10 % and 5 off gives 85.
    fid.totalTransaction = Math.Round(total * (1 - fid.remisePercent) - fid.remiseMontant, 2)
    Dim prodList() As String = fid.PrepareProdList(fg, GetType(cCaisseTicketLine.cols))
    Console.WriteLine(prodList(0) & vbLf & prodList(1))
    Console.WriteLine(If(fid.SaveFidelTransaction(prodList), String.Join(vbLf, fid.ticketFidelLines), fid.lastError))
  End Sub
End Module
