Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Xunit

Public Class WSAALoginTicketTests
    Implements IDisposable

    Private ReadOnly carpeta As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly p12 As String = Path.Combine(carpeta, "certificado.p12")
    Private ReadOnly cert As X509Certificate2
    Private ReadOnly wsaa As New HttpListener()

    Public Sub New()
        ' A throwaway RSA key and a self-signed certificate valid from yesterday to tomorrow, so
        ' signing works whatever the clock says. It is written as PKCS#12 under the password
        ' clave, the one the tests pass.
        Dim pedido As New CertificateRequest("CN=DFEAFIP, SERIALNUMBER=CUIT 20123456789", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        cert = pedido.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(1))
        File.WriteAllBytes(p12, cert.Export(X509ContentType.Pkcs12, "clave"))

        ' Binding to port 0 lets the system pick a free port. That port is released at once and
        ' then reused by the HttpListener.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        wsaa.Prefixes.Add($"http://127.0.0.1:{puerto}/")
        wsaa.Start()
        ' urlWSAA is Shared, so this points every WSAALoginTicket in the process at the local
        ' listener.
        WSAALoginTicket.urlWSAA = $"http://127.0.0.1:{puerto}/ws/services/LoginCms"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        wsaa.Close()
        ' The listener is closed first, which frees its port, and then the temporary certificate
        ' folder is removed.
        Directory.Delete(carpeta, True)
    End Sub

    ''' <summary>
    ''' Plays WSAA for one request: checks the CMS signature and that the request names
    ''' veconsumerws, and answers with a ticket whose token is the hash of the signed request and
    ''' whose sign is the signer's thumbprint. Any failed check, or a given falla, answers a fault.
    ''' </summary>
    Private Async Function Atender(Optional falla As String = Nothing) As Task(Of String)
        ' Waits for exactly one request, so each test starts one Atender for each GetTicket call
        ' that reaches the network.
        Dim ctx = Await wsaa.GetContextAsync()
        Dim token As String = ""
        Dim respuesta As XElement
        Try
            ' A given falla skips every check and goes straight to the fault answer, where it
            ' becomes the faultstring.
            If falla IsNot Nothing Then Throw New Exception(falla)
            Dim sobre = XDocument.Load(ctx.Request.InputStream)
            Dim cms As New SignedCms()
            cms.Decode(Convert.FromBase64String(sobre.Descendants().First(Function(n) n.Name.LocalName = "in0").Value))
            ' True checks only the signature and not the chain, since the self-signed certificate
            ' would not chain to a trusted root.
            cms.CheckSignature(True)
            Dim ticketPedido = XDocument.Parse(Encoding.UTF8.GetString(cms.ContentInfo.Content))
            If ticketPedido.<loginTicketRequest>.<service>.Value <> "veconsumerws" Then Throw New Exception("servicio")

            ' The token is the hash of the signed content, so a test can compare it with the token
            ' GetTicket returned.
            token = Convert.ToBase64String(SHA256.HashData(cms.ContentInfo.Content))
            Dim ticket = <loginTicketResponse version="1.0">
                             <credentials>
                                 <token><%= token %></token>
                                 <sign><%= cms.SignerInfos(0).Certificate.Thumbprint %></sign>
                             </credentials>
                         </loginTicketResponse>
            ' The ticket goes in as text, escaped inside loginCmsReturn, because GetTicket parses
            ' that element's value as a second document.
            respuesta = <loginCmsResponse xmlns="http://wsaa.view.sua.dvadac.desein.afip.gov">
                            <loginCmsReturn><%= ticket.ToString() %></loginCmsReturn>
                        </loginCmsResponse>
        Catch ex As Exception
            ' Answers with status 500 and a SOAP Fault body; the token stays empty in this case.
            ctx.Response.StatusCode = 500
            respuesta = <soapenv:Fault xmlns:soapenv="http://schemas.xmlsoap.org/soap/envelope/">
                            <faultcode>ns1:cms.bad</faultcode>
                            <faultstring><%= ex.Message %></faultstring>
                        </soapenv:Fault>
        End Try
        Dim cuerpo = Encoding.UTF8.GetBytes(
            <soapenv:Envelope xmlns:soapenv="http://schemas.xmlsoap.org/soap/envelope/">
                <soapenv:Body><%= respuesta %></soapenv:Body>
            </soapenv:Envelope>.ToString())
        ctx.Response.ContentType = "text/xml"
        Await ctx.Response.OutputStream.WriteAsync(cuerpo)
        ctx.Response.Close()
        Return token
    End Function

    <Fact>
    Public Async Function GetTicketFirmaPideYLeeElTicket() As Task
        Dim servidor = Atender()
        Dim resultado = Await New WSAALoginTicket().GetTicket(p12, "clave", "veconsumerws")
        ' WaitAsync bounds the wait at 30 seconds, so a request that never arrives fails the test
        ' instead of hanging it.
        Dim token = Await servidor.WaitAsync(TimeSpan.FromSeconds(30))

        ' ResultMessage is checked first so that, if the test fails, its output shows the error
        ' text.
        Assert.Equal("", resultado.ResultMessage)
        Assert.Equal("0", resultado.ResultCode)
        Assert.Equal(token, resultado.Token)
        Assert.Equal(cert.Thumbprint, resultado.Sign)
    End Function

    <Fact>
    Public Async Function GetTicketDevuelveCodigoYMensajeDelError() As Task
        ' Wrong password: the certificate does not open and nothing is posted.
        Dim resultado = Await New WSAALoginTicket().GetTicket(p12, "otra", "veconsumerws")
        ' GetTicket catches the exception and gives code -1 with the exception's message, and
        ' Token stays empty.
        Assert.NotEqual("0", resultado.ResultCode)
        Assert.NotEmpty(resultado.ResultMessage)
        Assert.Equal("", resultado.Token)

        ' SOAP fault from WSAA: its faultstring is the message.
        Dim servidor = Atender("El CEE ya posee un TA valido para el acceso al WSN solicitado")
        resultado = Await New WSAALoginTicket().GetTicket(p12, "clave", "veconsumerws")
        Await servidor.WaitAsync(TimeSpan.FromSeconds(30))
        ' The code is the fault's ns1:cms.bad, read from the unqualified faultcode element, so it
        ' differs from "0".
        Assert.NotEqual("0", resultado.ResultCode)
        Assert.Equal("El CEE ya posee un TA valido para el acceso al WSN solicitado", resultado.ResultMessage)
        Assert.Equal("", resultado.Token)
    End Function

End Class
