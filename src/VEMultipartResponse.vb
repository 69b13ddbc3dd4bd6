Imports System.Xml

''' <summary>
''' A multipart answer of Ventanilla Electrónica: the SOAP XML, and each attachment's bytes with
''' its file name, both in arrival order.
''' </summary>
Public Class VEMultipartResponse
    Public Property XMLDoc As XmlDocument
    Public ReadOnly Property Contenido As New List(Of Byte())
    Public ReadOnly Property Archivos As New List(Of String)

    Public Sub addContenido(bytes As Byte())
        Contenido.Add(bytes)
    End Sub

    Public Sub addArchivo(nombre As String)
        Archivos.Add(nombre)
    End Sub
End Class
