' Stands in for DevExpress.XtraEditors.XtraMessageBox: hands on to the plain
' System.Windows.Forms.MessageBox.
Imports System.Windows.Forms

Namespace DevExpress.XtraEditors

    Public NotInheritable Class XtraMessageBox
        Private Sub New()
        End Sub

        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons) As DialogResult
            Return MessageBox.Show(text, caption, buttons)
        End Function
    End Class

End Namespace
