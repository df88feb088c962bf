Public Class WaitFormTests

  ''' <summary>The progress cycle runs until EndCycle; the next tick then closes the form.</summary>
  <Fact>
  Public Sub EndCycleClosesTheFormAtTheNextTick()
    Using frm As New frmWait
      frm.Show()
      frm.ShowProgress()
      Dim until = Date.Now.AddMilliseconds(500)
      While Date.Now < until
        Application.DoEvents()
      End While
      Assert.True(frm.Visible)
      Assert.True(frm.pbFront.Value > 0)

      frm.EndCycle()
      until = Date.Now.AddSeconds(5)
      While Not frm.IsDisposed AndAlso Date.Now < until
        Application.DoEvents()
      End While
      Assert.True(frm.IsDisposed)
    End Using
  End Sub
End Class
