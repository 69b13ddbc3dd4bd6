Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json


Partial Public Module Helpers

    Sub consoleDebug(s As String)
        Console.WriteLine($"{DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")} :: {s}")
    End Sub

End Module
