' Forms share one X display and the module's globals: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the modal window (message box or dialog) on top each time another one comes on top, on
''' this thread, as a user would: a window the code opens, or a dialog that stays open when the window
''' over it closes. It answers from a WinForms timer that the modal loop keeps ticking.
''' </summary>
Friend NotInheritable Class ModalAnswer
  Implements IDisposable

  Private ReadOnly mTimer As New Timer With {.Interval = 50}
  ''' <summary>Captions of the windows answered, in order.</summary>
  Friend ReadOnly Captions As New List(Of String)
  Private mLast As Form

  Friend Sub New(answer As Action(Of Form))
    AddHandler mTimer.Tick,
      Sub()
        Dim top = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(frm) frm.Modal AndAlso frm.Visible)
        If top IsNot Nothing AndAlso top IsNot mLast Then
          mLast = top
          Captions.Add(top.Text)
          ' Answered after this tick returns: a WinForms timer does not tick again while its
          ' handler runs, and the answer may open the next window.
          top.BeginInvoke(answer, top)
        End If
      End Sub
    mTimer.Start()
  End Sub

  ''' <summary>Clicks the buttons captioned <paramref name="texts"/> (access keys ignored), one a window, in turn.</summary>
  Friend Sub New(ParamArray texts As String())
    Me.New(InTurn(New Queue(Of String)(texts)))
  End Sub

  Private Shared Function InTurn(texts As Queue(Of String)) As Action(Of Form)
    Return Sub(frm) If texts.Count > 0 Then Press(frm, texts.Dequeue())
  End Function

  Friend Shared Sub Press(frm As Form, text As String)
    frm.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = text).PerformClick()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    mTimer.Dispose()
  End Sub
End Class
