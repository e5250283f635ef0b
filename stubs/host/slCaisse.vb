' Stand-in for the till program's globals (Syvoza.slBase.defs, Syvoza.slCaisse, Syvoza.slCommun), set by the till.
Namespace Syvoza.slBase.defs
  Public Class MyPoste
    Public Shared IdMag As Integer
  End Class
End Namespace

Namespace Syvoza.slCaisse
  Public Class frmCaisse2
    Public Shared gFournLANNERIA As New List(Of Integer)
  End Class

  Public Class cCaisseTicketLine
    Public Enum cols
      idArt
      fournStr
      qte
    End Enum
  End Class
End Namespace

Namespace Syvoza.slCommun
  Public Class Utils
    Public Shared Function GetIntitule(ByVal intitule As Integer) As String
      Return If(CStr(Choose(intitule, "M", "Mme", "Mlle")), "")
    End Function
  End Class
End Namespace
