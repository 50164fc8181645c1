' Provides lookups over coded value lists: caption lookup by code, fetching a list by code and
' language, and rendering a list as HTML option or radio markup. getCollList is the single source
' that every other function goes through. It caches each list per code and language in application
' state and loads it only on a cache miss. Each list entry is indexed positionally: 0 is the
' value, 1 the caption, and 2 a flag where "Y" marks an entry as valid. With Option Strict Off,
' these Object-typed rows are indexed through late binding.
Option Strict Off
Option Explicit On 

Imports System.Data.OleDb
Imports System.Web

Partial Public Module utils
'====================================================================================================
'Получение информации из кодификатора
' incoming: scode, sValue                 scode - код кодификатора, sValue - значение
' outgoing: captionValue                  результат - наименование по значению
'====================================================================================================
    Public Function getCollInfo(ByVal scode As Object, ByVal sValue As Object, Optional ByVal sdeflang As Object = "") As Object

        Dim captionValue As Object = ""
        Dim Cols As Object
        Dim col As Object

        'процедура обращается к массиву кодификатора
        Cols = getCollList(scode, sdeflang)
        ' Scans the list linearly and stops at the first entry whose value matches. Both sides are
        ' compared as strings, so the numeric 5 matches "5". If nothing matches, the result stays
        ' an empty string.
        For Each col In Cols

            If (col(0).ToString & "" = sValue.ToString & "") Then
                captionValue = col(1).ToString & ""
                Exit For
            End If

        Next

        Return captionValue

    End Function


'====================================================================================================
'Имя группы для кеширования
'====================================================================================================

'====================================================================================================
'Получение кодификатора в виде массива
' incoming: scode                         scode - код кодификатора
' outgoing: массив                        результат - массив с кодификатором
'====================================================================================================
    Public Function getCollList(ByVal scode As Object, Optional ByVal sdeflang As Object = "") As Object

        Dim CollArr As Object
        Dim col As Object
        Dim resCollArr As Object
        Dim ii As Object
        Dim rowArr() As Object
        ' This code is built fresh from the category tree on every call and never goes through the
        ' cache.
        If UCase(scode & "") = "PTASKTP" Then
            ReDim rowArr(4)
            CollArr = getCateTreeList("workcate", "")
            ReDim resCollArr(UBound(CollArr))
            For ii = 0 To UBound(CollArr)

                rowArr(0) = "workcate__" & CollArr(ii)(0)
                rowArr(1) = getRes("catetree_res", CollArr(ii)(1), sdeflang)
                rowArr(2) = CollArr(ii)(6)
                rowArr(3) = CollArr(ii)(7)
                rowArr(4) = CollArr(ii)(7)
                ' rowArr is reused for every row, so the clone gives each entry its own array.
                ' Without it, every slot would point at the same array and show only the last
                ' row's values.
                resCollArr(ii) = rowArr.Clone()
            Next
            getCollList = resCollArr
            Exit Function
        End If


        ' The language argument wins when given, otherwise the current gLang is used. The same
        ' choice is repeated below, so the read key and the write key always match.
        If (sdeflang & "" <> "") Then
            CollArr = getAppInfo(CC_COLL, makeKey(scode, sdeflang))
        Else
            CollArr = getAppInfo(CC_COLL, makeKey(scode, gLang))
        End If


        If (CollArr Is Nothing) Then
            ' LoadCollList receives sdeflang as passed, which may be empty. The cache entry is
            ' still stored under the resolved language.
            CollArr = LoadCollList(scode, sdeflang)

            If (sdeflang & "" <> "") Then
                setAppInfo(CC_COLL, makeKey(scode, sdeflang), CollArr)
            Else
                setAppInfo(CC_COLL, makeKey(scode, gLang), CollArr)
            End If

        End If

        getCollList = CollArr

    End Function


    Public Function getCollListHtmlOptions(ByVal scode As Object, ByVal ovalue As Object, ByVal ocaption As Object, ByVal bonlyvalid As Object) As Object

        Dim CollArr As Object
        Dim col As Object
        Dim result As Object

        ' The output starts with an optional blank-valued caption option, then a blank separator,
        ' so picking either one submits an empty value.
        result = vbCrLf
        If (ocaption <> "") Then
            result = result & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        result = result & "<OPTION value=''> -------- </OPTION>" & vbCrLf

        CollArr = getCollList(scode)
        For Each col In CollArr
            ' An entry is shown if no filtering is asked for, if it is flagged "Y", or if it
            ' equals the current value. That last case keeps a stored but invalid value visible.
            ' The equality test is against the whole of ovalue.
            If (Not bonlyvalid Or (bonlyvalid And UCase(col(2)) = "Y") Or ovalue = col(0)) Then
                ' ovalue may be a comma-separated list. Wrapping both sides in commas matches
                ' whole items only: with ovalue "1,12", key "12" is selected because ",1,12,"
                ' contains ",12,", while key "2" is not.
                If InStr("," & ovalue & ",", "," & col(0) & ",") > 0 Then
                    ' A selected option is marked by asterisks around its caption as well as by
                    ' the SELECTED attribute.
                    result = result & "<OPTION value='" & HtmlEncode(col(0)) & "' SELECTED>" & "*" & HtmlEncode(col(1)) & "*</OPTION>" & vbCrLf
                Else
                    result = result & "<OPTION value='" & HtmlEncode(col(0)) & "'>" & HtmlEncode(col(1)) & "</OPTION>" & vbCrLf
                End If
            End If
        Next

        getCollListHtmlOptions = result

    End Function

    Public Function getValidLanguageListHtmlOptions(ByVal ovalue As Object, ByVal ocaption As Object, ByVal bonlyvalid As Object) As Object

        Dim CollArr As Object
        Dim col As Object
        Dim result As Object
        Dim scode As String

        scode = "LANGUAGE"
        result = vbCrLf
        If (ocaption <> "") Then
            result = result & "<OPTION value=''>" & HtmlEncode(ocaption) & "</OPTION>" & vbCrLf
        End If
        result = result & "<OPTION value=''> -------- </OPTION>" & vbCrLf

        CollArr = getCollList(scode)
        For Each col In CollArr
            ' The language check gates every entry, including the current value, so a value that
            ' fails checkLanguage is dropped even if it is selected.
            Dim isLangOk As Object = checkLanguage(col(0))
            If (isLangOk And (Not bonlyvalid Or (bonlyvalid And UCase(col(2)) = "Y") Or ovalue = col(0))) Then
                If InStr("," & ovalue & ",", "," & col(0) & ",") > 0 Then
                    result = result & "<OPTION value='" & HtmlEncode(col(0)) & "' SELECTED>" & "*" & HtmlEncode(col(1)) & "*</OPTION>" & vbCrLf
                Else
                    result = result & "<OPTION value='" & HtmlEncode(col(0)) & "'>" & HtmlEncode(col(1)) & "</OPTION>" & vbCrLf
                End If
            End If
        Next

        getValidLanguageListHtmlOptions = result

    End Function

    Public Function getCollListHtmlRadios(ByVal scode As Object, ByVal sname As Object, ByVal ovalue As Object, ByVal bonlyvalid As Object) As Object

        Dim CollArr As Object
        Dim col As Object
        Dim result As Object

        result = vbCrLf

        CollArr = getCollList(scode)
        For Each col In CollArr
            If (Not bonlyvalid Or (bonlyvalid And UCase(col(2)) = "Y") Or ovalue = col(0)) Then
                ' A radio is checked only when ovalue equals the key exactly, with no comma-list
                ' handling. Every radio shares the same id and name, which groups them into one
                ' choice.
                If ovalue = col(0) Then
                    result = result & "<INPUT type=radio id='" & sname & "' name='" & sname & "' value=" & """" & SInputEnc(col(0)) & """" & " checked>" & col(1) & "</INPUT>" & vbCrLf
                Else
                    result = result & "<INPUT type=radio id='" & sname & "' name='" & sname & "' value=" & """" & SInputEnc(col(0)) & """" & ">" & col(1) & "</INPUT>" & vbCrLf
                End If
            End If
        Next

        getCollListHtmlRadios = result

    End Function
End Module
