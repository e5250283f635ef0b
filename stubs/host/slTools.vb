' Stand-in for the till program's tools (Syvoza.slTools): dialogs, traces and string helpers.
Namespace Syvoza.slTools
  Public Class cTools
    Public Shared Function GetInput(ByVal title As String, ByVal maxLength As Integer, ByVal value As String) As String
      Using f As New Form With {.Text = title}
        Dim t As New TextBox With {.MaxLength = maxLength, .Text = value, .Dock = DockStyle.Top}
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        f.Controls.AddRange(New Control() {t, ok})
        f.AcceptButton = ok
        f.ShowDialog()
        Return t.Text
      End Using
    End Function

    Public Shared Function SubstringBefore(ByVal text As String, ByVal sep As String) As String
      Dim i As Integer = InStr(text, sep)
      Return If(i = 0, text, Left(text, i - 1))
    End Function

    Public Shared Function SubstringAfter(ByVal text As String, ByVal sep As String) As String
      Dim i As Integer = InStr(text, sep)
      Return If(i = 0, "", Mid(text, i + sep.Length))
    End Function

    Public Shared Function SubstringBeforeFirst(ByVal text As String, ByVal sep As String) As String
      Return SubstringBefore(text, sep)
    End Function

    Public Shared Function SubstringAfterFirst(ByVal text As String, ByVal sep As String) As String
      Return SubstringAfter(text, sep)
    End Function
  End Class

  Public Class frmList
    Inherits Form
    Public Description As String
    Public CancelButtonLabel As String = "Annuler"
    Public ResultLine As Integer

    Public Overloads Function ShowDialog(ByVal title As String, ByVal items As IEnumerable) As DialogResult
      Text = title
      Dim lst As New ListBox With {.Dock = DockStyle.Fill}
      Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
      Dim cancel As New Button With {.Text = CancelButtonLabel, .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
      Controls.AddRange(New Control() {lst, ok, cancel, New Label With {.Text = Description, .Dock = DockStyle.Top}})
      AcceptButton = ok
      CancelButton = cancel
      lst.Items.AddRange(items.Cast(Of Object).ToArray())
      lst.SelectedIndex = 0
      Dim result As DialogResult = ShowDialog()
      ResultLine = lst.SelectedIndex
      Return result
    End Function
  End Class

  Public Class frmStatus
    Inherits Form

    Public Overloads Sub Show(ByVal text As String)
      Me.Text = text
      MyBase.Show()
      Refresh()
    End Sub
  End Class

  Public Class SyvozaMessage
    Public Shared Sub Show(ByVal text As String, ByVal caption As String, Optional ByVal title As String = Nothing)
      If title IsNot Nothing Then text &= vbCrLf & caption : caption = title
      MessageBox.Show(text, caption)
    End Sub
  End Class

  Public Class CBaseTrace
    Public Sub TraceVar(ByVal name As String, ByVal value As Object)
      Console.WriteLine("{0} = {1}", name, value)
    End Sub

    Public Sub TraceMsg(ByVal text As String)
      Console.WriteLine(text)
    End Sub

    Public Sub TraceFunctionEntry(Optional ByVal withArgs As Boolean = True)
      Console.WriteLine("> " & New StackFrame(1).GetMethod().Name)
    End Sub

    Public Sub TraceFunctionExit(Optional ByVal result As Object = Nothing)
      Console.WriteLine("< " & New StackFrame(1).GetMethod().Name & " " & result)
    End Sub
  End Class

  Public Module mTrace
    Public trDummy As New CBaseTrace
  End Module

  Public Class cListItemStr
    Public Value, ID As String

    Public Sub New(ByVal value As String, ByVal id As String)
      Me.Value = value
      Me.ID = id
    End Sub
  End Class

  Public Class cStringSeparator
    Private separator As String
    Private elements As New List(Of String)

    Public Sub New(ByVal separator As String)
      Me.separator = separator
    End Sub

    Public Sub AddElement(ByVal element As Object)
      elements.Add(element)
    End Sub

    Public Function Build() As String
      Return String.Join(separator, elements)
    End Function
  End Class
End Namespace
