Imports System.Web
Imports System.Web.Services
Imports System.IO
Imports System.Web.Script.Services
Imports System.Text
Imports System.Text.RegularExpressions
Imports Cylaza.Mediware.CAS.Domain

Partial Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
#Region "IP PageBa Methods"


#Region "IP Petty Cash"
    ''' <summary>
    ''' Answers lookups for doctors, admission types and reasons, relations, packages, schemes, ID
    ''' types, petty cash descriptions and procedure categories by writing HTML fragments straight
    ''' to the response. Each method asks a business-layer object for a DataTable and wraps the rows
    ''' in a &lt;Ul&gt; of links that call a client-side Insert function with the row's values
    ''' passed through JsArg. It highlights the search value in the visible text through
    ''' HighlightMatch. Nothing is returned: the fragment, written with one Response.Write, is the
    ''' only output, and failures are logged and swallowed. The methods share no state beyond the
    ''' page's Response, so they can be called in any order, and IRequiresSessionState makes session
    ''' state available to this page.
    ''' </summary>
    Private Sub IP_GetDoctor(ByVal mhcode As String, ByVal searchval As String)
        Dim objGenFun As New GenFunction
        Dim IPAdmissionBLL As New IPAdmissionBLL()
        Dim id As New DataTable
        Dim stringval As New StringBuilder()
        Try
            ' Doctors are looked up by mhcode and searchval together; searchval is also
            ' highlighted in each name.
            id = IPAdmissionBLL.GetMultiDoctor(mhcode, searchval)
            If id.Rows.Count > 0 Then
                ' The <Ul> wrapper is emitted only when rows exist, so a search with no match
                ' writes an empty string and the client gets an empty list.
                stringval.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In id.Rows
                ' InsertDoctor receives the doctor name, then the doctor code, each passed through
                ' JsArg before being placed inside single quotes.
                stringval.AppendLine("<li><a href=""javascript:InsertDoctor('" & JsArg(dr("DOC_NAME")) & "','" & JsArg(dr("DO_CODE")) & "');"">" & HighlightMatch(dr("DOC_NAME").ToString(), searchval) & "</a></li>")
            Next
            If id.Rows.Count > 0 Then
                stringval.AppendLine("</Ul>")
            End If
            ' The fragment is written once at the end, so an exception during the loop produces no
            ' partial markup, only a log entry.
            Response.Write(stringval.ToString)
        Catch ex As Exception
            ' The log line records method name, message and raw URL; the exception is then
            ' swallowed and the response stays empty.
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same query and markup as IP_GetDoctor. Only the client callback differs,
    ''' InsertSearchDoctor instead of InsertDoctor, so the chosen doctor reaches a different client
    ''' handler.
    ''' </summary>
    Private Sub IP_GetSearchDoctor(ByVal mhcode As String, ByVal searchval As String)
        Dim objGenFun As New GenFunction
        Dim IPAdmissionBLL As New IPAdmissionBLL()
        Dim id As New DataTable
        Dim stringval As New StringBuilder()
        Try
            id = IPAdmissionBLL.GetMultiDoctor(mhcode, searchval)
            If id.Rows.Count > 0 Then
                stringval.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In id.Rows
                stringval.AppendLine("<li><a href=""javascript:InsertSearchDoctor('" & JsArg(dr("DOC_NAME")) & "','" & JsArg(dr("DO_CODE")) & "');"">" & HighlightMatch(dr("DOC_NAME").ToString(), searchval) & "</a></li>")
            Next
            If id.Rows.Count > 0 Then
                stringval.AppendLine("</Ul>")
            End If
            Response.Write(stringval.ToString)
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' GetAdmissionType takes no filter, so every admission type is listed; searchval only decides
    ''' which text is highlighted.
    ''' </summary>
    Private Sub IP_GetAdmissionType(ByVal searchval As String)
        Dim objGenFun As New GenFunction
        Dim IPAdmissionBLL As New IPAdmissionBLL()
        Dim id As New DataTable
        Dim stringval As New StringBuilder()
        Try
            id = IPAdmissionBLL.GetAdmissionType()
            If id.Rows.Count > 0 Then
                stringval.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In id.Rows
                stringval.AppendLine("<li><a href=""javascript:InsertAdmissionType('" & JsArg(dr("ADC_DESCRIPTION")) & "','" & JsArg(dr("AD_CODE")) & "');"">" & HighlightMatch(dr("ADC_DESCRIPTION").ToString(), searchval) & "</a></li>")
            Next
            If id.Rows.Count > 0 Then
                stringval.AppendLine("</Ul>")
            End If
            Response.Write(stringval.ToString)
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reasons are filtered by searchval; besides description and code, the link passes RSN_DAYS as
    ''' a third argument to InsertReasonForAdmission.
    ''' </summary>
    Private Sub IP_GetReasonForAdmissionType(ByVal searchval As String)
        Dim objGenFun As New GenFunction
        Dim IPAdmissionBLL As New IPAdmissionBLL()
        Dim id As New DataTable
        Dim stringval As New StringBuilder()
        Try
            id = IPAdmissionBLL.GetReasonForAdmissionType(searchval)
            If id.Rows.Count > 0 Then
                stringval.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In id.Rows
                stringval.AppendLine("<li><a href=""javascript:InsertReasonForAdmission('" & JsArg(dr("RSC_DESC")) & "','" & JsArg(dr("RS_CODE")) & "','" & JsArg(dr("RSN_DAYS")) & "');"">" & HighlightMatch(dr("RSC_DESC").ToString(), searchval) & "</a></li>")
            Next
            If id.Rows.Count > 0 Then
                stringval.AppendLine("</Ul>")
            End If
            Response.Write(stringval.ToString)
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Relations come from SettingsBLL rather than IPAdmissionBLL, filtered by sWord with an empty
    ''' second argument.
    ''' </summary>
    Private Sub IP_RelationsList(ByVal sWord As String)
        Dim strgenfun As New GenFunction
        Dim objSysSettings As New SettingsBLL()
        Dim dtresult As New DataTable
        Dim strval As New StringBuilder

        Try
            dtresult = objSysSettings.GetRelations(sWord, "")
            If dtresult.Rows.Count > 0 Then
                strval.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dtresult.Rows
                ' The code comes first and the relationship text second, the reverse of
                ' InsertDoctor's name-then-code order, so the client handler must expect that
                ' order.
                strval.AppendLine("<li><a href=""javascript:InsertSpouceRelation('" & JsArg(dr("RELATIONCODE")) & "','" & JsArg(dr("RELATIONSHIP")) & "');"">" & HighlightMatch(dr("RELATIONSHIP").ToString(), sWord) & "</a></li>")
            Next
            If dtresult.Rows.Count > 0 Then
                strval.AppendLine("</Ul>")
            End If
            Response.Write(strval.ToString)
        Catch ex As Exception
            strgenfun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Packages are filtered by sWord with an empty second argument; InsertPackage also receives
    ''' the Amount column as its third argument.
    ''' </summary>
    Private Sub IP_GetPackage(ByVal sWord As String)
        Dim strgenfun As New GenFunction
        Dim objRcmd As New IPAdmissionBLL()
        Dim dtresult As New DataTable
        Dim strval As New StringBuilder()
        Try
            dtresult = objRcmd.GetDatatableForPackage(sWord, "")
            If dtresult.Rows.Count > 0 Then
                strval.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dtresult.Rows
                strval.AppendLine("<li><a href=""javascript:InsertPackage('" & JsArg(dr("PKC_DESC")) & "','" & JsArg(dr("PK_CODE")) & "','" & JsArg(dr("Amount")) & "');"">" & HighlightMatch(dr("PKC_DESC").ToString(), sWord) & "</a></li>")
            Next
            If dtresult.Rows.Count > 0 Then
                strval.AppendLine("</Ul>")
            End If
            Response.Write(strval.ToString)
        Catch ex As Exception
            strgenfun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Schemes are filtered by sWord; InsertPtScheme gets the scheme code first, then the
    ''' description.
    ''' </summary>
    Private Sub SchemeList(ByVal sWord As String)
        Dim strgenfun As New GenFunction
        Dim objIPBLL As New IPAdmissionBLL()
        Dim dtresult As New DataTable
        Dim strval As New StringBuilder

        Try
            dtresult = objIPBLL.GetAllScheme(sWord)
            If dtresult.Rows.Count > 0 Then
                strval.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dtresult.Rows
                strval.AppendLine("<li><a href=""javascript:InsertPtScheme('" & JsArg(dr("SC_CODE")) & "','" & JsArg(dr("SCC_DESC")) & "');"">" & HighlightMatch(dr("SCC_DESC").ToString(), sWord) & "</a></li>")
            Next
            If dtresult.Rows.Count > 0 Then
                strval.AppendLine("</Ul>")
            End If
            Response.Write(strval.ToString)
        Catch ex As Exception
            strgenfun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' ID types are filtered by searchval; InsertID gets code then description, and only the
    ''' description is highlighted.
    ''' </summary>
    Private Sub IP_Getid(ByVal searchval As String)
        Dim objGenFun As New GenFunction
        Dim objIPBLL As New IPAdmissionBLL()
        Dim id As New DataTable
        Dim stringval As New StringBuilder()
        Try
            id = objIPBLL.GetID(searchval)
            If id.Rows.Count > 0 Then
                stringval.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In id.Rows
                stringval.AppendLine("<li><a href=""javascript:InsertID('" & JsArg(dr("ID_CODE")) & "','" & JsArg(dr("IDC_DESC")) & "');"">" & HighlightMatch(dr("IDC_DESC").ToString(), searchval) & "</a></li>")
            Next
            If id.Rows.Count > 0 Then
                stringval.AppendLine("</Ul>")
            End If
            Response.Write(stringval.ToString)
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Descriptions come from IPPettyCashBLL. The list call receives an empty string, so sWord only
    ''' affects highlighting, and with the default empty sWord each description is just
    ''' HTML-encoded.
    ''' </summary>
    Private Sub IP_Description(Optional ByVal sWord As String = "")
        Dim strgenfun As New GenFunction
        Dim objRcmd As New IPPettyCashBLL()
        Dim dtresult As New DataTable
        Dim strval As New StringBuilder()
        Try
            dtresult = objRcmd.GeDescriptionList("")
            If dtresult.Rows.Count > 0 Then
                strval.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dtresult.Rows
                strval.AppendLine("<li><a href=""javascript:InsertDescription('" & JsArg(dr("PtC_DESCRIPTION")) & "','" & JsArg(dr("PtC_CODE")) & "');"">" & HighlightMatch(dr("PtC_DESCRIPTION").ToString(), sWord) & "</a></li>")
            Next
            If dtresult.Rows.Count > 0 Then
                strval.AppendLine("</Ul>")
            End If
            Response.Write(strval.ToString)
        Catch ex As Exception
            strgenfun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Public, unlike the other lookups here; categories are fetched from IPHeadBLL using seachval.
    ''' </summary>
    Public Sub getprocategory(ByVal mhcode As String, seachval As String)
        Dim objbuild As New IPHeadBLL()
        Dim idSeries As New DataTable()
        Dim sstring As New StringBuilder
        Try
            idSeries = objbuild.getprocategory(seachval)
            If idSeries.Rows.Count > 0 Then
                sstring.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In idSeries.Rows
                ' The anchor keeps a void href and runs Insertcategory from onclick, passing
                ' description then code.
                sstring.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:Insertcategory('" & JsArg(dr("PCC_DESC")) & "','" & JsArg(dr("PC_CODE")) & "');"">" & HighlightMatch(dr("PCC_DESC").ToString(), seachval) & "</a></li>")
            Next
            If idSeries.Rows.Count > 0 Then
                sstring.AppendLine("</Ul>")
            End If
            Response.Write(sstring.ToString)
        Catch ex As Exception
            ' The logger is created only once an exception has been caught.
            Dim st As New GenFunction
            st.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to HighlightSearchText of this partial class, so both highlighting names give
    ''' identical output. The text is HTML-encoded and each case-insensitive literal match is
    ''' wrapped in a red span, and an empty searchval yields the encoded text only.
    ''' </summary>
    Private Shared Function HighlightMatch(ByVal text As String, ByVal searchval As String) As String
        Return HighlightSearchText(text, searchval)
    End Function


#End Region

End Class
