' Synchronises a local SQLite store with a remote SOAP service that publishes communications for
' taxpayers identified by CUIT. ObtenerComunicaciones drives the main flow. For each taxpayer it
' gets credentials from GestionarTS, fills a request template taken from application resources,
' and pages through results with VEConsumer. It passes each page to ActualizarSistemasPublicadores
' and then to ActualizarComunicaciones, and finally rebuilds the tree with ActualizarVistas.
' ConsumirComunicacion stores one communication's body and attachments through
' VEConsumerMultipart, and most methods catch every exception and report it through
' MainWindow.frm.mostrarEstado or a message box instead of throwing.
Imports System.IO
Imports System.Text.RegularExpressions

Imports HttpMultipartParser
Imports Microsoft.Data.Sqlite
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports System.Net.Http

Partial Module Helpers

    Public debugMode As Boolean = True
    ''' <summary>
    ''' Endpoint used both as the HttpClient base address and as the POST target in VEConsumer and
    ''' VEConsumerMultipart.
    ''' </summary>
    Private urlVE As String = "https://infraestructura.afip.gob.ar/ve-ws/services/veconsumer?wsdl"
    ''' <summary>
    ''' One shared menu instance, assigned by ActualizarVistas to every taxpayer node it builds.
    ''' </summary>
    Public ctxMenu As New ContextMenu
    Public mictxConfig As New MenuItem
    Public mictxElim As New MenuItem

    ''' <summary>
    ''' Inverse of EncodeStrToBase64, so a round trip returns the original text; input that is not
    ''' valid Base64 throws a FormatException, which the callers' Try blocks catch.
    ''' </summary>
    Public Function DecodeBase64ToString(ByVal valor As String) As String

        Dim dc() As Byte = Convert.FromBase64String(valor)
        Return System.Text.Encoding.UTF8.GetString(dc)

    End Function

    ''' <summary>
    ''' Encodes the UTF-8 bytes of the text; for example "ABC" is the bytes 65, 66, 67 and becomes
    ''' "QUJD", four output characters for each three bytes, rounded up.
    ''' </summary>
    Public Function EncodeStrToBase64(ByVal valor As String) As String

        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(valor))

    End Function
    ''' <summary>
    ''' Adds to publicadores each publisher code seen in one response page that the table lacks;
    ''' rows already stored are never updated, so a changed description keeps the stored name.
    ''' </summary>
    Public Sub ActualizarSistemasPublicadores(SourceXML As XmlDocument, conn As SqliteConnection)

        Dim sql As String
        Dim pubs As List(Of String)
        Dim pubsXML As Dictionary(Of String, String)
        Dim pubsNuevos As Dictionary(Of String, String)
        Dim pubscodigo, pubsdesc As String

        Try

            MainWindow.frm.mostrarEstado("Actualizando sistemas publicadores", True)

            sql = "SELECT codigo FROM publicadores"
            pubs = New List(Of String)
            pubsXML = New Dictionary(Of String, String)
            pubsNuevos = New Dictionary(Of String, String)

            '-- sistemas publicadores de la DB
            Using command As SqliteCommand = New SqliteCommand(sql, conn)
                ' Loads every stored code first, so the new ones can be found in memory with a
                ' single query.
                Using rdr As SqliteDataReader = command.ExecuteReader()
                    While rdr.Read()
                        pubs.Add(rdr("codigo").ToString())
                    End While
                End Using
            End Using

            '-- sistemas publicadores del XML
            Dim lista As XmlNodeList = SourceXML.GetElementsByTagName("ns4:ComunicacionSimplificada")

            For i As Integer = 0 To lista.Count - 1
                Dim simple As XmlNode = lista.Item(i)

                ' Cleaned as ActualizarComunicaciones cleans the notices' publisher code, so the
                ' two join.
                pubscodigo = Trim(simple("sistemaPublicador").InnerText).Replace(vbCrLf, "").Replace(vbCr, "")
                pubsdesc = simple("sistemaPublicadorDesc").InnerText

                ' Within one page the first description seen for a code wins; later duplicates are
                ' ignored.
                If pubsXML.ContainsKey(pubscodigo) = False Then
                    pubsXML.Add(pubscodigo, pubsdesc)
                End If
            Next

            '-- De los publicadores del XML, identificar cuales no estan en la DB
            For Each pid In pubsXML.Keys.ToList()
                ' Exact, case-sensitive string match against the stored codes.
                If pubs.Contains(pid) = False Then
                    pubsNuevos.Add(pid, pubsXML.Item(pid))
                End If
            Next

            '-- Actualizar DB con los publicadores nuevos
            For Each pid2 In pubsNuevos.Keys.ToList()
                sql = "INSERT INTO publicadores (codigo, nombre) VALUES (@codigo, @nombre)"
                Using command As SqliteCommand = New SqliteCommand(sql, conn)
                    command.Parameters.AddWithValue("@codigo", pid2)
                    command.Parameters.AddWithValue("@nombre", pubsNuevos(pid2))
                    ' Each insert runs on its own, so if one fails, the rows inserted before it
                    ' stay in the table.
                    command.ExecuteNonQuery()
                End Using
            Next

            MainWindow.frm.mostrarEstado("", False)

        Catch ex As Exception
            ' The error only updates the status; ObtenerComunicaciones goes on to
            ' ActualizarComunicaciones with the same page anyway.
            MainWindow.frm.mostrarEstado("Error actualizando sistemas publicadores", False)
        End Try

    End Sub

    ''' <summary>
    ''' Inserts header rows for communications that are not yet stored for this CUIT and whose id is
    ''' above the taxpayer's ultimoid watermark, then saves the highest id inserted. Example:
    ''' ultimoid 100 and page ids 99, 101 and 105, none stored yet: 101 and 105 are inserted, 99 is
    ''' skipped, and ultimoid becomes 105.
    ''' </summary>
    Public Sub ActualizarComunicaciones(SourceXML As XmlDocument, conn As SqliteConnection, cuit As String)
        MainWindow.frm.mostrarEstado("Actualizando comunicaciones disponibles", True)
        Try

            Dim ultimoid As Integer
            Dim ultimoidNuevo As Integer

            Dim sql As String
            Dim lista As XmlNodeList
            Dim simple As XmlNode
            Dim ids As List(Of Long)

            Dim pubcod, pubasu As String
            Dim pubfec, pubid As Long
            Dim pubprio, pubest As Byte
            Dim pubadj As String
            ultimoid = 0

            sql = "SELECT ultimoid  FROM contribuyentes WHERE cuit=@cuit"
            Using command As SqliteCommand = New SqliteCommand(sql, conn)
                command.Parameters.AddWithValue("@cuit", cuit)
                Using rdr As SqliteDataReader = command.ExecuteReader()
                    While rdr.Read()
                        ' The text value is converted implicitly to Integer; if the taxpayer has
                        ' no row, ultimoid stays 0 and every positive id passes the watermark
                        ' test.
                        ultimoid = rdr("ultimoid").ToString()
                    End While
                End Using
            End Using

            ' The new watermark starts at the old one and is only raised, so it never moves
            ' backwards.
            ultimoidNuevo = ultimoid

            ids = New List(Of Long)
            sql = "SELECT identificador FROM mensajes_encabezado WHERE cuit=@cuit"
            Using command As SqliteCommand = New SqliteCommand(sql, conn)
                command.Parameters.AddWithValue("@cuit", cuit)
                Using rdr As SqliteDataReader = command.ExecuteReader()
                    While rdr.Read()
                        ' Ids already stored for this CUIT; together with the watermark test they
                        ' keep a re-fetched page from inserting duplicates.
                        ids.Add(rdr("identificador").ToString())
                    End While
                End Using
            End Using

            lista = SourceXML.GetElementsByTagName("ns4:ComunicacionSimplificada")

            For i As Integer = 0 To lista.Count - 1
                simple = lista.Item(i)

                pubcod = Trim(simple("sistemaPublicador").InnerText).Replace(vbCrLf, "").Replace(vbCr, "")
                pubid = simple("idComunicacion").InnerText
                ' CDate parses with the current culture, and the value is stored as Ticks
                ' (100-nanosecond units since year 1), so dates sort as plain integers.
                pubfec = CDate(simple("fechaPublicacion").InnerText).Ticks
                ' Removes every character outside the allowed class, so only letters, digits,
                ' spaces and the listed symbols are kept.
                pubasu = Regex.Replace(Trim(simple("asunto").InnerText), "[^a-zA-Zá-úÁ-Ú 0-9-/-]", "")
                ' estado and prioridad are converted to Byte; non-numeric text or a value outside
                ' 0–255 throws, which ends this page in the Catch.
                pubest = simple("estado").InnerText
                pubprio = simple("prioridad").InnerText
                pubadj = simple("tieneAdjunto").InnerText

                ' A communication needs both tests: not yet stored and above the watermark.
                If ids.Contains(pubid) = False And pubid > ultimoid Then

                    sql = "INSERT INTO mensajes_encabezado (identificador, fecha, cuit, publicador, estado, asunto, prioridad, adjunto) VALUES (@identificador, @fecha, @cuit, @publicador, @estado, @asunto, @prioridad, @adjunto)"
                    Using command As SqliteCommand = New SqliteCommand(sql, conn)
                        command.Parameters.AddWithValue("@identificador", CStr(pubid))
                        command.Parameters.AddWithValue("@fecha", pubfec)
                        command.Parameters.AddWithValue("@cuit", cuit)
                        command.Parameters.AddWithValue("@publicador", pubcod)
                        command.Parameters.AddWithValue("@estado", pubest)
                        command.Parameters.AddWithValue("@asunto", pubasu)
                        command.Parameters.AddWithValue("@prioridad", pubprio)
                        ' Only the exact lowercase text "true" is stored as 1; any other value is
                        ' stored as 0.
                        command.Parameters.AddWithValue("@adjunto", If(pubadj = "true", 1, 0))
                        command.ExecuteNonQuery()
                    End Using

                    If pubid > ultimoidNuevo Then
                        ultimoidNuevo = pubid
                    End If

                End If
            Next

            '-- Actualizacion de numeros de comunicaciones y momento
            sql = "UPDATE contribuyentes SET ultimoid=@ultimoid WHERE cuit=@cuit"
            ' Runs even when nothing was inserted, and then writes back the unchanged watermark.
            Using command As SqliteCommand = New SqliteCommand(sql, conn)
                command.Parameters.AddWithValue("@ultimoid", ultimoidNuevo)
                command.Parameters.AddWithValue("@cuit", cuit)
                command.ExecuteNonQuery()
            End Using

            MainWindow.frm.mostrarEstado("", False)

        Catch ex As Exception
            ' A failure partway through skips the watermark update, while rows inserted before it
            ' stay; on a later run the ids list skips those rows.
            MainWindow.frm.mostrarEstado("Error actualizando comunicaciones", False)
        End Try

    End Sub

    Public Sub activarBI(valor As Boolean, Optional mensaje As String = "")

    End Sub

    ''' <summary>
    ''' Returns True only once the body has been stored. When GestionarTS yields no credentials, it
    ''' returns False; GestionarTS reports its own errors.
    ''' </summary>
    Public Async Function ConsumirComunicacion(id As Long, cuit As Long, conn As SqliteConnection) As Task(Of Boolean)

        MainWindow.frm.mostrarEstado("Descargando comunicación de la CUIT " + cuit.ToString, True)

        Dim mensajeOk As Boolean = False

        Try

            Dim VEConsumerSOAPTemplate As String
            ' The template has "##", "@@" and "%%" placeholders, which the next lines replace with
            ' the token, the sign and the CUIT; Replace changes every occurrence.
            VEConsumerSOAPTemplate = Application.Current.FindResource("veconsumerTemplateConsumirComunicacion")

            Dim ts As TokenSign = Await GestionarTS("", "", cuit, conn)

            If ts IsNot Nothing Then

                VEConsumerSOAPTemplate = VEConsumerSOAPTemplate.Replace("##", ts.Token).Replace("@@", ts.Sign).Replace("%%", cuit)

                '' Se solicita el contenido del mensaje
                Dim doc As XmlDocument = New XmlDocument()
                doc.LoadXml(VEConsumerSOAPTemplate)

                Dim nodoId As XmlNode = doc.SelectSingleNode("//idComunicacion")
                ' If the template has no idComunicacion element that this XPath matches, nodoId is
                ' Nothing and the assignment throws into the Catch.
                nodoId.InnerText = id

                Dim veresp As VEMultipartResponse = Await VEConsumerMultipart(doc)

                ' A response with no "mensaje" element, or with no parsed XML at all, is treated
                ' as a failed download and nothing is stored.
                If veresp.XMLDoc IsNot Nothing AndAlso veresp.XMLDoc.GetElementsByTagName("mensaje").Count > 0 Then

                    Dim sql As String

                    sql = "INSERT INTO mensajes_cuerpo (id_mensaje, cuerpo) VALUES (@id, @cuerpo)"
                    Using command As SqliteCommand = New SqliteCommand(sql, conn)
                        command.Parameters.AddWithValue("@id", id)
                        ' Only the text of the first "mensaje" element is stored as the body.
                        command.Parameters.AddWithValue("@cuerpo", veresp.XMLDoc.GetElementsByTagName("mensaje").Item(0).InnerText)
                        command.ExecuteNonQuery()
                    End Using

                    ' Attachments are paired by position: the i-th extra multipart file gets the
                    ' i-th filename from VEConsumerMultipart; with fewer filenames than files the
                    ' lookup throws, and the body stays stored.
                    For i As Integer = 0 To veresp.Contenido.Count - 1
                        sql = "INSERT INTO mensajes_adjunto (id_mensaje, nombre_adjunto, contenido) VALUES (@id, @nombre, @contenido)"
                        Using command As SqliteCommand = New SqliteCommand(sql, conn)
                            ' Explicit DbType values make the bytes go in as a BLOB and the id as
                            ' a 64-bit integer.
                            command.Parameters.Add("@id", DbType.Int64).Value = id
                            command.Parameters.Add("@nombre", DbType.String).Value = veresp.Archivos.Item(i)
                            command.Parameters.Add("@contenido", DbType.Binary).Value = veresp.Contenido.Item(i)
                            command.ExecuteNonQuery()
                        End Using
                    Next

                    mensajeOk = True

                    MainWindow.frm.mostrarEstado("", False)

                Else
                    MainWindow.frm.mostrarEstado("Error descargando comunicación (CUIT " & cuit & ")", False)
                End If

            End If

        Catch ex As Exception
            MainWindow.frm.mostrarEstado("Error descargando resumen de la comunicación (CUIT " & cuit & ")", False)
        End Try

        Return mensajeOk

    End Function

    ''' <summary>
    ''' Posts the request and splits the multipart reply: the first file part is the SOAP XML, each
    ''' later part is one attachment's bytes in order, and the filenames come from the ns4:adjunto
    ''' elements. After a failure it returns whatever was filled in before it, so XMLDoc may be
    ''' Nothing.
    ''' </summary>
    Public Async Function VEConsumerMultipart(SourceXML As XmlDocument) As Task(Of VEMultipartResponse)

        Dim VeDoc As XmlDocument
        Dim veresp As New VEMultipartResponse

        Try

            Dim vehttpclient = New HttpClient() With {
                .BaseAddress = New Uri(urlVE)
            }

            ' StringContent sends the XML as UTF-8 text/plain by default.
            Dim vecontent As HttpContent = New StringContent(SourceXML.OuterXml)

            Dim veresult As HttpResponseMessage = Await vehttpclient.PostAsync(urlVE, vecontent)

            Dim contenido As Stream = Await veresult.Content.ReadAsStreamAsync
            Dim veparser = MultipartFormDataParser.Parse(contenido)

            ' First throws when the reply has no file parts, which ends up in the Catch with
            ' XMLDoc still Nothing.
            Dim f As FilePart = veparser.Files.First()
            VeDoc = New XmlDocument()
            VeDoc.LoadXml(New StreamReader(f.Data).ReadToEnd())
            veresp.XMLDoc = VeDoc

            ' Attachments and their filenames are collected only when the reply has more than one
            ' part.
            If veparser.Files.Count > 1 Then
                Dim contenidoind As Integer = 0
                For Each archivo In veparser.Files
                    ' Index 0 is the SOAP XML already loaded above, so it is skipped here.
                    If contenidoind > 0 Then
                        ' VB array bounds are upper indexes, so Length - 1 gives exactly Length
                        ' bytes; a zero-length part gives an empty array.
                        Dim bytes(CInt(archivo.Data.Length) - 1) As Byte
                        archivo.Data.Read(bytes, 0, archivo.Data.Length)
                        veresp.addContenido(bytes)
                    End If
                    contenidoind += 1
                Next

                '-- Identificacion de archivos adjuntos
                Dim listaAdj As XmlNodeList = VeDoc.GetElementsByTagName("ns4:adjunto")
                For i As Integer = 0 To listaAdj.Count - 1
                    Dim nodo As XmlNode = listaAdj.Item(i)
                    veresp.addArchivo(nodo("filename").InnerText)
                Next

            End If

        Catch ex As Exception
            MainWindow.frm.mostrarEstado("Error descargando comunicación", False)
        End Try

        Return veresp

    End Function

    ''' <summary>
    ''' Returns Nothing when the raw reply contains "&lt;soap:Fault&gt;", otherwise the XML from the
    ''' first multipart part. After an exception it returns an empty document with no root. In
    ''' ObtenerComunicaciones that empty document finds no totalPaginas, and in GestionarTS its
    ''' empty OuterXml lacks ns2:Estados, so both callers treat it as a failure.
    ''' </summary>
    Public Async Function VEConsumer(SourceXML As XmlDocument) As Task(Of XmlDocument)

        Dim VeDoc As XmlDocument
        VeDoc = New XmlDocument

        Try

            Dim vehttpclient = New HttpClient() With {
                .BaseAddress = New Uri(urlVE)
            }

            Dim vecontent As HttpContent = New StringContent(SourceXML.OuterXml)

            Dim veresult As HttpResponseMessage = Await vehttpclient.PostAsync(urlVE, vecontent)

            Dim str As Stream = Await veresult.Content.ReadAsStreamAsync

            ' The whole body is read as text only to look for a fault marker.
            If (New StreamReader(str).ReadToEnd).IndexOf("<soap:Fault>") > -1 Then
                VeDoc = Nothing
            Else

                ' Rewinds so the multipart parser sees the body from the start; a stream that
                ' cannot seek throws into the Catch.
                str.Seek(0, SeekOrigin.Begin)
                Dim veparser = MultipartFormDataParser.Parse(str)
                Dim f As FilePart = veparser.Files.First()

                VeDoc.LoadXml(New StreamReader(f.Data).ReadToEnd())

            End If

        Catch ex As Exception
            MessageBox.Show("Error descargando comunicación", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        Return VeDoc

    End Function

    ''' <summary>
    ''' Rebuilds tvCarpetas from the database. The root node has the tag "*", each taxpayer node has
    ''' its CUIT as tag, and each publisher node under it has the tag "CUIT,codigo". The node whose
    ''' tag matches the selection before the rebuild is selected again, and the root is selected if
    ''' none matches.
    ''' </summary>
    Public Async Function ActualizarVistas() As Task(Of Integer)

        '-- ******************** CONTRIBUYENTES
        Dim sSQL As String

        Dim conn As SqliteConnection

        ' The first open window is cast to MainWindow.
        Dim mWindow As MainWindow = Application.Current.Windows(0)

        Dim carpetaSeleccionada As String = ""
        Dim algunSeleccionado As Boolean = False

        If mWindow.tvCarpetas.SelectedItem IsNot Nothing Then
            carpetaSeleccionada = CType(mWindow.tvCarpetas.SelectedItem, TreeViewItem).Tag.ToString()

            If carpetaSeleccionada Is Nothing Then
                carpetaSeleccionada = "*"
            End If

        End If

        ' flagEvent is lowered while the tree is cleared and reselected, then restored to its
        ' earlier value at the end.
        Dim flag As Boolean = MainWindow.flagEvent
        If flag = True Then
            MainWindow.flagEvent = False
        End If

        mWindow.tvCarpetas.Items.Clear()

        Dim tvItem As New TreeViewItem()
        tvItem.Header = Char.ConvertFromUtf32(127968) + " Todos los contribuyentes"
        tvItem.Tag = "*"
        tvItem.FontWeight = FontWeights.DemiBold
        tvItem.Margin = New Thickness(2)
        mWindow.tvCarpetas.Items.Add(tvItem)

        Try

            conn = New SqliteConnection(MainWindow.connectionString)

            ' The connection is opened here and disposed when the block ends, apart from the one
            ' callers pass to the other methods.
            Using conn
                conn.Open()
                sSQL = "SELECT ROWID AS id, cuit, nombre, pathcertificado, pwdcertificado FROM contribuyentes"
                Using command As SqliteCommand = New SqliteCommand(sSQL, conn)
                    Using dr = Await command.ExecuteReaderAsync()
                        While dr.Read()
                            Dim ctID As Long
                            Dim ctCUIT As String
                            Dim ctNombre As String
                            Dim ctPath As String
                            Dim ctPwd As String

                            ctID = dr("id")
                            ctCUIT = dr("cuit").ToString()
                            ' Taxpayer names are stored Base64-encoded and decoded here for
                            ' display.
                            ctNombre = DecodeBase64ToString(dr("nombre").ToString())
                            ctPath = DecodeBase64ToString(dr("pathcertificado").ToString())
                            ctPwd = DecodeBase64ToString(dr("pwdcertificado").ToString())

                            Dim tvItemCUIT As New TreeViewItem()
                            tvItemCUIT.Header = Char.ConvertFromUtf32(128101) + " " + ctNombre
                            tvItemCUIT.Tag = ctCUIT
                            tvItemCUIT.IsExpanded = True
                            tvItemCUIT.FontWeight = FontWeights.DemiBold
                            tvItemCUIT.Margin = New Thickness(2)
                            ' Every taxpayer node shares the same ContextMenu object.
                            tvItemCUIT.ContextMenu = ctxMenu

                            If tvItemCUIT.Tag.ToString() = carpetaSeleccionada Then
                                tvItemCUIT.IsSelected = True
                                algunSeleccionado = True
                            End If

                            ' The nodes are created anew on each rebuild, so handlers are never
                            ' added twice to the same node.
                            AddHandler tvItemCUIT.MouseRightButtonUp, New MouseButtonEventHandler(AddressOf MainWindow.rightClick)

                            '-- Sistemas publicadores del contribuyente
                            tvItem.Items.Add(tvItemCUIT)

                            Dim sSQL2 As String
                            ' The inner join lists only publishers that have at least one message
                            ' for this CUIT and a row in publicadores; DISTINCT gives one row per
                            ' publisher.
                            sSQL2 = "SELECT DISTINCT me.publicador AS codigo, pu.nombre AS nombre FROM 'mensajes_encabezado' AS me INNER JOIN 'publicadores' AS pu ON me.publicador=pu.codigo WHERE me.cuit=@cuit"
                            Using command2 As SqliteCommand = New SqliteCommand(sSQL2, conn)
                                command2.Parameters.AddWithValue("@cuit", ctCUIT)
                                Using dr2 = Await command2.ExecuteReaderAsync()
                                    While dr2.Read()
                                        Dim tvItemPub As New TreeViewItem()
                                        tvItemPub.Header = Char.ConvertFromUtf32(128234) + " " + dr2("nombre").ToString()
                                        ' Example: CUIT 111 with publisher code "X" gives the tag
                                        ' "111,X", which is compared against the earlier selection
                                        ' below.
                                        tvItemPub.Tag = ctCUIT + "," + dr2("codigo").ToString()
                                        tvItemPub.FontWeight = FontWeights.Regular
                                        tvItemPub.Margin = New Thickness(2)

                                        If tvItemPub.Tag.ToString() = carpetaSeleccionada Then
                                            tvItemPub.IsSelected = True
                                            algunSeleccionado = True
                                        End If

                                        tvItemCUIT.Items.Add(tvItemPub)

                                    End While
                                End Using
                            End Using
                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            MessageBox.Show("Error actualizando la interfaz", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        ' If the earlier selection no longer exists, for example after its taxpayer was removed,
        ' the root is selected.
        If algunSeleccionado = False Then
            tvItem.IsSelected = True
        End If

        mWindow.tvCarpetas.Focus()
        MainWindow.flagEvent = flag

    End Function

    ''' <summary>
    ''' Fetches communication lists for one CUIT, or for every taxpayer when cuitContrib is "*". It
    ''' does nothing beyond a message once MainWindow.NTPTime is past MainWindow.fechalimite, and it
    ''' always returns 0.
    ''' </summary>
    Public Async Function ObtenerComunicaciones(token As String, sign As String, cuitContrib As String, fechaDesde As String, fechaHasta As String, idDesde As Long, idHasta As Long, conn As SqliteConnection) As Task(Of Integer)

        If MainWindow.NTPTime > MainWindow.fechalimite Then
            MessageBox.Show(String.Format("Esta versión caducó el día {0}. Actualice.", MainWindow.fechalimite.ToString("dd/MM/yyyy")), "Versión caduca", MessageBoxButton.OK, MessageBoxImage.Error)
        Else

            Try

                Dim cuitsActivas As New Dictionary(Of Long, Long)
                If cuitContrib = "*" Then
                    Dim sSQL As String

                    sSQL = "SELECT cuit, ultimoid FROM contribuyentes"
                    Using command As SqliteCommand = New SqliteCommand(sSQL, conn)
                        Using dr = Await command.ExecuteReaderAsync()
                            While dr.Read()
                                ' Keys and values are converted from text to Long; a CUIT stored
                                ' twice throws ArgumentException and ends the whole run.
                                cuitsActivas.Add(dr("cuit").ToString(), dr("ultimoid").ToString())
                            End While
                        End Using
                    End Using
                Else
                    ' A single CUIT is paired with the caller's idDesde, so with idDesde 0 the
                    ' start id below is also 0.
                    cuitsActivas.Add(cuitContrib, idDesde)
                End If

                ' The Long keys are converted back to text for the template and the SQL
                ' parameters.
                For Each cuit As String In cuitsActivas.Keys.ToList

                    Dim ts As TokenSign = Nothing

                    '-- Obtencion del token y sign
                    ts = Await GestionarTS(token, sign, cuit, conn)
                    ' Each CUIT gets fresh or cached credentials from GestionarTS; for "*" the
                    ' caller's token and sign are applied to every CUIT.
                    MainWindow.frm.mostrarEstado("Obteniendo comunicaciones de la CUIT " + cuit, True)

                    If ts IsNot Nothing Then

                        Dim VEConsumerSOAPTemplate As String
                        VEConsumerSOAPTemplate = Application.Current.FindResource("veconsumerTemplate")

                        ' The same placeholder substitution as in ConsumirComunicacion, using the
                        ' list template.
                        VEConsumerSOAPTemplate = VEConsumerSOAPTemplate.Replace("##", ts.Token).Replace("@@", ts.Sign).Replace("%%", cuit)

                        '' Se solicita el contenido del mensaje
                        Dim doc As XmlDocument = New XmlDocument()
                        doc.LoadXml(VEConsumerSOAPTemplate)

                        ' Date and upper-id filters are added only when given; the start id is
                        ' always added.
                        Dim filtro As XmlNode = doc.SelectSingleNode("//filter")

                        '-- Se definen los filtros en el mensaje
                        Dim hijoFiltro As XmlNode

                        If fechaDesde <> "" Then
                            hijoFiltro = doc.CreateElement("fechaDesde")
                            hijoFiltro.InnerText = fechaDesde
                            filtro.AppendChild(hijoFiltro)
                        End If

                        If fechaHasta <> "" Then
                            hijoFiltro = doc.CreateElement("fechaHasta")
                            hijoFiltro.InnerText = fechaHasta
                            filtro.AppendChild(hijoFiltro)
                        End If

                        ' An explicit idDesde wins. Otherwise the stored watermark is used: with
                        ' idDesde 0 and ultimoid 250, comunicacionIdDesde is 250.
                        If idDesde <> 0 Then
                            hijoFiltro = doc.CreateElement("comunicacionIdDesde")
                            hijoFiltro.InnerText = idDesde
                            filtro.AppendChild(hijoFiltro)
                        Else
                            hijoFiltro = doc.CreateElement("comunicacionIdDesde")
                            hijoFiltro.InnerText = cuitsActivas.Item(cuit)
                            filtro.AppendChild(hijoFiltro)
                        End If

                        If idHasta <> 0 Then
                            hijoFiltro = doc.CreateElement("comunicacionIdHasta")
                            hijoFiltro.InnerText = idHasta
                            filtro.AppendChild(hijoFiltro)
                        End If

                        Dim pagina As Integer
                        pagina = 1

                        ' Requests pages from 1 upward and stops when the page just fetched reaches
                        ' totalPaginas. With three pages, the service is called with pagina 1, 2
                        ' and 3; with none, only with pagina 1. A fault or a failed call ends this
                        ' taxpayer's pages, and the next taxpayer follows.
                        Do
                            '-- Invocacion al web service
                            doc.SelectSingleNode("//pagina").InnerText = pagina
                            Dim res As XmlDocument
                            res = Await VEConsumer(doc)
                            ' The null-conditional call turns a fault (Nothing) into a missing
                            ' totalPaginas, so faults and an empty document both take the error
                            ' exit.
                            Dim totalPaginas As XmlNode = res?.SelectSingleNode("//totalPaginas")
                            If totalPaginas Is Nothing Then
                                MainWindow.frm.mostrarEstado("Error obteniendo comunicaciones de la CUIT " + cuit, False)
                                Exit Do
                            End If
                            ' Publishers are stored before the headers, so the view's inner join
                            ' finds a name for each new publisher code.
                            ActualizarSistemasPublicadores(res, conn)
                            ActualizarComunicaciones(res, conn, cuit)
                            ' totalPaginas is compared as an integer; a value of 0 still stops
                            ' after the first page.
                            If CInt(totalPaginas.InnerText) <= pagina Then
                                Exit Do
                            End If
                            pagina += 1
                        Loop

                    End If

                Next

                ' The tree is rebuilt once after all taxpayers, including when some of them
                ' failed.
                ActualizarVistas()

            Catch ex As Exception
                MessageBox.Show("Error obteniendo comunicaciones", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Returns credentials for a CUIT. A non-empty token is used as given, together with sign.
    ''' Otherwise the cached pair in credenciales is checked with a status query and kept only if
    ''' the reply contains "ns2:Estados". When there is no valid cached pair, a new ticket is
    ''' requested with the taxpayer's certificate and cached. Returns Nothing on failure.
    ''' </summary>
    Public Async Function GestionarTS(token As String, sign As String, cuit As Long, conn As SqliteConnection) As Task(Of TokenSign)

        Dim ts As TokenSign = Nothing

        Try

            Dim sSQL As String
            Dim ctPath As String = ""
            Dim ctPwd As String = ""
            Dim wsaa As New WSAALoginTicket
            Dim wsaaResult As New WSAAResult

            If token = "" Then

                ' cuit is a Long, so the formatted text is digits only.
                sSQL = String.Format("SELECT token, sign FROM credenciales WHERE cuit={0}", cuit)
                Using command As SqliteCommand = New SqliteCommand(sSQL, conn)
                    Using dr = Await command.ExecuteReaderAsync()
                        While dr.Read()
                            ' If several rows match, the last one read is kept.
                            ts = New TokenSign(dr("token").ToString(), dr("sign").ToString())
                        End While
                    End Using
                End Using

                If ts IsNot Nothing Then

                    Dim VEConsumerSOAPTemplateEstado As String
                    VEConsumerSOAPTemplateEstado = Application.Current.FindResource("veconsumerTemplateConsultarEstados")

                    ' The status template uses the same "##", "@@" and "%%" placeholders as the
                    ' other requests.
                    VEConsumerSOAPTemplateEstado = VEConsumerSOAPTemplateEstado.Replace("##", ts.Token).Replace("@@", ts.Sign).Replace("%%", cuit)

                    '' Se solicita el contenido del mensaje
                    Dim doc As XmlDocument = New XmlDocument()
                    doc.LoadXml(VEConsumerSOAPTemplateEstado)

                    Dim res As XmlDocument
                    res = Await VEConsumer(doc)

                    If res Is Nothing Then
                        ts = Nothing
                    Else
                        ' Validity is judged by a plain text search of the serialized reply.
                        If res.OuterXml.IndexOf("ns2:Estados") < 0 Then
                            ts = Nothing
                        End If
                    End If

                End If

                If ts Is Nothing Then

                    ' With no matching row, ctPath and ctPwd stay empty strings and are passed to
                    ' GetTicket as they are.
                    sSQL = String.Format("SELECT pathcertificado, pwdcertificado FROM contribuyentes WHERE cuit={0}", cuit)
                    Using comando As SqliteCommand = New SqliteCommand(sSQL, conn)
                        Using dr = Await comando.ExecuteReaderAsync()
                            While dr.Read()
                                ctPath = DecodeBase64ToString(dr("pathcertificado").ToString())
                                ctPwd = DecodeBase64ToString(dr("pwdcertificado").ToString())
                            End While
                        End Using
                    End Using

                    '-- Acceso al web service
                    wsaaResult = Await wsaa.GetTicket(ctPath, ctPwd, "veconsumerws")

                    ' A ticket is accepted only with ResultCode "0" and a non-empty token;
                    ' otherwise the service's message is shown and Nothing is returned.
                    If (wsaaResult.ResultCode <> "0") Or (wsaaResult.Token = "") Then
                        MessageBox.Show(wsaaResult.ResultMessage, "No se pudieron descargar las comunicaciones", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return Nothing
                    Else
                        ts = New TokenSign(wsaaResult.Token, wsaaResult.Sign)
                        '-- informacion de token y sign
                        Dim sSQL2 As String
                        ' ON CONFLICT(cuit) needs a unique index or primary key on
                        ' credenciales.cuit, otherwise SQLite rejects the statement; with one, it
                        ' updates the cached pair in place.
                        sSQL2 = "INSERT INTO credenciales (cuit, token, sign) VALUES (@cuit, @token, @sign) ON CONFLICT(cuit) DO UPDATE SET token=@token, sign=@sign"
                        Using command As SqliteCommand = New SqliteCommand(sSQL2, conn)
                            command.Parameters.AddWithValue("@cuit", cuit)
                            command.Parameters.AddWithValue("@token", ts.Token)
                            command.Parameters.AddWithValue("@sign", ts.Sign)
                            command.ExecuteNonQuery()
                        End Using
                    End If

                End If

            Else

                ts = New TokenSign(token, sign)

            End If

        Catch ex As Exception
            ' After any exception, ts keeps whatever value it had when the exception occurred.
            MessageBox.Show("Error obteniendo acceso al webservice con CUIT " + cuit.ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        Return ts

    End Function

End Module
