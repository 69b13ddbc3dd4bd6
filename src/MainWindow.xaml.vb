Imports System.IO
Imports System.Net.Sockets
Imports System.Windows.Input
Imports Microsoft.Data.Sqlite
Imports Microsoft.Win32

Class MainWindow

    ''' <summary>
    ''' Assigned in the constructor, so code that holds no instance can still reach the one window
    ''' through it. It stays Nothing until the constructor runs.
    ''' </summary>
    Public Shared frm As MainWindow
    ' The local database, in the user's application data folder.
    Public Shared connectionString As String = "Data Source=" & Path.Combine(Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DFEAFIP")).FullName, "dfeafip.db")
    ' False until the first load of the tree ends.
    Public Shared flagEvent As Boolean = False
    ' Network time, read once at start.
    Public Shared NTPTime As Date = Date.Now
    ' This version's expiry date.
    Public Const fechalimite As Date = #12/31/2027#

    ' Tables of the local database, created at start when missing.
    Private Const esquema As String =
        "CREATE TABLE IF NOT EXISTS contribuyentes (cuit TEXT UNIQUE, nombre TEXT, pathcertificado TEXT, pwdcertificado TEXT, ultimoid INTEGER);" &
        "CREATE TABLE IF NOT EXISTS credenciales (cuit TEXT UNIQUE, token TEXT, sign TEXT);" &
        "CREATE TABLE IF NOT EXISTS publicadores (codigo TEXT, nombre TEXT);" &
        "CREATE TABLE IF NOT EXISTS mensajes_encabezado (identificador INTEGER, fecha INTEGER, cuit TEXT, publicador TEXT, estado INTEGER, asunto TEXT, prioridad INTEGER, adjunto INTEGER);" &
        "CREATE TABLE IF NOT EXISTS mensajes_cuerpo (id_mensaje INTEGER, cuerpo TEXT);" &
        "CREATE TABLE IF NOT EXISTS mensajes_adjunto (id_mensaje INTEGER, nombre_adjunto TEXT, contenido BLOB);"

    ' fecha holds DateTime ticks: they are turned into seconds since 1970 to show it.
    Private Const sqlMensajes As String =
        "SELECT me.identificador, me.cuit, strftime('%d/%m/%Y %H:%M', (me.fecha - 621355968000000000) / 10000000, 'unixepoch') AS fecha, " &
        "pu.nombre AS publicador, me.asunto, me.estado, me.prioridad, CASE me.adjunto WHEN 1 THEN 'Sí' ELSE 'No' END AS adjunto " &
        "FROM mensajes_encabezado AS me LEFT JOIN publicadores AS pu ON me.publicador=pu.codigo " &
        "WHERE (@cuit='' OR me.cuit=@cuit) AND (@publicador='' OR me.publicador=@publicador) ORDER BY me.fecha DESC"

    ''' <summary>
    ''' The child rows go first. The attachment and body deletes find their rows through
    ''' mensajes_encabezado by CUIT, so once the headers are gone those subqueries match nothing and
    ''' the rows would stay behind. Credentials and the taxpayer row go last.
    ''' </summary>
    Private Const sqlEliminar As String =
        "DELETE FROM mensajes_adjunto WHERE id_mensaje IN (SELECT identificador FROM mensajes_encabezado WHERE cuit=@cuit);" &
        "DELETE FROM mensajes_cuerpo WHERE id_mensaje IN (SELECT identificador FROM mensajes_encabezado WHERE cuit=@cuit);" &
        "DELETE FROM mensajes_encabezado WHERE cuit=@cuit;" &
        "DELETE FROM credenciales WHERE cuit=@cuit;" &
        "DELETE FROM contribuyentes WHERE cuit=@cuit"

    ' The open notice, whose attachments are listed.
    Private idMensaje As Long

    Public Sub New()
        InitializeComponent()
        frm = Me
    End Sub

    ''' <summary>
    ''' Updates the status bar. The text is always replaced, and the progress bar shows only while
    ''' activo is True; Collapsed also frees the bar's space.
    ''' </summary>
    Public Sub mostrarEstado(texto As String, activo As Boolean)
        tbEstado.Text = texto
        pbEstado.Visibility = If(activo, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Selects the right-clicked taxpayer node, so that the context menu acts on it.
    ''' </summary>
    Public Shared Sub rightClick(sender As Object, e As MouseButtonEventArgs)
        ' The sender must be a TreeViewItem, or the cast throws.
        CType(sender, TreeViewItem).IsSelected = True
    End Sub

    ''' <summary>
    ''' Network time by a plain SNTP query; the local clock when the server does not answer.
    ''' </summary>
    Private Shared Function LeerNTP() As Date
        ' Every failure falls to the Catch and the local clock, from the name lookup to a late
        ' answer or a reply too short to hold byte 43.
        Try
            Using udp As New UdpClient("time.afip.gov.ar", 123)
                ' Receive throws after 3000 ms with no answer, so a silent server costs about
                ' three seconds before the fallback.
                udp.Client.ReceiveTimeout = 3000
                Dim pedido(47) As Byte
                ' A 48-byte SNTP packet. Its first byte 0x1B sets leap indicator 0, version 3 and
                ' mode 3 (client); the rest stays zero.
                pedido(0) = &H1B
                udp.Send(pedido, pedido.Length)
                Dim r = udp.Receive(Nothing)
                ' Bytes 40 to 43 are the server's transmit time, in whole seconds since 1900 and
                ' in big-endian order. Each byte is widened to Long before shifting, and the
                ' fraction in bytes 44 to 47 is dropped.
                Dim segundos As Long = (CLng(r(40)) << 24) Or (CLng(r(41)) << 16) Or (CLng(r(42)) << 8) Or r(43)
                ' Seconds count from 1900-01-01 UTC. For example, 2,208,988,800 seconds lands on
                ' 1970-01-01 00:00 UTC, and ToLocalTime then shifts that to the machine's zone.
                Return New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(segundos).ToLocalTime()
            End Using
        Catch ex As Exception
            Return Date.Now
        End Try
    End Function

    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim splash As New Splash(True)
        splash.Show()

        ' The query runs on the thread pool so the splash keeps drawing. The Await resumes on the
        ' UI thread, where NTPTime is set once for the session.
        NTPTime = Await Task.Run(Function() LeerNTP())

        Using conn As New SqliteConnection(connectionString)
            conn.Open()
            ' The schema uses CREATE TABLE IF NOT EXISTS, so it runs the same on every start. It
            ' must run before any query below reads the tables.
            Using cmd As New SqliteCommand(esquema, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        mictxConfig.Header = "Configurar"
        mictxElim.Header = "Eliminar"
        AddHandler mictxConfig.Click, AddressOf mictxConfig_Click
        AddHandler mictxElim.Click, AddressOf mictxElim_Click
        ctxMenu.Items.Add(mictxConfig)
        ctxMenu.Items.Add(mictxElim)

        ' flagEvent turns True only after ActualizarVistas has finished, so
        ' tvCarpetas_SelectedItemChanged ignores selection changes raised before then. The list is
        ' then filled once, explicitly, on the next lines.
        Await ActualizarVistas()
        flagEvent = True
        ListarMensajes()
    End Sub

    Private Sub btnAgregar_Click(sender As Object, e As RoutedEventArgs) Handles btnAgregar.Click
        Dim agregar As New AgregarContribuyente With {.Owner = Me}
        agregar.ShowDialog()
    End Sub

    Private Async Sub btnDescargar_Click(sender As Object, e As RoutedEventArgs) Handles btnDescargar.Click
        Using conn As New SqliteConnection(connectionString)
            conn.Open()
            ' One connection stays open across the whole awaited download. The list is refreshed
            ' only after the download ends, so newly stored notices appear.
            Await ObtenerComunicaciones("", "", "*", "", "", 0, 0, conn)
        End Using
        ListarMensajes()
    End Sub

    Private Sub btnAcerca_Click(sender As Object, e As RoutedEventArgs) Handles btnAcerca.Click
        Dim acerca As New Splash(False) With {.Owner = Me}
        acerca.ShowDialog()
    End Sub

    Private Sub tvCarpetas_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvCarpetas.SelectedItemChanged
        ' Before the first load ends every selection change is skipped, and MainWindow_Loaded
        ' lists once itself.
        If flagEvent Then
            ListarMensajes()
        End If
    End Sub

    ''' <summary>
    ''' Lists the notices of the selected node, newest first. Its Tag is "*" for all, "CUIT" for a
    ''' taxpayer and "CUIT,código" for one of its publishers.
    ''' </summary>
    Private Sub ListarMensajes()
        Dim nodo As TreeViewItem = tvCarpetas.SelectedItem
        If nodo Is Nothing Then Exit Sub

        ' The appended comma guarantees a second element, so partes(1) never goes out of range.
        ' For example, "*" gives {"*", ""}, "20123456789" gives {"20123456789", ""}, and
        ' "20123456789,ABC" gives {"20123456789", "ABC", ""}.
        Dim partes() As String = (nodo.Tag.ToString() & ",").Split(","c)
        Dim tabla As New DataTable()
        Using conn As New SqliteConnection(connectionString)
            conn.Open()
            Using cmd As New SqliteCommand(sqlMensajes, conn)
                ' An empty parameter makes its WHERE test true. So "*" drops the CUIT filter, and
                ' a taxpayer node without a publisher drops the publisher filter.
                cmd.Parameters.AddWithValue("@cuit", If(partes(0) = "*", "", partes(0)))
                cmd.Parameters.AddWithValue("@publicador", partes(1))
                tabla.Load(cmd.ExecuteReader())
            End Using
        End Using
        ' The DataTable is loaded in full before the connection closes, and the list binds to its
        ' DefaultView.
        lvMensajes.ItemsSource = tabla.DefaultView
    End Sub

    ''' <summary>
    ''' Shows the body of the notice, downloading it first when it is not stored, and the names of
    ''' its attachments.
    ''' </summary>
    Private Async Sub lvMensajes_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvMensajes.MouseDoubleClick
        Dim fila As DataRowView = lvMensajes.SelectedItem
        If fila Is Nothing Then Exit Sub

        ' Kept in the field so lbAdjuntos_MouseDoubleClick later reads the attachments of this
        ' same notice.
        idMensaje = fila("identificador")
        lbAdjuntos.Items.Clear()
        Using conn As New SqliteConnection(connectionString)
            conn.Open()
            Using cmd As New SqliteCommand("SELECT cuerpo FROM mensajes_cuerpo WHERE id_mensaje=@id", conn)
                cmd.Parameters.AddWithValue("@id", idMensaje)
                Dim cuerpo = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row exists. The body is then fetched with
                ' ConsumirComunicacion and the same command runs again; if the body is still
                ' missing, only the meta tag is shown.
                If cuerpo Is Nothing Then
                    Await ConsumirComunicacion(idMensaje, fila("cuit"), conn)
                    cuerpo = cmd.ExecuteScalar()
                End If
                ' Without the charset the browser reads the UTF-8 text as ANSI.
                wbCuerpo.NavigateToString("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & cuerpo)
            End Using
            ' Runs after the body step, so it lists whatever attachments are stored once that step
            ' has ended.
            Using cmd As New SqliteCommand("SELECT nombre_adjunto FROM mensajes_adjunto WHERE id_mensaje=@id", conn)
                cmd.Parameters.AddWithValue("@id", idMensaje)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lbAdjuntos.Items.Add(dr("nombre_adjunto").ToString())
                    End While
                End Using
            End Using
        End Using
    End Sub

    Private Sub lbAdjuntos_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lbAdjuntos.MouseDoubleClick
        If lbAdjuntos.SelectedItem Is Nothing Then Exit Sub

        Dim dlg As New SaveFileDialog With {.FileName = lbAdjuntos.SelectedItem}
        ' ShowDialog returns a nullable Boolean that equals True only when the user confirms, so
        ' cancelling writes nothing.
        If dlg.ShowDialog() = True Then
            Using conn As New SqliteConnection(connectionString)
                conn.Open()
                Using cmd As New SqliteCommand("SELECT contenido FROM mensajes_adjunto WHERE id_mensaje=@id AND nombre_adjunto=@nombre", conn)
                    cmd.Parameters.AddWithValue("@id", idMensaje)
                    cmd.Parameters.AddWithValue("@nombre", lbAdjuntos.SelectedItem)
                    ' The content is looked up by notice and by name. If two attachments share a
                    ' name, ExecuteScalar returns the bytes of only the first row it reads.
                    File.WriteAllBytes(dlg.FileName, cmd.ExecuteScalar())
                End Using
            End Using
        End If
    End Sub

    Private Sub mictxConfig_Click(sender As Object, e As RoutedEventArgs)
        ' The selected node's Tag is used whole as the CUIT. For a taxpayer node that Tag is the
        ' bare CUIT, as ListarMensajes reads it.
        Dim cuit As String = CType(tvCarpetas.SelectedItem, TreeViewItem).Tag.ToString()
        Dim configurar As New ConfigurarContribuyente With {.Owner = Me}

        Using conn As New SqliteConnection(connectionString)
            conn.Open()
            Using cmd As New SqliteCommand("SELECT nombre, pathcertificado, pwdcertificado FROM contribuyentes WHERE cuit=@cuit", conn)
                cmd.Parameters.AddWithValue("@cuit", cuit)
                Using dr = cmd.ExecuteReader()
                    ' Stored values are Base64 text and are decoded before they fill the dialog.
                    ' When no row matches, the fields stay empty and the dialog still opens.
                    If dr.Read() Then
                        configurar.tbCuit.Text = cuit
                        configurar.tbNombre.Text = DecodeBase64ToString(dr("nombre").ToString())
                        configurar.tbCertificado.Text = DecodeBase64ToString(dr("pathcertificado").ToString())
                        configurar.pwdClave.Password = DecodeBase64ToString(dr("pwdcertificado").ToString())
                    End If
                End Using
            End Using
        End Using

        configurar.ShowDialog()
    End Sub

    Private Async Sub mictxElim_Click(sender As Object, e As RoutedEventArgs)
        Dim cuit As String = CType(tvCarpetas.SelectedItem, TreeViewItem).Tag.ToString()
        ' Any answer but Yes, including closing the box, leaves the data untouched.
        If MessageBox.Show("¿Eliminar el contribuyente " & cuit & " con sus comunicaciones?", "Eliminar contribuyente", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
            Exit Sub
        End If

        Using conn As New SqliteConnection(connectionString)
            conn.Open()
            Using cmd As New SqliteCommand(sqlEliminar, conn)
                cmd.Parameters.AddWithValue("@cuit", cuit)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The tree is rebuilt first, then the list, since the deleted node may have been the
        ' selected one. ListarMensajes exits when nothing is selected.
        Await ActualizarVistas()
        ListarMensajes()
    End Sub

End Class
