' Declares the fields that the generated subclass fills, and the click handler that deletes the
' private key recorded in session.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Win32

Public Class hosts_processkey
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents ProcessKeyButton As Global.System.Web.UI.HtmlControls.HtmlAnchor

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Public Sub KeyButtonClick()

        ' Under VB's loose comparison, a missing (Nothing) session value equals "", so the delete
        ' runs only when a name is stored.
        If Session("KeyFileName") <> "" Then

            Passwordstate.RemoteSessionCredential.DeletePrivateKey(Session("KeyFileName"))

        End If

    End Sub

End Class
