''' <summary>
''' On load, passes this device's hardware address to Cls_Lisans.sifrem; Button1 passes ComboBox1's
''' text to Cls_Evrak.sevk.
''' </summary>
Public Class Frm_Menum

    Private Sub Frm_Menum_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Cls_Lisans.sifrem(GetDeviceID())
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Cls_Evrak.sevk(ComboBox1.Text)
    End Sub
End Class
