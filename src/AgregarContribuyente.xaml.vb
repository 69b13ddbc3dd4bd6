Imports System.Text.RegularExpressions
Imports System.Windows
Imports Microsoft.Data.Sqlite

''' <summary>
''' Dialog that validates a taxpayer's CUIT, name, certificate file and certificate password, writes
''' them to the contribuyentes table, then fetches communications for that CUIT over roughly the
''' last year before closing with DialogResult True.
''' </summary>
Public Class AgregarContribuyente
    Dim pwdValue As String = ""
    ''' <summary>
    ''' Opened in btnGuardar_Click and still open when it is handed to ObtenerComunicaciones after
    ''' the save.
    ''' </summary>
    Dim conn As SqliteConnection
    Private Sub btnGuardar_Click(sender As Object, e As RoutedEventArgs) Handles btnGuardar.Click
        Dim desde As String
        Dim hasta As String
        ' The checks run in order and each stops at the first failure, so nothing reaches the
        ' database unless all pass; Len counts characters, so a 10- or 12-digit entry is rejected.
        If Len(tbCuit.Text) <> 11 Then
            MessageBox.Show("La CUIT debe tener una longitud de 11 dígitos", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Trim makes a name of only spaces count as empty; the password below is not trimmed, so a
        ' password of spaces passes.
        If Len(Trim(tbNombre.Text)) = 0 Then
            MessageBox.Show("Debe especificar el nombre o razón social del contribuyente", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If Len(pwdClave.Password) = 0 Then
            MessageBox.Show("Debe especificar la clave del certificado", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If Len(Trim(tbCertificado.Text)) = 0 Then
            MessageBox.Show("Debe especificar el archivo del certificado", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If Not IO.File.Exists(tbCertificado.Text) Then
            MessageBox.Show("El archivo del certificado especificado no existe", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            conn = New SqliteConnection(MainWindow.connectionString)
            conn.Open()
            ' ON CONFLICT(cuit) makes saving an existing CUIT update its name, path and password
            ' while keeping its ultimoid; only a new row gets ultimoid 0.
            Dim sql As String = "INSERT INTO contribuyentes (cuit, nombre, pathcertificado, pwdcertificado, ultimoid) VALUES " &
                    "(@cuit, @nombre, @path, @pwd, 0) ON CONFLICT(cuit) DO UPDATE SET nombre=@nombre, pathcertificado=@path, pwdcertificado=@pwd"
            Using cmd As New SqliteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@cuit", tbCuit.Text)
                ' Name, path and password are stored as EncodeStrToBase64 output, so whatever
                ' reads these columns must decode them the same way.
                cmd.Parameters.AddWithValue("@nombre", EncodeStrToBase64(Trim(tbNombre.Text)))
                cmd.Parameters.AddWithValue("@path", EncodeStrToBase64(Trim(tbCertificado.Text)))
                cmd.Parameters.AddWithValue("@pwd", EncodeStrToBase64(pwdClave.Password))
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException
            consoleDebug($"Error: {ex.Message}")
            MessageBox.Show("No se pudo guardar el contribuyente", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        hasta = Date.Now.ToString("yyyy-MM-dd")
        ' With the end date included, the range covers 360 calendar days ending today, both
        ' formatted as yyyy-MM-dd.
        desde = Date.Now.AddDays(-359).ToString("yyyy-MM-dd")
        ObtenerComunicaciones("", "", tbCuit.Text, desde, hasta, 0, 0, conn)
        ActualizarVistas()
        ' The caller of ShowDialog receives True only after a successful save; Cancel gives False.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub NumberValidationTextBox(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        Dim rgx As New Regex("[^0-9]")
        ' Marks the input handled, so it is discarded, whenever the typed text holds any non-digit
        ' character.
        e.Handled = rgx.IsMatch(e.Text)
    End Sub

    Private Sub TextBoxPasting(sender As Object, e As DataObjectPastingEventArgs)
        If (e.DataObject.GetDataPresent(GetType(String))) Then
            Dim text As String = CStr(e.DataObject.GetData(GetType(String)))
            ' Pasted text is reduced to its digits and appended to the end of the CUIT, not at the
            ' caret, so the result can exceed 11 digits and is then caught by the length check on
            ' save.
            tbCuit.SelectedText = ""
            For Each m As Match In Regex.Matches(text, "[0-9]")
                tbCuit.Text &= m.Value
            Next
        End If
        ' Cancelling the paste keeps the raw clipboard text out of the box in every case,
        ' including non-text data.
        e.CancelCommand()
    End Sub

    Private Sub pwdChange(sender As Object, e As RoutedEventArgs)
        lblPass.Content = pwdClave.Password
    End Sub

    Private Sub btnFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnFolder.Click
        Dim openFileDlg As Microsoft.Win32.OpenFileDialog
        openFileDlg = New Microsoft.Win32.OpenFileDialog()
        openFileDlg.Filter = "Archivo PKCS#12 (.p12)|*.p12"
        Dim resultFileDlg? = openFileDlg.ShowDialog()
        ' ShowDialog returns a nullable Boolean; on Cancel the previous path is left unchanged.
        If resultFileDlg = True Then tbCertificado.Text = openFileDlg.FileName
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelar.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub AgregarContribuyente_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub
End Class
