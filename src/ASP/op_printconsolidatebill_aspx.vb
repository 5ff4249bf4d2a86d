' Builds the PrintConsolidateBill page's control tree at run time. The head holds four
' stylesheets, an icon link, an empty title and an inline script; the form holds a title span, two
' hidden fields, a hidden print button and two divs. The constructor fills the shared string
' resource and file dependency list the first time it runs. FrameworkInitialize then points the
' page at that resource, builds the tree and registers the dependencies. The build methods assign
' Head1, form1, spTitle, hfopcslno, btPrint, PrintAreaDiv, DivNoContent and hdncurrency on the
' base class, so the base class code can use them.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
    Public Class op_printconsolidatebill_aspx
        Inherits Global.OP_PrintConsolidateBill

        ''' <summary>
        ''' Shared guard, so the resource read and the dependency list are built only on the first
        ''' construction; later instances reuse the two shared fields below.
        ''' </summary>
        Private Shared __initialized As Boolean
        ''' <summary>
        ''' Holds the page's string resource, which FrameworkInitialize installs and which
        ''' __RenderHead1 and the form's resource literal read by offset and length.
        ''' </summary>
        Private Shared __stringResource As Object
        Private Shared __fileDependencies As Object

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New()
            MyBase.New()
            Me.AppRelativeVirtualPath = "~/OP/PrintConsolidateBill.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                ' An upper bound of 1 gives two slots: the markup file and its code file.
                Dim dependencies(1) As String
                dependencies(0) = "~/OP/PrintConsolidateBill.aspx"
                dependencies(1) = "~/OP/PrintConsolidateBill.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
        End Sub

        ''' <summary>
        ''' Returning False means handlers are not bound by name (for example Page_Load), so the
        ''' base class must attach its event handlers with Handles or AddHandler.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' This is the first of four stylesheet links built the same way (controls 2 to 5);
        ''' browsers match the rel value without regard to case, so the "Stylesheet" spelling in
        ''' control4 behaves the same.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As HtmlLink
            Dim __ctrl As New HtmlLink()
            __ctrl.Href = "../CSS/bluestyle.css"
            CType(__ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(__ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlLink
            Dim __ctrl As New HtmlLink()
            __ctrl.Href = "../CSS/StyleReport.css"
            CType(__ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(__ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlLink
            Dim __ctrl As New HtmlLink()
            __ctrl.Href = "../CSS/EMRPatientRecord.css"
            CType(__ctrl, IAttributeAccessor).SetAttribute("rel", "Stylesheet")
            CType(__ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As HtmlLink
            Dim __ctrl As New HtmlLink()
            __ctrl.Href = "../css/EMRStyle.css"
            CType(__ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(__ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As HtmlLink
            Dim __ctrl As New HtmlLink()
            ' The icon link gets only rel and href, with no type attribute.
            CType(__ctrl, IAttributeAccessor).SetAttribute("rel", "shortcut icon")
            __ctrl.Href = "../img/favicon.ico"
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As HtmlTitle
            ' The title is created empty; any text must come from the base class or from the
            ' script.
            Dim __ctrl As New HtmlTitle()
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlHead1() As HtmlHead
            Dim __ctrl As New HtmlHead("head")
            Me.Head1 = __ctrl
            __ctrl.ID = "Head1"
            Dim __ctrl1 As HtmlLink = Me.__BuildControl__control2()
            Dim __ctrl2 As HtmlLink
            Dim __ctrl3 As HtmlLink
            Dim __ctrl4 As HtmlLink
            Dim __ctrl5 As HtmlLink
            Dim __ctrl6 As HtmlTitle
            ' Children are added in a fixed order, and __RenderHead1 reads them by index: 0 to 3
            ' are the stylesheets, 4 is the icon and 5 is the title. Inserting or reordering a
            ' child here shifts those indexes.
            Dim __parser As IParserAccessor = CType(__ctrl, IParserAccessor)
            __parser.AddParsedSubObject(__ctrl1)
            __ctrl2 = Me.__BuildControl__control3()
            __parser.AddParsedSubObject(__ctrl2)
            __ctrl3 = Me.__BuildControl__control4()
            __parser.AddParsedSubObject(__ctrl3)
            __ctrl4 = Me.__BuildControl__control5()
            __parser.AddParsedSubObject(__ctrl4)
            __ctrl5 = Me.__BuildControl__control6()
            __parser.AddParsedSubObject(__ctrl5)
            __ctrl6 = Me.__BuildControl__control7()
            __parser.AddParsedSubObject(__ctrl6)
            ' Once this delegate is set, the head's children render only through __RenderHead1, so
            ' a child added here without a matching RenderControl call there never appears.
            __ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf Me.__RenderHead1))
            Return __ctrl
        End Function

        Private Sub __RenderHead1(ByVal __w As HtmlTextWriter, ByVal parameterContainer As Control)
            parameterContainer.Controls(0).RenderControl(__w)
            parameterContainer.Controls(1).RenderControl(__w)
            parameterContainer.Controls(2).RenderControl(__w)
            parameterContainer.Controls(3).RenderControl(__w)
            ' The jQuery include sits after the stylesheets and before the icon and title, so it
            ' loads before the inline script that follows uses window.parent.$.
            __w.Write(vbCrLf & "   <script type=""text/javascript"" src=""../jqueryui/js/jquery-1.9.0.js""></script>" & vbCrLf & "    ")
            parameterContainer.Controls(4).RenderControl(__w)
            parameterContainer.Controls(5).RenderControl(__w)
            ' The resource segments are contiguous: 0 to 268, then 268 to 947 (268+679), then 947
            ' to 1506 (947+559). The form's literal begins at 1506, so changing one length moves
            ' every later offset.
            Me.WriteUTF8ResourceString(__w, 0, 268, True)
            ' The "Page" query value is JavaScript-string encoded, so quotes and backslashes in it
            ' cannot end the single-quoted literal it is compared in.
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            ' When Page is "PendingAppr", the script slides up MedApprovalDiv in the parent
            ' window.
            __w.Write("' == ""PendingAppr"") {" & vbCrLf & "                    window.parent.$('#MedApprovalDiv').slideUp();" & vbCrLf & "                }" & vbCrLf & vbCrLf & "                if ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            ' When Page is "ConsolBill", the script destroys and then closes the CallingPageDiv1
            ' dialog in the parent window.
            __w.Write("' == 'ConsolBill') {" & vbCrLf & "                    window.parent.$(""#CallingPageDiv1"").dialog('destroy');" & vbCrLf & "                    window.parent.$(""#CallingPageDiv1"").dialog('close');" & vbCrLf & "                }" & vbCrLf & "                if ('")
            __w.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
            Me.WriteUTF8ResourceString(__w, 268, 679, True)
            ' The button's ClientID is written in at render time, so the script finds the element
            ' by its real rendered id even if naming containers change it.
            __w.Write(btPrint.ClientID)
            Me.WriteUTF8ResourceString(__w, 947, 559, True)
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlspTitle() As HtmlGenericControl
            Dim __ctrl As New HtmlGenericControl("span")
            Me.spTitle = __ctrl
            __ctrl.ID = "spTitle"
            Dim __parser As IParserAccessor = CType(__ctrl, IParserAccessor)
            ' "Print Preview" is only the initial text; PrintDueCollectionDetails clears it.
            __parser.AddParsedSubObject(New LiteralControl("Print Preview"))
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlhfopcslno() As HtmlInputHidden
            Dim __ctrl As New HtmlInputHidden()
            Me.hfopcslno = __ctrl
            CType(__ctrl, IAttributeAccessor).SetAttribute("type", "hidden")
            __ctrl.ID = "hfopcslno"
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlbtPrint() As HtmlInputButton
            Dim __ctrl As New HtmlInputButton()
            Me.btPrint = __ctrl
            __ctrl.ID = "btPrint"
            CType(__ctrl, IAttributeAccessor).SetAttribute("type", "button")
            ' The button is hidden with display:none and is reached only from script through the
            ' ClientID written in the head.
            __ctrl.Value = "button"
            CType(__ctrl, IAttributeAccessor).SetAttribute("style", "display: none;")
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlPrintAreaDiv() As HtmlGenericControl
            Dim __ctrl As New HtmlGenericControl("div")
            Me.PrintAreaDiv = __ctrl
            __ctrl.ID = "PrintAreaDiv"
            ' PrintAreaDiv starts out holding only whitespace.
            CType(__ctrl, IAttributeAccessor).SetAttribute("style", " width:100%; display:block;")
            Dim __parser As IParserAccessor = CType(__ctrl, IParserAccessor)
            __parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlDivNoContent() As HtmlGenericControl
            Dim __ctrl As New HtmlGenericControl("div")
            Me.DivNoContent = __ctrl
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "cssNoContent")
            __ctrl.ID = "DivNoContent"
            ' The "No Data Found !" block is visible by default, so it shows unless the base class
            ' hides it.
            CType(__ctrl, IAttributeAccessor).SetAttribute("style", "margin-top: 59px; display: block ")
            Dim __parser As IParserAccessor = CType(__ctrl, IParserAccessor)
            __parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            No Data Found !" & vbCrLf & "                        "))
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlhdncurrency() As HtmlInputHidden
            Dim __ctrl As New HtmlInputHidden()
            Me.hdncurrency = __ctrl
            CType(__ctrl, IAttributeAccessor).SetAttribute("type", "hidden")
            __ctrl.ID = "hdncurrency"
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim __ctrl As New HtmlForm()
            Me.form1 = __ctrl
            __ctrl.ID = "form1"
            Dim __ctrl1 As HtmlGenericControl
            Dim __ctrl2 As HtmlInputHidden
            Dim __ctrl3 As HtmlInputButton
            Dim __ctrl4 As HtmlGenericControl
            Dim __ctrl5 As HtmlGenericControl
            Dim __ctrl6 As HtmlInputHidden
            Dim __parser As IParserAccessor = CType(__ctrl, IParserAccessor)
            ' This literal opens the TitleDisplay div. The closing tags come in later literals, so
            ' the markup balances only across the whole sequence below.
            __parser.AddParsedSubObject(New LiteralControl(vbCrLf & "     <div class=""TitleDisplay"">"))
            __ctrl1 = Me.__BuildControlspTitle()
            __parser.AddParsedSubObject(__ctrl1)
            ' This takes the 896 bytes that start at offset 1506 in the string resource as the
            ' markup between the title span and hfopcslno.
            __parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(1506, 896, True))
            __ctrl2 = Me.__BuildControlhfopcslno()
            __parser.AddParsedSubObject(__ctrl2)
            __parser.AddParsedSubObject(New LiteralControl(" " & vbCrLf & "                 "))
            __ctrl3 = Me.__BuildControlbtPrint()
            __parser.AddParsedSubObject(__ctrl3)
            __parser.AddParsedSubObject(New LiteralControl("                       " & vbCrLf & "            </div>" & vbCrLf & "            "))
            __ctrl4 = Me.__BuildControlPrintAreaDiv()
            __parser.AddParsedSubObject(__ctrl4)
            __parser.AddParsedSubObject(New LiteralControl(vbCrLf & "              "))
            __ctrl5 = Me.__BuildControlDivNoContent()
            __parser.AddParsedSubObject(__ctrl5)
            __parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "        </div>" & vbCrLf & "            "))
            __ctrl6 = Me.__BuildControlhdncurrency()
            __parser.AddParsedSubObject(__ctrl6)
            __parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        </div>" & vbCrLf & "    "))
            Return __ctrl
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As op_printconsolidatebill_aspx)
            ' Culture is initialized before any control is built or any resource text is added.
            Me.InitializeCulture()
            Dim __ctrl1 As HtmlHead
            Dim __ctrl2 As HtmlForm
            Dim __parser As IParserAccessor = CType(__ctrl, IParserAccessor)
            ' The DOCTYPE is written after two line breaks, so it is not the first thing in the
            ' response.
            __parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            __ctrl1 = Me.__BuildControlHead1()
            __parser.AddParsedSubObject(__ctrl1)
            __parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            __ctrl2 = Me.__BuildControlform1()
            __parser.AddParsedSubObject(__ctrl2)
            __parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' The resource pointer must be set before the tree is built, because the form's
            ' resource literal and the head's render delegate both read from it.
            Me.SetStringResourcePointer(__stringResource, 0)
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' This marks the request collections for validation when they are read, which includes
            ' the Request("Page") reads in __RenderHead1.
            Me.Request.ValidateInput()
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return 256928891
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            ' Request handling passes straight to the base page.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
