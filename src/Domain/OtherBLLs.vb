Namespace Cylaza.Mediware.CAS.Domain
    Public Class IPBedStatusBLL
        ''' <summary>The beds of a station with their room type and hold request; the where text is appended as it is.</summary>
        Public Function GetBedStatus(ByVal nsCode As String, Optional ByVal where As String = "", Optional ByVal flag As String = "") As DataTable
            ' BEDREQUEST is left-joined, so a bed with no request shows REQ_STATUS null, and a bed
            ' with several requests appears once per request. The where text follows the station
            ' filter with no connector, so it must begin with And or an Order By. Only nsCode is
            ' bound.
            Return Query("Select BED.BD_CODE, BED.BDC_NO, BED.BDN_OCCNO, BED.BDC_OCCUP, BED.BDC_VIPBED, ROOMTYPE.RTC_DESC, BEDREQUEST.REQ_STATUS From BED" &
                         " Join ROOMTYPE On ROOMTYPE.RT_CODE = BED.RT_CODE Left Join BEDREQUEST On BEDREQUEST.BD_CODE = BED.BD_CODE Where BED.NS_CODE = @p0 " & where, nsCode)
        End Function
    End Class

    Public Class OPPettyCashBLL
        Public Function GeDoctorList(ByVal where As String) As DataTable
            ' where is required and is the whole condition. A blank value leaves nothing after
            ' Where and the query fails.
            Return Query("Select Distinct DOCTOR.DO_CODE, DOCTOR.DOC_NAME From DOCTOR Join DOCTOR_MULTI On DOCTOR_MULTI.DO_CODE = DOCTOR.DO_CODE Where " & where & " Order By DOCTOR.DOC_NAME")
        End Function
    End Class

    Public Class IPPettyCashBLL
        Public Function GeDescriptionList(ByVal where As String) As DataTable
            ' Unlike the other where-text methods, a blank where omits the Where keyword and lists
            ' every head.
            Return Query("Select PTC_CODE, PTC_DESCRIPTION From PETTYCASHHEAD" & If(where = "", "", " Where " & where) & " Order By PTC_DESCRIPTION")
        End Function
    End Class

    Public Class IPHeadBLL
        Public Function getprocategory(ByVal searchval As String) As DataTable
            ' searchval must be part of the category description.
            Return Query("Select PC_CODE, PCC_DESC From PROCATEGORY Where PCC_DESC Like Concat('%', @p0, '%') Order By PCC_DESC", searchval)
        End Function
    End Class

    Public Class RoomAllotmentBLL
        ''' <summary>Room bookings for the doctor, booked-for dates and status given (a blank or unset one filters nothing).</summary>
        Public Function GetData(ByVal doCode As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal status As String) As DataTable
            ' Binding is positional: doCode @p0, status @p1, fromDate @p2, toDate plus one day
            ' @p3. A blank doctor or status filters nothing.
            Dim sql As String = "Select R.RTC_DESC, B.PT_NO, S.SAC_ALIAS SACALIAS, P.PTC_PTNAME, B.BKD_DATE, B.BKD_BOOKING, D.DOC_NAME, B.BK_SLNO, B.BKC_CANCEL" &
                " From ROOMBOOKING B Left Join ROOMTYPE R On R.RT_CODE = B.RT_CODE Left Join PATIENT P On P.PT_NO = B.PT_NO" &
                " Left Join SALUTATION S On S.SA_CODE = P.SA_CODE Left Join DOCTOR D On D.DO_CODE = B.DO_CODE Where (@p0 = '' Or B.DO_CODE = @p0) And (@p1 = '' Or B.BKC_CANCEL = @p1)"
            If fromDate <> Date.MinValue Then sql &= " And B.BKD_DATE >= @p2"
            If toDate <> Date.MinValue Then sql &= " And B.BKD_DATE < @p3"
            ' The date conditions exist only for set dates. A set toDate becomes an exclusive
            ' bound at midnight after it, so bookings at any time on toDate are kept.
            Return Query(sql & " Order By B.BKD_DATE", doCode, status, fromDate, toDate.AddDays(1))
        End Function
    End Class

    Public Class PatientBLL
        ''' <summary>The typed patient number as it is stored (matched without regard to case); unknown numbers come back trimmed and upper-cased.</summary>
        Public Function PatientNumberConvert(ByVal ptNo As String) As String
            ' Upper-casing both sides finds a number typed in any case. ptNo must not be Nothing,
            ' since Trim is called on it.
            Dim dt As DataTable = Query("Select PT_NO From PATIENT Where Upper(PT_NO) = Upper(@p0)", ptNo.Trim())
            ' When several rows match, the first one the query returns is used.
            Return If(dt.Rows.Count > 0, dt.Rows(0)("PT_NO").ToString(), ptNo.Trim().ToUpper())
        End Function
    End Class

    Public Class PrescriptionBLL
        Public Function LoadERMedications(ByVal opnKey As Long) As DataTable
            ' EM_SLNO breaks ties between entries with the same edit time.
            Return Query("Select EMD_EDITTIME EDITTIME, EMC_MEDICINE FULLMEDICINENAME, EMC_DOSAGE DOSAGE, EMC_ROUTE ROUTE, EMC_ORDEREDDOC ORDEREDDOC," &
                         " EMC_CHECKEDBY CHECKEDBY, EMC_GIVENBY GIVENBY, EMD_GIVENTIME GIVENTIME From ERMEDICATION Where OPN_KEY = @p0 Order By EMD_EDITTIME, EM_SLNO", opnKey)
        End Function
    End Class

    Public Class UserProfileBLL
        ''' <summary>Users (aliased A) matching the where text, which is appended as it is.</summary>
        Public Function GetDatatable(ByVal where As String) As DataTable
            ' The where text must refer to USERPROFILE through alias A and cannot be blank.
            Return Query("Select A.US_CODE, A.USC_SHORTNAME USERSHORTNAME From USERPROFILE A Where " & where)
        End Function
    End Class
End Namespace
