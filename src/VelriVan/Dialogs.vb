' Message boxes of the add-in.
Namespace VelriVan
Module Dialogs
    ''' <summary>
    ''' Returns the pressed button's DialogResult as an Integer; with bYesNo False only an OK button
    ''' is shown.
    ''' </summary>
    Friend Function CycleMsgBox(ByVal sMessage As String, ByVal sTitle As String, ByVal bYesNo As Boolean) As Integer
        Return Windows.Forms.MessageBox.Show(sMessage, sTitle, If(bYesNo, Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxButtons.OK))
    End Function
End Module
End Namespace
