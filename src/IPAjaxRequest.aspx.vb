' Answers AJAX lookups for the inpatient screens, using the ReqType request value to pick one
' handler method of this page. Each request first needs a UserCode in session. It then loads the
' hospital's decimal setting into a page field. Finally it passes the named request values to the
' matching handler. Any exception from the lookup or a handler is logged and not rethrown, so the
' caller gets whatever output was written before the failure.
Imports System
Imports System.Web
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.XPath
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Linq
Imports System.Web.Services
Imports System.Web.Services.Protocols

Partial Public Class IP_IPAjaxRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Count of decimal places for the hospital, set on every request in Page_Load before any
    ''' handler runs.
    ''' </summary>
    Dim decimalCount As Decimal

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Request(...) reads from query string, form, cookies and server variables, so callers may
    ''' send these parameters by GET or POST.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Len of a missing session value is 0, so both an absent and an empty UserCode end the
        ' request with a plain-text message and skip all handlers.
        If Len(Session("UserCode")) <= 0 Then
            Response.Write("Session Expired.")
            Exit Sub
        End If
        Try
            Dim hosp As New HospitalDto
            Dim BoHospital As New HospitalBLL()
            Dim Criteria As New Criteria()
            ' With an empty result, ElementAtOrDefault(0) returns Nothing, and the next line then
            ' throws, which the Catch logs, and no handler runs.
            hosp = BoHospital.Retrieve(Criteria).ElementAtOrDefault(0)
            ' A non-numeric HospitalDecimal makes CDec throw and is logged the same way; a value
            ' such as "3" gives decimalCount = 3.
            If hosp.HospitalDecimal <> "" Then
                decimalCount = CDec(hosp.HospitalDecimal)
            Else
                ' Falls back to two decimal places when the hospital record leaves the setting
                ' blank.
                decimalCount = 2
            End If
            ' A missing or unknown ReqType matches no Case, so the response carries no output from
            ' this method.
            Select Case Request("ReqType")
                Case "GetCustomermulti" 'GetCustomermulti
                    GetCustomermulti(Request("Word"))
                Case "IP_DoctorList"
                    IP_DoctorList(Request("MhCode"), Request("searchval"))
                Case "IP_DoctorList2"
                    IP_DoctorList2(Request("MhCode"), Request("searchval"))
                Case "IP_StillBirthDoctorList"
                    IP_StillBirthDoctorList(Request("MhCode"), Request("searchval"))
                Case "IP_ICDSCategory"
                    IP_ICDSCategoryList(Request("searchval"))
                Case "IP_ICDSDescription"
                    IP_ICDSDescriptionList(Request("IcCode"), Request("searchval"))
                Case "IP_SetBLCounter"
                    IP_SetBLBindCounter(Request("MHCODE"))
                Case "Ip_GetRoomTypeForBlocking"
                    Ip_GetRoomTypeForBlocking(Request("MhCode"), Request("searchval"))
                Case "IP_GetBedForBlocking"
                    IP_GetBedForBlocking(Request("rtCode"), Request("searchval"))
                Case "IP_SetMHCode"
                    IP_SetMHCodeSession(Request("MH_Code"), Request("CounterCode"), Request("countername"))
                Case "NS-BedStatus"
                    ' Rc_Code is optional for this request type; when the key is absent, an empty
                    ' string is passed instead of Nothing.
                    If Not IsNothing(Request("Rc_Code")) Then
                        NS_GetBedStatus(Request("NSCode"), Request("Rc_Code"))
                    Else
                        NS_GetBedStatus(Request("NSCode"), "")
                    End If

                Case "IP_IpList"
                    ' Only the Filter value comes from the request here; the first argument is
                    ' always an empty string.
                    GetIp_List("", Request("Filter"))
                Case "IP_IpListAdm"
                    GetIp_ListForAdmission(Request("ptno"), Request("ChkPList"), Request("dcname"), Request("cusname"), Request("insname"), Request("ptname"), Request("phn"), Request("admfrom"), Request("admto"), Request("MhCode"))
                Case "IP_GetSalutation"
                    IP_GetSalutation(Request("searchval"))
                Case "IP_GetDelivery"
                    IP_GetDelivery(Request("searchval"))
                Case "IP_GetDeliveryType"
                    IP_GetDeliveryType(Request("searchval"))
                Case "IP_GetGravida"
                    IP_GetGravida(Request("searchval"))
                Case "IP_GetPara"
                    IP_GetPara(Request("searchval"))
                Case "IP_GetGender"
                    IP_GetGender(Request("Id"), Request("searchval"))
                Case "IP_GetReasonForAdmissionType2"
                    IP_GetReasonForAdmissionType2(Request("searchval"))
                Case "IP_AdmGetRoomType"
                    IP_AdmRoomTypes(Request("searchval"))
                Case "IP_BedDetails"
                    IP_BedDetails(Request("roomTypeCode"), Request("searchval"))
                Case "GetScheme"
                    SchemeList(Request("sWord"))
                Case "IP_GetPackage"
                    IP_GetPackage(Request("sWord"))
                Case "IP_GetState"
                    IP_StateList(Request("sWord"), Request("nccode"))
                Case "IP_GetAdmissionCategory"
                    IP_GetAdmissionCategory(Request("sWord"))
                Case "IP_GetNursingStation"
                    IP_GetNursingStation(Request("MhCode"), Request("searchval"))
                Case "IP_GetRoomType"
                    IP_GetRoomType(Request("rcCode"), Request("MhCode"), Request("Ptno"), Request("blockedstatus"), Request("bookedroomtype"), Request("nsCode"), Request("searchval"))
                Case "IP_GetBed"
                    IP_GetBed(Request("rcCode"), Request("nsCode"), Request("MhCode"), Request("selectionstatus"), Request("roomcatcode"), Request("blockedstatus"), Request("searchval"), Request("ptno"))
                Case "IP_GetDoctor"
                    IP_GetDoctor(Request("MhCode"), Request("searchval"))
                Case "IP_GetSearchDoctor"
                    IP_GetSearchDoctor(Request("MhCode"), Request("searchval"))
                Case "IP_GetAdmissionType"
                    IP_GetAdmissionType(Request("searchval"))
                Case "IP_GetReasonForAdmissionType"
                    IP_GetReasonForAdmissionType(Request("searchval"))
                Case "IP_RelationsList"
                    IP_RelationsList(Request("sWord"))
                Case "IP_Description"
                    IP_Description(Request("searchval"))
                Case "getprocategory"
                    getprocategory(Request("MhCode"), Request("searchval"))
                Case "RoomAlot"
                    RoomAllotment()
                Case "Getidproof"
                    IP_Getid(Request("searchval"))
                Case "GetExchangeRate"
                    GetExchangeRate(Request("searchval"))
                Case "GetRoomTypeIpBooking"
                    IP_GetRoomTypeForIPBooking(Request("searchval"))
                Case "IP_GetRoomTypeBS"
                    ' The three empty strings fill fixed parameter positions, so this caller
                    ' always supplies blank values for them alongside the request values.
                    IP_GetRoomTypeBS(Request("rcCode"), Request("MhCode"), Request("searchval"), "", "", "", Request("Word"), Request("Mode"), Request("SharedRoomType"))
                Case "GetNursingStation"
                    LoadNursingStation(Request("usCode"), Request("oucode"), Request("from"), Request("Word"))

                Case "IP_GetEncounterEndStartType"
                    IP_GetEncounterType(Request("Type"), Request("searchval"), Request("Emergency"))


            End Select

        Catch ex As Exception
            ' GetCurrentMethod here names Page_Load rather than the handler that failed, so the
            ' RawUrl, which includes the query string and so ReqType when it is sent that way, is
            ' what identifies the request in the log.
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub


End Class
