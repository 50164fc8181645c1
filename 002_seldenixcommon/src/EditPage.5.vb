' Renders one form field of an edit page as HTML, chosen by the field's type code and by whether
' the field can be edited. The field is described by an array: name, type code, current value,
' editable flag, style, a second value and a tag. An editable field becomes a select list filled
' by the matching option helper; a locked field becomes a hidden input with the raw value plus a
' visible read-only text box showing display text. Inline scripts are appended for the expand
' toggle of multi-selects and for the message links on locked message-user fields.
Imports System
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb
Imports seldenix.data.access
Imports seldenix.base.data
Imports seldenix.license.base
Imports System.XMl
Imports System.XMl.XPath
Imports System.Net.Mail
Imports seldenix.base.util

Partial Public Class EditPage
    Inherits System.Web.UI.Page
    '根据控件类型生成用户显示选择控件
    Function WEShowSelectIsMulti(ByVal aControl, ByVal IsMulti) As Object
        ' Cap keeps the original field name for the message lookup, because InputName gets a
        ' "ReadOnly" suffix on locked fields.
        Dim InputName, Cap, Mode, [ReadOnly], D, Result, CanInput, DefValue, Ext, MsgTitle, MsgContent, MsgLink
        InputName = aControl(0)
        Cap = aControl(0)

        Dim widesctype
        widesctype = UCase(aControl(3))
        Mode = aControl(giWEValue)
        CanInput = aControl(giWECanInput)
        [ReadOnly] = aControl(8)
        DefValue = aControl(giWEValue2)
        Ext = aControl(giWETag)
        D = InputName
        Result = ""
        ' Only a second value of exactly "N" gives False here. Most list helpers get this flag as
        ' their last argument, but INFO, COUNTRY and PROVINCE always pass True.
        Dim neamt
        If DefValue = "N" Then
            neamt = False
        Else
            neamt = True
        End If
        ' Fields added as user-defined fields get a 120px width when no style was supplied.
        If gbWEAddUDF And [ReadOnly] = "" Then [ReadOnly] = "width:120px"


        If CanInput Then  '控制字段

            If IsMulti Then
                Result = Result & "<select size=4 multiple id=""" & InputName & """ name=""" & InputName & """"
            Else
                Result = Result & "<select id=""" & InputName & """ name=""" & InputName & """"
                If widesctype = "COUNTRY" Then Result = Result & " onchange=""LoadSubCateTree" & InputName & "();"" "
            End If

            Result = Result & " class=""input"""
        Else '不可修改字段,设定缺省值

            ' The hidden input keeps the real field name and the raw stored value, so the posted
            ' form still carries the value. The visible box below gets a suffixed name and shows
            ' only display text.
            Result = "<input type=hidden id=""" & D & """ name=""" & D & """ value=""" & SInputEnc(Mode) & """>"

            InputName = InputName & "ReadOnly"

            Result = Result & "<input id=""" & InputName & """ name=""" & InputName & """"
            Result = Result & " class=""read"" readonly"
        End If

        ' Locked MSGUSER and MSGPMEM fields with a value write their own style attribute later,
        ' with underline added. Skipping it here keeps the tag from getting two style attributes.
        If [ReadOnly] <> "" And Not ((Not CanInput) And Mode <> "" And (widesctype = "MSGUSER" Or widesctype = "MSGPMEM")) Then Result = Result & " style=""" & [ReadOnly] & """"

        ' The select's start tag is closed here because options follow. A locked input's tag stays
        ' open so a value attribute can be appended, and is closed after the Select Case.
        If CanInput Then

            Result = Result & ">"

        End If

        Select Case UCase(widesctype)

            Case "USER"
                '用户对象
                If CanInput Then
                    ' A tag of "Y" limits the list to the logged-in user, shown as name(code).
                    If Ext = "Y" Then
                        Result = _
                                Result & "<OPTION value='" & getLoginInfo("gguid") & "'>" & HtmlEncode(getUserValue(getLoginInfo("gguid"), "uname")) & "(" & HtmlEncode(getUserValue(getLoginInfo("gguid"), "ucd")) _
                                & ")</OPTION>" & vbCrLf
                    Else
                        Result = Result & getUserListHtmlOptions(Mode, "", neamt)
                    End If

                Else
                    ' With an empty value the read-only box gets no value attribute and shows
                    ' blank.
                    If Mode <> "" Then Result = Result & " value='" & SInputEnc(getUserValue(Mode, "uname")) & "(" & SInputEnc(getUserValue(Mode, "ucd")) _
                                    & ")'"
                End If
            Case "MSGUSER"
                '用户对象
                If CanInput Then
                    If Ext = "Y" Then
                        Result = _
                                Result & "<OPTION value='" & getLoginInfo("gguid") & "'>" & HtmlEncode(getUserValue(getLoginInfo("gguid"), "uname")) & "(" & HtmlEncode(getUserValue(getLoginInfo("gguid"), "ucd")) _
                                & ")</OPTION>" & vbCrLf
                    Else
                        Result = Result & getUserListHtmlOptions(Mode, "", neamt)
                    End If

                Else
                    If Mode <> "" Then

                        ' The message title, content and link come from the host when one is set.
                        ' They are then URL-encoded and JavaScript-string-encoded, because they
                        ' sit inside a JavaScript string in an onclick attribute.
                        If Not goWEHost Is Nothing Then goWEHost.WEGetMessageContent(Cap, MsgTitle, MsgContent, MsgLink)
                        ' InputName already has the "ReadOnly" suffix here, matching the
                        ' WESendMessage function emitted at the end. The second value is appended
                        ' as extra style text after the underline.
                        Result = Result & " style=""" & [ReadOnly] & ";text-decoration:underline;" & DefValue & """" & " onclick=""WESendMessage" & InputName & "('../personal/message_send.aspx?t=" & SJScriptStrEnc(SUrlEnc(MsgTitle)) & "&c=" & SJScriptStrEnc(SUrlEnc(MsgContent)) & "&r=" & SJScriptStrEnc(SUrlEnc(Mode)) & "&l=" & SJScriptStrEnc(SUrlEnc(MsgLink)) & "');"" onmousemove=""WESendMessageCursor" & InputName & "();"" " & vbCrLf
                        Result = Result & " value='" & SInputEnc(getUserValue(Mode, "uname")) & "(" & SInputEnc(getUserValue(Mode, "ucd")) _
                                    & ")'"
                    End If
                End If
                '项目对象
            Case "PROJ"
                If CanInput Then
                    Result = Result & getProjListHtmlOptions(Mode, Ext, neamt)
                Else
                    Result = Result & " value='" & SInputEnc(getProjValue(Mode, "pname")) & "'"
                End If
            Case "PMOD"
                If CanInput Then
                    ' Module, version and member lists are scoped by the project id held in
                    ' gsWEPGuid.
                    Result = Result & getPModTreeHtmlOptions(gsWEPGuid, Mode, "", neamt)
                Else
                    Result = Result & " value='" & SInputEnc(getProjModValue(gsWEPGuid, Mode, "pmname")) & "'"
                End If
            Case "PVER"
                If CanInput Then
                    Result = Result & getPVerListHtmlOptions(gsWEPGuid, Mode, "", neamt)
                Else
                    Result = Result & " value='" & SInputEnc(getProjVerValue(gsWEPGuid, Mode, "pvname")) & "'"
                End If
            Case "PMEM"
                '团队成员对象
                If CanInput Then
                    If Ext = "Y" Then
                        Result = _
                                       Result & "<OPTION value='" & getLoginInfo("gguid") & "'>" & HtmlEncode(getUserValue(getLoginInfo("gguid"), "uname")) & "(" & HtmlEncode(getUserValue(getLoginInfo("gguid"), "ucd")) _
                                       & ")</OPTION>" & vbCrLf
                    Else
                        Result = Result & getPMemListHTMLOptions(gsWEPGuid, Mode, "", neamt)
                    End If

                Else
                    If Mode <> "" Then Result = Result & " value='" & SInputEnc(getUserValue(Mode, "uname")) & "(" & SInputEnc(getUserValue(Mode, "ucd")) _
                                    & ")'"
                End If
            Case "MSGPMEM"
                '用户对象
                If CanInput Then
                    If Ext = "Y" Then
                        Result = _
                                Result & "<OPTION value='" & getLoginInfo("gguid") & "'>" & HtmlEncode(getUserValue(getLoginInfo("gguid"), "uname")) & "(" & HtmlEncode(getUserValue(getLoginInfo("gguid"), "ucd")) _
                                & ")</OPTION>" & vbCrLf
                    Else
                        Result = Result & getPMemListHTMLOptions(gsWEPGuid, Mode, "", neamt)
                    End If

                Else
                    If Mode <> "" Then
                        If Not goWEHost Is Nothing Then goWEHost.WEGetMessageContent(Cap, MsgTitle, MsgContent, MsgLink)
                        Result = Result & " style=""" & [ReadOnly] & ";text-decoration:underline;" & DefValue & """" & " onclick=""WESendMessage" & InputName & "('../personal/message_send.aspx?t=" & SJScriptStrEnc(SUrlEnc(MsgTitle)) & "&c=" & SJScriptStrEnc(SUrlEnc(MsgContent)) & "&r=" & SJScriptStrEnc(SUrlEnc(Mode)) & "&l=" & SJScriptStrEnc(SUrlEnc(MsgLink)) & "');"" onmousemove=""WESendMessageCursor" & InputName & "();"" " & vbCrLf
                        Result = Result & " value='" & SInputEnc(getUserValue(Mode, "uname")) & "(" & SInputEnc(getUserValue(Mode, "ucd")) _
                                    & ")'"
                    End If
                End If
            Case "HEADER"
                If CanInput Then
                    Result = Result & getHeaderListHtmlOptions(Mode, "", neamt)
                Else
                    ' Header display text is read through the user lookup, as name(code).
                    If Mode <> "" Then Result = Result & " value='" & SInputEnc(getUserValue(Mode, "uname")) & "(" & SInputEnc(getUserValue(Mode, "ucd")) _
                                    & ")'"
                End If
                '技术等级树
            Case "TECHL"
                If CanInput Then
                    Result = Result & getTechLevelListHtmlOptions(Mode, "", neamt)
                Else
                    Result = Result & " value='" & SInputEnc(getTechLevelValue(Mode, "tldesc")) & "'"
                End If
            Case "HEADL"
                If CanInput Then
                    Result = Result & getHeadShipListHtmlOptions(Mode, "", neamt)
                Else
                    Result = Result & " value='" & SInputEnc(getHeadShipValue(Mode, "hldesc")) & "'"
                End If
            Case "INFO"
                If CanInput Then
                    ' For INFO the second value names the collection the options and display text
                    ' are taken from.
                    Result = Result & getCollListHtmlOptions(DefValue, Mode, "", True)
                Else
                    Result = Result & " value='" & SInputEnc(getCollInfo(DefValue, Mode, "")) & "'"
                End If
            Case "COUNTRY"
                ' An empty tag falls back to "country" as the category tree key.
                If (Ext & "") = "" Then
                    Ext = "country"
                End If
                If CanInput Then
                    ' Only the single-select form of this field gets the onchange call to
                    ' LoadSubCateTree plus its name, added when the start tag was built.
                    Result = Result & getCateTreeInfoHtmlOptions(Ext, Mode, "", True)

                    If DefValue & "" <> "" Then
                        ' The tree key prefix is stripped from the value: with tag "country" and
                        ' value "country__X", "X" is passed on. It goes to WESetControlValue with
                        ' slot giWEValue2 for the control named by the second value. PROVINCE
                        ' reads its own giWEValue2 slot as the parent for its sub-tree.
                        WESetControlValue(DefValue, giWEValue2, Replace(Mode, Ext & "__", ""))
                    End If
                Else
                    Result = Result & " value='" & SInputEnc(getRes("catetree_res", Mode)) & "'"

                End If
            Case "PROVINCE"
                If (Ext & "") = "" Then
                    Ext = "country"
                End If
                If CanInput Then
                    ' The second value is passed as the parent of the sub-tree options.
                    Result = Result & getSubCateTreeInfoHtmlOptions(Ext, DefValue, Mode, "", True)

                Else
                    Result = Result & " value='" & SInputEnc(getRes("catetree_res", Mode)) & "'"

                End If
        End Select

        If CanInput Then
            Result = Result & "</select>"
        Else
            Result = Result & ">"
        End If

        ' The expand script is emitted only for editable multi-selects, whose list starts at four
        ' rows.
        If IsMulti And CanInput Then
            Result = Result & "<script language=""javascript"">" & vbCrLf
            Result = Result & "try{" & vbCrLf
            Result = Result & "var " & InputName & "extended=false;" & vbCrLf
            ' The option count is read once, when the script runs after the select, so options
            ' added later are not counted.
            Result = Result & "var " & InputName & "Size=parseInt(document." & gsWEFormName & "." & InputName & ".options.length);" & vbCrLf
            Result = Result & "}catch(e){}" & vbCrLf
            ' Toggles between four rows and all rows, with no size change when there are four
            ' options or fewer. Each call also flips the text (">>" or "<<") and the title of the
            ' element named InputName plus "A".
            Result = Result & "function ExtendMultiSelect" & InputName & "()" & vbCrLf
            Result = Result & "{" & vbCrLf
            Result = Result & vbTab & "try{" & vbCrLf
            Result = Result & vbTab & vbTab & "if (" & InputName & "extended)" & vbCrLf
            Result = Result & vbTab & vbTab & "{" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & InputName & "A.innerText="">>"";" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & InputName & "A.title=""" & getRes("pub_res", "gsMore") & """;" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & InputName & "extended=false;" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & "if(" & InputName & "Size>4)" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & vbTab & "document." & gsWEFormName & "." & InputName & ".size=4;" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & "return false;" & vbCrLf
            Result = Result & vbTab & vbTab & "}" & vbCrLf
            Result = Result & vbTab & vbTab & "else" & vbCrLf
            Result = Result & vbTab & vbTab & "{" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & InputName & "A.innerText=""<<"";" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & InputName & "A.title=""" & getRes("pub_res", "gsLess") & """;" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & InputName & "extended=true;" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & "if(" & InputName & "Size>4)" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & vbTab & "document." & gsWEFormName & "." & InputName & ".size=" & InputName & "Size;" & vbCrLf
            Result = Result & vbTab & vbTab & vbTab & "return false;" & vbCrLf
            Result = Result & vbTab & vbTab & "}" & vbCrLf
            Result = Result & vbTab & "}catch(e){}" & vbCrLf
            Result = Result & "}" & vbCrLf
            Result = Result & "</script>" & vbCrLf
        End If

        ' This script is emitted for locked message fields even when the value is empty. In that
        ' case no onclick was written, so the functions go unused.
        If (Not CanInput) And (widesctype = "MSGUSER" Or widesctype = "MSGPMEM") Then
            '事件处理
            Result = Result & "<script language=javascript>" & vbCrLf
            Result = Result & "function WESendMessage" & InputName & "(sDetailURL) {" & vbCrLf
            Result = Result & vbTab & "try{" & vbCrLf
            Result = Result & vbTab & "if(sDetailURL != '')" & vbCrLf
            ' The window name includes the field name, so each field opens its own 640x480 window.
            Result = Result & vbTab & vbTab & "openwin(sDetailURL,'" & InputName & "SendMessage','640','480');" & vbCrLf
            Result = Result & vbTab & "}catch(e){}" & vbCrLf
            Result = Result & "}" & vbCrLf
            Result = Result & "function WESendMessageCursor" & InputName & "(){" & vbCrLf
            Result = Result & vbTab & "try{" & vbCrLf
            ' The cursor shows as a hand only while the read-only box has a value.
            Result = Result & vbTab & "if(document." & gsWEFormName & "." & InputName & ".value=='')" & vbCrLf
            Result = Result & vbTab & vbTab & "document." & gsWEFormName & "." & InputName & ".style.cursor='default';" & vbCrLf
            Result = Result & vbTab & "else" & vbCrLf
            Result = Result & vbTab & vbTab & "document." & gsWEFormName & "." & InputName & ".style.cursor='hand';" & vbCrLf
            Result = Result & vbTab & "}catch(e){}" & vbCrLf
            Result = Result & "}" & vbCrLf
            Result = Result & "</script>" & vbCrLf
        End If

        ' The return value is not used here; the call is made once per rendered field, after the
        ' markup is built.
        WEBuildCheckScript(aControl)

        WEShowSelectIsMulti = Result
    End Function
End Class
