Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Web
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.SessionState

Partial Public Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page
    Implements IRequiresSessionState

    ''' <summary>
    ''' Writes a clickable room-type list for the session's HoCode, with a header row before the
    ''' items. Nothing is written until the whole list is built, so a failure on any row leaves this
    ''' method's reply empty and only logs the error. With three rows the reply is "&lt;Ul&gt;", the
    ''' header li, three item li and "&lt;/Ul&gt;"; with no rows it is an empty string.
    ''' </summary>
    Private Sub IP_AdmRoomTypes(ByVal searchval As String)
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim sbuf As New Text.StringBuilder
        Dim ds As New DataTable
        Try
            Dim strHoCode As String = Session("HoCode")
            ds = objIPBLL.GetRoomType(strHoCode)
            ' The header row is added only when at least one row came back, matching the
            ' closing-tag check below, so an empty result yields no markup at all.
            If ds.Rows.Count > 0 And Not IsNothing(ds) Then
                sbuf.AppendLine("<Ul>")
                sbuf.AppendLine("<li style=""background-color: #407EEF;color: white;""><span style=""width:60%; float:left"">Room Type</span><span>Alias</span></li>")
            End If
            For Each dr As DataRow In ds.Rows
                ' The description, RT_CODE and RC_CODE go to SelectRoomType in that order, each
                ' through JsArg. Only the description is run through the search highlight; the
                ' alias is HTML-encoded and shown plain.
                sbuf.AppendLine("<li><a style=""width:60%; float:left"" href='javascript:void(0)' onclick=""javascript:SelectRoomType('" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RC_CODE")) & "');"">" & HighlightSearch(dr("RTC_DESC").ToString, searchval) & "</a><i>" & HttpUtility.HtmlEncode(dr("RTC_ALIAS").ToString) & "</i><div class=""Clear""></div> </li>")
            Next
            If ds.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)
        Catch ex As Exception
            Dim objGenFn As New GenFunction
            ' The error is logged with the method name and raw URL and is not rethrown, so the
            ' caller gets no error status and this method writes nothing.
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists the beds of one room type for the session's HoCode. roomTypeCode is passed to
    ''' GetBedDetails unchanged, while searchval is used only to highlight the bed number and does
    ''' not reach the data call.
    ''' </summary>
    Private Sub IP_BedDetails(ByVal roomTypeCode As String, ByVal searchval As String)
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim sbuf As New Text.StringBuilder
        Dim ds As New DataTable
        Try
            Dim strHoCode As String = Session("HoCode")
            ' An empty facility code is always sent, so no facility value reaches GetBedDetails
            ' from this method.
            Dim strFacCode As String = ""
            ds = objIPBLL.GetBedDetails(roomTypeCode, strHoCode, strFacCode)
            ' Unlike the room-type list, no header row is added; the list is opened only when rows
            ' exist.
            If ds.Rows.Count > 0 And Not IsNothing(ds) Then
                sbuf.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In ds.Rows
                ' SelectBedType receives the bed number and BD_CODE. The NSC_ALIAS and RTC_ALIAS
                ' values follow the highlighted bed number, HTML-encoded, as fixed-width columns.
                sbuf.AppendLine("<li><a style=""width:50px; float:left"" href='javascript:void(0)' onclick=""javascript:SelectBedType('" & JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) & "');"">" & HighlightSearch(dr("BDC_NO").ToString, searchval) & "</a><i style=""width:50px; float:left"">" & HttpUtility.HtmlEncode(dr("NSC_ALIAS").ToString) & "</i><i style=""width:40px; float:left"">" & HttpUtility.HtmlEncode(dr("RTC_ALIAS").ToString) & "</i><div class=""Clear""></div> </li>")
            Next

            If ds.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)
        Catch ex As Exception
            Dim objGenFn As New GenFunction
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Writes each salutation returned by GetSalutation. searchval does not filter the rows and
    ''' only marks matches in the visible alias, so the client gets the full list on every call.
    ''' </summary>
    Public Sub IP_GetSalutation(ByVal searchval As String)
        Dim objGenFn As New GenFunction
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dt As New DataTable
        Dim sbuf As New StringBuilder
        Try
            dt = objIPBLL.GetSalutation()
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                ' The link target itself is the JavaScript call, with SAC_ALIAS and SA_CODE as its
                ' two arguments.
                sbuf.AppendLine("<li><a href=""javascript:InsertSalutation('" & JsArg(dr("SAC_ALIAS")) & "','" & JsArg(dr("SA_CODE")) & "');"">" & HighlightSearch(dr("SAC_ALIAS").ToString, searchval) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)
        Catch ex As Exception
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same pattern as the salutation list over GetDeliveryForBirth: the full list is
    ''' returned and searchval only affects highlighting of DLC_DESC. InsertDelivery receives the
    ''' description first and the code second.
    ''' </summary>
    Public Sub IP_GetDelivery(ByVal searchval As String)
        Dim objGenFn As New GenFunction
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dt As New DataTable
        Dim sbuf As New StringBuilder
        Try
            dt = objIPBLL.GetDeliveryForBirth()
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sbuf.AppendLine("<li><a href=""javascript:InsertDelivery('" & JsArg(dr("DLC_DESC")) & "','" & JsArg(dr("DL_CODE")) & "');"">" & HighlightSearch(dr("DLC_DESC").ToString, searchval) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)
        Catch ex As Exception
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the delivery-type list from GetDeliveryTypeForBirth, passing DTC_DESC and DT_CODE to
    ''' InsertDeliveryType. An empty table produces an empty reply.
    ''' </summary>
    Public Sub IP_GetDeliveryType(ByVal searchval As String)
        Dim objGenFn As New GenFunction
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dt As New DataTable
        Dim sbuf As New StringBuilder
        Try
            dt = objIPBLL.GetDeliveryTypeForBirth()
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sbuf.AppendLine("<li><a href=""javascript:InsertDeliveryType('" & JsArg(dr("DTC_DESC")) & "','" & JsArg(dr("DT_CODE")) & "');"">" & HighlightSearch(dr("DTC_DESC").ToString, searchval) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)
        Catch ex As Exception
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists GetGravidaForBirth rows for InsertGravida. searchval is not sent to the data call and
    ''' is used only for highlighting GVC_DESC.
    ''' </summary>
    Public Sub IP_GetGravida(ByVal searchval As String)
        Dim objGenFn As New GenFunction
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dt As New DataTable
        Dim sbuf As New StringBuilder
        Try
            dt = objIPBLL.GetGravidaForBirth()
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sbuf.AppendLine("<li><a href=""javascript:InsertGravida('" & JsArg(dr("GVC_DESC")) & "','" & JsArg(dr("GV_CODE")) & "');"">" & HighlightSearch(dr("GVC_DESC").ToString, searchval) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)
        Catch ex As Exception
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists GetParaForBirth rows for InsertPara, passing the description before the code. As with
    ''' the other birth lookups, the whole table is written each time.
    ''' </summary>
    Public Sub IP_GetPara(ByVal searchval As String)
        Dim objGenFn As New GenFunction
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dt As New DataTable
        Dim sbuf As New StringBuilder
        Try
            dt = objIPBLL.GetParaForBirth()
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sbuf.AppendLine("<li><a href=""javascript:InsertPara('" & JsArg(dr("PRC_DESC")) & "','" & JsArg(dr("PR_CODE")) & "');"">" & HighlightSearch(dr("PRC_DESC").ToString, searchval) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)
        Catch ex As Exception
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Here searchval is passed to GetReasonForAdmissionType and also used for highlighting, so the
    ''' rows returned already depend on what the user typed.
    ''' </summary>
    Private Sub IP_GetReasonForAdmissionType2(ByVal searchval As String)

        Dim objGenFn As New GenFunction
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dt As New DataTable
        Dim sbuf As New StringBuilder
        Try
            dt = objIPBLL.GetReasonForAdmissionType(searchval)
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                ' InsertReasonForAdmission2 receives three values in order: description, RS_CODE
                ' and RSN_DAYS. Any change to this order has to be matched by the client handler's
                ' arguments.
                sbuf.AppendLine("<li><a href=""javascript:InsertReasonForAdmission2('" & JsArg(dr("RSC_DESC")) & "','" & JsArg(dr("RS_CODE")) & "','" & JsArg(dr("RSN_DAYS")) & "');"">" & HighlightSearch(dr("RSC_DESC").ToString, searchval) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)
        Catch ex As Exception
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists room types from the parameterless GetRoomType overload, so no HoCode is sent, unlike
    ''' IP_AdmRoomTypes. The alias, not the description, is both shown and passed first to
    ''' InsertRoomType.
    ''' </summary>
    Private Sub IP_GetRoomType(ByVal searchval As String)
        Dim objGenFn As New GenFunction
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim dt As New DataTable
        Dim sbuf As New StringBuilder
        Try
            dt = objIPBLL.GetRoomType()
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sbuf.AppendLine("<li><a href=""javascript:InsertRoomType('" & JsArg(dr("RTC_ALIAS")) & "','" & JsArg(dr("RT_CODE")) & "');"">" & HighlightSearch(dr("RTC_ALIAS").ToString, searchval) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)
        Catch ex As Exception
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists room types for blocking. MhCode and searchval both go to RMBlockGetBedDetails, so the
    ''' returned rows depend on the typed text. The header row is written only when rows exist.
    ''' </summary>
    Private Sub Ip_GetRoomTypeForBlocking(ByVal MhCode As String, ByVal searchval As String)
        Dim objIPBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim sbuf As New Text.StringBuilder
        Dim dt As New DataTable
        Try
            dt = objIPBLL.RMBlockGetBedDetails(MhCode, searchval)
            If dt.Rows.Count > 0 And Not IsNothing(dt) Then
                sbuf.AppendLine("<Ul>")
                sbuf.AppendLine("<li style=""background-color: #00BBFF; color: black; font-weight:bold;""><span style=""width:60%; float:left"">Room Type</span><span>Alias</span></li>")
            End If

            For Each dr As DataRow In dt.Rows
                ' SelectRoomType is called here with two values (description and RT_CODE), while
                ' IP_AdmRoomTypes passes a third, RC_CODE. The same client function name therefore
                ' receives two arguments from this list and three from that one.
                sbuf.AppendLine("<li><a style=""width:60%; float:left"" href='javascript:void(0)' onclick=""javascript:SelectRoomType('" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "');"">" & HighlightSearch(dr("RTC_DESC").ToString, searchval) & "</a><i style=""width:50px; float:left"">" & HttpUtility.HtmlEncode(dr("RTC_ALIAS").ToString) & "</i><div class=""Clear""></div> </li>")
            Next
            If dt.Rows.Count > 0 Then
                sbuf.AppendLine("</Ul>")
            End If
            Response.Write(sbuf.ToString)

        Catch ex As Exception
            Dim objGenFn As New GenFunction
            objGenFn.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Gives the lookups above one local name to call; the matching itself is done by
    ''' HighlightSearchText, which the booking and encounter lookups call directly.
    ''' </summary>
    Private Function HighlightSearch(ByVal text As String, ByVal searchval As String) As String
        Return HighlightSearchText(text, searchval)
    End Function

End Class
