Imports Microsoft.Win32

Public Class SettingsTests
    <Fact>
    Public Sub SettingsDialogShowsSavedSettingsWithPasswordDecrypted()
        ' Stores database ShownDb in the registry settings, with a password that contains a space.
        SaveSettings("ShownDb", "p@ss word")
        Using Dialog As New frmConfig
            Dialog.Show()
            ' The server field joins the host and the SQL port with a comma.
            Assert.Equal("127.0.0.1," & SqlPort, Dialog.zkServer.Text)
            Assert.Equal("ShownDb", Dialog.zkDatabase.Text)
            Assert.Equal(SqlUser, Dialog.zkUser.Text)
            Assert.Equal("p@ss word", Dialog.zkPWD.Text)
            Dialog.Close()
        End Using
        ' After the Password value is deleted, the dialog still loads the database name and shows
        ' an empty password.
        Registry.LocalMachine.OpenSubKey("Software\Tiger\ZK", True).DeleteValue("Password")
        Using Dialog As New frmConfig
            Dialog.Show()
            Assert.Equal("ShownDb", Dialog.zkDatabase.Text)
            Assert.Equal("", Dialog.zkPWD.Text)
            Dialog.Close()
        End Using
    End Sub
End Class
