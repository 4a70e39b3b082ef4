#Region "Import Namespace"
Imports System
Imports System.Data
Imports System.Text
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Reflection
Imports System.Web
Imports BaseClasses
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports Cylaza.Sysatro.CAS.Core.Patient
#End Region
Partial Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the HTML for autocomplete pickers of beds for blocking, states, admission categories,
    ''' nursing stations and room types. Each lookup asks IPAdmissionBLL for a DataTable, turns the
    ''' rows into markup in a StringBuilder and writes it with a single Response.Write. On an
    ''' exception, a lookup logs the method name and request URL and writes nothing. Beds come back
    ''' as a four-column table, or one with a "No data Found" row when empty. The other lookups
    ''' return a &lt;Ul&gt; of links that is empty when nothing matches. HighlightSearchText, shared
    ''' by all of them, HTML-encodes the text and wraps each case-insensitive literal match of the
    ''' search value in a red span.
    ''' </summary>
    Private Shared Function HighlightSearchText(ByVal text As String, ByVal searchval As String) As String
        ' With nothing to highlight the text is only HTML-encoded, so callers can pass an empty
        ' search value and still get escaped output.
        If String.IsNullOrEmpty(searchval) Then
            Return HttpUtility.HtmlEncode(text)
        End If
        ' lastIndex marks the end of the previous match; text between matches is encoded on its
        ' own so the inserted span tags stay the only unescaped markup.
        Dim sb As New StringBuilder()
        Dim lastIndex As Integer = 0
        ' Escaping makes characters such as "(" or "." match literally, IgnoreCase lets "a" match
        ' "A", and m.Value keeps the text's own casing. Example: text "Ward A" with search "a"
        ' matches at index 1 and 5, giving "W", a red "a", "rd ", a red "A" and an empty tail.
        For Each m As Match In Regex.Matches(text, Regex.Escape(searchval), RegexOptions.IgnoreCase)
            sb.Append(HttpUtility.HtmlEncode(text.Substring(lastIndex, m.Index - lastIndex)))
            sb.Append("<span style='color:red'>").Append(HttpUtility.HtmlEncode(m.Value)).Append("</span>")
            lastIndex = m.Index + m.Length
        Next
        ' Appends whatever follows the last match, or the whole text when nothing matched.
        sb.Append(HttpUtility.HtmlEncode(text.Substring(lastIndex)))
        Return sb.ToString()
    End Function

#Region "GetBedForBlocking"
    ''' <summary>
    ''' Writes a clickable bed table; searchval and rtcode both go to RMBlockGetBed, and searchval
    ''' is also highlighted in the bed, ward and room type cells.
    ''' </summary>
    Private Sub IP_GetBedForBlocking(ByVal rtcode As String, ByVal searchval As String)
        Dim IPAdmBL As New IPAdmissionBLL()
        Dim sSQLstrBuild As StringBuilder = New StringBuilder()
        Dim dtbed As New DataTable()
        Try
            dtbed = IPAdmBL.RMBlockGetBed(searchval, rtcode)

            If dtbed.Rows.Count > 0 And Not IsNothing(dtbed) Then
                sSQLstrBuild.AppendLine("<table class='clsDict'  cellspacing='0' cellpadding='3px' rules='none' style='width:100%; margin-left:none;' id='TblAutocomplteUOM' tabindex='0' >")
                sSQLstrBuild.AppendLine("<thead style='background-color:#00BBFF'>")
                sSQLstrBuild.AppendLine("<td style='font-weight:bold;'>Bed")
                sSQLstrBuild.AppendLine("</td>")
                sSQLstrBuild.AppendLine("<td style='font-weight:bold;'>Ward")
                sSQLstrBuild.AppendLine("</td>")
                sSQLstrBuild.AppendLine("<td style='font-weight:bold;'>Room Type")
                sSQLstrBuild.AppendLine("</td>")
                sSQLstrBuild.AppendLine("<td style='text-align:center'>VIP</td>")
                sSQLstrBuild.AppendLine("</thead>")
                sSQLstrBuild.AppendLine("<tbody>")
                For Each row As DataRow In dtbed.Rows
                    ' A click calls SelectBed with bed number, bed code, room type description and
                    ' room type code, each passed through JsArg before going inside single quotes;
                    ' the ward cell shows NSC_ALIAS, which SelectBed does not receive.
                    sSQLstrBuild.AppendLine("<tr class='bedrow' style='cursor:pointer; border-bottom:1px solid #e1e1e1' onclick=""javascript:SelectBed('" + JsArg(row.Item("BDC_NO")) + "','" & JsArg(row.Item("BD_CODE")) & "','" & JsArg(row.Item("RTC_DESC")) & "','" & JsArg(row.Item("RT_CODE")) & "');""><td class='trclassUOM'>" & HighlightSearchText(row.Item("BDC_NO").ToString, searchval) & "</td><td class='trclassUOM'><span>" & HighlightSearchText(row.Item("NSC_ALIAS").ToString, searchval) & "</span></td><td class='trclassUOM'><span>" & HighlightSearchText(row.Item("RTC_DESC").ToString, searchval) & "</span></td>")
                    ' Only the exact value "Y" shows the VIP badge; any other value gets an empty
                    ' cell so every row keeps four columns.
                    If (row.Item("BDC_VIPBED") = "Y") Then
                        sSQLstrBuild.AppendLine("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>")
                    Else
                        sSQLstrBuild.AppendLine("<td></td></tr>")
                    End If
                Next

                If dtbed.Rows.Count > 0 Then
                    sSQLstrBuild.AppendLine("</tbody></table>")
                End If
            Else
                ' With no rows the client still receives a table, holding one "No data Found" row,
                ' rather than an empty response.
                sSQLstrBuild.AppendLine("<table class='clsDict'  cellspacing='0' cellpadding='3px' rules='none' style='width:100%; margin-left:none;' id='TblAutocomplteUOM' tabindex='0' >")
                sSQLstrBuild.AppendLine("<thead style='background-color:#00BBFF'>")
                sSQLstrBuild.AppendLine("<td style='font-weight:bold;'>")
                sSQLstrBuild.AppendLine("</td>")
                sSQLstrBuild.AppendLine("</thead>")
                sSQLstrBuild.AppendLine("<tbody><tr class='bedrow'><td class='trclassUOM'> No data Found </td></tr></tbody>")
                sSQLstrBuild.AppendLine("</tbody></table>")
            End If
            ' The markup is written once, after it is complete, so an exception anywhere above
            ' leaves no partial HTML, only a log entry.
            Response.Write(sSQLstrBuild.ToString())
        Catch ex As Exception
            Dim objGen As New GenFunction
            ' The exception is logged and swallowed, so the caller receives no error text.
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region


#Region "GetState"
    ''' <summary>
    ''' States are fetched by the nationality code alone; sWord is not sent to the query and only
    ''' decides which part of each description is highlighted.
    ''' </summary>
    Private Sub IP_StateList(ByVal sWord As String, ByVal nccode As String)
        Dim objGen As New GenFunction()
        Dim IPAdmBL_st As New IPAdmissionBLL()
        Dim dtState As New DataTable()
        Dim sbstatebuild As New StringBuilder()
        Try
            dtState = IPAdmBL_st.GetAllStateByNationality(nccode)
            If dtState.Rows.Count > 0 Then
                ' The list wrapper is added only when rows exist, so an empty result writes an
                ' empty string.
                sbstatebuild.AppendLine("<Ul>")
            End If
            For Each row As DataRow In dtState.Rows
                ' InsertState receives the description first and the code second.
                sbstatebuild.AppendLine("<li><a href=""javascript:InsertState('" & JsArg(row.Item("ST_DESC")) & "','" & JsArg(row.Item("ST_CODE")) & "');"">" & HighlightSearchText(row.Item("ST_DESC").ToString(), sWord) & "</a></li>")
            Next
            If dtState.Rows.Count > 0 Then
                sbstatebuild.AppendLine("</Ul>")
            End If

            Response.Write(sbstatebuild.ToString())

        Catch ex As Exception
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

#Region "GetAdmissionCategory"
    ''' <summary>
    ''' Categories are filtered by sWord; the link passes description, code and alias to
    ''' InsertAdmissionCategory in that order.
    ''' </summary>
    Private Sub IP_GetAdmissionCategory(ByVal sWord As String)
        Dim objGen As New GenFunction()
        Dim IPAdmBL_st As New IPAdmissionBLL()
        Dim dtState As New DataTable()
        Dim sbstatebuild As New StringBuilder()
        Try
            dtState = IPAdmBL_st.GetAdmissionCategory(sWord)
            If dtState.Rows.Count > 0 Then
                sbstatebuild.AppendLine("<Ul>")
            End If
            For Each row As DataRow In dtState.Rows
                sbstatebuild.AppendLine("<li><a href=""javascript:InsertAdmissionCategory('" & JsArg(row.Item("RCC_DESC")) & "','" & JsArg(row.Item("RC_CODE")) & "','" & JsArg(row.Item("RCC_ALIAS")) & "');"">" & HighlightSearchText(row.Item("RCC_DESC").ToString(), sWord) & "</a></li>")
            Next
            If dtState.Rows.Count > 0 Then
                sbstatebuild.AppendLine("</Ul>")
            End If

            Response.Write(sbstatebuild.ToString())

        Catch ex As Exception
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region


#Region "GetNursingStation"
    ''' <summary>
    ''' Stations are filtered by mhcode and sWord; InsertNursingStation receives description, code
    ''' and alias.
    ''' </summary>
    Private Sub IP_GetNursingStation(ByVal mhcode As String, ByVal sWord As String)
        Dim objGen As New GenFunction()
        Dim IPAdmBL_st As New IPAdmissionBLL()
        Dim dtNS As New DataTable()
        Dim sbNSbuild As New StringBuilder()
        Try
            dtNS = IPAdmBL_st.GettingNursingStation(mhcode, sWord)
            ' Response.Write sits inside this check, so an empty result makes no write call at
            ' all.
            If dtNS.Rows.Count > 0 Then
                If dtNS.Rows.Count > 0 Then
                    sbNSbuild.AppendLine("<Ul>")
                End If
                For Each row As DataRow In dtNS.Rows
                    sbNSbuild.AppendLine("<li><a href=""javascript:InsertNursingStation('" & JsArg(row.Item("nsc_desc")) & "','" & JsArg(row.Item("ns_code")) & "','" & JsArg(row.Item("nsc_alias")) & "');"">" & HighlightSearchText(row.Item("nsc_desc").ToString(), sWord) & "</a></li>")
                Next
                If dtNS.Rows.Count > 0 Then
                    sbNSbuild.AppendLine("</Ul>")
                End If
                Response.Write(sbNSbuild.ToString())
            End If
        Catch ex As Exception
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region


#Region "GetRoomType"
    ''' <summary>
    ''' searchval is not sent to GetRoomType; it only drives highlighting of the descriptions.
    ''' </summary>
    Private Sub IP_GetRoomType(ByVal rccode As String, ByVal mhcode As String, Optional ByVal ptno As String = "", Optional ByVal blockedstats As String = "", Optional ByVal bookedroomtype As String = "", Optional ByVal nscode As String = "", Optional ByVal searchval As String = "")
        Dim objGen As New GenFunction()
        Dim IPAdmBL As New IPAdmissionBLL()
        Dim dtRoomType As New DataTable()
        Dim sbstatebuild As New StringBuilder()
        Try
            ' bookedroomtype is passed fourth and blockedstats fifth, the reverse of this method's
            ' own parameter order, and the last two arguments are always empty strings.
            dtRoomType = IPAdmBL.GetRoomType(rccode, mhcode, ptno, bookedroomtype, blockedstats, nscode, "", "")
            If dtRoomType.Rows.Count > 0 Then
                sbstatebuild.AppendLine("<Ul>")
            End If

            For Each row As DataRow In dtRoomType.Rows
                sbstatebuild.AppendLine("<li><a href=""javascript:InsertRoomType('" & JsArg(row.Item("RTC_DESC")) & "','" & JsArg(row.Item("RT_CODE")) & "');"">" & HighlightSearchText(row.Item("RTC_DESC").ToString(), searchval) & "</a></li>")
            Next
            If dtRoomType.Rows.Count > 0 Then
                sbstatebuild.AppendLine("</Ul>")
            End If
            Response.Write(sbstatebuild.ToString())

        Catch ex As Exception
            objGen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

End Class
