Public Class FrmDate

    Private Sub FrmDate_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        '// Solo Aceptar envia el dia elegido; Cancelar o cerrar la ventana lo cancela.
        mDate = DtpFecha.Value.ToString("yyyyMMdd")
        mCancelDate = (Me.DialogResult <> DialogResult.OK)

    End Sub

End Class
