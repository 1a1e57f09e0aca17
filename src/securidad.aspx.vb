' Builds, in code, the whole control tree of a login page that asks for a directory username, a
' password and a token passcode, plus a hidden-by-default PIN step. FrameworkInitialize calls
' BuildControlTree, which appends literal markup and controls in document order: the head from
' BuildHead1, the body tag, then the form from BuildForm1. Each BuildX function creates one
' control, stores it in the page member of the same name, sets its properties and children, and
' returns it for its parent to add. Because children are appended in call order, the order of
' AddParsedSubObject calls is exactly the order of the rendered HTML. An AJAX manager maps each
' trigger control ID to the control IDs re-rendered when that trigger posts back asynchronously.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP

    ''' <summary>
    ''' Page class for ~/logins/securidad.aspx, deriving from logins_securidad; it fills that
    ''' class's control members (Head1, form1, UserID and the rest) while building the tree.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class logins_securidad_aspx
        Inherits Global.logins_securidad

        ''' <summary>
        ''' Sets the app-relative path this page answers for and the request's script timeout, which
        ''' the Server object counts in seconds.
        ''' </summary>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/logins/securidad.aspx"
            Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False turns off automatic binding of handlers by method name such as
        ''' Page_Load, so page events reach handlers only if they are attached explicitly.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The base call runs first, then the tree is built so every control exists before Init and
        ''' later lifecycle events; the validation mode is set after building, and child controls
        ''' left at their default mode inherit it from the page.
        ''' </summary>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            BuildControlTree(Me)
            Me.ValidateRequestMode = System.Web.UI.ValidateRequestMode.Disabled
        End Sub

        ''' <summary>
        ''' Fixed value the page framework uses to tell this page type apart, including when it
        ''' checks posted view state; changing it makes view state from pages rendered with the old
        ''' value fail that check.
        ''' </summary>
        Public Overrides Function GetTypeHashCode() As Integer
            Return 1331055591
        End Function

        ''' <summary>
        ''' Forwards straight to the base lifecycle with nothing added.
        ''' </summary>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
        End Sub

        ''' <summary>
        ''' Builds the page's top level: a leading doctype and html literal, the head, the body
        ''' opening tag, the form, then the closing tags, each added as a direct child of the page.
        ''' </summary>
        Private Sub BuildControlTree(ByVal target As logins_securidad_aspx)
            ' Set before any control is added, so view state is encrypted whether or not any child
            ' control asks for it.
            target.ViewStateEncryptionMode = System.Web.UI.ViewStateEncryptionMode.Always
            ' Runs before any control is created, so culture settings are already in place for the
            ' builders below.
            InitializeCulture()
            ' Children added through IParserAccessor land in the Controls collection in call
            ' order, which is also their render order.
            Dim parser As IParserAccessor = target
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf &
                "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            parser.AddParsedSubObject(BuildHead1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body class=""LoginBaseColor"">" & vbCrLf))
            parser.AddParsedSubObject(BuildForm1())
            ' Closes the body and html tags opened in the literals above; the form sits between
            ' them.
            parser.AddParsedSubObject(New LiteralControl(Space(12) & vbCrLf & "</body>" & vbCrLf & "</html>"))
        End Sub

        ' Head

        Private Function BuildHead1() As HtmlHead
            ' Stored in Head1 before children are added; the head's content order is favicon,
            ' stylesheet, two scripts, title, litHead, inline CSS, then the script block.
            Dim ctrl As New HtmlHead("head")
            Head1 = ctrl
            ctrl.ID = "Head1"
            Dim parser As IParserAccessor = ctrl
            ' These links use ~/ paths, which HtmlLink resolves against the application root when
            ' it renders.
            parser.AddParsedSubObject(BuildFaviconLink())
            parser.AddParsedSubObject(BuildStylesheetLink())
            ' Unlike the ~/ links above, these src paths start at / and are emitted as written, so
            ' they point at the site root, not the application root.
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf &
                "<script type=""text/javascript"" src=""/App_JScript/jquery-1.12.4.min.js""></script>" & vbCrLf &
                "<script type=""text/javascript"" src=""/App_JScript/cs_library-8692.min.js""></script>" & vbCrLf &
                Space(4)))
            ' An empty HtmlTitle still renders a title element, which the page's Title property
            ' can fill.
            parser.AddParsedSubObject(New HtmlTitle())
            ' litHead has no text here; whatever Text it is given renders inside the head, after
            ' the title and before the inline styles.
            parser.AddParsedSubObject(BuildLitHead())
            ' The #centered rule places the dialog's top-left corner at the viewport's centre and
            ' pulls it back with negative margins: 250px left for a 530px-wide box and 200px up,
            ' which puts it roughly in the middle.
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf &
                "<style type=""text/css"">" & vbCrLf &
                "    html, body, form" & vbCrLf &
                "    {" & vbCrLf &
                "        height: 100%;" & vbCrLf &
                "        margin: 0;" & vbCrLf &
                "        padding: 0;" & vbCrLf &
                "        overflow: hidden;" & vbCrLf &
                "    }" & vbCrLf &
                "    " & vbCrLf &
                "    #centered" & vbCrLf &
                "    {" & vbCrLf &
                "        width: 530px;" & vbCrLf &
                "        position: absolute;" & vbCrLf &
                "        top: 50%;" & vbCrLf &
                "        left: 50%;" & vbCrLf &
                "        background-color: #cdcdcd;" & vbCrLf &
                "        padding: 1px;" & vbCrLf &
                "        margin: -200px auto auto -250px; /* text-align: center; */" & vbCrLf &
                "    }" & vbCrLf &
                vbCrLf &
                "    .titleHeader {" & vbCrLf &
                "        text-align: right; " & vbCrLf &
                "        vertical-align: top; " & vbCrLf &
                "        width: 500px; /* needs to be 30px less than the #centered width above so it displays right aligned, cross browser*/" & vbCrLf &
                "    }" & vbCrLf &
                vbCrLf &
                "    .RadSearchDisabled {" & vbCrLf &
                "        background-color: rgb(235, 235, 228) !important;" & vbCrLf &
                "    }" & vbCrLf &
                vbCrLf &
                "</style>" & vbCrLf))
            ' The code block is rendered last in the head, after the stylesheet and the two script
            ' tags.
            parser.AddParsedSubObject(BuildRadCodeBlock1())
            Return ctrl
        End Function

        ''' <summary>
        ''' Favicon link; rel and type go in as raw attributes because HtmlLink has no typed
        ''' properties for them.
        ''' </summary>
        Private Function BuildFaviconLink() As HtmlLink
            Dim ctrl As New HtmlLink()
            CType(ctrl, IAttributeAccessor).SetAttribute("rel", "shortcut icon")
            CType(ctrl, IAttributeAccessor).SetAttribute("type", "image/x-icon")
            ctrl.Href = "~/images/favicon.ico"
            Return ctrl
        End Function

        Private Function BuildStylesheetLink() As HtmlLink
            Dim ctrl As New HtmlLink()
            ctrl.Href = "~/App_Themes/stylesheet-8000.css"
            CType(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
            Return ctrl
        End Function

        ''' <summary>
        ''' Empty Literal stored in litHead so its Text can be set at run time.
        ''' </summary>
        Private Function BuildLitHead() As Literal
            Dim ctrl As New Literal()
            litHead = ctrl
            ctrl.ID = "litHead"
            Return ctrl
        End Function

        ''' <summary>
        ''' The code block has no child controls; its output comes from RenderRadCodeBlock1 through
        ''' a render delegate, so the session values it writes are read at render time, not when the
        ''' tree is built.
        ''' </summary>
        Private Function BuildRadCodeBlock1() As Telerik.Web.UI.RadCodeBlock
            Dim ctrl As New Telerik.Web.UI.RadCodeBlock()
            RadCodeBlock1 = ctrl
            ctrl.ID = "RadCodeBlock1"
            ctrl.SetRenderMethodDelegate(AddressOf RenderRadCodeBlock1)
            Return ctrl
        End Function

        ''' <summary>
        ''' Writes a script block declaring two JavaScript string variables between single quotes.
        ''' AuthUserID takes its value from the session key AutoPopManualUserID, not from a key of
        ''' its own name. If a key is absent, Session returns Nothing, the writer writes nothing,
        ''' and the variable becomes an empty string in the browser.
        ''' </summary>
        Private Sub RenderRadCodeBlock1(ByVal writer As HtmlTextWriter, ByVal parameterContainer As Control)
            writer.Write(
                vbCrLf &
                "    <script type=""text/javascript"">" & vbCrLf &
                "        var AuthUserID = '")
            writer.Write(Session("AutoPopManualUserID"))
            writer.Write("';" & vbCrLf & "        var AuthDisableADUserID = '")
            writer.Write(Session("AuthDisableADUserID"))
            ' The CDATA section that follows is empty; only the two variable declarations carry
            ' data.
            writer.Write(
                "';" & vbCrLf &
                vbCrLf &
                "    //<![CDATA[" & vbCrLf &
                vbCrLf &
                "        " & vbCrLf &
                "    //]]>" & vbCrLf &
                "    </script>" & vbCrLf &
                "    ")
        End Sub

        ' Form

        Private Function BuildForm1() As HtmlForm
            ' form1 is the page's only form and holds every input, button and hidden box, so all
            ' their values post back together.
            Dim ctrl As New HtmlForm()
            form1 = ctrl
            ctrl.ID = "form1"
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf))
            ' The script manager comes first inside the form, ahead of the timer and the AJAX
            ' manager that rely on it.
            parser.AddParsedSubObject(BuildRadScriptManager1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & Space(4)))
            parser.AddParsedSubObject(BuildTimer1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & Space(8)))
            parser.AddParsedSubObject(BuildRadAjaxManager1())
            ' Opens the centred div and the nested tables of the title bar; the title text itself
            ' is a label so it can be set at run time.
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf &
                Space(4) & "<div id=""centered"">" & vbCrLf &
                Space(8) & "<table cellspacing=""0"" cellpadding=""0"" style=""width: 100%; background-color: white; border-style: none;"">" & vbCrLf &
                Space(12) & "<tr>" & vbCrLf &
                Space(16) & "<td style=""vertical-align: top;"">" & vbCrLf &
                Space(20) & "<table cellspacing=""0"" cellpadding=""0"" style=""width: 100%;"">" & vbCrLf &
                Space(24) & "<tr>" & vbCrLf &
                Space(28) & "<td class=""LoginDialogTitleBaseColor"" style=""vertical-align: top; height: 30px; color: white; font-size: 14px; padding-top: 4px; padding-left: 8px;"">" & vbCrLf &
                Space(32)))
            ' Empty label inside the coloured title bar cell.
            parser.AddParsedSubObject(BuildDialogTitleLabel())
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf &
                Space(28) & "</td>" & vbCrLf &
                Space(24) & "</tr>" & vbCrLf &
                Space(21) & "</table>" & vbCrLf &
                Space(20) & "<div style=""float: left; padding: 10px 15px 10px 15px;"">" & vbCrLf &
                Space(25) & "<table cellspacing=""0"" cellpadding=""0"" style=""width: 100%;"">" & vbCrLf &
                Space(28) & "<tr>" & vbCrLf &
                Space(32) & "<td class=""titleHeader"">" & vbCrLf &
                Space(36) & "<div style=""float: right;"" class=""title2"">" & vbCrLf &
                Space(36)))
            ' The logo image is followed by a line break and the fixed heading text in the same
            ' right-floated div.
            parser.AddParsedSubObject(BuildLogo())
            parser.AddParsedSubObject(New LiteralControl(
                "<br />" & vbCrLf &
                Space(36) & "SecurID Authentication</div>" & vbCrLf &
                Space(32) & "</td>" & vbCrLf &
                Space(28) & "</tr>" & vbCrLf &
                Space(29) & "<tr>" & vbCrLf &
                Space(32) & "<td valign=""top"" style=""height: 15px;"">" & vbCrLf &
                Space(36) & "<div class=""titleUnderline"" style=""width: 100%; margin-top: 20px;"">&nbsp;Login</div>" & vbCrLf &
                Space(40) & "Please enter your Active Directory and SecurID credentials below." & vbCrLf &
                Space(36) & "<br />" & vbCrLf &
                Space(40) & "<br />" & vbCrLf &
                Space(40) & "<table cellpadding=""0"" cellspacing=""0"">" & vbCrLf &
                Space(44) & "<tr>" & vbCrLf &
                Space(48) & "<td style=""vertical-align: top; width: 85px; height: 28px;""><strong>Username</strong>&nbsp;:&nbsp;</td>" & vbCrLf &
                Space(48) & "<td style=""vertical-align: top; height: 26px;"">" & vbCrLf &
                Space(52)))
            ' Both username containers go into the same cell; as built here neither div is hidden,
            ' so both the search box and the plain text box render one after the other.
            parser.AddParsedSubObject(BuildShowDomains())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & Space(52)))
            parser.AddParsedSubObject(BuildHideDomains())
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf &
                Space(48) & "</td>" & vbCrLf &
                Space(44) & "</tr>" & vbCrLf &
                vbCrLf &
                Space(44) & "<tr>" & vbCrLf &
                Space(48) & "<td style=""vertical-align: top; width: 85px; height: 26px;""><strong>Password</strong>&nbsp;:&nbsp;</td>" & vbCrLf &
                Space(48) & "<td style=""vertical-align: top; height: 26px;"">"))
            ' The password box sits alone in its row's second cell.
            parser.AddParsedSubObject(BuildPassword())
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf &
                Space(48) & "</td>" & vbCrLf &
                Space(44) & "</tr>" & vbCrLf &
                Space(40) & "</table>" & vbCrLf &
                Space(32) & "</td>" & vbCrLf &
                Space(28) & "</tr>" & vbCrLf &
                Space(28) & "<tr>" & vbCrLf &
                Space(32) & "<td>" & vbCrLf &
                Space(36) & "<table cellpadding=""0"" cellspacing=""0"" style=""width: 100%;"">" & vbCrLf &
                Space(36) & "<tr>" & vbCrLf &
                Space(40) & "<td style=""width: 85px; height: 26px;""><strong>Passcode</strong>&nbsp;:&nbsp;</td>" & vbCrLf &
                Space(40) & "<td>" & vbCrLf &
                Space(44)))
            ' Passcode box and LogonButton share a cell; both float left, and the &nbsp; literal
            ' separates them.
            parser.AddParsedSubObject(BuildPasscode())
            parser.AddParsedSubObject(New LiteralControl("&nbsp;" & vbCrLf & Space(44)))
            parser.AddParsedSubObject(BuildLogonButton())
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf &
                Space(40) & "</td>" & vbCrLf &
                Space(36) & "</tr>" & vbCrLf &
                Space(36) & "</table>" & vbCrLf &
                Space(32) & "</td>" & vbCrLf &
                Space(28) & "</tr>" & vbCrLf &
                Space(28) & "<tr>" & vbCrLf &
                Space(32) & "<td valign=""top"" style=""text-align: center;"">" & vbCrLf &
                Space(36) & "<br />" & vbCrLf &
                Space(36)))
            ' The status label and the PIN table are centred together in the last row of the inner
            ' table.
            parser.AddParsedSubObject(BuildStatusLabel())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & Space(36)))
            parser.AddParsedSubObject(BuildPinTable())
            parser.AddParsedSubObject(New LiteralControl(
                Space(36) & vbCrLf &
                Space(36) & vbCrLf &
                Space(36) & "<br />" & vbCrLf &
                Space(32) & "</td>" & vbCrLf &
                Space(28) & "</tr>" & vbCrLf &
                Space(24) & "</table>" & vbCrLf &
                Space(20) & "</div>" & vbCrLf &
                Space(16) & "</td>" & vbCrLf &
                Space(12) & "</tr>" & vbCrLf &
                Space(8) & "</table>" & vbCrLf &
                Space(9)))
            ' LogonButton2 is placed after the centred div's tables, outside the visible dialog
            ' layout.
            parser.AddParsedSubObject(BuildLogonButton2())
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf &
                Space(4) & "</div>" & vbCrLf &
                Space(4) & "<!-- Beginning Hidden Fields -->" & vbCrLf &
                Space(4)))
            ' The two hidden text boxes are the last controls in the form.
            parser.AddParsedSubObject(BuildMyHandle())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & Space(4)))
            parser.AddParsedSubObject(BuildProcessNextSD())
            parser.AddParsedSubObject(New LiteralControl(
                vbCrLf &
                Space(4) & "<!-- Beginning Hidden Fields -->" & vbCrLf))
            Return ctrl
        End Function

        ''' <summary>
        ''' AsyncPostBackTimeout is in seconds, so 3600 lets a partial postback run for up to one
        ''' hour before the client stops waiting.
        ''' </summary>
        Private Function BuildRadScriptManager1() As Telerik.Web.UI.RadScriptManager
            Dim ctrl As New Telerik.Web.UI.RadScriptManager()
            RadScriptManager1 = ctrl
            ctrl.ID = "RadScriptManager1"
            ctrl.AsyncPostBackTimeout = 3600
            Return ctrl
        End Function

        ''' <summary>
        ''' Interval is in milliseconds, so once Enabled is set to True the timer posts back every
        ''' second; it starts disabled and ticks not at all until then.
        ''' </summary>
        Private Function BuildTimer1() As System.Web.UI.Timer
            Dim ctrl As New System.Web.UI.Timer()
            Timer1 = ctrl
            ctrl.ID = "Timer1"
            ctrl.Interval = 1000
            ctrl.Enabled = False
            Return ctrl
        End Function

        ''' <summary>
        ''' Each AddAjaxSetting call links a trigger ID to the IDs re-rendered when it posts back
        ''' asynchronously; the IDs are matched by string, so renaming a control means updating
        ''' every list here.
        ''' </summary>
        Private Function BuildRadAjaxManager1() As Telerik.Web.UI.RadAjaxManager
            Dim ctrl As New Telerik.Web.UI.RadAjaxManager()
            RadAjaxManager1 = ctrl
            ' The theme skin is applied before the ID and other properties are set, so the
            ' explicit settings that follow win over the skin; the other builders use the same
            ' order.
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "RadAjaxManager1"
            ' Passed as the string 3600 through the attribute accessor, the same number the script
            ' manager gets through its typed property.
            CType(ctrl, IAttributeAccessor).SetAttribute("AsyncPostBackTimeout", "3600")
            ' Timer ticks re-render the status label and every PIN control but not myHandle or
            ' processNextSD, so those two keep their client-side values between ticks.
            AddAjaxSetting(ctrl.AjaxSettings, "Timer1",
                           "StatusLabel", "UserGeneratedPin", "SubmitButton", "SystemGeneratedPinLabel",
                           "GenNewPinButton", "AcceptButton")
            ' The two logon buttons update the same set: the status label, both hidden boxes and
            ' every PIN control.
            AddAjaxSetting(ctrl.AjaxSettings, "LogonButton",
                           "StatusLabel", "myHandle", "processNextSD", "UserGeneratedPin", "SubmitButton",
                           "SystemGeneratedPinLabel", "GenNewPinButton", "AcceptButton")
            AddAjaxSetting(ctrl.AjaxSettings, "LogonButton2",
                           "StatusLabel", "myHandle", "processNextSD", "UserGeneratedPin", "SubmitButton",
                           "SystemGeneratedPinLabel", "GenNewPinButton", "AcceptButton")
            ' The three PIN buttons also re-render Passcode, which the logon buttons do not, and
            ' each lists itself, so a PIN action can change its own visibility.
            AddAjaxSetting(ctrl.AjaxSettings, "SubmitButton",
                           "Passcode", "StatusLabel", "myHandle", "processNextSD", "UserGeneratedPin",
                           "SubmitButton", "SystemGeneratedPinLabel", "GenNewPinButton", "AcceptButton")
            AddAjaxSetting(ctrl.AjaxSettings, "AcceptButton",
                           "Passcode", "StatusLabel", "myHandle", "processNextSD", "UserGeneratedPin",
                           "SubmitButton", "SystemGeneratedPinLabel", "GenNewPinButton", "AcceptButton")
            AddAjaxSetting(ctrl.AjaxSettings, "GenNewPinButton",
                           "Passcode", "StatusLabel", "myHandle", "processNextSD", "UserGeneratedPin",
                           "SubmitButton", "SystemGeneratedPinLabel", "GenNewPinButton", "AcceptButton")
            Return ctrl
        End Function

        ''' <summary>
        ''' Builds one AjaxSetting for the trigger ID and adds one AjaxUpdatedControl per ID, in the
        ''' order given, then adds the setting to the collection; a repeated ID becomes a second
        ''' entry, and an empty list adds a setting that updates nothing.
        ''' </summary>
        Private Shared Sub AddAjaxSetting(ByVal settings As Telerik.Web.UI.AjaxSettingsCollection,
                                          ByVal ajaxControlID As String,
                                          ByVal ParamArray updatedControlIDs As String())
            Dim setting As New Telerik.Web.UI.AjaxSetting()
            setting.AjaxControlID = ajaxControlID
            For Each updatedID As String In updatedControlIDs
                Dim updated As New Telerik.Web.UI.AjaxUpdatedControl()
                updated.ControlID = updatedID
                setting.UpdatedControls.Add(updated)
            Next
            settings.Add(setting)
        End Sub

        ''' <summary>
        ''' Empty label stored in DialogTitleLabel; the title bar shows only what its Text is later
        ''' set to.
        ''' </summary>
        Private Function BuildDialogTitleLabel() As Label
            Dim ctrl As New Label()
            DialogTitleLabel = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "DialogTitleLabel"
            Return ctrl
        End Function

        ''' <summary>
        ''' Src starts with /, so it is used as written rather than resolved against the application
        ''' path; Border 0 drops the image border.
        ''' </summary>
        Private Function BuildLogo() As HtmlImage
            Dim ctrl As New HtmlImage()
            Logo = ctrl
            ctrl.ID = "Logo"
            ctrl.Src = "/images/logos/dialog_logo.png"
            ctrl.Alt = ""
            ctrl.Border = 0
            Return ctrl
        End Function

        ''' <summary>
        ''' Div wrapping the search-box username input, stored in ShowDomains so its visibility or
        ''' style can be changed as a unit.
        ''' </summary>
        Private Function BuildShowDomains() As HtmlGenericControl
            Dim ctrl As New HtmlGenericControl("div")
            ShowDomains = ctrl
            ctrl.ID = "ShowDomains"
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & Space(56)))
            parser.AddParsedSubObject(BuildUserID())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & Space(52)))
            Return ctrl
        End Function

        ''' <summary>
        ''' Search button, default item, loading icon and autocomplete are all off, so the box
        ''' behaves as a plain input; its width and dropdown height are both 334px.
        ''' </summary>
        Private Function BuildUserID() As Telerik.Web.UI.RadSearchBox
            Dim ctrl As New Telerik.Web.UI.RadSearchBox()
            UserID = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "UserID"
            ctrl.Skin = "Metro"
            ctrl.Width = New Unit(334.0, UnitType.Pixel)
            ctrl.DropDownSettings.Height = New Unit(334.0, UnitType.Pixel)
            ctrl.ShowSearchButton = False
            ctrl.SearchContext.ShowDefaultItem = False
            ctrl.ShowLoadingIcon = False
            ctrl.EnableAutoComplete = False
            ' Enter calls the client function clickLogonButton and returns false, which stops the
            ' browser's default Enter handling.
            CType(ctrl, IAttributeAccessor).SetAttribute("onkeydown", "if (event.keyCode == 13) { clickLogonButton(); return false; }")
            Return ctrl
        End Function

        ''' <summary>
        ''' Div wrapping the plain-text username input, stored in HideDomains, built the same way as
        ''' ShowDomains.
        ''' </summary>
        Private Function BuildHideDomains() As HtmlGenericControl
            Dim ctrl As New HtmlGenericControl("div")
            HideDomains = ctrl
            ctrl.ID = "HideDomains"
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & Space(56)))
            parser.AddParsedSubObject(BuildUserID2())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & Space(52)))
            Return ctrl
        End Function

        ''' <summary>
        ''' Plain username box, 330px wide (4px narrower than the search box), with the same Enter
        ''' handler.
        ''' </summary>
        Private Function BuildUserID2() As TextBox
            Dim ctrl As New TextBox()
            UserID2 = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "UserID2"
            ctrl.Width = New Unit(330.0, UnitType.Pixel)
            ctrl.TextMode = TextBoxMode.SingleLine
            CType(ctrl, IAttributeAccessor).SetAttribute("onkeydown", "if (event.keyCode == 13) { clickLogonButton(); return false; }")
            Return ctrl
        End Function

        ''' <summary>
        ''' AutoCompleteType.Disabled and the raw autocomplete=off attribute both ask the browser
        ''' not to store entries; unlike the username and passcode boxes it has no Enter handler, so
        ''' Enter here falls back to the browser's default form behaviour.
        ''' </summary>
        Private Function BuildPassword() As TextBox
            Dim ctrl As New TextBox()
            Password = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "Password"
            ctrl.Width = New Unit(330.0, UnitType.Pixel)
            ctrl.TextMode = TextBoxMode.Password
            ctrl.AutoCompleteType = AutoCompleteType.Disabled
            CType(ctrl, IAttributeAccessor).SetAttribute("autocomplete", "off")
            Return ctrl
        End Function

        ''' <summary>
        ''' Masked like the password box, with the same autocomplete settings; Enter calls
        ''' clickLogonButton, and float: left keeps LogonButton beside it.
        ''' </summary>
        Private Function BuildPasscode() As TextBox
            Dim ctrl As New TextBox()
            Passcode = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "Passcode"
            ctrl.Width = New Unit(330.0, UnitType.Pixel)
            ctrl.TextMode = TextBoxMode.Password
            ctrl.AutoCompleteType = AutoCompleteType.Disabled
            CType(ctrl, IAttributeAccessor).SetAttribute("autocomplete", "off")
            CType(ctrl, IAttributeAccessor).SetAttribute("onkeydown", "if (event.keyCode == 13) { clickLogonButton(); return false; }")
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "float: left;")
            Return ctrl
        End Function

        ''' <summary>
        ''' LinkButton renders as an anchor that posts back through script; the inline float puts it
        ''' 5px to the right of the passcode box.
        ''' </summary>
        Private Function BuildLogonButton() As LinkButton
            Dim ctrl As New LinkButton()
            LogonButton = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "LogonButton"
            ctrl.CssClass = "stLink2"
            ctrl.Text = "Logon"
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "float: left; margin-left: 5px;")
            Return ctrl
        End Function

        ''' <summary>
        ''' Text is set to an empty string first, but Label turns a literal child into its Text when
        ''' it has no other children, so Text becomes Status: Awaiting Login and that is what
        ''' renders until Text is assigned again.
        ''' </summary>
        Private Function BuildStatusLabel() As Label
            Dim ctrl As New Label()
            StatusLabel = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "StatusLabel"
            ctrl.Visible = True
            ctrl.Text = ""
            ctrl.Height = New Unit(15.0, UnitType.Pixel)
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl("Status: Awaiting Login"))
            Return ctrl
        End Function

        ' PIN table

        Private Function BuildPinTable() As HtmlTable
            ' Two rows: a user-entered PIN with Submit, and a system PIN label with New PIN and
            ' Accept PIN; all five controls start with Visible False, so the table renders only
            ' empty cells until some are made visible.
            Dim ctrl As New HtmlTable()
            PinTable = ctrl
            ctrl.ID = "PinTable"
            ctrl.Rows.Add(BuildUserPinRow())
            ctrl.Rows.Add(BuildSystemPinRow())
            Return ctrl
        End Function

        Private Function BuildUserPinRow() As HtmlTableRow
            Dim row As New HtmlTableRow()
            ' The 130px left padding offsets the 100px PIN box, which sits inside a 110px cell.
            row.Cells.Add(BuildCell("width: 110px; padding-left: 130px;", BuildUserGeneratedPin()))
            row.Cells.Add(BuildCell("width: 60px;", BuildSubmitButton()))
            Return row
        End Function

        Private Function BuildSystemPinRow() As HtmlTableRow
            Dim row As New HtmlTableRow()
            row.Cells.Add(BuildCell("padding-left: 70px;", BuildSystemGeneratedPinLabel()))
            row.Cells.Add(BuildCell("Width: 40px;", BuildGenNewPinButton()))
            row.Cells.Add(BuildCell("Width: 40px;", BuildAcceptButton()))
            Return row
        End Function

        ''' <summary>
        ''' Wraps one control in a td with the style string passed as given; CSS property names are
        ''' case-insensitive, so Width and width in the callers behave the same.
        ''' </summary>
        Private Shared Function BuildCell(ByVal style As String, ByVal content As Control) As HtmlTableCell
            Dim cell As New HtmlTableCell("td")
            CType(cell, IAttributeAccessor).SetAttribute("style", style)
            Dim parser As IParserAccessor = cell
            parser.AddParsedSubObject(content)
            Return cell
        End Function

        ''' <summary>
        ''' Hidden at first; Enter calls clickSubmitButton instead of clickLogonButton, so in the
        ''' PIN step Enter sends the PIN rather than the logon.
        ''' </summary>
        Private Function BuildUserGeneratedPin() As TextBox
            Dim ctrl As New TextBox()
            UserGeneratedPin = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "UserGeneratedPin"
            ctrl.Width = New Unit(100.0, UnitType.Pixel)
            ctrl.TextMode = TextBoxMode.SingleLine
            ctrl.Visible = False
            CType(ctrl, IAttributeAccessor).SetAttribute("onkeydown", "if (event.keyCode == 13) { clickSubmitButton(); return false; }")
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "margin-top: 5px;")
            Return ctrl
        End Function

        ''' <summary>
        ''' Hidden at first; it is both a trigger and a re-rendered target in the AJAX map, so a
        ''' partial postback can show or hide it.
        ''' </summary>
        Private Function BuildSubmitButton() As Telerik.Web.UI.RadButton
            Dim ctrl As New Telerik.Web.UI.RadButton()
            SubmitButton = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "SubmitButton"
            ctrl.Skin = "Metro"
            ctrl.Text = "Submit"
            ctrl.Visible = False
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "margin-top: 5px;")
            Return ctrl
        End Function

        ''' <summary>
        ''' As with StatusLabel, the literal child becomes the label's Text, so it reads PIN: until
        ''' Text is set to include the PIN; it starts hidden.
        ''' </summary>
        Private Function BuildSystemGeneratedPinLabel() As Label
            Dim ctrl As New Label()
            SystemGeneratedPinLabel = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "SystemGeneratedPinLabel"
            ctrl.Visible = False
            ctrl.ForeColor = System.Drawing.Color.Black
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "font-size: 1.2em;")
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl("PIN: "))
            Return ctrl
        End Function

        ''' <summary>
        ''' Hidden at first; the -30px left margin pulls it into the padding of the label cell
        ''' before it.
        ''' </summary>
        Private Function BuildGenNewPinButton() As Telerik.Web.UI.RadButton
            Dim ctrl As New Telerik.Web.UI.RadButton()
            GenNewPinButton = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "GenNewPinButton"
            ctrl.Skin = "Metro"
            ctrl.Text = "New PIN"
            ctrl.Visible = False
            ctrl.ToolTip = "Click to generate a new PIN"
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "margin-left: -30px;")
            Return ctrl
        End Function

        ''' <summary>
        ''' Hidden at first; like GenNewPinButton it re-renders Passcode, the status label and every
        ''' PIN control when clicked.
        ''' </summary>
        Private Function BuildAcceptButton() As Telerik.Web.UI.RadButton
            Dim ctrl As New Telerik.Web.UI.RadButton()
            AcceptButton = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "AcceptButton"
            ctrl.Skin = "Metro"
            ctrl.Text = "Accept PIN"
            ctrl.Visible = False
            ctrl.ToolTip = "Accept the currently displayed PIN"
            Return ctrl
        End Function

        ' Hidden fields

        Private Function BuildLogonButton2() As LinkButton
            ' display: none hides it visually, but unlike Visible False it still renders, so
            ' script can click it; it shares LogonButton's AJAX update list.
            Dim ctrl As New LinkButton()
            LogonButton2 = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "LogonButton2"
            ctrl.Text = "Logon"
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "display: none;")
            Return ctrl
        End Function

        ''' <summary>
        ''' Kept in the form with display: none so its value posts back with every request and can
        ''' be rewritten by the logon and PIN triggers.
        ''' </summary>
        Private Function BuildMyHandle() As TextBox
            Dim ctrl As New TextBox()
            myHandle = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "myHandle"
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "display: none;")
            Return ctrl
        End Function

        ''' <summary>
        ''' Starts with empty Text; like myHandle it is hidden by style only, so it round-trips and
        ''' is re-rendered by the logon and PIN triggers but not by the timer.
        ''' </summary>
        Private Function BuildProcessNextSD() As TextBox
            Dim ctrl As New TextBox()
            processNextSD = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "processNextSD"
            ctrl.Text = ""
            CType(ctrl, IAttributeAccessor).SetAttribute("style", "display: none;")
            Return ctrl
        End Function

    End Class

End Namespace
