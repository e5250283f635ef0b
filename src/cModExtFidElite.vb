Imports System.Net
Imports System.Windows.Forms
Imports Syvoza.slTools
Imports Syvoza.slFidele
Imports Syvoza.slBase.defs
Imports Syvoza.slCaisse
Imports Syvoza.slCaisse.cCaisseTicketLine
Imports Syvoza.slConnect.defs

Public Class cModExtFidElite
  Inherits cModuleExtFidel

  Public Overrides ReadOnly Property CodeFidelBehavior() As codeFidelBehaviorEnum
    Get
      Return codeFidelBehaviorEnum.Both
    End Get
  End Property

  ''' <summary>
  ''' URL template for the transaction actions. String.Format fills {0} with the action name, such
  ''' as getCustomers or handlingTransaction, and the constructor appends the store login after
  ''' "login=", so every request carries the login in its query string.
  ''' </summary>
  Private baseTransactionURL As String = "http://apioffice.fid-elite.com/index.php/transaction/{0}?login="
  ''' <summary>
  ''' Same scheme as baseTransactionURL, but used only for the saveCustomer call in SaveCarteFidel.
  ''' </summary>
  Private baseUserURL As String = "http://apioffice.fid-elite.com/index.php/user/{0}?login="

  ''' <summary>
  ''' Customer account id parsed from the getCustomers reply and reused by getAccounts, getOffers
  ''' and handlingTransaction. InitValues does not clear it.
  ''' </summary>
  Private cuacId As String

  ''' <summary>
  ''' Loyalty account id chosen in GetFidelOffer and sent with getOffers and handlingTransaction.
  ''' InitValues clears it.
  ''' </summary>
  Private loacId As String

  ''' <summary>
  ''' Id of the accepted offer. It stays empty when no offer was taken, and then handlingTransaction
  ''' is sent with an empty offeId.
  ''' </summary>
  Private idOffer As String

  ''' <summary>
  ''' Returned by GetClientData and searched by GetCompte; each item pairs a display label with a
  ''' program id.
  ''' </summary>
  Private listCompteFidElite() As cListItemStr = New cListItemStr() {New cListItemStr("LES AMIS D'LANNERIA", "YOUR_PROGRAM_ID_1"), New cListItemStr("PREMIUM", "YOUR_PROGRAM_ID_2")}

  ''' <summary>
  ''' Starts as trDummy, and nothing in this class assigns another trace.
  ''' </summary>
  Private tr As CBaseTrace = trDummy

  ''' <summary>
  ''' Kept so HideLogin can mask the login in traced URLs.
  ''' </summary>
  Private loginKey As String = ""

  ''' <summary>
  ''' For a store id not listed below, a message is shown and the login stays empty, so both URLs
  ''' end with "login=" and HideLogin masks nothing.
  ''' </summary>
  Public Sub New()
    Me.isFid_Elite = True
    Dim fidAcct As String = ""
    Select Case MyPoste.IdMag
      Case 352 : fidAcct = "YOUR_LOGIN_FOR_STORE_352"
      Case 354 : fidAcct = "YOUR_LOGIN_FOR_STORE_354"
      Case 355 : fidAcct = "YOUR_LOGIN_FOR_STORE_355"
      Case 478 : fidAcct = "YOUR_LOGIN_FOR_STORE_478"
      Case 356 : fidAcct = "YOUR_LOGIN_FOR_STORE_356"
      Case 357 : fidAcct = "YOUR_LOGIN_FOR_STORE_357"
      Case 371 : fidAcct = "YOUR_LOGIN_FOR_STORE_371"
      Case 483 : fidAcct = "YOUR_LOGIN_FOR_STORE_483"
      Case 484 : fidAcct = "YOUR_LOGIN_FOR_STORE_484"
      Case 353 : fidAcct = "YOUR_LOGIN_FOR_STORE_353"
      Case Else
          SyvozaMessage.Show("Le magasin que vous utilisez (" & MyPoste.IdMag & ") n'est pas configuré dans le module.", "Veuillez contacter Syvoza.", "Module externe Fid'Elite")
    End Select
    ' Set before the trace call, because HideLogin returns its text unchanged while loginKey is
    ' empty.
    loginKey = fidAcct
    tr.TraceVar("login", HideLogin(fidAcct))
    ' The login is appended once here, and the {0} placeholder stays in place for every later
    ' String.Format call.
    baseTransactionURL &= fidAcct
    baseUserURL &= fidAcct
  End Sub

  ''' <summary>
  ''' Replaces each occurrence of the login with "***", so with loginKey "ABC",
  ''' "...login=ABC&amp;numCard=1" becomes "...login=***&amp;numCard=1". An empty login or empty
  ''' text is returned unchanged.
  ''' </summary>
  Private Function HideLogin(ByVal text As String) As String
    If String.IsNullOrEmpty(loginKey) OrElse String.IsNullOrEmpty(text) Then Return text
    Return text.Replace(loginKey, "***")
  End Function

  Public Overrides Sub InitValues()
    ' Resets the offer and account choice before the base reset. cuacId is left as it was.
    idOffer = ""
    loacId = ""
    MyBase.InitValues()
  End Sub

  Public Overrides Function GetClientData() As Object
    Return listCompteFidElite
  End Function

  Public Overrides Function GetFidelId() As String
    ' Offers the current code as the default and stores the input in codeFidel, which
    ' GetFidelOffer sends as numCard.
    codeFidel = cTools.GetInput("Code Fid'Elite", 13, codeFidel)
    Return codeFidel
  End Function

  ''' <summary>
  ''' Runs three requests in order: getCustomers by card gives cuacId, getAccounts gives loacId, and
  ''' getOffers with the sale total may set a discount. Known error replies set lastError and return
  ''' False. After an exception the Catch sets lastError, and the function ends without a Return, so
  ''' it yields False.
  ''' </summary>
  Public Overrides Function GetFidelOffer(ByVal idFidel As Integer) As Boolean
    tr.TraceFunctionEntry()
    Try
      ' On récupère le compte client Fid'Elite
      Dim url As String = String.Format(baseTransactionURL, "getCustomers")
      url &= "&numCard=" & codeFidel
      Dim req As HttpWebRequest = HttpWebRequest.Create(url)
      ' GetResponse throws on error HTTP statuses, and that lands in the Catch below.
      Dim resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
      Dim reponse As String
      Using sr As IO.StreamReader = New IO.StreamReader(resp.GetResponseStream())
        reponse = sr.ReadToEnd()
        resp.Close()
      End Using
      tr.TraceMsg("")
      tr.TraceVar("url", HideLogin(url))
      tr.TraceVar("reponse", reponse)
      ' Replies are compared exactly. Any other text counts as success and is parsed as an OK
      ' reply.
      Select Case reponse
        Case "NOCUSTOMER"
          lastError = "Ce client est introuvable sur Fid'Elite"
          Return False
        Case "KO"
          lastError = "Problème dans la demande d'informations Fid'Elite: KO"
          Return False
        Case "TOOMANY"
          lastError = "Problème dans la demande d'informations Fid'Elite: TOOMANY"
          Return False
        Case Else
          '* OK___cuacId//customerId||cuacId//customerId
          cuacId = cTools.SubstringBeforeFirst(cTools.SubstringAfterFirst(reponse, "___"), "//")
      End Select
      ' On récupère les comptes fidélité du client Fid'Elite
      url = String.Format(baseTransactionURL, "getAccounts")
      url &= "&cuacId=" & cuacId
      req = HttpWebRequest.Create(url)
      resp = CType(req.GetResponse(), HttpWebResponse)
      Using sr As IO.StreamReader = New IO.StreamReader(resp.GetResponseStream())
        reponse = sr.ReadToEnd()
        resp.Close()
      End Using
      tr.TraceMsg("")
      tr.TraceVar("url", HideLogin(url))
      tr.TraceVar("reponse", reponse)
      Select Case reponse
        Case "NOACCOUNT"
          lastError = "Pas de compte Fid'Elite pour ce client. Code interne: GA."
          Return False
        Case "KO"
          lastError = "Problème dans la demande d'informations Fid'Elite: KO. Code interne: GA."
          Return False
        Case Else
          '* OK___loacId//loamId//name||loacId//loamId//name
          reponse = cTools.SubstringAfterFirst(reponse, "___")
          Dim split() As String = reponse.Split(New String() {"||"}, StringSplitOptions.None)
          ' With several accounts, the list shows the text after "//" for each entry. ResultLine
          ' indexes back into split to recover that entry's loacId.
          If split.Length > 1 Then
            Dim _listAc As New List(Of String)
            For Each s As String In split
              _listAc.Add(cTools.SubstringAfter(s, "//"))
            Next
            Using _frm As frmList = New frmList
              _frm.Description = "Sélection du compte"
              Select Case _frm.ShowDialog("Fid'Elite", _listAc)
                Case DialogResult.OK
                  loacId = cTools.SubstringBefore(split(_frm.ResultLine), "//")
                Case DialogResult.Cancel
                  ' Cancelling is not an error. The sale goes on without loyalty data and without
                  ' the offer step.
                  hasFidelData = False
                  Return True
              End Select
            End Using
          Else
            ' With a single account, "OK___9//3//Gold" gives loacId "9".
            loacId = cTools.SubstringBefore(split(0), "//")
          End If
      End Select
      ' Set once an account is known. A later failure of getOffers still returns False with this
      ' flag True.
      hasFidelData = True
      ' On interroge Fid'Elite pour voir si des offres sont disponibles
      url = String.Format(baseTransactionURL, "getOffers")
      url &= "&cuacId=" & cuacId
      url &= "&loacId=" & loacId
      ' The & operator converts totalTransaction with the current culture, so the decimal
      ' separator follows the machine settings.
      url &= "&sum=" & totalTransaction
      req = HttpWebRequest.Create(url)
      resp = CType(req.GetResponse(), HttpWebResponse)
      Using sr As IO.StreamReader = New IO.StreamReader(resp.GetResponseStream())
        reponse = sr.ReadToEnd()
        resp.Close()
      End Using
      tr.TraceMsg("")
      tr.TraceVar("url", HideLogin(url))
      tr.TraceVar("reponse", reponse)
      Select Case reponse
        Case "NOOFFER"
          'This message is sent when no offers is ongoing or when the amount does not permit to use an offer.
          Return True
        Case "KO"
          lastError = "Problème dans la demande d'informations Fid'Elite: KO. Code interne: GO."
          Return False
        Case Else
          '* OK___offerId//productName//remiseMontant//remisePourcent||offerId//productName//remiseMontant//remisePourcent
          reponse = cTools.SubstringAfterFirst(reponse, "OK___")
          Dim split() As String = reponse.Split(New String() {"||"}, StringSplitOptions.None)
          Dim cSplit() As String = Nothing
          Dim _listOffers As New List(Of String)
          For Each s As String In split
            cSplit = s.Split(New String() {"//"}, StringSplitOptions.None)
            Dim _desc As String = cSplit(1)
            ' A nonzero Length counts as True. The amount is shown in currency format, and the
            ' percent format multiplies the value by 100 for display.
            If cSplit(2).Length Then _desc &= String.Format(" - {0:c}", CDbl(cSplit(2)))
            If cSplit(3).Length Then _desc &= String.Format(" - {0:p}", CDbl(cSplit(3)))
            _listOffers.Add(_desc)
          Next
          Using _frm As frmList = New frmList
            _frm.Description = "Sélection de l'offre"
            _frm.CancelButtonLabel = "Non, merci"
            Select Case _frm.ShowDialog("Fid'Elite", _listOffers)
              Case DialogResult.OK
                cSplit = split(_frm.ResultLine).Split(New String() {"//"}, StringSplitOptions.None)
              Case DialogResult.Cancel
                ' Declining the offer keeps the account data and leaves idOffer empty.
                Return True
            End Select
          End Using
          idOffer = cSplit(0)
          ' An empty field leaves the current remiseMontant or remisePercent unchanged.
          If cSplit(2).Length Then remiseMontant = CDbl(cSplit(2))
          If cSplit(3).Length Then remisePercent = CDbl(cSplit(3))
          Return True
      End Select
    Catch ex As Exception
      tr.TraceMsg("Exception: " & ex.ToString)
      lastError = "Problème dans la demande d'informations Fid'Elite: " & ex.Message
    Finally
      ' Runs on every exit, including the early Returns and the exception path.
      tr.TraceVar("hasFidelData", hasFidelData)
      tr.TraceFunctionExit()
    End Try
  End Function

  ''' <summary>
  ''' Returns are never accepted: the message is always shown and False returned.
  ''' </summary>
  Public Overrides Function CanHandleReturn() As Boolean
    SyvozaMessage.Show("La vente contient un retour d'article et ne sera pas envoyée à Fid'Elite.", "Fid'Elite")
    Return False
  End Function

  ''' <summary>
  ''' Builds two ";"-joined lists with one entry per unit sold, the supplier id and the supplier
  ''' name. A row with quantity 3 from supplier 12 adds "12" three times.
  ''' </summary>
  Public Overrides Function PrepareProdList(ByVal fg As C1.Win.C1FlexGrid.C1FlexGrid, ByVal colDef As System.Type) As Object
    Dim id As Integer
    Dim part As String
    Dim idProdList As New cStringSeparator(";")
    Dim partProdList As New cStringSeparator(";")
    Dim colFournStr As Integer = CInt([Enum].Parse(colDef, "fournStr"))
    Dim colQte As Integer = CInt([Enum].Parse(colDef, "qte"))
    Dim colIdArt As Integer = CInt([Enum].Parse(colDef, "idArt"))
    Using dc As New dcFournDataContext(gDBConfigMgr.cxString)
      ' Starts at 1 and stops at Count-2, so row 0 and the last grid row are never read.
      For part_row As Integer = 1 To fg.Rows.Count - 2
        ' An article id of 0 is reported as "DIVERS" with id 0.
        If CLng(fg(part_row, colIdArt)) = 0 Then
          id = 0
          part = "DIVERS"
        Else
          part = fg(part_row, colFournStr)
          ' First throws when no FournMags row has this raison_sociale, and nothing here catches
          ' it.
          id = (From f In dc.FournMags
                 Where f.raison_sociale = part).First.id
          ' Suppliers listed in frmCaisse2.gFournLANNERIA are all reported under one shared name
          ' with id 1.
          If frmCaisse2.gFournLANNERIA.Contains(id) Then
            part = "LANNERIA"
            id = 1
          End If
        End If
        ' The quantity is converted to Integer for the loop bound, so a quantity of 0 or less adds
        ' nothing.
        For i As Integer = 1 To fg(part_row, colQte)
          idProdList.AddElement(id)
          partProdList.AddElement(part)
        Next
      Next
    End Using
    ' SaveFidelTransaction casts prodList back to this two-element String array.
    Dim prodList(1) As String
    prodList(0) = idProdList.Build
    prodList(1) = partProdList.Build
    Return prodList
  End Function

  ''' <summary>
  ''' Sends the sale with the ids from GetFidelOffer and the lists from PrepareProdList. Network
  ''' exceptions are not caught here and reach the caller.
  ''' </summary>
  Public Overrides Function SaveFidelTransaction(ByVal prodList As Object) As Boolean
    Dim reponse As String
    tr.TraceFunctionEntry(False)
    Dim prodLists() As String = CType(prodList, String())
    Dim productIds As String = prodLists(0)
    Dim productNames As String = prodLists(1)
    Dim url As String = String.Format(baseTransactionURL, "handlingTransaction")
    url &= "&cuacId=" & cuacId
    url &= "&loacId=" & loacId
    url &= "&offeId=" & idOffer
    url &= "&productIds=" & productIds
    url &= "&productNames=" & productNames
    url &= "&sum=" & totalTransaction
    Dim req As HttpWebRequest = HttpWebRequest.Create(url)
    Dim resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
    Using sr As IO.StreamReader = New IO.StreamReader(resp.GetResponseStream())
      reponse = sr.ReadToEnd()
      resp.Close()
    End Using
    tr.TraceMsg("")
    tr.TraceVar("url", HideLogin(url))
    tr.TraceVar("reponse", reponse)
    Select Case reponse
      ' "KO" is the only reply treated as failure.
      Case "KO" : lastError = "Erreur dans l'enregistrement lors de la sauvegarde des infos fidélité"
        tr.TraceFunctionExit(False)
        Return False
      Case Else
        'OK___credit gagné/crédit de la cagnotte
        reponse = cTools.SubstringAfterFirst(reponse, "OK___")
        ticketFidelLines.Add("Informations Fidélité")
        ticketFidelLines.Add("Crédit gagné: " & cTools.SubstringBefore(reponse, "/"))
        ticketFidelLines.Add("Crédit total actuel: " & cTools.SubstringAfter(reponse, "/"))
        tr.TraceFunctionExit(True)
        Return True
    End Select
  End Function

  ''' <summary>
  ''' Inserts or updates the row keyed on the card id, storing data as program, and commits before
  ''' sending the card to the API with data as loamId. First throws if no CarteFidels row has this
  ''' id.
  ''' </summary>
  Public Overrides Function SaveExtFidelInfo(ByVal idFidel As Integer, ByVal data As Object) As Boolean
    With New dcFidelDataContext(gDBConfigMgr.cxString)
      Dim ef As FidElite_CarteFidel = (From f In .FidElite_CarteFidels Where f.idCarteFidel = idFidel).FirstOrDefault
      If ef Is Nothing Then
        ef = New FidElite_CarteFidel() With {.idCarteFidel = idFidel, .program = data}
        .FidElite_CarteFidels.InsertOnSubmit(ef)
      Else
        ef.program = data
      End If
      .SubmitChanges()

      Return SaveCarteFidel((From c In .CarteFidels Where c.id = idFidel).First, data)
    End With
  End Function

  Private Function SaveCarteFidel(ByVal fidel As CarteFidel, ByVal otherData As Object) As Boolean
    tr.TraceFunctionEntry(False)
    Dim birthDay As String
    Dim birthDate As String
    If fidel.moisNaiss Is Nothing Then
      birthDay = ""
      birthDate = ""
    Else
      ' moisNaiss 1503 gives birthDay "3/15", and with anneeNaiss 1980 birthDate becomes
      ' "3/15/1980".
      birthDay = String.Format("{0}/{1}", CInt(fidel.moisNaiss) Mod 100, CInt(fidel.moisNaiss) \ 100)
      If fidel.anneeNaiss Is Nothing Then
        birthDate = ""
      Else
        birthDate = String.Format("{0}/{1}", birthDay, fidel.anneeNaiss)
      End If
    End If
    ' Twelve fields joined by "---" in a fixed order. Only this parameter is escaped with
    ' Uri.EscapeDataString.
    Dim data As String = String.Format("{0}---{1}---{2}---{3}---{4}---{5}---{6}---{7}---{8}---{9}---{10}---{11}", _
      Syvoza.slCommun.Utils.GetIntitule(fidel.intitule).ToLower, _
      fidel.nom, _
      fidel.prenom, _
      birthDate, _
      birthDay, _
      fidel.mobile, _
      fidel.tel, _
      fidel.email, _
      fidel.adr & " " & fidel.adr2, _
      fidel.cp, _
      fidel.ville, _
      fidel.numInterne)
    Dim url As String = String.Format(baseUserURL, "saveCustomer")
    url &= "&data=" & Uri.EscapeDataString(data)
    url &= "&loamId=" & otherData
    Dim reponse As String
    Dim req As HttpWebRequest
    Dim resp As HttpWebResponse
    ' The numbered status texts mark progress through the request. A failure stores the full
    ' exception text in lastError and returns False.
    Using frm As New frmStatus
      frm.Show("Envoi des données à Fid'Elite en cours ...")
      Try
        frm.Show("Envoi des données à Fid'Elite en cours ...1")
        req = HttpWebRequest.Create(url)
        frm.Show("Envoi des données à Fid'Elite en cours ...2")
        resp = CType(req.GetResponse(), HttpWebResponse)
        frm.Show("Envoi des données à Fid'Elite en cours ...3")
        Using sr As IO.StreamReader = New IO.StreamReader(resp.GetResponseStream())
          frm.Show("Envoi des données à Fid'Elite en cours ...4")
          reponse = sr.ReadToEnd()
          frm.Show("Envoi des données à Fid'Elite en cours ...5")
          resp.Close()
        End Using
        frm.Show("Envoi des données à Fid'Elite en cours ...6")
        tr.TraceMsg("")
        tr.TraceVar("url", HideLogin(url))
        tr.TraceVar("reponse", reponse)
      Catch ex As Exception
        frm.Show("Envoi des données à Fid'Elite en cours ...7")
        lastError = "Erreur lors de l'envoi de la carte à Fid'Elite:" & vbCrLf & ex.ToString
        frm.Show("Envoi des données à Fid'Elite en cours ...8")
        tr.TraceFunctionExit(False)
        Return False
      End Try
      frm.Show("Envoi des données à Fid'Elite en cours ...9")
    End Using
    ' Only NOCAPTURENAME and KO are failures; "OK" and any other reply return True.
    Select Case reponse
      Case "NOCAPTURENAME" : lastError = "Nom et Prénom non saisis"
        tr.TraceFunctionExit(False)
        Return False
      Case "KO" : lastError = "Problème de saisie"
        tr.TraceFunctionExit(False)
        Return False
      Case "OK" : tr.TraceFunctionExit(True)
        Return True
      Case Else : tr.TraceFunctionExit(True)
        Return True
    End Select
  End Function

  ''' <summary>
  ''' Returns the label of the program with this id, or Nothing when none matches.
  ''' </summary>
  Private Function GetCompte(ByVal id As String) As String
    Dim item As cListItemStr = (From cpt In listCompteFidElite Where cpt.ID = id).FirstOrDefault
    If item Is Nothing Then Return Nothing
    Return item.Value
  End Function
End Class
