' Builds the server-side control tree for a page that shows one message: an HTML head with icon,
' stylesheet, title and a literal slot, then a form with a logo, a header icon, a message label
' and a second icon-and-label pair. The constructor loads a shared string resource and a file
' dependency list once. FrameworkInitialize then points the page at that resource, assembles the
' tree through the builder functions and turns on request validation. Static markup comes either
' from inline LiteralControl strings or from slices of the string resource, and each named control
' is also stored in a field of the same name for page code to use.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP
Public Class default_aspx
    Inherits selfdestruct_default

    ''' <summary>
    ''' The first constructed instance sets this, and later instances skip loading and reuse the
    ''' shared fields below.
    ''' </summary>
    Private Shared __initialized As Boolean
    ''' <summary>
    ''' Holds static markup. Resource-based literal controls read slices of it by offset and length.
    ''' </summary>
    Private Shared __stringResource As Object
    ''' <summary>
    ''' Wrapped list of the markup and code file paths, attached to every page instance in
    ''' FrameworkInitialize.
    ''' </summary>
    Private Shared __fileDependencies As Object

    <DebuggerNonUserCode()>
    Public Sub New()
        ' Each instance sets its own path, outside the one-time block.
        Me.AppRelativeVirtualPath = "~/default.aspx"
        If Not __initialized Then
            __stringResource = Me.ReadStringResource()
            Dim dependencies(1) As String
            dependencies(0) = "~/default.aspx"
            dependencies(1) = "~/default.aspx.vb"
            __fileDependencies = GetWrappedFileDependencies(dependencies)
            __initialized = True
        End If
    End Sub

    Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
        Get
            ' False turns off automatic wiring of handlers by method name, such as Page_Load, so
            ' event handlers must be attached explicitly.
            Return False
        End Get
    End Property

    <DebuggerNonUserCode()>
    Private Function __BuildControl__control2() As HtmlLink
        Dim ctrl As New HtmlLink()
        ' HtmlLink has no typed properties for rel and type, so they go through IAttributeAccessor
        ' and render as plain attributes.
        CType(ctrl, IAttributeAccessor).SetAttribute("rel", "shortcut icon")
        CType(ctrl, IAttributeAccessor).SetAttribute("type", "image/x-icon")
        ctrl.Href = "/images/favicon.ico"
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControl__control3() As HtmlLink
        Dim ctrl As New HtmlLink()
        ' The ~ prefix is resolved to an application-relative URL when rendered, unlike the
        ' root-relative icon path above.
        ctrl.Href = "~/App_Themes/stylesheet-8000.css"
        CType(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControl__control4() As HtmlTitle
        Dim ctrl As New HtmlTitle()
        Dim parser As IParserAccessor = ctrl
        parser.AddParsedSubObject(New LiteralControl("Passwordstate Self Destruct Message"))
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControllitHead() As Literal
        Dim ctrl As New Literal()
        ' The control is stored in litHead before returning, so page code can put extra head
        ' markup here at run time.
        litHead = ctrl
        ctrl.ID = "litHead"
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControlHead1() As HtmlHead
        Dim ctrl As New HtmlHead("head")
        Head1 = ctrl
        ctrl.ID = "Head1"
        Dim parser As IParserAccessor = ctrl
        parser.AddParsedSubObject(__BuildControl__control2())
        parser.AddParsedSubObject(__BuildControl__control3())
        parser.AddParsedSubObject(__BuildControl__control4())
        parser.AddParsedSubObject(__BuildControllitHead())
        ' Takes offset 0 and length 660 of the string resource as the rest of the head's static
        ' markup. The third argument marks the slice as ASCII-only.
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(0, 660, True))
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControlPasswordstateLogo() As HtmlImage
        Dim ctrl As New HtmlImage()
        PasswordstateLogo = ctrl
        ctrl.ID = "PasswordstateLogo"
        ctrl.Src = "~/images/logos/passwordstate_logo.png"
        ctrl.Alt = "Passwordstate Home Page"
        CType(ctrl, IAttributeAccessor).SetAttribute("style", "float: left; border-style: none; padding-right: 10px;")
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControlImage2() As Image
        Dim ctrl As New Image()
        Image2 = ctrl
        ' The skin is applied before ID and ImageUrl so the explicit values set next take
        ' precedence over the theme's.
        ctrl.ApplyStyleSheetSkin(Me)
        ctrl.ID = "Image2"
        ctrl.ImageUrl = "~/images/black-self-destruct-16.png"
        ctrl.ImageAlign = ImageAlign.Baseline
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControlSelfDestrucMessage() As Label
        Dim ctrl As New Label()
        SelfDestrucMessage = ctrl
        ctrl.ApplyStyleSheetSkin(Me)
        ctrl.ID = "SelfDestrucMessage"
        ctrl.Text = ""
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControlNoViewImage() As Image
        Dim ctrl As New Image()
        NoViewImage = ctrl
        ctrl.ApplyStyleSheetSkin(Me)
        ctrl.ID = "NoViewImage"
        ctrl.ImageUrl = "~/images/red-info-16.png"
        ctrl.ImageAlign = ImageAlign.AbsBottom
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControlNoViewsLabel() As Label
        Dim ctrl As New Label()
        NoViewsLabel = ctrl
        ctrl.ApplyStyleSheetSkin(Me)
        ctrl.ID = "NoViewsLabel"
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function __BuildControlform1() As HtmlForm
        Dim ctrl As New HtmlForm()
        form1 = ctrl
        ctrl.ID = "form1"
        Dim parser As IParserAccessor = ctrl
        ' The three resource slices are contiguous: 0 + 660 = 660 starts this one, 660 + 395 =
        ' 1055 starts the next, and that one ends at 1055 + 553 = 1608.
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(660, 395, True))
        parser.AddParsedSubObject(__BuildControlPasswordstateLogo())
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(1055, 553, True))
        parser.AddParsedSubObject(__BuildControlImage2())
        ' Children are added in document order, so reordering these calls moves the markup they
        ' render.
        parser.AddParsedSubObject(New LiteralControl("&nbsp;Self Destruct Message</div>                        " & vbCrLf & "                        <div class=""line"" style=""width: 100%; margin-top: -5px; padding-bottom: 0px;""></div> " & vbCrLf & "                        "))
        parser.AddParsedSubObject(__BuildControlSelfDestrucMessage())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "             " & vbCrLf & "                        <br /><br />" & vbCrLf & "                        "))
        parser.AddParsedSubObject(__BuildControlNoViewImage())
        parser.AddParsedSubObject(New LiteralControl("&nbsp;"))
        parser.AddParsedSubObject(__BuildControlNoViewsLabel())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                </div>" & vbCrLf & "            </div>" & vbCrLf & "        </div>" & vbCrLf & "    </div>" & vbCrLf & "    "))
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Sub __BuildControlTree(ByVal __ctrl As default_aspx)
        ' Culture is set before any child control is built.
        InitializeCulture()
        Dim parser As IParserAccessor = __ctrl
        ' Outer page markup. The head and the form are inserted between these literal pieces.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
        parser.AddParsedSubObject(__BuildControlHead1())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
        parser.AddParsedSubObject(__BuildControlform1())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        ' This must run before __BuildControlTree, because the resource-based literal controls it
        ' creates read through this pointer.
        Me.SetStringResourcePointer(__stringResource, 0)
        __BuildControlTree(Me)
        AddWrappedFileDependencies(__fileDependencies)
        ' Turns on request validation, so later reads of form, query string or cookie values throw
        ' when the input looks like markup or script.
        Request.ValidateInput()
    End Sub

    <DebuggerNonUserCode()>
    Public Overrides Function GetTypeHashCode() As Integer
        ' Returns a fixed value for every instance. The framework uses it to identify this page
        ' type.
        Return 1629362905
    End Function

    <DebuggerNonUserCode()>
    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        ' Adds nothing. All request handling is the base page's.
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace
