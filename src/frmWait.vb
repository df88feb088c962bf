' Runs a self-animating wait bar. ShowProgress starts Timer1, whose ticks fill pbFront in steps of
' 5, slide it off to the right, then restart. InitManualProgress stops the timer so callers set
' the bar themselves. EndCycle only raises a flag, and the next tick closes the form through
' SelfClose.
Option Strict On
Option Explicit On 

Imports System.Windows.Forms
Namespace CrmSynchAddIn
Partial Public Class frmWait

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

  Private mblnEndCycle As Boolean = False

  Friend Sub ShowProgress()
    mblnEndCycle = False
    With pbFront
      .Left = 0
      .Value = 0
      .Maximum = 100
      .Step = 5
      .Width = pbBack.Width
      .BringToFront()
      .Visible = True
    End With
    Timer1.Enabled = True
  End Sub

  Friend Sub EndCycle()
    pbFront.Value = 0
    Me.Refresh()
    mblnEndCycle = True
  End Sub

  Friend Sub InitManualProgress()
    mblnEndCycle = False
    With pbFront
      .Left = 0
      .Value = 0
      .Width = pbBack.Width
      .Visible = True
    End With
    Timer1.Enabled = False
  End Sub

  Private Delegate Sub EndDelegate()
  ''' <summary>
  ''' Closes the form on the thread that created it, stopping Timer1 first.
  ''' </summary>
  Private Sub SelfClose()
    If Me.InvokeRequired Then
      Me.Invoke(New EndDelegate(AddressOf SelfClose))
    Else
      Timer1.Enabled = False
      Me.Close()
    End If
  End Sub
  Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    If mblnEndCycle Then
      SelfClose()
    Else
      With pbFront
        If .Value < .Maximum Then
          .PerformStep()
          .Refresh()
        ' Once the bar is full, Left grows and Width shrinks by the same 10, so the right edge
        ' stays put. From width 200 it empties after 20 ticks, then resets.
        ElseIf .Left < pbBack.Width Then
          .Left = .Left + 10
          .Width = .Width - 10
        Else
          .Value = 0
          .Left = 0
          .Width = pbBack.Width
        End If
      End With
    End If
  End Sub
End Class
End Namespace
