Public Class Form2

    Dim regkey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Spin2")

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The same defaults that Form1 reads.
        NumericUpDown1.Value = regkey.GetValue("thread", Environment.ProcessorCount)
        CheckBox1.Checked = regkey.GetValue("fp40", True)

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        regkey.SetValue("thread", CInt(NumericUpDown1.Value))
        regkey.SetValue("fp40", CheckBox1.Checked)
        Close()

    End Sub

    Private Sub Form2_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        ' Form1 is only minimised behind the dialog, so closing it ends the program.
        End

    End Sub

End Class
