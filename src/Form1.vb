''' <summary>
''' Window whose two buttons run a data transfer with the service: each first copies the four text
''' boxes into shared settings, saves them to the INI file and opens the global connection, then
''' calls either the download routine (with "A") or the upload routine and reports completion.
''' </summary>
Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub cmdScarica_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdScarica.Click

        ' Imposta has to run first so WebService works with the current field values and an open
        ' connection.
        Imposta()
        WebService.Scarica("A")
        MsgBox("Procedura terminata", MsgBoxStyle.Information, "")

    End Sub

    Private Sub cmdCarica_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCarica.Click

        Imposta()
        WebService.Carica()
        MsgBox("Procedura terminata", MsgBoxStyle.Information, "")

    End Sub

    Private Sub Imposta()
        strFileArchivio = txtFileArchivio.Text
        strPathAttach = txtPathAttach.Text
        strUserID = txtUserID.Text
        strPassword = txtPassword.Text
        FileIni.Write("PARAMETRI", "FILEARCHIVIO", strFileArchivio, NFILE_INI)
        FileIni.Write("PARAMETRI", "PATHATTACH", strPathAttach, NFILE_INI)
        FileIni.Write("PARAMETRI", "USERID", strUserID, NFILE_INI)
        FileIni.Write("PARAMETRI", "PASSWORD", strPassword, NFILE_INI)
        Open_cnGLob()

    End Sub
End Class
