Namespace PelmeZo
''' <summary>Progress window of the wizards: title, the step running and a progress bar.</summary>
Public Class frmRun
    Inherits System.Windows.Forms.Form

    Private lblTitle As New System.Windows.Forms.Label With {.Left = 10, .Top = 10, .Width = 290}
    Private lblStep As New System.Windows.Forms.Label With {.Left = 10, .Top = 40, .Width = 290}
    Private pBar As New System.Windows.Forms.ProgressBar With {.Left = 10, .Top = 70, .Width = 290}

    Public Sub New()
        StartPosition = System.Windows.Forms.FormStartPosition.Manual
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        ClientSize = New System.Drawing.Size(310, 105)
        Controls.AddRange({lblTitle, lblStep, pBar})
    End Sub

    Public Property titleText() As String
        Get
            Return lblTitle.Text
        End Get
        Set(ByVal value As String)
            lblTitle.Text = value
            Text = value
        End Set
    End Property

    ''' <summary>Shows the step and its progress (0 to 100); the first call shows the window.</summary>
    Public Sub showStep(ByVal sStep As String, ByVal iValue As Integer)
        lblStep.Text = sStep
        pBar.Value = Math.Max(0, Math.Min(100, iValue))
        If Not Visible Then Show()
        Refresh()
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
End Namespace
