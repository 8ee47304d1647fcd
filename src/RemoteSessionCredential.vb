Namespace Passwordstate
    ''' <summary>
    ''' The credential of a remote session, whose private key is written to a file for that session.
    ''' </summary>
    Public Class RemoteSessionCredential

        ''' <summary>
        ''' Deletes the private key file written for a remote session.
        ''' </summary>
        Public Shared Sub DeletePrivateKey(KeyFileName As String)
            System.IO.File.Delete(KeyFileName)
        End Sub

    End Class
End Namespace
