''' <summary>
''' Token and sign of a WSAA access ticket, as stored in credenciales.
''' </summary>
Public Class TokenSign
    Public ReadOnly Property Token As String
    Public ReadOnly Property Sign As String

    Public Sub New(token As String, sign As String)
        Me.Token = token
        Me.Sign = sign
    End Sub
End Class
