' Runs ApplyModernDesign at most once, guarded by the _uiApplied flag.
Imports Microsoft.Data.SqlClient

Partial Public Class FrmSettings

    Inherits System.Windows.Forms.Form

    Private Sub EnsureModernUiApplied()
        If Not _uiApplied Then
            ' Set before the call, so nested or failed calls never rerun it.
            _uiApplied = True
            ApplyModernDesign()
        End If
    End Sub

End Class
