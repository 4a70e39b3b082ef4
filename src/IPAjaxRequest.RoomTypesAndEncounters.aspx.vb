#Region "Imports"
Imports Cylaza.Mediware.CAS.Domain
Imports CylazaFx40.Mediware.CAS.Core
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports System.Text.RegularExpressions
#End Region
Partial Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page


#Region "IP_GetRoomTypeForIPBooking"
    ''' <summary>
    ''' Writes the room types for the session's HoCode as a table instead of a list. cp counts rows
    ''' so each row's cells get ids row_0, row_1 and so on, with both cells of a row sharing the
    ''' same id. With no rows nothing is written, because the table is both opened and closed only
    ''' when rows exist.
    ''' </summary>
    Private Sub IP_GetRoomTypeForIPBooking(ByVal searchval As String)
        Dim genFunction As New GenFunction()
        Dim objipadm As New IPAdmissionBLL
        Dim dtroomtype As New DataTable
        Dim sb As New System.Text.StringBuilder()
        Dim cp As Integer = 0
        Try
            dtroomtype = objipadm.GetRoomType(Session("HoCode"))
            If dtroomtype.Rows.Count > 0 Then
                sb.AppendLine("<table class='clsDict'  cellspacing='0' cellpadding='3px' rules='none' style='width:100%; margin-left:none;' id='TblAutocomplteUOM' tabindex='0' >")
                sb.AppendLine("<thead style='background-color:#00BBFF'>")
                sb.AppendLine("<td style='font-weight:bold;'>Room Type(Room Tariff)")
                sb.AppendLine("</td>")
                sb.AppendLine("<td style='font-weight:bold;'>Alias")
                sb.AppendLine("</td>")
                sb.AppendLine("</thead>")
                sb.AppendLine("<tbody>")
                For Each row As DataRow In dtroomtype.Rows
                    ' InsertRoomType receives code, description and alias in that order, which
                    ' differs from the alias-then-code order used by the list-based room type
                    ' lookups. Both the description and the alias are highlighted.
                    sb.AppendLine("<tr class='bedrow' style='cursor:pointer;  background-color:#e1e1e1; border-bottom:1px solid #e1e1e1' tabindex='1' onclick=""javascript:InsertRoomType('" + JsArg(row("Rt_Code")) + "','" & JsArg(row("Rtc_Desc")) & "','" & JsArg(row("Rtc_Alias")) & "');""><td class='trclassUOM' tabindex='1' id=row_" & cp & " >" & HighlightSearchText(row("Rtc_Desc").ToString(), searchval) & "</td><td style='text-decoration: none;' class='trclassUOM' tabindex='2' id=row_" & cp & "><span>" & HighlightSearchText(row("Rtc_Alias").ToString(), searchval) & "</span></td></tr>")
                    cp = cp + 1

                Next
            End If


            If dtroomtype.Rows.Count > 0 Then
                sb.AppendLine("</tbody></table>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            genFunction.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try


    End Sub
#End Region

#Region "RoomTypeBedStatus"
    ''' <summary>
    ''' Lists room types for a room category and MhCode, with searchval passed to GetRoomType so the
    ''' rows depend on the typed text. Mode chooses which client handler each item calls.
    ''' </summary>
    Private Sub IP_GetRoomTypeBS(ByVal rccode As String, ByVal mhcode As String, Optional ByVal ptno As String = "", Optional ByVal blockedstats As String = "", Optional ByVal bookedroomtype As String = "", Optional ByVal nscode As String = "", Optional ByVal searchval As String = "", Optional ByVal Mode As String = "", Optional ByVal SharedRoomType As String = "")

        Dim genFunction As New GenFunction()
        Dim objipadm As New IPAdmissionBLL
        Dim dtroomtype As New DataTable
        Dim sb As New System.Text.StringBuilder()
        Dim RoomType As String = ""
        Try

            ' A non-empty SharedRoomType makes the booked room type come straight from the request
            ' field bookedroomtype rather than from the bookedroomtype parameter. An empty or
            ' Nothing SharedRoomType leaves RoomType empty, since VB compares Nothing as equal to
            ' an empty string.
            If SharedRoomType <> "" Then
                RoomType = Request("bookedroomtype")
            End If

            dtroomtype = objipadm.GetRoomType(rccode, mhcode, "", RoomType, "", "", searchval, SharedRoomType)

            If dtroomtype.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each row As DataRow In dtroomtype.Rows
                ' Trim on a Nothing Mode gives an empty string, so a missing Mode takes this
                ' InsertRoomType branch. Any Mode other than empty or ByStandRoomType adds no
                ' items, yet the opening and closing tags are still written: with Mode "X" and two
                ' rows, the reply is just "<Ul>" and "</Ul>".
                If Trim(Mode) = "" Then
                    sb.AppendLine("<li><a href='javascript:InsertRoomType('" & JsArg(row("RTC_ALIAS")) & "','" & JsArg(row("RT_CODE")) & "');' onclick=""javascript:InsertRoomType('" & JsArg(row("RTC_ALIAS")) & "','" & JsArg(row("RT_CODE")) & "');"">" & HighlightSearchText(row("RTC_DESC").ToString(), searchval) & "<span style='color:rgb(7, 107, 173);margin-left: 7px;font-weight: bold;'>(" & HighlightSearchText(row("RTC_ALIAS").ToString(), searchval) & ")</span></a></li>")

                ElseIf Mode.Trim = "ByStandRoomType" Then
                    sb.AppendLine("<li><a href='javascript:InsertByStandRoomType('" & JsArg(row("RTC_ALIAS")) & "','" & JsArg(row("RT_CODE")) & "');' onclick=""javascript:InsertByStandRoomType('" & JsArg(row("RTC_ALIAS")) & "','" & JsArg(row("RT_CODE")) & "');"">" & HighlightSearchText(row("RTC_DESC").ToString(), searchval) & "<span style='color:rgb(7, 107, 173);margin-left: 7px;font-weight: bold;'>(" & HighlightSearchText(row("RTC_ALIAS").ToString(), searchval) & ")</span></a></li>")
                End If
            Next
            If dtroomtype.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())


        Catch ex As Exception
            genFunction.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try


    End Sub
#End Region



#Region "Encounter Type Select"
    ''' <summary>
    ''' Lists encounter types filtered by Type, searchval and Emergency in the data call. The
    ''' Emergency default of "N" applies only when the argument is left out; the dispatcher always
    ''' passes the request value, which is Nothing when absent.
    ''' </summary>
    Private Sub IP_GetEncounterType(ByVal Type As String, ByVal searchval As String, Optional ByVal Emergency As String = "N")
        Dim genFunction As New GenFunction()
        Dim objipadm As New IPAdmissionBLL
        Dim dtEncType As New DataTable
        Dim sb As New System.Text.StringBuilder()
        Try


            dtEncType = objipadm.GetEncounterType(Type, searchval, Emergency)
            If dtEncType.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each row As DataRow In dtEncType.Rows

                ' Type, the same value sent to GetEncounterType, is echoed back as the third
                ' argument of InsertEncounterType after the description and code.
                sb.AppendLine("<li><a href=""javascript:InsertEncounterType('" & JsArg(row("ECC_DESC")) & "','" & JsArg(row("EC_CODE")) & "','" & JsArg(Type) & "');"">" & HighlightSearchText(row("ECC_DESC").ToString(), searchval) & "</a></li>")
            Next
            If dtEncType.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())

        Catch ex As Exception
            genFunction.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
#End Region


End Class
