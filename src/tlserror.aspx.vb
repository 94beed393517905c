' Builds, in code, the full control tree for a static error page that tells the administrator how
' to enable TLS 1.2 on the web server. The constructor records the page's markup and code-behind
' files as file dependencies once, in shared fields reused by later instances. FrameworkInitialize
' then calls BuildControlTree, which calls the Build functions in document order. Each result is
' appended with IParserAccessor.AddParsedSubObject, so the order of calls is the order of the
' rendered HTML. Several builders also store the control they create in a member the class does
' not declare itself, so it comes from the inherited base class.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP

    ''' <summary>
    ''' Inherits Global.tlserror, so any event handling for this page lives in that base class
    ''' rather than here.
    ''' </summary>
    Public Class selfdestruct_tlserror_aspx
        Inherits Global.tlserror

        ''' <summary>
        ''' Shared across every instance of the page, so the dependency list is built on the first
        ''' construction only and reused afterwards.
        ''' </summary>
        Private Shared initialized As Boolean
        ''' <summary>
        ''' Holds the result of GetWrappedFileDependencies, typed as Object because it is only
        ''' handed back to AddWrappedFileDependencies and never inspected here.
        ''' </summary>
        Private Shared wrappedFileDependencies As Object

        Public Sub New()
            ' Set on every instance, because it is instance state even though the dependency list
            ' is shared.
            Me.AppRelativeVirtualPath = "~/selfdestruct/tlserror.aspx"
            If Not initialized Then
                ' Dim with upper bound 1 gives two slots: the markup file and its code-behind, so
                ' a change to either one is tracked.
                Dim dependencies(1) As String
                dependencies(0) = "~/selfdestruct/tlserror.aspx"
                dependencies(1) = "~/selfdestruct/tlserror.aspx.vb"
                wrappedFileDependencies = GetWrappedFileDependencies(dependencies)
                initialized = True
            End If
        End Sub

        ''' <summary>
        ''' Returning False stops the framework from wiring Page_Load-style handlers by their names,
        ''' so any handlers must be attached explicitly.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        Private Function BuildHtmlStartLiteral() As LiteralControl
            ' The three leading line breaks reproduce blank lines ahead of the html element; only
            ' whitespace output depends on them.
            Return New LiteralControl(vbCrLf & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
        End Function

        Private Function BuildStylesheetLink() As HtmlLink
            Dim link As New HtmlLink()
            ' The "~" prefix is resolved against the application root when the link renders, so
            ' the stylesheet path holds under any virtual directory.
            link.Href = "~/App_Themes/stylesheet-8000.css"
            ' rel and type are written as raw attributes through IAttributeAccessor, because
            ' HtmlLink exposes only Href as a typed property.
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        Private Function BuildScriptLiteral() As LiteralControl
            ' This script path is root-relative text inside a literal, so, unlike the "~" paths,
            ' it is not rewritten for a virtual directory.
            Return New LiteralControl(vbCrLf & "        <script type=""text/javascript"" src=""/App_JScript/jquery-1.9.1.min.js""></script>" & vbCrLf & "    ")
        End Function

        Private Function BuildTitleTextLiteral() As LiteralControl
            Return New LiteralControl("Passwordstate")
        End Function

        Private Function BuildTitle() As HtmlTitle
            Dim title As New HtmlTitle()
            Dim titleText As LiteralControl = BuildTitleTextLiteral()
            ' The text is added as a parsed child rather than through a Text property, matching
            ' how the markup nests it inside the title element.
            Dim parser As IParserAccessor = title
            parser.AddParsedSubObject(titleText)
            Return title
        End Function

        ''' <summary>
        ''' The literal's Text is not set here, so it renders nothing unless other code assigns it
        ''' through the litHead member.
        ''' </summary>
        Private Function BuildLitHead() As Literal
            Dim literal As New Literal()
            litHead = literal
            literal.ID = "litHead"
            Return literal
        End Function

        ''' <summary>
        ''' The header block is 57px high. #headerTable is 57 − 36 = 21px, and #content starts at
        ''' top 59px, 2px below the header, leaving 40px free at the bottom.
        ''' </summary>
        Private Function BuildStyleLiteral() As LiteralControl
            Return New LiteralControl(vbCrLf &
                "   <style type=""text/css"">" & vbCrLf &
                "        html, body, form " & vbCrLf &
                "        {" & vbCrLf &
                "        height:100%;" & vbCrLf &
                "        margin:0;" & vbCrLf &
                "        padding:0;" & vbCrLf &
                "        overflow:hidden;" & vbCrLf &
                "        }" & vbCrLf &
                vbCrLf &
                "        #wrapper {" & vbCrLf &
                "        width: 100%;" & vbCrLf &
                "        height: 100%;" & vbCrLf &
                "        margin: auto;" & vbCrLf &
                "        position: relative;" & vbCrLf &
                "        }" & vbCrLf &
                vbCrLf &
                "        #header {" & vbCrLf &
                "        height: 57px !important;" & vbCrLf &
                "        }" & vbCrLf &
                vbCrLf &
                "        #headerTable {" & vbCrLf &
                "            height: 21px !important; /* 36 pixels less than #header  */" & vbCrLf &
                "        }" & vbCrLf &
                vbCrLf &
                "        #content {" & vbCrLf &
                "        position:absolute;" & vbCrLf &
                "        top: 59px !important;" & vbCrLf &
                "        bottom: 40px !important;" & vbCrLf &
                "        width:100%;" & vbCrLf &
                "        overflow: none;" & vbCrLf &
                "        }    " & vbCrLf &
                " </style>" & vbCrLf)
        End Function

        ''' <summary>
        ''' Children render in the order added: stylesheet link, script, title, litHead, then the
        ''' inline style.
        ''' </summary>
        Private Function BuildHead() As HtmlHead
            ' The string argument is the tag name that HtmlHead renders.
            Dim head As New HtmlHead("head")
            Dim link As HtmlLink = BuildStylesheetLink()
            Dim script As LiteralControl
            Dim title As HtmlTitle
            Dim headLiteral As Literal
            Dim style As LiteralControl
            Dim parser As IParserAccessor = head
            parser.AddParsedSubObject(link)
            script = BuildScriptLiteral()
            parser.AddParsedSubObject(script)
            title = BuildTitle()
            parser.AddParsedSubObject(title)
            headLiteral = BuildLitHead()
            parser.AddParsedSubObject(headLiteral)
            style = BuildStyleLiteral()
            parser.AddParsedSubObject(style)
            Return head
        End Function

        Private Function BuildBodyStartLiteral() As LiteralControl
            Return New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
        End Function

        ''' <summary>
        ''' Opens the background, wrapper and header divs plus a table row and cell, and leaves all
        ''' of them open. BuildContentStartLiteral closes the cell, row and table, and
        ''' BuildMessageLiteral closes the divs, so editing one literal needs a matching edit in the
        ''' others.
        ''' </summary>
        Private Function BuildHeaderStartLiteral() As LiteralControl
            Return New LiteralControl(vbCrLf &
                "        <div style=""height: 100%;"" class=""PageBackground"">" & vbCrLf &
                "        <div id=""wrapper"">" & vbCrLf &
                "            <!-- Header -->" & vbCrLf &
                "            <div id=""header"" class=""BaseColor"">" & vbCrLf &
                "                <table style=""width: 100%; border-style: none;"">" & vbCrLf &
                "                    <tr>" & vbCrLf &
                "                        <td id=""logoTD"" style=""padding-top: 3px;  vertical-align: bottom; width: 192px;"">" & vbCrLf &
                "                            ")
        End Function

        Private Function BuildPasswordstateLogo() As HtmlImage
            Dim logo As New HtmlImage()
            ' Assigned before the ID and attributes are set; the member and the local variable
            ' refer to the same object.
            PasswordstateLogo = logo
            logo.ID = "PasswordstateLogo"
            logo.Src = "~/images/logos/passwordstate_logo.png"
            logo.Alt = "Passwordstate Home Page"
            ' Style is set as a raw attribute, because HtmlImage has no typed style property for
            ' these settings.
            CType(logo, IAttributeAccessor).SetAttribute("style", "float: left; border-style: none; padding-right: 10px;")
            Return logo
        End Function

        ''' <summary>
        ''' Closes the cell, row and table opened in BuildHeaderStartLiteral, opens the content
        ''' area, and leaves the title div open so the icon and heading text that follow sit inside
        ''' it.
        ''' </summary>
        Private Function BuildContentStartLiteral() As LiteralControl
            Return New LiteralControl(vbCrLf &
                "                        </td>" & vbCrLf &
                "                    </tr>" & vbCrLf &
                "                </table>" & vbCrLf &
                "                <div style=""height: 20px; background-color: #f0f1f4; padding-top: 7px;"">" & vbCrLf &
                "                    <div id=""NavTitle"" class=""panelTitle"" style=""float: left; width: 270px; margin-left: 7px;""></div>" & vbCrLf &
                "                </div>" & vbCrLf &
                "            </div>" & vbCrLf &
                vbCrLf &
                "            <!-- Content -->" & vbCrLf &
                "            <div id=""content"">" & vbCrLf &
                "                <div id=""pageContainer"" class=""pageContainer"" style=""height: 100%; padding-top: 15px;"">" & vbCrLf &
                vbCrLf &
                "                        <div class=""title"">")
        End Function

        Private Function BuildImage2() As Image
            Dim titleImage As New Image()
            Image2 = titleImage
            ' The theme's skin is applied before the properties below are set, so the values
            ' assigned here override any that the skin supplies.
            titleImage.ApplyStyleSheetSkin(Me)
            titleImage.ID = "Image2"
            titleImage.ImageUrl = "~/images/black-self-destruct-16.png"
            titleImage.ImageAlign = ImageAlign.Baseline
            Return titleImage
        End Function

        ''' <summary>
        ''' Begins with the heading text that finishes the title div, then closes pageContainer,
        ''' content, wrapper and the background div, one &lt;/div&gt; each.
        ''' </summary>
        Private Function BuildMessageLiteral() As LiteralControl
            Return New LiteralControl(
                "&nbsp;TLS 1.2 Error Has Occurred</div>                        " & vbCrLf &
                "                        <div class=""line"" style=""width: 100%; margin-top: -5px; padding-bottom: 0px;""></div> " & vbCrLf &
                "                        <br />" & vbCrLf &
                "                        It appears TLS 1.2 (Transport Later Security) is not enabled on your Passwordstate Web Server - this is a requirement for certain features of Passwordstate, and TLS 1.2 is also the most secure protocol to use." & vbCrLf &
                "                        <br /><br />" & vbCrLf &
                "                        To enable TLS 1.2 on your Passwordstate Web Server, please follow these instructions:<br />" & vbCrLf &
                "                        <ul>" & vbCrLf &
                "                            <li>Downloading the IIS Crypto Tool from here: <a href=""https://www.nartac.com/Products/IISCrypto/Download"" target=""_blank"" title="""">https://www.nartac.com/Products/IISCrypto/Download</a></li>" & vbCrLf &
                "                            <li>On your web server, run the Crypto Tool ""as Administrator""</li>" & vbCrLf &
                "                            <li>Tick the TLS 1.2 protocol so that it is bold black</li>" & vbCrLf &
                "                            <li>Open Regedit and navigate to HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\TLS 1.2\Client. Change the Enabled REG_DWORD to a value of ""1""</li>" & vbCrLf &
                "                            <li>Open Regedit and navigate to HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\TLS 1.2\Server. Change the Enabled REG_DWORD to a value of ""1""</li>" & vbCrLf &
                "                            <li>Reboot your web server and the issue should now be resolved.</li>" & vbCrLf &
                "                        </ul>" & vbCrLf &
                "                </div>" & vbCrLf &
                "            </div>" & vbCrLf &
                "        </div>" & vbCrLf &
                "    </div>" & vbCrLf &
                "    ")
        End Function

        ''' <summary>
        ''' The form wraps all visible body content; its children render as header markup, logo,
        ''' content start, title icon, then the message.
        ''' </summary>
        Private Function BuildForm1() As HtmlForm
            Dim form As New HtmlForm()
            form1 = form
            form.ID = "form1"
            Dim headerStart As LiteralControl = BuildHeaderStartLiteral()
            Dim logo As HtmlImage
            Dim contentStart As LiteralControl
            Dim titleImage As Image
            Dim message As LiteralControl
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(headerStart)
            logo = BuildPasswordstateLogo()
            parser.AddParsedSubObject(logo)
            contentStart = BuildContentStartLiteral()
            parser.AddParsedSubObject(contentStart)
            titleImage = BuildImage2()
            parser.AddParsedSubObject(titleImage)
            message = BuildMessageLiteral()
            parser.AddParsedSubObject(message)
            Return form
        End Function

        Private Function BuildHtmlEndLiteral() As LiteralControl
            ' Closes the body element opened by BuildBodyStartLiteral and the html element opened
            ' by BuildHtmlStartLiteral.
            Return New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
        End Function

        Private Sub BuildControlTree(ctrl As selfdestruct_tlserror_aspx)
            ' View state is always encrypted for this page, whatever the controls request.
            ctrl.ViewStateEncryptionMode = ViewStateEncryptionMode.Always
            ' Culture is set before any control is created, so culture-sensitive values built
            ' below use it.
            InitializeCulture()
            Dim htmlStart As LiteralControl = BuildHtmlStartLiteral()
            Dim head As HtmlHead
            Dim bodyStart As LiteralControl
            Dim form As HtmlForm
            Dim htmlEnd As LiteralControl
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(htmlStart)
            head = BuildHead()
            parser.AddParsedSubObject(head)
            bodyStart = BuildBodyStartLiteral()
            parser.AddParsedSubObject(bodyStart)
            form = BuildForm1()
            parser.AddParsedSubObject(form)
            htmlEnd = BuildHtmlEndLiteral()
            parser.AddParsedSubObject(htmlEnd)
        End Sub

        ''' <summary>
        ''' The base setup runs first, then the tree is built, and only then are the file
        ''' dependencies attached and input validation enabled.
        ''' </summary>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            BuildControlTree(Me)
            AddWrappedFileDependencies(wrappedFileDependencies)
            ' Turns on request validation, which then checks form, query string and cookie values
            ' when they are read.
            Request.ValidateInput()
        End Sub

        Public Overrides Function GetTypeHashCode() As Integer
            ' The page framework uses this fixed value in view state checks for this page type, so
            ' changing it makes previously issued view state for this page fail those checks.
            Return 224937548
        End Function

        ''' <summary>
        ''' Only delegates to the base implementation, which runs the normal page lifecycle.
        ''' </summary>
        Public Overrides Sub ProcessRequest(context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
