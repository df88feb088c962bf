' Forms share one X display and the module's globals: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers every modal window (message box or dialog) that the code under test opens on this
''' thread, as a user would, from a WinForms timer that the modal loop keeps ticking.
''' </summary>
Friend NotInheritable Class ModalAnswer
  Implements IDisposable

  Private ReadOnly mTimer As New Timer With {.Interval = 50}
  ''' <summary>Captions of the windows answered, in order.</summary>
  Friend ReadOnly Captions As New List(Of String)
  Private ReadOnly mSeen As New List(Of Form)

  Friend Sub New(answer As Action(Of Form))
    AddHandler mTimer.Tick,
      Sub()
        For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
          If frm.Modal AndAlso frm.Visible AndAlso Not mSeen.Contains(frm) Then
            mSeen.Add(frm)
            Captions.Add(frm.Text)
            ' Answered after this tick returns: a WinForms timer does not tick again while its
            ' handler runs, and the answer may open the next window.
            frm.BeginInvoke(answer, frm)
          End If
        Next
      End Sub
    mTimer.Start()
  End Sub

  ''' <summary>Clicks the button captioned <paramref name="text"/> (access keys ignored).</summary>
  Friend Sub New(text As String)
    Me.New(Sub(frm) Press(frm, text))
  End Sub

  Friend Shared Sub Press(frm As Form, text As String)
    frm.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = text).PerformClick()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    mTimer.Dispose()
  End Sub
End Class
