Public Class cModExtFidEliteTests
  Private Const PROG1 As String = "YOUR_PROGRAM_ID_1"
  Private port As Integer
  Private caption As String

  <OneTimeSetUp> Public Sub StartStandIns()
    ' A new file each run makes cxString create and seed the tables, so cards 1 to 4 have known
    ' codes.
    gDBConfigMgr.dbPath = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
    ' Binding to port 0 lets the system pick a free port, which is released for the server to
    ' take.
    Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
    l.Start()
    port = CType(l.LocalEndpoint, IPEndPoint).Port
    l.Stop()
    Call New Threading.Thread(Sub() FidEliteServer.Serve(port)) With {.IsBackground = True}.Start()
    ' Nothing signals that the listener has started, so a fixed pause lets it come up first.
    Threading.Thread.Sleep(500)
    frmCaisse2.gFournLANNERIA.AddRange({10, 11})
    ' SetUp does not run before OneTimeSetUp, so the proxy is set here by hand.
    ConfiguredStore()
    ' Registers card 2 under PROG1, which the offer tests on code 2900000000028 rely on.
    Call New cModExtFidElite().SaveExtFidelInfo(2, PROG1)
  End Sub

  <SetUp> Public Sub ConfiguredStore()
    MyPoste.IdMag = 352
    ' Every request goes to the stub whatever host the module names; SaveExtFidelInfo_Errors
    ' points the proxy at port 1 to make sending fail.
    WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", port)
  End Sub

  ''' <summary>
  ''' Ticks run on the message loop that ShowDialog pumps, so a blocked call still gets answered.
  ''' Each tick hands the newest unanswered modal form to the next step: steps(0) goes to the first
  ''' dialog, steps(1) to the second. A timer whose dialogs never showed keeps ticking but does
  ''' nothing once another test runs.
  ''' </summary>
  Private Sub Answer(ByVal ParamArray steps() As Action(Of Form))
    If steps.Length = 0 Then Return
    Dim done As New List(Of Form)
    Dim test As String = TestContext.CurrentContext.Test.ID
    Dim t As New Timer With {.Interval = 200}
    AddHandler t.Tick, Sub()
                         Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso Not done.Contains(x))
                         If f Is Nothing OrElse TestContext.CurrentContext.Test.ID <> test Then Return
                         steps(done.Count)(f)
                         done.Add(f)
                         If done.Count = steps.Length Then t.Stop()
                       End Sub
    t.Start()
  End Sub

  ''' <summary>
  ''' Selects a list line and closes the dialog, and a negative line cancels it.
  ''' </summary>
  Private Function Pick(ByVal line As Integer) As Action(Of Form)
    Return Sub(f)
             f.Controls.OfType(Of ListBox).First.SelectedIndex = line
             f.DialogResult = If(line < 0, DialogResult.Cancel, DialogResult.OK)
           End Sub
  End Function

  Private Sub CloseMessage(ByVal f As Form)
    caption = f.Text
    f.Close()
  End Sub

  ''' <summary>
  ''' Answers are queued before the call, because the call blocks until its dialogs close.
  ''' </summary>
  Private Function Offer(ByVal card As String, ByVal total As Double, ByVal ParamArray steps() As Action(Of Form)) As cModExtFidElite
    Dim fid As New cModExtFidElite With {.codeFidel = card, .totalTransaction = total}
    Answer(steps)
    Assert.IsTrue(fid.GetFidelOffer(0), fid.lastError)
    Return fid
  End Function

  Private Function Traced(ByVal action As Action) As String
    Dim w As New IO.StringWriter
    Console.SetOut(w)
    action()
    Return w.ToString()
  End Function

  <Test> Public Sub J1_StoreLogin()
    Dim trace As String = Traced(Sub() Assert.IsTrue(New cModExtFidElite().SaveExtFidelInfo(2, PROG1)))
    StringAssert.Contains("login=***&", trace)
    StringAssert.DoesNotContain("YOUR_LOGIN", trace)
    ' Store 999 is expected to have no login: constructing the module shows a notice, and the stub
    ' answers KO to an empty login.
    MyPoste.IdMag = 999
    Answer(AddressOf CloseMessage)
    Dim fid As New cModExtFidElite With {.codeFidel = "2900000000028"}
    Assert.AreEqual("Module externe Fid'Elite", caption)
    Assert.IsFalse(fid.GetFidelOffer(0))
    Assert.AreEqual("Problème dans la demande d'informations Fid'Elite: KO", fid.lastError)
  End Sub

  <Test> Public Sub J2_GetFidelId()
    Dim fid As New cModExtFidElite With {.codeFidel = "2900000000011"}
    Dim shown As String = Nothing
    Answer(Sub(f)
             Dim t As TextBox = f.Controls.OfType(Of TextBox).First
             shown = f.Text & "|" & t.MaxLength & "|" & t.Text
             t.Text = "2900000000028"
             f.DialogResult = DialogResult.OK
           End Sub)
    ' The input dialog shows the current code with a 13-character limit, and the typed code
    ' becomes the result.
    Assert.AreEqual("2900000000028", fid.GetFidelId())
    Assert.AreEqual("Code Fid'Elite|13|2900000000011", shown)
  End Sub

  <Test> Public Sub J3_GetFidelOffer()
    Dim fid As cModExtFidElite = Offer("2900000000028", 100, Pick(1))
    Assert.AreEqual({True, 0.1, 0}, {fid.hasFidelData, fid.remisePercent, fid.remiseMontant})
  End Sub

  <Test> Public Sub J4_PrepareProdList()
    Dim fg As New C1.Win.C1FlexGrid.C1FlexGrid
    ' Row 0 and the last row are the header and entry rows. Quantity 2 gives two entries, LANNERIA
    ' suppliers become 1, and an article with no supplier becomes 0 with DIVERS.
    fg.Rows.AddRange({New Object(2) {}, New Object() {1001, "LANNERIA TEXTILE", 2}, New Object() {2001, "TISSAGE DU NORD", 1}, New Object() {0, "", 1}, New Object(2) {}})
    Dim prodList() As String = New cModExtFidElite().PrepareProdList(fg, GetType(cCaisseTicketLine.cols))
    Assert.AreEqual({"1;1;20;0", "LANNERIA;LANNERIA;TISSAGE DU NORD;DIVERS"}, prodList)
  End Sub

  <Test> Public Sub J5_SaveFidelTransaction()
    ' A total of 12.5 earns a credit of 12, because the stub keeps only the integer part.
    Dim fid As cModExtFidElite = Offer("2900000000028", 12.5)
    Assert.IsTrue(fid.SaveFidelTransaction({"0", "DIVERS"}))
    Dim total As Integer = CInt(cTools.SubstringAfter(fid.ticketFidelLines(2), ": "))
    ' A second save on the same module appends three more ticket lines, with the total grown by
    ' 12.
    Assert.IsTrue(fid.SaveFidelTransaction({"0", "DIVERS"}))
    Assert.AreEqual({"Informations Fidélité", "Crédit gagné: 12", "Crédit total actuel: " & (total + 12)}, fid.ticketFidelLines.Skip(3))
    fid = New cModExtFidElite
    Assert.IsFalse(fid.SaveFidelTransaction({"0", "DIVERS"}))
    Assert.AreEqual("Erreur dans l'enregistrement lors de la sauvegarde des infos fidélité", fid.lastError)
  End Sub

  <Test> Public Sub J6_SaveExtFidelInfo()
    Dim fid As New cModExtFidElite
    Dim programs() As cListItemStr = fid.GetClientData()
    Assert.AreEqual({"LES AMIS D'LANNERIA", "PREMIUM"}, programs.Select(Function(p) p.Value))
    For Each p As cListItemStr In programs
      Assert.IsTrue(fid.SaveExtFidelInfo(1, p.ID), fid.lastError)
      Assert.AreEqual(p.ID, New Syvoza.slFidele.dcFidelDataContext(gDBConfigMgr.cxString).FidElite_CarteFidels.Single(Function(f) f.idCarteFidel = 1).program)
    Next
  End Sub

  <Test> Public Sub J7_CanHandleReturn()
    Answer(AddressOf CloseMessage)
    Assert.IsFalse(New cModExtFidElite().CanHandleReturn())
    Assert.AreEqual("Fid'Elite", caption)
  End Sub

  <Test> Public Sub J8_InitValues()
    Dim fid As cModExtFidElite = Offer("2900000000028", 100, Pick(0))
    fid.InitValues()
    Assert.AreEqual({False, 0, 0, 0}, {fid.hasFidelData, fid.totalTransaction, fid.remiseMontant, fid.remisePercent})
    ' InitValues also clears the chosen account and offer, so the next save sends them empty.
    StringAssert.Contains("&loacId=&offeId=&", Traced(Sub() fid.SaveFidelTransaction({"0", "DIVERS"})))
  End Sub

  <Test> Public Sub GetFidelOffer_Answers()
    Dim fid As New cModExtFidElite With {.codeFidel = "0000000000000"}
    Assert.IsFalse(fid.GetFidelOffer(0))
    Assert.AreEqual("Ce client est introuvable sur Fid'Elite", fid.lastError)
    ' The stub adds card 4's customer before it rejects the unknown program, so the next lookup
    ' finds a customer with no account.
    Assert.IsFalse(fid.SaveExtFidelInfo(4, "UNKNOWN"))
    fid.codeFidel = "2900000000042"
    Assert.IsFalse(fid.GetFidelOffer(0))
    Assert.AreEqual("Pas de compte Fid'Elite pour ce client. Code interne: GA.", fid.lastError)
    ' Cancelling the offer list still counts as loyalty data, with no discount.
    fid = Offer("2900000000028", 100, Pick(-1))
    Assert.AreEqual({True, 0, 0}, {fid.hasFidelData, fid.remiseMontant, fid.remisePercent})
  End Sub

  <Test> Public Sub GetFidelOffer_AccountList()
    Dim fid As New cModExtFidElite
    Assert.IsTrue(fid.SaveExtFidelInfo(1, PROG1) And fid.SaveExtFidelInfo(1, "YOUR_PROGRAM_ID_2"))
    ' With two accounts, an account list comes first: picking the second account and then its
    ' first offer gives 15 %.
    fid = Offer("2900000000011", 100, Pick(1), Pick(0))
    Assert.AreEqual(0.15, fid.remisePercent)
    fid = Offer("2900000000011", 100, Pick(-1))
    Assert.IsFalse(fid.hasFidelData)
  End Sub

  <Test> Public Sub SaveExtFidelInfo_Errors()
    Dim fid As New cModExtFidElite
    ' Card 3 has neither a name nor a first name, and the stub answers that with NOCAPTURENAME.
    Assert.IsFalse(fid.SaveExtFidelInfo(3, PROG1))
    Assert.AreEqual("Nom et Prénom non saisis", fid.lastError)
    WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", 1)
    Assert.IsFalse(fid.SaveExtFidelInfo(1, PROG1))
    StringAssert.StartsWith("Erreur lors de l'envoi de la carte à Fid'Elite:", fid.lastError)
  End Sub
End Class
