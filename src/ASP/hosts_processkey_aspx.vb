' Builds the processkey page's control tree in code: FrameworkInitialize calls BuildControlTree,
' which adds the document text, a head, the body opening, a form and the closing tags to the page.
' The order of the AddParsedSubObject calls is the order in which the parts are rendered. The form
' holds the ProcessKeyButton anchor, whose ServerClick event is wired to KeyButtonClick in the
' base class. The head script evaluates that anchor's rendered href, which is the postback call
' for an anchor with a ServerClick handler. Calling processKey on the client therefore raises
' KeyButtonClick on the server.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
    Public Class hosts_processkey_aspx
        Inherits Global.hosts_processkey

        Public Sub New()
            Me.AppRelativeVirtualPath = "~/hosts/processkey.aspx"
            ' ScriptTimeout is in seconds, so this lets a request run far longer than the default
            ' before the server stops it.
            Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                ' Handlers are not auto-wired by name, so only explicit AddHandler lines, such as
                ' the one in BuildProcessKeyButton, connect events.
                Return False
            End Get
        End Property

        Private Function BuildDocumentStart() As LiteralControl
            Return New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
        End Function

        Private Function BuildScriptInclude() As LiteralControl
            Return New LiteralControl(vbCrLf & "<script src=""/App_JScript/jquery-3.4.1.min.js"" type=""text/javascript""></script>" & vbCrLf & "    ")
        End Function

        Private Function BuildTitle() As HtmlTitle
            Return New HtmlTitle()
        End Function

        Private Function BuildProcessKeyScript() As LiteralControl
            Return New LiteralControl(vbCrLf & vbCrLf & "<script type=""text/javascript"">" & vbCrLf & "    function processKey() {" & vbCrLf & "        eval($(""#ProcessKeyButton"").attr('href'));" & vbCrLf & "    }" & vbCrLf & "</script>" & vbCrLf)
        End Function

        Private Function BuildHead() As HtmlHead
            Dim head As New HtmlHead("head")
            Dim parser As IParserAccessor = head
            parser.AddParsedSubObject(BuildScriptInclude())
            parser.AddParsedSubObject(BuildTitle())
            parser.AddParsedSubObject(BuildProcessKeyScript())
            Return head
        End Function

        Private Function BuildBodyStart() As LiteralControl
            Return New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
        End Function

        Private Function BuildIndent() As LiteralControl
            Return New LiteralControl(vbCrLf & "    ")
        End Function

        Private Function BuildProcessKeyButton() As HtmlAnchor
            Dim anchor As New HtmlAnchor()
            ' The base class's WithEvents field is assigned before the ID is set, so server code
            ' can reach the same anchor instance.
            ProcessKeyButton = anchor
            anchor.ID = "ProcessKeyButton"
            anchor.HRef = "#"
            AddHandler anchor.ServerClick, AddressOf KeyButtonClick
            Return anchor
        End Function

        Private Function BuildForm() As HtmlForm
            Dim form As New HtmlForm()
            form1 = form
            form.ID = "form1"
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(BuildIndent())
            parser.AddParsedSubObject(BuildProcessKeyButton())
            parser.AddParsedSubObject(BuildIndent())
            Return form
        End Function

        Private Function BuildDocumentEnd() As LiteralControl
            Return New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
        End Function

        Private Sub BuildControlTree(page As hosts_processkey_aspx)
            ' View state for this page is encrypted on every response.
            page.ViewStateEncryptionMode = ViewStateEncryptionMode.Always
            InitializeCulture()
            Dim parser As IParserAccessor = page
            parser.AddParsedSubObject(BuildDocumentStart())
            parser.AddParsedSubObject(BuildHead())
            parser.AddParsedSubObject(BuildBodyStart())
            parser.AddParsedSubObject(BuildForm())
            parser.AddParsedSubObject(BuildDocumentEnd())
        End Sub

        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            BuildControlTree(Me)
            ' Turns on request validation, which checks form, query string and cookie values when
            ' they are first read.
            Request.ValidateInput()
        End Sub

        Public Overrides Function GetTypeHashCode() As Integer
            Return 1065646665
        End Function

    End Class
End Namespace
