Imports System.Globalization
Imports System.Net.Http
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' Result of a WSAA login: ResultCode "0" with Token and Sign, or another code with ResultMessage.
''' </summary>
Public Class WSAAResult
    Public ResultCode As String = ""
    Public ResultMessage As String = ""
    Public Token As String = ""
    Public Sign As String = ""
End Class

''' <summary>
''' Signs in to AFIP's WSAA with a PKCS#12 certificate and gets the access ticket of a service.
''' </summary>
Public Class WSAALoginTicket

    Public Shared urlWSAA As String = "https://wsaa.afip.gov.ar/ws/services/LoginCms"

    ''' <summary>
    ''' A SOAP fault gives its faultcode and faultstring; any other failure gives "-1" and the
    ''' exception's message. No message is shown here: the caller shows ResultMessage.
    ''' </summary>
    Public Async Function GetTicket(certificado As String, clave As String, servicio As String) As Task(Of WSAAResult)

        Dim result As New WSAAResult
        Const formato As String = "yyyy-MM-dd'T'HH:mm:sszzz"

        Try
            '-- Pedido de acceso, valido unos minutos antes y despues de ahora
            Dim ahora As DateTimeOffset = DateTimeOffset.Now
            Dim pedido = <loginTicketRequest version="1.0">
                             <header>
                                 <uniqueId><%= ahora.ToUnixTimeSeconds() %></uniqueId>
                                 <generationTime><%= ahora.AddMinutes(-10).ToString(formato, CultureInfo.InvariantCulture) %></generationTime>
                                 <expirationTime><%= ahora.AddMinutes(10).ToString(formato, CultureInfo.InvariantCulture) %></expirationTime>
                             </header>
                             <service><%= servicio %></service>
                         </loginTicketRequest>

            '-- Firma CMS con el certificado del contribuyente, contenido incluido
            Dim cert As New X509Certificate2(certificado, clave)
            Dim cms As New SignedCms(New ContentInfo(Encoding.UTF8.GetBytes(pedido.ToString())))
            cms.ComputeSignature(New CmsSigner(cert) With {.IncludeOption = X509IncludeOption.EndCertOnly})

            Dim sobre = <soapenv:Envelope xmlns:soapenv="http://schemas.xmlsoap.org/soap/envelope/" xmlns:wsaa="http://wsaa.view.sua.dvadac.desein.afip.gov">
                            <soapenv:Header/>
                            <soapenv:Body>
                                <wsaa:loginCms>
                                    <wsaa:in0><%= Convert.ToBase64String(cms.Encode()) %></wsaa:in0>
                                </wsaa:loginCms>
                            </soapenv:Body>
                        </soapenv:Envelope>

            Using cliente As New HttpClient()
                cliente.DefaultRequestHeaders.Add("SOAPAction", """""")
                Dim respuesta = Await cliente.PostAsync(urlWSAA, New StringContent(sobre.ToString(), Encoding.UTF8, "text/xml"))
                Dim doc = XDocument.Parse(Await respuesta.Content.ReadAsStringAsync())
                Dim falla = doc.Descendants().FirstOrDefault(Function(n) n.Name.LocalName = "Fault")

                If falla IsNot Nothing Then
                    result.ResultCode = falla.<faultcode>.Value
                    result.ResultMessage = falla.<faultstring>.Value
                Else
                    '-- loginCmsReturn trae el loginTicketResponse como texto
                    Dim ticket = XDocument.Parse(doc.Descendants().First(Function(n) n.Name.LocalName = "loginCmsReturn").Value)
                    result.Token = ticket...<credentials>.<token>.Value
                    result.Sign = ticket...<credentials>.<sign>.Value
                    result.ResultCode = "0"
                End If
            End Using

        Catch ex As Exception
            result.ResultCode = "-1"
            result.ResultMessage = ex.Message
        End Try

        Return result

    End Function

End Class
