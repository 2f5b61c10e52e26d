' Builds the print preview page's markup in code and renders it, including a close-button script
' driven by request parameters. FrameworkInitialize calls BuildControlTree, which nests a head
' (title, three stylesheets, favicon) and a form under the page. The form holds a title span, a
' hidden currency input and the print area div. The head is drawn by RenderHead, which writes its
' children by position and emits a jQuery script with request values spliced in, each escaped by
' JavaScriptStringEncode. The tmpurl value also passes through LocalReturnUrl, which blanks
' absolute URLs that are not http or https on the request's own host.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
    ''' <summary>
    ''' Implementing IRequiresSessionState makes session state available to this page while it
    ''' handles a request.
    ''' </summary>
    Public Class common_printpreview_aspx
        Inherits Global.Common_PrintPreview
        Implements System.Web.SessionState.IRequiresSessionState

        Public Sub New()
            Me.AppRelativeVirtualPath = "~/Common/PrintPreview.aspx"
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                ' With False, handlers such as Page_Load are not attached by name automatically,
                ' so any page events must be wired explicitly.
                Return False
            End Get
        End Property

        Private Function BuildTitle() As HtmlTitle
            Dim title As New HtmlTitle()
            ' Adding through IParserAccessor makes the literal the title's child content, so it
            ' renders as a title reading Print.
            Dim parser As IParserAccessor = title
            parser.AddParsedSubObject(New LiteralControl("Print"))
            Return title
        End Function

        ''' <summary>
        ''' The href is used as given and resolves relative to this page's folder, e.g.
        ''' ../CSS/bluestyle.css.
        ''' </summary>
        Private Function BuildStyleLink(ByVal href As String) As HtmlLink
            Dim link As New HtmlLink()
            link.Href = href
            link.Attributes("rel") = "stylesheet"
            link.Attributes("type") = "text/css"
            Return link
        End Function

        Private Function BuildIconLink() As HtmlLink
            Dim link As New HtmlLink()
            link.Attributes("rel") = "shortcut icon"
            link.Href = "../img/favicon.ico"
            Return link
        End Function

        Private Function BuildHead() As HtmlHead
            Dim head As New HtmlHead("head")
            Dim parser As IParserAccessor = head
            ' The order of these five additions fixes the Controls indexes 0 to 4 that RenderHead
            ' depends on; inserting or reordering children here shifts what each index renders.
            parser.AddParsedSubObject(BuildTitle())
            parser.AddParsedSubObject(BuildStyleLink("../CSS/bluestyle.css"))
            parser.AddParsedSubObject(BuildStyleLink("../CSS/StyleReport.css"))
            parser.AddParsedSubObject(BuildStyleLink("../css/EMRPatientRecord.css"))
            parser.AddParsedSubObject(BuildIconLink())
            ' Replaces the head's normal child rendering, so only what RenderHead writes appears
            ' inside the head element.
            head.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderHead))
            Return head
        End Function

        Private Sub RenderHead(ByVal writer As HtmlTextWriter, ByVal parameterContainer As Control)
            ' Index 0 is the title, 1 and 2 are the first two stylesheets; jQuery is written
            ' between StyleReport.css and EMRPatientRecord.css, and index 4 is the favicon link.
            parameterContainer.Controls(0).RenderControl(writer)
            parameterContainer.Controls(1).RenderControl(writer)
            parameterContainer.Controls(2).RenderControl(writer)
            writer.Write(vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery-1.9.0.js""></script>" & vbCrLf & "    ")
            parameterContainer.Controls(3).RenderControl(writer)
            writer.Write(vbCrLf & "    <!-- Fav and touch icons -->" & vbCrLf & "    ")
            parameterContainer.Controls(4).RenderControl(writer)
            ' Each request value is placed inside a single-quoted JavaScript literal and compared
            ' in the browser; JavaScriptStringEncode escapes quotes and backslashes so the value
            ' cannot end the literal, and a missing parameter encodes to an empty string, so that
            ' comparison is false.
            writer.Write(vbCrLf & "    <script type=""text/javascript"">" & vbCrLf & "        $(document).ready(function () {" & vbCrLf & "            //////////////Close dialogbox /////////////////////" & vbCrLf & "            if ('")
            ' backto=pending or frm=EntryPage hides the close button and title bar and sets a 10px
            ' top margin on PGBorder.
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("backto")))
            writer.Write("' == ""pending""){" & vbCrLf & "                $(""#imgbtnclose,.TitleDisplay"").hide();" & vbCrLf & "                $(""#PGBorder"").css(""margin-top"",""10px"");" & vbCrLf & "            }" & vbCrLf & vbCrLf & "            if ('")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("frm")))
            writer.Write("' == ""EntryPage""){" & vbCrLf & "                $(""#imgbtnclose,.TitleDisplay"").hide();" & vbCrLf & "                $(""#PGBorder"").css(""margin-top"",""10px"");" & vbCrLf & "            }" & vbCrLf & "            $('body').on('click', '#imgbtnclose', '', function () {" & vbCrLf & "                if ('")
            ' On close, the Page parameter picks where the parent frame's PortalPageDiv or
            ' CallingPageDiv is pointed; branches are tested in order, and if none matches the
            ' click does nothing.
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            writer.Write("' == ""CASHCLOSE"") {" & vbCrLf & "                    window.parent.$(""#PortalPageDiv"").attr(""src"", ""CashClose.aspx"" );" & vbCrLf & "                }" & vbCrLf & "                else if ('")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            writer.Write("' == ""USERCASHCLOSE"") {" & vbCrLf & "                    window.parent.$(""#PortalPageDiv"").attr(""src"", ""CashCloseView.aspx"" );" & vbCrLf & "                }" & vbCrLf & "                else if ('")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            ' The receipt URL is rebuilt by concatenation, e.g. startDate=1/1 and EndDate=1/31
            ' give CashCloseReceipt.aspx?startDate=1/1&EndDate=1/31&UserCode=...&UserName=....
            writer.Write("' == ""RECEIPTCASHCLOSE"") {" & vbCrLf & "                    window.parent.$(""#PortalPageDiv"").attr(""src"", ""CashCloseReceipt.aspx?startDate="" + '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("startDate")))
            writer.Write("' + ""&EndDate="" + '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("EndDate")))
            writer.Write("' + ""&UserCode="" + '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("UserCode")))
            writer.Write("' + ""&UserName="" + '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("UserName")))
            writer.Write("');" & vbCrLf & "                    //history.go(-1);" & vbCrLf & "                }" & vbCrLf & "                else if ('")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            writer.Write("' == ""BLOODREQUEST"") {" & vbCrLf & "                if ('")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("backto")))
            writer.Write("' == ""pending"")" & vbCrLf & "                {" & vbCrLf & "                     window.parent.$(""#CallingPageDiv"").attr(""src"", 'PendingBloodRequest.aspx');                     " & vbCrLf & "                }" & vbCrLf & "                else {" & vbCrLf & "                     " & vbCrLf & "                     if ('")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("frm")))
            writer.Write("' == 'BB'){    " & vbCrLf & "                                var tmpurl=('")
            ' For BLOODREQUEST without backto=pending and with frm=BB, the browser navigates to
            ' tmpurl plus &frm=BB; a value LocalReturnUrl rejects becomes empty, leaving just
            ' &frm=BB.
            writer.Write(HttpUtility.JavaScriptStringEncode(LocalReturnUrl(Request("tmpurl"))))
            writer.Write("' + '&frm=BB');                      " & vbCrLf & "                        window.location=tmpurl;" & vbCrLf & "                     }" & vbCrLf & "                }" & vbCrLf & "                    " & vbCrLf & "                    //history.go(-1);" & vbCrLf & "                }" & vbCrLf & "                 else if ('")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            writer.Write("' == ""BBMONTHLYINPUTS"") {" & vbCrLf & "                 window.parent.$(""#CallingPageDiv"").attr(""src"", 'MonthlyInputView.aspx');" & vbCrLf & "                 }" & vbCrLf & "                 else if ('")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            ' This branch clears CallingPageDiv, posts PatientCode as PAssNo with &Mode=E&IPNO=
            ' and the IPNO value appended into that one field, and inserts the response HTML into
            ' the parent's div.
            writer.Write("' == ""KINDEDEUCATIONALARTICLES"") {" & vbCrLf & "                    var data = ({ PatientCode: '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("PAssNo")))
            writer.Write("' + ""&Mode=E"" + ""&IPNO="" + '")
            writer.Write(HttpUtility.JavaScriptStringEncode(Request("IPNO")))
            writer.Write("' });" & vbCrLf & "                    window.parent.$(""#CallingPageDiv"").html('');" & vbCrLf & "                    $.ajax({" & vbCrLf & "                        url: 'EducationalArticlesView.aspx?url=view'," & vbCrLf & "                        type: 'post'," & vbCrLf & "                        data: data," & vbCrLf & "                        success: function (response) {" & vbCrLf & "                            window.parent.$(""#CallingPageDiv"").html(response);" & vbCrLf & "                        }" & vbCrLf & "                    });" & vbCrLf & "                }       " & vbCrLf & "                " & vbCrLf & "            });            " & vbCrLf & "        });" & vbCrLf & "    </script>" & vbCrLf & vbCrLf)
        End Sub

        ''' <summary>
        ''' Checks a return URL and returns it unchanged if it is relative or an http/https URL on
        ''' the current host, otherwise an empty string.
        ''' </summary>
        Private Function LocalReturnUrl(ByVal value As String) As String
            ' Null and empty values pass straight through.
            If String.IsNullOrEmpty(value) Then Return value
            Dim sb As New System.Text.StringBuilder()
            For Each c As Char In value
                ' Control characters such as tabs or newlines are dropped for the check so they
                ' cannot split a scheme or a leading double slash.
                If Not Char.IsControl(c) Then sb.Append(c)
            Next
            ' Backslashes become slashes, so a value starting with two backslashes is checked as
            ' starting with //.
            Dim candidate As String = sb.ToString().Trim().Replace("\"c, "/"c)
            ' A leading // names another host without a scheme, so it is always rejected.
            If candidate.StartsWith("//") Then Return String.Empty
            Dim cut As Integer = candidate.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
            Dim lead As String = If(cut < 0, candidate, candidate.Substring(0, cut))
            If lead.Contains(":") Then
                Dim target As System.Uri = Nothing
                ' An absolute value survives only as http or https whose host equals the current
                ' request's host, compared case-insensitively; any other host yields an empty
                ' string.
                If System.Uri.TryCreate(candidate, System.UriKind.Absolute, target) AndAlso _
                   (target.Scheme = System.Uri.UriSchemeHttp OrElse target.Scheme = System.Uri.UriSchemeHttps) AndAlso _
                   String.Equals(target.Host, Request.Url.Host, System.StringComparison.OrdinalIgnoreCase) Then
                    ' The original value is returned, not the cleaned candidate.
                    Return value
                End If
                ' Any other scheme, such as mailto:, yields an empty string.
                Return String.Empty
            End If
            Return value
        End Function

        Private Function BuildSpTitle() As HtmlGenericControl
            Dim span As New HtmlGenericControl("span")
            ' Kept in the spTitle field before returning so other members of the class reach this
            ' same span.
            spTitle = span
            span.ID = "spTitle"
            Return span
        End Function

        Private Function BuildHdnCurrency() As HtmlInputHidden
            Dim hidden As New HtmlInputHidden()
            ' Kept in the hdncurrency field so other members of the class reach this same input.
            hdncurrency = hidden
            hidden.Attributes("type") = "hidden"
            hidden.ID = "hdncurrency"
            Return hidden
        End Function

        Private Function BuildPrintAreaDiv() As HtmlGenericControl
            Dim div As New HtmlGenericControl("div")
            ' Kept in the PrintAreaDiv field; its only child is a whitespace literal.
            PrintAreaDiv = div
            div.ID = "PrintAreaDiv"
            div.Attributes("style") = "display: block"
            Dim parser As IParserAccessor = div
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            Return div
        End Function

        Private Function BuildFrmPrintPreview() As HtmlForm
            Dim form As New HtmlForm()
            ' Kept in the frmPrintPreview field so other members of the class reach this same
            ' form.
            frmPrintPreview = form
            form.ID = "frmPrintPreview"
            Dim parser As IParserAccessor = form
            ' Literals and controls are added in render order, so the static markup between
            ' children appears exactly as sequenced here.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div class=""TitleDisplay"">" & vbCrLf & "        "))
            parser.AddParsedSubObject(BuildSpTitle())
            parser.AddParsedSubObject(New LiteralControl("</div>" & vbCrLf & "        "))
            parser.AddParsedSubObject(BuildHdnCurrency())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <center>" & vbCrLf & "    "))
            parser.AddParsedSubObject(BuildPrintAreaDiv())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    </div>" & vbCrLf & "    "))
            Return form
        End Function

        Private Sub BuildControlTree(ByVal ctrl As common_printpreview_aspx)
            ' Runs before any control is created, so whatever culture it sets is in place while
            ' the tree is built.
            InitializeCulture()
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            parser.AddParsedSubObject(BuildHead())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            parser.AddParsedSubObject(BuildFrmPrintPreview())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        Protected Overrides Sub FrameworkInitialize()
            ' Base initialization runs first, then the tree is built.
            MyBase.FrameworkInitialize()
            BuildControlTree(Me)
            ' ValidateInput only marks the request collections; they are checked when next read,
            ' so the Request lookups in RenderHead are validated and input that fails validation
            ' raises an exception there.
            Request.ValidateInput()
        End Sub

        Public Overrides Function GetTypeHashCode() As Integer
            Return 442659241
        End Function

        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            ' Adds nothing; request processing is the base page's.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
