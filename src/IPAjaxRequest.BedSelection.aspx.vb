Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.IO

Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


Imports Cylaza.Sysatro.CAS.Domain

Imports Cylaza.Sysatro.CAS.Entities
Imports Cylaza.Sysatro.CAS.Domain.IPAdmissionBLL
Imports System.Text.RegularExpressions
Imports System.Text

Partial Public Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page

#Region "IP Bed Managment"

#Region "Selection Screen"

    ''' <summary>
    ''' Writes an HTML bed-picker table straight to the response. Which beds appear depends on the
    ''' patient type read through checkvip for ptno and on whether selectionStatus is empty. Each
    ''' drawn row calls the client-side InsertBed when clicked.
    ''' </summary>
    Private Sub IP_GetBed(ByVal rtcode As String, ByVal nscode As String, ByVal mhcode As String,
                       ByVal selectionStatus As String, ByVal roomcatcode As String, ByVal blockedStatus As String, ByVal searchval As String, ByVal ptno As String)
        ' Used only in the Catch block, to write the log entry.
        Dim objGen As New GenFunction

        Dim objIPAdmissionBLL As New IPAdmissionBLL
        Dim dt As New DataTable
        Dim dtvip As New DataTable
        Dim sb As New System.Text.StringBuilder
        ' Holds the current bed's BDC_OCCUP. Only the value "O" picks the highlighted row style.
        Dim classname As String = ""
        ' rowcnt feeds the row_N cell ids and i feeds the tabindex. Both rise together, and only
        ' after a bed is drawn, so they always hold the same number.
        Dim rowcnt As Integer = 0

        Dim i As Integer = 0
        Try
            ' Only the first row of this table is read, for PTC_PTTYPE. An empty table sends every
            ' bed to the final Else branch, which draws all of them.
            dtvip = objIPAdmissionBLL.checkvip(ptno)
            ' The arguments go in the order rtcode, nscode, mhcode, searchval, selectionStatus,
            ' roomcatcode, which is not this method's parameter order, and the last argument is an
            ' empty string.
            dt = objIPAdmissionBLL.GettingBedDetails(rtcode, nscode, mhcode,
                                                         searchval, selectionStatus, roomcatcode, "")
            ' With no rows, the No Data Found list below is written instead of a table.
            If dt.Rows.Count > 0 Then

                ' The table opened here is closed after the loop. Its id and tabindex='0' are
                ' fixed, so every response carries the same table id.
                sb.AppendLine("<table class='clsDict'  cellspacing='0' cellpadding='3px' rules='none' style='width:100%; margin-left:none;' id='TblAutocomplteUOM' tabindex='0' >")
                ' The four header cells are Bed, Ward, Room Type and VIP, matching the four cells
                ' each body row ends up with.
                sb.AppendLine("<thead style='background-color:#8a8a8a;color:white;'>")
                sb.AppendLine("<td style='font-weight:bold;'>Bed")
                sb.AppendLine("</td>")
                sb.AppendLine("<td style='font-weight:bold;'>Ward")
                sb.AppendLine("</td>")
                sb.AppendLine("<td style='font-weight:bold;'>Room Type")
                sb.AppendLine("</td>")
                sb.AppendLine("<td style='text-align:center'>VIP</td>")
                sb.AppendLine("</thead>")
                sb.AppendLine("<tbody>")
                ' Each bed passes through the decision tree once and adds either one complete row
                ' or nothing.
                For Each dr As DataRow In dt.Rows
                    ' Reset for each bed, so a shared-bed marker from one row never carries into
                    ' the next.
                    Dim occupStatus As String = ""
                    ' The length is compared with sb.Length after the branches. For example, if
                    ' beds A and C are drawn and B is skipped, A gets tabindex 0 and row_0, and C
                    ' gets 1 and row_1.
                    Dim rowStart As Integer = sb.Length
                    ' IIf evaluates both of its arguments. A null BDC_OCCUP becomes an empty
                    ' string, which never matches "O", so such a bed gets the plain style.
                    classname = IIf(IsDBNull(dr("BDC_OCCUP")), "", dr("BDC_OCCUP"))
                    ' The patient type rules apply only when checkvip returned a row. Otherwise
                    ' the Else branch draws every bed whatever its VIP flag or selectionStatus.
                    If dtvip.Rows.Count <> 0 Then
                        ' occupStatus is set only here, so when checkvip returns no rows a shared
                        ' bed shows no S marker.
                        If dr("BDC_SHAREDBED") = "Y" Then
                            occupStatus = "<b style='float:right'>S</b>"
                        End If
                        ' Types VV and VI count as VIP patients. Any other type follows the
                        ' non-VIP rules in the Else branch below.
                        If dtvip.Rows(0)("PTC_PTTYPE") = "VV" Or dtvip.Rows(0)("PTC_PTTYPE") = "VI" Then
                            ' For a VIP patient with an empty selectionStatus, only beds flagged
                            ' VIP are drawn. For example, patient type VI, empty selectionStatus
                            ' and bed flag N match neither condition, so the bed adds no row and
                            ' takes no row number.
                            If dr("BDC_VIPBED") = "Y" And selectionStatus = "" Then
                                ' Beds whose BDC_OCCUP is "O" get the blue background. Every other
                                ' state uses the plain style.
                                If classname = "O" Then
                                    ' InsertBed receives ten quoted arguments in this order: bed
                                    ' number, bed code, station code, station description, room
                                    ' category code, room category description, room type code,
                                    ' room type description, BDC_ALLOWCATGCHANGE and
                                    ' BDC_SHAREDBED. The VIP legend is fixed here because only VIP
                                    ' beds reach this branch, and the S marker sits in the fourth
                                    ' cell.
                                    sb.AppendLine("<tr class='bedrow' style='cursor:pointer;  background-color:#7ebdf3; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                               JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                               "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                               "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                               "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & " >" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td style='text-decoration: none;' class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td style='text-decoration: none;'  class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div> " & occupStatus & " </td>" & "</tr>")

                                Else
                                    ' This is the form for beds not in state "O". It has no blue
                                    ' background and no text-decoration styles, but the same
                                    ' arguments and cell layout.
                                    sb.AppendLine("<tr class='bedrow' style='cursor:pointer; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                               JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                               "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                               "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                               "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & ">" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div> " & occupStatus & " </td>" & "</tr>")
                                End If

                            ElseIf selectionStatus <> "" Then
                                ' With a non-empty selectionStatus, a VIP patient sees every bed,
                                ' VIP or not.
                                If classname = "O" Then
                                    ' Unlike the first pair, this row is left open after the room
                                    ' type cell, which carries the S marker, so the VIP cell can
                                    ' be chosen next.
                                    sb.AppendLine("<tr class='bedrow' style='cursor:pointer;  background-color:#7ebdf3; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                               JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                               "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                               "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                               "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & " >" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td style='text-decoration: none;' class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td style='text-decoration: none;'  class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span> " & occupStatus & " </td>")
                                    ' The bed's own flag picks the legend here, because this
                                    ' branch draws VIP and non-VIP beds alike.
                                    If dr("BDC_VIPBED") = "Y" Then
                                        sb.AppendLine("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>")
                                    Else
                                        sb.AppendLine("<td></td></tr>")
                                    End If

                                Else
                                    ' This is the plain-style form of the row above, also left
                                    ' open for the VIP cell.
                                    sb.AppendLine("<tr class='bedrow' style='cursor:pointer; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                               JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                               "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                               "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                               "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & ">" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span> " & occupStatus & " </td>")
                                    ' Each path closes the row with exactly one final cell, so
                                    ' every drawn row has four cells under the four headers.
                                    If dr("BDC_VIPBED") = "Y" Then
                                        sb.AppendLine("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>")
                                    Else
                                        sb.AppendLine("<td></td></tr>")
                                    End If
                                End If
                            End If
                        Else
                            ' For a patient whose type is neither VV nor VI, an empty
                            ' selectionStatus hides VIP beds. Only rows with BDC_VIPBED other than
                            ' "Y" are drawn.
                            If dr("BDC_VIPBED") <> "Y" And selectionStatus = "" Then
                                If classname = "O" Then
                                    ' This uses the same highlighted layout as the selection
                                    ' branches, with the S marker after the room type alias.
                                    sb.AppendLine("<tr class='bedrow' style='cursor:pointer;  background-color:#7ebdf3; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                                       JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                                       "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                                       "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                                       "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & " >" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td style='text-decoration: none;' class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td style='text-decoration: none;'  class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span> " & occupStatus & " </td>")
                                    If dr("BDC_VIPBED") = "Y" Then
                                        sb.AppendLine("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>")
                                    Else
                                        sb.AppendLine("<td></td></tr>")
                                    End If
                                Else
                                    sb.AppendLine("<tr class='bedrow' style='cursor:pointer; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                                       JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                                       "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                                       "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                                       "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & ">" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span> " & occupStatus & " </td>")
                                    If dr("BDC_VIPBED") = "Y" Then
                                        sb.AppendLine("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>")
                                    Else
                                        sb.AppendLine("<td></td></tr>")
                                    End If
                                End If
                            ElseIf selectionStatus <> "" Then
                                ' A non-empty selectionStatus lists all beds for a non-VIP patient
                                ' too, the same as for a VIP patient.
                                If classname = "O" Then
                                    sb.AppendLine("<tr class='bedrow' style='cursor:pointer;  background-color:#7ebdf3; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                               JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                               "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                               "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                               "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & " >" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td style='text-decoration: none;' class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td style='text-decoration: none;'  class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span> " & occupStatus & " </td>")
                                    If dr("BDC_VIPBED") = "Y" Then
                                        sb.AppendLine("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>")
                                    Else
                                        sb.AppendLine("<td></td></tr>")
                                    End If

                                Else
                                    sb.AppendLine("<tr class='bedrow' style='cursor:pointer; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                               JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                               "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                               "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                               "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & ">" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span> " & occupStatus & " </td>")
                                    If dr("BDC_VIPBED") = "Y" Then
                                        sb.AppendLine("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>")
                                    Else
                                        sb.AppendLine("<td></td></tr>")
                                    End If
                                End If
                            End If
                        End If
                    Else

                        ' When no patient row was found, the same two row styles apply, and
                        ' occupStatus stays empty because it was never set.
                        If classname = "O" Then
                            ' The bed flag alone decides the VIP cell, since every bed is drawn in
                            ' this branch.
                            sb.AppendLine("<tr class='bedrow' style='cursor:pointer; background-color:#7ebdf3; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                               JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                               "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                               "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                               "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & " >" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td style='text-decoration: none;' class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td style='text-decoration: none;'  class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span> " & occupStatus & " </td>")
                            If dr("BDC_VIPBED") = "Y" Then
                                sb.AppendLine("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>")
                            Else
                                sb.AppendLine("<td></td></tr>")
                            End If
                        Else
                            ' This plain form is used for any state other than "O", including a
                            ' null BDC_OCCUP mapped to an empty string.
                            sb.AppendLine("<tr class='bedrow' style='cursor:pointer; border-bottom:1px solid #e1e1e1' tabindex='" & i & "' onclick=""javascript:InsertBed('" &
                               JsArg(dr("BDC_NO")) & "','" & JsArg(dr("BD_CODE")) &
                               "','" & JsArg(dr("NS_CODE")) & "','" & JsArg(dr("NSC_DESC")) & "','" & JsArg(dr("RC_CODE")) &
                               "','" & JsArg(dr("RCC_DESC")) & "','" & JsArg(dr("RT_CODE")) & "','" & JsArg(dr("RTC_DESC")) & "','" & JsArg(dr("BDC_ALLOWCATGCHANGE")) & "','" & JsArg(dr("BDC_SHAREDBED")) & "');""" & ">" &
                               "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & ">" & HighlightSearchText(dr("BDC_NO").ToString(), searchval) & "</td>" & "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("NSC_ALIAS").ToString(), searchval) & "</span></td>" &
                                           "<td class='trclassUOM' tabindex='" & i & "' id=row_" & rowcnt & "><span>" & HighlightSearchText(dr("RTC_ALIAS").ToString(), searchval) & "</span> " & occupStatus & " </td>")
                            If dr("BDC_VIPBED") = "Y" Then
                                sb.AppendLine("<td style='text-align:center'><div id='viplegend' class='VIP'>VIP</div></td></tr>")
                            Else
                                sb.AppendLine("<td></td></tr>")
                            End If
                        End If
                    End If

                    ' Only a bed that was drawn takes the next row number.
                    If sb.Length > rowStart Then i = i + 1 : rowcnt = rowcnt + 1
                Next
                ' The table is closed here. If every bed was filtered out, the table is still
                ' written with its headers and an empty body, not the No Data Found list.
                If dt.Rows.Count > 0 Then

                    sb.AppendLine("</tbody></table>")
                End If
                ' All the markup is written in one call, so an exception while building rows sends
                ' nothing from this method.
                Response.Write(sb.ToString())
            Else

                ' This is reached only when GettingBedDetails returns no rows. A list with a
                ' single red message takes the place of the table.
                sb.AppendLine("<Ul>")
                sb.AppendLine("<li><a><span style='color:red'>No Data Found</span></a></li>")
                sb.AppendLine("</Ul>")
                Response.Write(sb.ToString())
            End If
        Catch ex As Exception
            ' The exception is logged with the method name and request URL and is not rethrown, so
            ' the caller gets no markup from this method.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region '-----------End


#End Region '-----------END IP Bed Managment


End Class
