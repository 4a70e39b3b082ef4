Imports Cylaza.Mediware.CAS.Domain
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Text.RegularExpressions

Partial Public Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Builds an eight-column table of ER medications for the given key and returns it as a string,
    ''' unlike the list builders below, which write straight to the response. The result is an empty
    ''' string when the key is zero or negative or when no rows come back, so callers can test for
    ''' "" in both cases. Each column writes &amp;nbsp; for a null value, so every row keeps exactly
    ''' eight cells under the header.
    ''' </summary>
    Public Function GetERMedicationsTable(ByVal nOpnKey As Long) As String

        Dim objPrescriptionBLL As New Cylaza.Mediware.CAS.Domain.PrescriptionBLL
        Dim os As String = ""
        ' A key of zero or less skips the lookup entirely, and os keeps its initial empty value.
        If nOpnKey > 0 Then

            Dim dtERMedications As New DataTable
            Dim dtUser As DataTable
            Dim objUserProfileBLL As UserProfileBLL
            dtERMedications = objPrescriptionBLL.LoadERMedications(nOpnKey)
            ' The header is emitted only when rows exist, so an empty result never produces a bare
            ' header table.
            If (dtERMedications.Rows.Count > 0) Then
                os = "<table width='100%' class='TableData FS11 TableDataHover' align='center' cellpadding='0' cellspacing='1'>"
                os = os & " <tr>"
                os = os & "<th class='TableHead'>Time ordered</th>"
                os = os & "<th class='TableHead'>Medication</th>"
                os = os & "<th class='TableHead'>Dose</th>"
                os = os & "<th class='TableHead'>Route</th>"
                os = os & "<th class='TableHead'>Ordered by</th>"
                os = os & "<th class='TableHead'>Checked by/ ID #</th>"
                os = os & "<th class='TableHead'>Given by RN/ ID#</th>"
                os = os & "<th class='TableHead'>Time given</th>"
                os = os & "</tr>"

                For Each dr As DataRow In dtERMedications.Rows
                    os = os & "<tr>"
                    If Not IsDBNull(dr("EditTime")) Then
                        ' The time uses the invariant culture and a 12-hour clock with an AM/PM
                        ' marker. For example, 14:05:09 renders as "02:05:09 PM" after the
                        ' day/month/year part. GivenTime below uses the same pattern, so the two
                        ' columns read alike.
                        os = os & "<td>" & (CType(dr("EditTime"), Date).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)) & "</td>"
                    Else
                        os = os & "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(dr("FullMedicineName")) Then
                        os = os & "<td>" & HttpUtility.HtmlEncode((dr("FullMedicineName")).ToString()) & "</td>"
                    Else
                        os = os & "<td>&nbsp;</td>"
                    End If

                    If Not IsDBNull(dr("Dosage")) Then
                        os = os & "<td align='center'>" & HttpUtility.HtmlEncode(dr("Dosage").ToString() & "") & "</td>"
                    Else
                        os = os & "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(dr("Route")) Then
                        os = os & "<td>" & HttpUtility.HtmlEncode((dr("Route")).ToString()) & "</td>"
                    Else
                        os = os & "<td>&nbsp;</td>"
                    End If

                    If Not IsDBNull(dr("OrderedDoc")) Then
                        os = os & "<td>" & HttpUtility.HtmlEncode(dr("OrderedDoc").ToString() & "") & "</td>"
                    Else
                        os = os & "<td>&nbsp;</td>"
                    End If

                    ' A new BLL object and table are created for every row. CheckedBy and GivenBy
                    ' each trigger their own user query, so a table of n rows can run up to 2n
                    ' lookups.
                    objUserProfileBLL = New UserProfileBLL()
                    dtUser = New DataTable
                    If Not IsDBNull(dr("CheckedBy")) Then

                        ' CheckedBy holds a user code. It is trimmed and its single quotes are
                        ' doubled before it goes into the filter text, and only the first matching
                        ' row's UserShortName is shown. A code with no match gives an empty cell
                        ' rather than the raw code.
                        dtUser = objUserProfileBLL.GetDatatable("A.US_CODE = '" & dr("CheckedBy").Trim().Replace("'", "''") & "'")
                        If dtUser.Rows.Count > 0 Then
                            os = os & "<td>" & HttpUtility.HtmlEncode(dtUser.Rows(0)("UserShortName").ToString() & "") & "</td>"
                        Else
                            os = os & "<td>&nbsp;</td>"
                        End If
                    Else
                        os = os & "<td>&nbsp;</td>"
                    End If
                    ' Same lookup as CheckedBy, for the user who gave the dose. dtUser is
                    ' overwritten here, so the two lookups never mix results.
                    If Not IsDBNull(dr("GivenBy")) Then

                        dtUser = objUserProfileBLL.GetDatatable("A.US_CODE = '" & dr("GivenBy").Trim().Replace("'", "''") & "'")
                        If dtUser.Rows.Count > 0 Then
                            os = os & "<td>" & HttpUtility.HtmlEncode(dtUser.Rows(0)("UserShortName").ToString() & "") & "</td>"
                        Else
                            os = os & "<td>&nbsp;</td>"
                        End If

                    Else
                        os = os & "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(dr("GivenTime")) Then
                        os = os & "<td>" & (CType(dr("GivenTime"), Date).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)) & "</td>"
                    Else
                        os = os & "<td>&nbsp;</td>"
                    End If
                    os = os & "</tr>"
                Next
                os = os & "</table>"
            End If
        End If
        Return os
    End Function
    ''' <summary>
    ''' Writes the nursing stations returned for the user, unit, page and search word as a list of
    ''' links. The &lt;Ul&gt; wrapper is added only when rows exist, so an empty result writes
    ''' nothing. On an exception the error is only logged, and because the response is written last,
    ''' nothing is sent.
    ''' </summary>
    Private Sub LoadNursingStation(Optional ByVal usCode As String = "", Optional ByVal oucode As String = "", Optional ByVal pagefrom As String = "", Optional ByVal sWord As String = "")
        Dim objAdmin As New IPAdmissionBLL
        Dim dtNS As New DataTable
        Dim sbHtml As New Text.StringBuilder
        Try
            dtNS = objAdmin.GetNursingStations(usCode, oucode, pagefrom, sWord)
            If dtNS.Rows.Count > 0 Then
                sbHtml.AppendLine("<Ul>")
            End If
            For Each Ds As DataRow In dtNS.Rows
                ' Each link passes the description first and the code second to SetNSValues. The
                ' visible text is the description passed through HighlightSearchText with the same
                ' search word.
                sbHtml.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:SetNSValues('" + JsArg(Ds("NSC_DESC")) + "','" & JsArg(Ds("NS_CODE")) & "');"">" + HighlightSearchText(Ds("NSC_DESC").ToString(), sWord) & "</a></li>")
            Next

            If dtNS.Rows.Count > 0 Then
                sbHtml.AppendLine("</Ul>")
            End If
            Response.Write(sbHtml.ToString)
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Writes a fixed four-item gender picker. Id chooses the client callback: InsertGender for the
    ''' child-details field and InsertGender2 for the still-birth field. Any other Id writes an
    ''' empty response. Here "O" is labelled "Others", while GetIp_List shows it as "Other".
    ''' </summary>
    Public Sub IP_GetGender(ByVal Id As String, ByVal seachval As String)
        Dim strGen As New Text.StringBuilder
        Dim Gender1 As String = "Male"
        Dim Gender2 As String = "Female"
        Dim Gender3 As String = "Transgender"
        Dim Gender4 As String = "Others"
        Dim GenderValue1 As String = "M"
        Dim GenderValue2 As String = "F"
        Dim GenderValue3 As String = "T"
        Dim GenderValue4 As String = "O"


        If Id = "rptChildDetails_txtGender" Then
            ' Doubling as a JavaScript escape, the quote replace turns ' into \'. None of the four
            ' labels has an apostrophe today, so it only matters if a label changes. The codes M,
            ' F, T and O are written unescaped.
            strGen.AppendLine("<Ul><li><a href='javascript:void(0)' onclick=""javascript:InsertGender('" + Gender1.ToString().Replace("'", "\'") + "','" & GenderValue1 & "');"">" + HighlightSearchText(Gender1.ToString(), seachval) + "</a></li>")
            strGen.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertGender('" + Gender2.ToString().Replace("'", "\'") + "','" & GenderValue2 & "');"">" + HighlightSearchText(Gender2.ToString(), seachval) + "</a></li>")
            strGen.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertGender('" + Gender3.ToString().Replace("'", "\'") + "','" & GenderValue3 & "');"">" + HighlightSearchText(Gender3.ToString(), seachval) + "</a></li>")
            strGen.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertGender('" + Gender4.ToString().Replace("'", "\'") + "','" & GenderValue4 & "');"">" + HighlightSearchText(Gender4.ToString(), seachval) + "</a></li></Ul>")

        ElseIf Id = "rptStillBirth_txtSBGender" Then

            strGen.AppendLine("<Ul><li><a href='javascript:void(0)' onclick=""javascript:InsertGender2('" + Gender1.ToString().Replace("'", "\'") + "','" & GenderValue1 & "');"">" + HighlightSearchText(Gender1.ToString(), seachval) + "</a></li>")
            strGen.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertGender2('" + Gender2.ToString().Replace("'", "\'") + "','" & GenderValue2 & "');"">" + HighlightSearchText(Gender2.ToString(), seachval) + "</a></li>")
            strGen.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertGender2('" + Gender3.ToString().Replace("'", "\'") + "','" & GenderValue3 & "');"">" + HighlightSearchText(Gender3.ToString(), seachval) + "</a></li>")
            strGen.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertGender2('" + Gender4.ToString().Replace("'", "\'") + "','" & GenderValue4 & "');"">" + HighlightSearchText(Gender4.ToString(), seachval) + "</a></li></Ul>")
        End If

        Response.Write(strGen.ToString)
    End Sub
    ''' <summary>
    ''' Lists doctors for one hospital code whose name contains the search text, as links that call
    ''' InsertDoctor with name then code. The search text is upper-cased and its quotes are doubled
    ''' before it goes into the LIKE pattern. For example, "o'neil" becomes '%O''NEIL%'.
    ''' </summary>
    Public Sub IP_DoctorList(hocode As String, ByVal seachval As String)
        Dim objOpPettyCash As New OPPettyCashBLL
        Dim dtDoclist As New DataTable
        Dim sbtable As New Text.StringBuilder
        Try
            Dim sWhere = " (DOCTOR_MULTI.MH_CODE='" & hocode.Replace("'", "''") & "')   and doctor.DOC_NAME like '%" & seachval.ToUpper.Replace("'", "''") & "%'"
            dtDoclist = objOpPettyCash.GeDoctorList(sWhere)
            If dtDoclist.Rows.Count > 0 Then
                sbtable.AppendLine("<Ul>")
            End If
            For Each drpro As DataRow In dtDoclist.Rows
                sbtable.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDoctor('" + JsArg(drpro("DOC_NAME")) + "','" & JsArg(drpro("DO_CODE")) & "');"">" + HighlightSearchText(drpro("DOC_NAME").ToString(), seachval) & "</a></li>")
            Next

            If dtDoclist.Rows.Count > 0 Then
                sbtable.AppendLine("</Ul>")
            End If
            Response.Write(sbtable.ToString)
        Catch ex As Exception

            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' Same filter, query and markup as IP_DoctorList. Only the client callback differs
    ''' (InsertDoctor2), so a change to the filter must be copied to all three doctor lists.
    ''' </summary>
    Public Sub IP_DoctorList2(hocode As String, ByVal seachval As String)
        Dim objOpPettyCash As New OPPettyCashBLL
        Dim dtDoclist As New DataTable
        Dim sbtable As New Text.StringBuilder
        Try
            Dim sWhere = " (DOCTOR_MULTI.MH_CODE='" & hocode.Replace("'", "''") & "')   and doctor.DOC_NAME like '%" & seachval.ToUpper.Replace("'", "''") & "%'"
            dtDoclist = objOpPettyCash.GeDoctorList(sWhere)
            If dtDoclist.Rows.Count > 0 Then
                sbtable.AppendLine("<Ul>")
            End If
            For Each drpro As DataRow In dtDoclist.Rows
                sbtable.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDoctor2('" + JsArg(drpro("DOC_NAME")) + "','" & JsArg(drpro("DO_CODE")) & "');"">" + HighlightSearchText(drpro("DOC_NAME").ToString(), seachval) + "</a></li>")
            Next

            If dtDoclist.Rows.Count > 0 Then
                sbtable.AppendLine("</Ul>")
            End If
            Response.Write(sbtable.ToString)
        Catch ex As Exception

            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' Third copy of the doctor list, for the still-birth form, with SBInsertDoctor as the
    ''' callback.
    ''' </summary>
    Public Sub IP_StillBirthDoctorList(hocode As String, ByVal seachval As String)
        Dim objOpPettyCash As New OPPettyCashBLL
        Dim dtDoclist As New DataTable
        Dim sbtable As New Text.StringBuilder
        Try
            Dim sWhere = " (DOCTOR_MULTI.MH_CODE='" & hocode.Replace("'", "''") & "')   and doctor.DOC_NAME like '%" & seachval.ToUpper.Replace("'", "''") & "%'"
            dtDoclist = objOpPettyCash.GeDoctorList(sWhere)
            If dtDoclist.Rows.Count > 0 Then
                sbtable.AppendLine("<Ul>")
            End If
            For Each drpro As DataRow In dtDoclist.Rows
                sbtable.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:SBInsertDoctor('" + JsArg(drpro("DOC_NAME")) + "','" & JsArg(drpro("DO_CODE")) & "');"">" + HighlightSearchText(drpro("DOC_NAME").ToString(), seachval) + "</a></li>")
            Next

            If dtDoclist.Rows.Count > 0 Then
                sbtable.AppendLine("</Ul>")
            End If
            Response.Write(sbtable.ToString)
        Catch ex As Exception

            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub


    ''' <summary>
    ''' The search text goes to GetICDSCategory unchanged. Each result becomes a link that calls
    ''' IcdsCategory with the category description then its code.
    ''' </summary>
    Public Sub IP_ICDSCategoryList(ByVal seachval As String)
        Dim objAdmin As New IPAdmissionBLL
        Dim dtNS As New DataTable
        Dim sbHtml As New Text.StringBuilder
        Try
            dtNS = objAdmin.GetICDSCategory(seachval)
            If dtNS.Rows.Count > 0 Then
                sbHtml.AppendLine("<Ul>")
            End If
            For Each Ds As DataRow In dtNS.Rows
                sbHtml.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:IcdsCategory('" & JsArg(Ds("ITC_DESC")) & "','" & JsArg(Ds("IT_CODE")) & "');"">" & HighlightSearchText(Ds("ITC_DESC").ToString(), seachval) & "</a></li>")
            Next

            If dtNS.Rows.Count > 0 Then
                sbHtml.AppendLine("</Ul>")
            End If
            Response.Write(sbHtml.ToString)
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Lists ICD descriptions in a category. Each line shows the code padded to 12 characters, a
    ''' space and the description, with every search word wrapped in a red span. The link passes the
    ''' description, category description, category code and code, in that order.
    ''' </summary>
    Public Sub IP_ICDSDescriptionList(ByVal icdscat As String, ByVal searchval As String)
        Dim objAdmin As New IPAdmissionBLL
        Dim dtNS As New DataTable
        Dim sbHtml As New Text.StringBuilder
        Dim SearchValueDescription As String = ""
        Dim strWord() As String
        Dim sIndex As Integer

        Try

            ' A null search becomes "", so both the query and the Split below get a string. An
            ' empty search yields one empty word, which the length check skips, so nothing is
            ' marked.
            If (IsNothing(searchval)) Then
                searchval = ""
            End If


            dtNS = objAdmin.GetICDSDescription(icdscat, "", searchval)
            If dtNS.Rows.Count > 0 Then
                sbHtml.AppendLine("<Ul>")
            End If
            For Each Ds As DataRow In dtNS.Rows

                ' Split uses a single space, so runs of spaces produce empty words. The length
                ' check below ignores them.
                strWord = searchval.Split(" ")
                ' The text is HTML-encoded before matching, and each word is encoded the same way.
                ' This lets a word such as "a&b" still match the encoded "a&amp;b" in the
                ' description. For example, code "A01" becomes "A01" plus nine padding spaces,
                ' then one space, then the description.
                SearchValueDescription = HttpUtility.HtmlEncode(Ds("Code").ToString().PadRight(12, " ") & " " & Ds("ICDSDescription").ToString())

                For sIndex = 0 To strWord.Count - 1
                    If (strWord(sIndex).Length > 0) Then
                        ' $0 re-inserts the matched text, so its original casing is kept. For
                        ' example, the word "fev" on "Fever" gives "<<Fev>>er". Matching is
                        ' case-insensitive, and each later word is applied to the already-marked
                        ' string.
                        SearchValueDescription = Text.RegularExpressions.Regex.Replace(SearchValueDescription, Regex.Escape(HttpUtility.HtmlEncode(strWord(sIndex))), "<<$0>>", Text.RegularExpressions.RegexOptions.IgnoreCase)
                    End If
                Next
                ' Encoding turned every < and > into entities, so the only "<<" and ">>" left are
                ' the placeholders. They are swapped for span tags only after all words are
                ' processed, so no word is ever matched against span markup.
                SearchValueDescription = SearchValueDescription.Replace("<<", "<span style='color:red'>")
                SearchValueDescription = SearchValueDescription.Replace(">>", "</span>")
                sbHtml.AppendLine("<li><a href=""javascript:IcdsDesc('" & JsArg(Ds("ICDSDescription")) & "','" & JsArg(Ds("ITC_DESC")) & "','" & JsArg(Ds("IT_CODE")) & "','" & JsArg(Ds("Code")) & "');"">" & SearchValueDescription & "</a></li>")
            Next

            If dtNS.Rows.Count > 0 Then
                sbHtml.AppendLine("</Ul>")
            End If
            ' This inner handler logs a failure while writing the response. Query or build
            ' failures reach the outer handler. Both use the same log format, so the log alone
            ' does not show which stage failed.
            Try

                Response.Write(sbHtml.ToString)
            Catch ex As Exception
                Dim objGen As New GenFunction
                objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            End Try
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes &lt;Option&gt; elements for a counter select. The "----Select------" entry with value
    ''' 0 is always first, so an empty result still yields one selectable option. Each option's
    ''' value is CN_CODE and its text is the encoded CNC_DESC.
    ''' </summary>
    Public Sub IP_SetBLBindCounter(ByVal MHCode As String)
        Dim objAdmin As New IPAdmissionBLL
        Dim dt As New DataTable
        Dim sbtable As New Text.StringBuilder
        dt = objAdmin.GetCounter(MHCode)
        sbtable.AppendLine("<Option value=0>----Select------</Option>")
        If dt.Rows.Count > 0 Then
            For Each drpro As DataRow In dt.Rows
                sbtable.AppendLine("<Option value=" _
                               & drpro("CN_CODE").ToString() _
                               & ">" & HttpUtility.HtmlEncode(drpro("CNC_DESC").ToString()) _
                               & "</Option>")
            Next
        End If
        Response.Write(sbtable)
    End Sub
    ''' <summary>
    ''' Stores the hospital code under HoCode and returns it unchanged. The counter code is stored
    ''' under both IpCounter and IpCounterCode, and the name under both CounterName and
    ''' IPCounterName. Code reading either key of a pair sees the same value, so an update must set
    ''' both keys together.
    ''' </summary>
    Private Function IP_SetMHCodeSession(ByVal MHCode As String, ByVal CNRCode As String, ByVal countername As String) As String
        Session.Add("HoCode", MHCode)
        Session.Add("IpCounter", CNRCode)
        Session.Add("IpCounterCode", CNRCode)
        Session.Add("CounterName", countername)
        Session.Add("IPCounterName", countername)
        Return MHCode
    End Function

End Class
