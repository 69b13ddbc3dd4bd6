Imports Microsoft.Data.Sqlite
Imports Microsoft.Win32
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Dialog that collects a taxpayer's CUIT, name, certificate file and certificate password, and
''' saves them to the SQLite contribuyentes table. The CUIT box accepts only digits, both when
''' typing and when pasting. On save, the inputs are validated and the row is inserted or updated.
''' The still-open connection, kept in the class field, is then handed to
''' Helpers.ObtenerComunicaciones with a date window ending today. After that the views are
''' refreshed and the dialog closes with DialogResult True.
''' </summary>
Public Class ConfigurarContribuyente
    Private pwdValue As String = ""
    ''' <summary>
    ''' Opened in btnGuardar_Click and reused afterwards by the Helpers.ObtenerComunicaciones call,
    ''' so it is not scoped to the Using block.
    ''' </summary>
    Dim conn As SqliteConnection

    Private Sub btnGuardar_Click(sender As Object, e As RoutedEventArgs) Handles btnGuardar.Click
        ' Only the length is checked here; the digit-only rule comes from the typing and paste
        ' handlers.
        If Len(tbCuit.Text) <> 11 Then
            MessageBox.Show("La CUIT debe tener una longitud de 11 dígitos", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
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
        If File.Exists(tbCertificado.Text) = False Then
            MessageBox.Show("El archivo del certificado especificado no existe", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            conn = New SqliteConnection(MainWindow.connectionString)
            conn.Open()

            ' This is an upsert keyed on cuit. A new row starts with ultimoid 0, while an existing
            ' row has its name, path and password replaced and keeps its ultimoid.
            Dim sql As String = "INSERT INTO contribuyentes (cuit, nombre, pathcertificado, pwdcertificado, ultimoid) VALUES (@cuit, @nombre, @path, @pwd, 0) ON CONFLICT(cuit) DO UPDATE SET nombre=@nombre, pathcertificado=@path, pwdcertificado=@pwd"

            Using command = New SqliteCommand(sql, conn)
                command.Parameters.AddWithValue("@cuit", tbCuit.Text)
                ' The name, path and password pass through Helpers.EncodeStrToBase64 before
                ' storage, while the CUIT is stored as typed.
                command.Parameters.AddWithValue("@nombre", Helpers.EncodeStrToBase64(Trim(tbNombre.Text)))
                command.Parameters.AddWithValue("@path", Helpers.EncodeStrToBase64(Trim(tbCertificado.Text)))
                command.Parameters.AddWithValue("@pwd", Helpers.EncodeStrToBase64(pwdClave.Password))
                command.ExecuteNonQuery()
            End Using
        Catch e1 As SqliteException
            Helpers.consoleDebug(String.Format("Error: {0}", e1.Message))
            MessageBox.Show("No se pudo guardar el contribuyente", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        Dim fechaHasta As String = Date.Now.ToString("yyyy-MM-dd")
        ' Subtracting 359 days gives a 360-day window that counts today.
        Dim fechaDesde As String = Date.Now.AddDays(-359).ToString("yyyy-MM-dd")
        Helpers.ObtenerComunicaciones("", "", tbCuit.Text, fechaDesde, fechaHasta, 0, 0, conn)
        Helpers.ActualizarVistas()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub NumberValidationTextBox(ByVal sender As Object, ByVal e As TextCompositionEventArgs)
        Dim rgx As Regex = New Regex("[^0-9]")
        ' Setting Handled to true drops any typed text containing a non-digit character.
        e.Handled = rgx.IsMatch(e.Text)
    End Sub

    Private Sub TextBoxPasting(ByVal sender As Object, ByVal e As DataObjectPastingEventArgs)
        Dim txtData As String
        If e.DataObject.GetDataPresent(GetType(System.String)) Then
            txtData = CStr(e.DataObject.GetData(GetType(System.String)))
            ' The selection is cleared first, then the digits are appended at the end of the text
            ' rather than at the caret. For example, pasting "20-12345678-9" appends
            ' "20123456789".
            tbCuit.SelectedText = ""
            For Each item As Match In Regex.Matches(txtData, "[0-9]")
                tbCuit.Text = tbCuit.Text & item.Value
            Next
        End If
        ' The paste is always cancelled, even for non-text data, so raw clipboard text never
        ' reaches the box.
        e.CancelCommand()
    End Sub


    Private Sub pwdChange(sender As Object, e As RoutedEventArgs)
        ' Shows the typed password in the label as it changes.
        lblPass.Content = pwdClave.Password
    End Sub

    Private Sub btnFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnFolder.Click
        Dim dlg As New OpenFileDialog
        dlg.Filter = "Archivo PKCS#12 (.p12)|*.p12"
        If dlg.ShowDialog = True Then
            tbCertificado.Text = dlg.FileName
        End If
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelar.Click
        ' A False result tells the caller that nothing was saved.
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub ConfigurarContribuyente_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

    End Sub
End Class
