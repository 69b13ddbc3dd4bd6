' Stand-in for the HttpMultipartParser package, which NuGet does not serve here: only the members
' that DFEAFIP calls. The parsing is done by Microsoft.AspNetCore.WebUtilities' MultipartReader.
Imports System.IO
Imports System.Text
Imports Microsoft.AspNetCore.WebUtilities

Public Class FilePart
    Public ReadOnly Property Data As Stream

    Public Sub New(data As Stream)
        Me.Data = data
    End Sub
End Class

Public Class MultipartFormDataParser
    ' Every part of the body, in arrival order.
    Public ReadOnly Property Files As New List(Of FilePart)

    ' The boundary is taken from the body's first line that starts with "--".
    Public Shared Function Parse(stream As Stream) As MultipartFormDataParser
        Dim cuerpo As New MemoryStream()
        stream.CopyTo(cuerpo)
        Dim lineas = Encoding.ASCII.GetString(cuerpo.GetBuffer(), 0, CInt(cuerpo.Length)).Split({vbCr, vbLf}, StringSplitOptions.None)
        Dim boundary = lineas.First(Function(l) l.StartsWith("--")).Substring(2).Trim()

        cuerpo.Position = 0
        Dim reader As New MultipartReader(boundary, cuerpo)
        Dim parser As New MultipartFormDataParser()
        Dim section = reader.ReadNextSectionAsync().GetAwaiter().GetResult()
        While section IsNot Nothing
            Dim data As New MemoryStream()
            section.Body.CopyTo(data)
            data.Position = 0
            parser.Files.Add(New FilePart(data))
            section = reader.ReadNextSectionAsync().GetAwaiter().GetResult()
        End While
        Return parser
    End Function
End Class
