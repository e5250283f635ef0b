' Stand-in for the till program's loyalty base (Syvoza.slFidele): the module base class and its data context.
Namespace Syvoza.slFidele
  Public Enum codeFidelBehaviorEnum
    Both
  End Enum

  Public MustInherit Class cModuleExtFidel
    Public isFid_Elite As Boolean
    Public codeFidel As String = ""
    Public lastError As String = ""
    Public hasFidelData As Boolean
    Public totalTransaction, remiseMontant, remisePercent As Double
    Public ticketFidelLines As New List(Of String)

    Public MustOverride ReadOnly Property CodeFidelBehavior() As codeFidelBehaviorEnum
    Public MustOverride Function GetClientData() As Object
    Public MustOverride Function GetFidelId() As String
    Public MustOverride Function GetFidelOffer(ByVal idFidel As Integer) As Boolean
    Public MustOverride Function CanHandleReturn() As Boolean
    Public MustOverride Function PrepareProdList(ByVal fg As C1.Win.C1FlexGrid.C1FlexGrid, ByVal colDef As System.Type) As Object
    Public MustOverride Function SaveFidelTransaction(ByVal prodList As Object) As Boolean
    Public MustOverride Function SaveExtFidelInfo(ByVal idFidel As Integer, ByVal data As Object) As Boolean

    Public Overridable Sub InitValues()
      lastError = ""
      hasFidelData = False
      totalTransaction = 0 : remiseMontant = 0 : remisePercent = 0
      ticketFidelLines.Clear()
    End Sub
  End Class

  Public Class dcFidelDataContext
    Inherits DataContext

    Public Sub New(ByVal connection As IDbConnection)
      MyBase.New(connection)
    End Sub

    Public ReadOnly Property CarteFidels() As Table(Of CarteFidel)
      Get
        Return GetTable(Of CarteFidel)()
      End Get
    End Property

    Public ReadOnly Property FidElite_CarteFidels() As Table(Of FidElite_CarteFidel)
      Get
        Return GetTable(Of FidElite_CarteFidel)()
      End Get
    End Property
  End Class

  <Table()> Public Class CarteFidel
    <Column(IsPrimaryKey:=True)> Public id As Integer
    <Column()> Public intitule As Integer
    <Column()> Public nom, prenom, mobile, tel, email, adr, adr2, cp, ville, numInterne As String
    <Column()> Public moisNaiss, anneeNaiss As Integer?
  End Class

  <Table()> Public Class FidElite_CarteFidel
    <Column(IsPrimaryKey:=True)> Public idCarteFidel As Integer
    <Column()> Public program As String
  End Class
End Namespace
