Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Admission, bed and lookup queries of the in-patient module. A blank argument filters nothing; search
    ''' text matches anywhere in the shown column, whatever its case.</summary>
    Public Class IPAdmissionBLL
        Private Const IPColumns As String = "Select I.IP_NO, I.PT_NO, P.PTC_PTNAME PTNAME, P.PTC_SEX, I.IPD_DATE, I.DO_CODE DOCODE, D.DOC_NAME, N.NSC_DESC," &
            " R.BD_CODE, B.BDC_NO, R.RMC_OCCUPBY, S.SAC_ALIAS, P.PTC_PHOTO PATIENTPHOTO, P.PTN_YEARAGE, P.PTN_MONTHAGE, P.PTN_DAYAGE, P.PTC_NATIONALITY," &
            " I.INS_SLNO, I.SC_CODE, SC.SCC_DESC, P.PTC_PTTYPE PTTYPE, I.CU_CODE, C.CUC_NAME, I.IPC_MLC, I.PKC_STATUS, I.CV_SLNO, I.TR_SLNO," &
            " P.PTC_INFECTSTATUS INFECTSTATUS, I.IPC_STATUS, (Select Count(*) From SURGERYREQUEST Q Where Q.IP_NO = I.IP_NO) SURGERYREQCOUNT," &
            " (Select Count(*) From ROUNDS O Where O.IP_NO = I.IP_NO And O.RDD_DATE >= @p4 And O.RDD_DATE < @p5) ROUNDSCNT" &
            " From IPADMISS I Join PATIENT P On P.PT_NO = I.PT_NO Left Join DOCTOR D On D.DO_CODE = I.DO_CODE Left Join NURSINGSTATION N On N.NS_CODE = I.NS_CODE" &
            " Left Join SALUTATION S On S.SA_CODE = P.SA_CODE Left Join SCHEME SC On SC.SC_CODE = I.SC_CODE Left Join CUSTOMER C On C.CU_CODE = I.CU_CODE "

        ''' <summary>The station's admissions up to toDate that are not discharged, or were discharged within dischargeHours.
        ''' Mode "BS" gives one row per open bed allocation (bystanders too); otherwise one row per admission with its patient bed.</summary>
        Public Function GetIPList(ByVal toDate As Date, ByVal nsCode As String, ByVal doCode As String, ByVal dischargeHours As Integer, Optional ByVal x As String = "", Optional ByVal mode As String = "") As DataTable
            ' In mode "BS" the inner join keeps only admissions with an open allocation (no
            ' release date), and an admission holding a patient bed and a bystander bed yields two
            ' rows. Otherwise the left join picks only the open 'P' allocation, so admissions
            ' without a bed still appear with null bed columns. The discharge cutoff is now minus
            ' dischargeHours. With 24 hours at 10:00, a discharge at 11:00 yesterday still shows
            ' but one at 09:00 yesterday does not. Within one admission, rows run by occupant code
            ' descending.
            Return Query(IPColumns & If(mode = "BS", "Join RMALL R On R.IP_NO = I.IP_NO And R.RMD_RELESEDATE Is Null",
                                                   "Left Join RMALL R On R.IP_NO = I.IP_NO And R.RMD_RELESEDATE Is Null And R.RMC_OCCUPBY = 'P'") &
                         " Left Join BED B On B.BD_CODE = R.BD_CODE Where I.NS_CODE = @p0 And I.IPD_DATE <= @p1 And (I.IPD_DISC Is Null Or I.IPD_DISC >= @p2)" &
                         " And (@p3 = '' Or I.DO_CODE = @p3) Order By I.IPD_DATE, I.IP_NO, R.RMC_OCCUPBY Desc",
                         nsCode, toDate, Date.Now.AddHours(-dischargeHours), doCode, Date.Today, Date.Today.AddDays(1))
        End Function

        ''' <summary>Admissions matching every given criterion; a date left unset filters nothing.</summary>
        Public Function GetIPListSearch(ByVal ptNo As String, ByVal chkPList As String, ByVal doctor As String, ByVal customer As String, ByVal insurance As String,
                                        ByVal patientName As String, ByVal phone As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal mhCode As String) As DataTable
            ' Doctor, customer, insurance, patient name and phone match as substrings through Like
            ' with % on both sides. Patient number and hospital code must match exactly. Binding
            ' is positional: ptNo @p0, doctor @p1, customer @p2, insurance @p3, patientName @p4,
            ' phone @p5, mhCode @p6. Doctor, insurance and customer are left-joined. An admission
            ' lacking one passes while that criterion is blank, but is dropped once it is given,
            ' because Like on null is not true.
            Dim sql As String = "Select I.IPC_STATUS, I.IP_NO, I.DO_CODE, I.IPD_DATE, I.PT_NO, S.SAC_ALIAS SACALIAS, P.PTC_PTNAME, D.DOC_NAME, N.INC_DESC, C.CUC_NAME" &
                " From IPADMISS I Join PATIENT P On P.PT_NO = I.PT_NO Left Join SALUTATION S On S.SA_CODE = P.SA_CODE Left Join DOCTOR D On D.DO_CODE = I.DO_CODE" &
                " Left Join INSURANCE N On N.INS_SLNO = I.INS_SLNO Left Join CUSTOMER C On C.CU_CODE = I.CU_CODE" &
                " Where (@p0 = '' Or I.PT_NO = @p0) And (@p1 = '' Or D.DOC_NAME Like Concat('%', @p1, '%')) And (@p2 = '' Or C.CUC_NAME Like Concat('%', @p2, '%'))" &
                " And (@p3 = '' Or N.INC_DESC Like Concat('%', @p3, '%')) And (@p4 = '' Or P.PTC_PTNAME Like Concat('%', @p4, '%'))" &
                " And (@p5 = '' Or P.PTC_PHONE Like Concat('%', @p5, '%')) And (@p6 = '' Or I.IPC_MHCODE = @p6)"
            ' @p7 and @p8 are always bound below, and only these two conditions decide whether
            ' they are used. So a date left at Date.MinValue, as ConvertToDate leaves blank text,
            ' adds no bound.
            If fromDate <> Date.MinValue Then sql &= " And I.IPD_DATE >= @p7"
            If toDate <> Date.MinValue Then sql &= " And I.IPD_DATE < @p8"
            ' The upper bound is exclusive and set one day past toDate, so the whole of toDate is
            ' kept. For example, toDate 15th gives IPD_DATE < 16th 00:00, which keeps a 15th 23:30
            ' admission. Newest admissions come first.
            Return Query(sql & " Order By I.IPD_DATE Desc", ptNo, doctor, customer, insurance, patientName, phone, mhCode, fromDate, toDate.AddDays(1))
        End Function

        Public Function GetRoomType(Optional ByVal hoCode As String = "") As DataTable
            ' A blank hoCode returns the room types of every hospital.
            Return Query("Select RT_CODE, RTC_DESC, RTC_ALIAS, RC_CODE From ROOMTYPE Where (@p0 = '' Or MH_CODE = @p0) Order By RTC_DESC", hoCode)
        End Function

        ''' <summary>Room types of the category, hospital and station; bookedRoomType picks one type, sharedRoomType "Y" only
        ''' types with a shared bed.</summary>
        Public Function GetRoomType(ByVal rcCode As String, ByVal mhCode As String, ByVal ptNo As String, ByVal bookedRoomType As String, ByVal blockedStatus As String,
                                    ByVal nsCode As String, ByVal searchval As String, ByVal sharedRoomType As String) As DataTable
            ' rcCode, mhCode, bookedRoomType and nsCode each filter only when non-blank. The
            ' station filter keeps types with at least one bed in that station. searchval must be
            ' part of the description or the alias, so a blank searchval keeps any type whose
            ' description or alias is non-null. Any sharedRoomType other than "Y", blank included,
            ' keeps all types. Only these six arguments are bound, in the order shown.
            Return Query("Select T.RT_CODE, T.RTC_DESC, T.RTC_ALIAS, T.RC_CODE From ROOMTYPE T Where (@p0 = '' Or T.RC_CODE = @p0) And (@p1 = '' Or T.MH_CODE = @p1)" &
                         " And (@p2 = '' Or T.RT_CODE = @p2) And (@p3 = '' Or T.RT_CODE In (Select RT_CODE From BED Where NS_CODE = @p3))" &
                         " And (T.RTC_DESC Like Concat('%', @p4, '%') Or T.RTC_ALIAS Like Concat('%', @p4, '%'))" &
                         " And (@p5 <> 'Y' Or T.RT_CODE In (Select RT_CODE From BED Where BDC_SHAREDBED = 'Y')) Order By T.RTC_DESC",
                         rcCode, mhCode, bookedRoomType, nsCode, searchval, sharedRoomType)
        End Function

        Public Function GetEncounterType(ByVal type As String, ByVal searchval As String, ByVal emergency As String) As DataTable
            ' type and emergency filter only when non-blank. searchval must be part of ECC_DESC,
            ' and a blank one accepts any non-null description.
            Return Query("Select EC_CODE, ECC_DESC From ENCOUNTERTYPE Where (@p0 = '' Or ECC_TYPE = @p0) And ECC_DESC Like Concat('%', @p1, '%')" &
                         " And (@p2 = '' Or ECC_EMERGENCY = @p2) Order By ECC_DESC", type, searchval, emergency)
        End Function

        ''' <summary>Nursing stations of the user (through USER_NURSINGSTATION) and the hospital (ouCode).</summary>
        Public Function GetNursingStations(ByVal usCode As String, ByVal ouCode As String, ByVal pageFrom As String, ByVal sWord As String) As DataTable
            ' A blank usCode skips the USER_NURSINGSTATION lookup and returns the stations of
            ' every user. A user with no rows there gets an empty table. sWord is bound as @p2 and
            ' must be part of NSC_DESC.
            Return Query("Select NS_CODE, NSC_DESC From NURSINGSTATION Where (@p0 = '' Or NS_CODE In (Select NS_CODE From USER_NURSINGSTATION Where US_CODE = @p0))" &
                         " And (@p1 = '' Or MH_CODE = @p1) And NSC_DESC Like Concat('%', @p2, '%') Order By NSC_DESC", usCode, ouCode, sWord)
        End Function

        Public Function GettingNursingStation(ByVal mhCode As String, ByVal sWord As String) As DataTable
            ' This is the same station filter as GetNursingStations without the user link, and it
            ' also returns NSC_ALIAS.
            Return Query("Select NS_CODE, NSC_DESC, NSC_ALIAS From NURSINGSTATION Where (@p0 = '' Or MH_CODE = @p0) And NSC_DESC Like Concat('%', @p1, '%') Order By NSC_DESC", mhCode, sWord)
        End Function

        Public Function GetICDSCategory(ByVal searchval As String) As DataTable
            ' searchval must be part of the category description, and a blank one lists every
            ' category with a description.
            Return Query("Select IT_CODE, ITC_DESC From ICDSCATEGORY Where ITC_DESC Like Concat('%', @p0, '%') Order By ITC_DESC", searchval)
        End Function

        ''' <summary>Diagnoses of the category (and code) where every word of searchval is in the code or the description.</summary>
        Public Function GetICDSDescription(ByVal category As String, ByVal code As String, ByVal searchval As String) As DataTable
            ' searchval must not be Nothing, since Split is called on it directly. Removing empty
            ' entries means doubled or leading spaces add no blank words, and an all-blank
            ' searchval adds no text condition.
            Dim words() As String = searchval.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim sql As String = "Select I.IC_CODE CODE, I.ICC_DESC ICDSDESCRIPTION, I.IT_CODE, C.ITC_DESC From ICDS I Left Join ICDSCATEGORY C On C.IT_CODE = I.IT_CODE" &
                " Where (@p0 = '' Or I.IT_CODE = @p0) And (@p1 = '' Or I.IC_CODE = @p1)"
            ' category and code take @p0 and @p1. After that, args.Count before each Add is always
            ' the next free parameter number.
            Dim args As New List(Of Object) From {category, code}
            For Each word As String In words
                ' Each word adds its own condition, so all words must occur, in any order, in the
                ' code and description joined by a space. For example, "fever typhoid" binds @p2
                ' 'fever' and @p3 'typhoid' and matches a row whose joined text contains both.
                sql &= " And Concat(I.IC_CODE, ' ', I.ICC_DESC) Like Concat('%', @p" & args.Count & ", '%')"
                args.Add(word)
            Next
            ' The array fills the ParamArray, so element N binds to @pN.
            Return Query(sql & " Order By I.IC_CODE", args.ToArray())
        End Function

        Public Function GetCounter(ByVal mhCode As String) As DataTable
            ' A blank mhCode lists the counters of every hospital.
            Return Query("Select CN_CODE, CNC_DESC From COUNTER Where (@p0 = '' Or MH_CODE = @p0) Order By CNC_DESC", mhCode)
        End Function

        Public Function GetSalutation() As DataTable
            ' This and the three lookups after it take no filter and return every row, sorted by
            ' description.
            Return Query("Select SA_CODE, SAC_ALIAS From SALUTATION Order By SAC_ALIAS")
        End Function

        Public Function GetDeliveryForBirth() As DataTable
            Return Query("Select DL_CODE, DLC_DESC From DELIVERY Order By DLC_DESC")
        End Function

        Public Function GetDeliveryTypeForBirth() As DataTable
            Return Query("Select DT_CODE, DTC_DESC From DELIVERYTYPE Order By DTC_DESC")
        End Function

        Public Function GetGravidaForBirth() As DataTable
            Return Query("Select GV_CODE, GVC_DESC From GRAVIDA Order By GVC_DESC")
        End Function

        Public Function GetParaForBirth() As DataTable
            Return Query("Select PR_CODE, PRC_DESC From PARA Order By PRC_DESC")
        End Function

        Public Function GetReasonForAdmissionType(ByVal searchval As String) As DataTable
            ' RSN_DAYS comes back with each reason. searchval must be part of RSC_DESC.
            Return Query("Select RS_CODE, RSC_DESC, RSN_DAYS From REASONADMISSION Where RSC_DESC Like Concat('%', @p0, '%') Order By RSC_DESC", searchval)
        End Function

        Public Function GetBedDetails(ByVal rtCode As String, ByVal hoCode As String, ByVal facCode As String) As DataTable
            ' Beds whose room type row is missing are dropped by the inner join, and a bed without
            ' a station keeps a null NSC_ALIAS. Only rtCode and hoCode are bound.
            Return Query("Select B.BD_CODE, B.BDC_NO, N.NSC_ALIAS, T.RTC_ALIAS From BED B Join ROOMTYPE T On T.RT_CODE = B.RT_CODE Left Join NURSINGSTATION N On N.NS_CODE = B.NS_CODE" &
                         " Where (@p0 = '' Or B.RT_CODE = @p0) And (@p1 = '' Or B.MH_CODE = @p1) Order By B.BDC_NO", rtCode, hoCode)
        End Function

        ''' <summary>Room types that can be blocked in the hospital.</summary>
        Public Function RMBlockGetBedDetails(ByVal mhCode As String, ByVal searchval As String) As DataTable
            ' A blank mhCode covers every hospital. searchval must be part of the room type
            ' description.
            Return Query("Select RT_CODE, RTC_DESC, RTC_ALIAS From ROOMTYPE Where (@p0 = '' Or MH_CODE = @p0) And RTC_DESC Like Concat('%', @p1, '%') Order By RTC_DESC", mhCode, searchval)
        End Function

        ''' <summary>Beds of the room type that can be blocked.</summary>
        Public Function RMBlockGetBed(ByVal searchval As String, ByVal rtCode As String) As DataTable
            ' Arguments bind rtCode first and then searchval, the reverse of the method's
            ' parameter order. A bed without a station can still match on its number or room type,
            ' since one true Or branch is enough even when the alias Like is null.
            Return Query("Select B.BD_CODE, B.BDC_NO, B.BDC_VIPBED, N.NSC_ALIAS, T.RT_CODE, T.RTC_DESC From BED B Join ROOMTYPE T On T.RT_CODE = B.RT_CODE" &
                         " Left Join NURSINGSTATION N On N.NS_CODE = B.NS_CODE Where (@p0 = '' Or B.RT_CODE = @p0)" &
                         " And (B.BDC_NO Like Concat('%', @p1, '%') Or N.NSC_ALIAS Like Concat('%', @p1, '%') Or T.RTC_DESC Like Concat('%', @p1, '%')) Order By B.BDC_NO", rtCode, searchval)
        End Function

        Public Function GetAllStateByNationality(ByVal ncCode As String) As DataTable
            ' A blank ncCode returns the states of every nationality.
            Return Query("Select ST_CODE, ST_DESC From STATES Where (@p0 = '' Or NC_CODE = @p0) Order By ST_DESC", ncCode)
        End Function

        Public Function GetAdmissionCategory(ByVal sWord As String) As DataTable
            ' sWord must be part of the room category description, and a blank one lists all
            ' categories.
            Return Query("Select RC_CODE, RCC_DESC, RCC_ALIAS From ROOMCATEGORY Where RCC_DESC Like Concat('%', @p0, '%') Order By RCC_DESC", sWord)
        End Function

        ''' <summary>The patient's type (PTC_PTTYPE: 'VI' VIP, 'VV' VVIP).</summary>
        Public Function checkvip(ByVal ptNo As String) As DataTable
            ' An unknown patient number gives an empty table, and a known one gives one row per
            ' matching patient row.
            Return Query("Select PTC_PTTYPE From PATIENT Where PT_NO = @p0", ptNo)
        End Function

        ''' <summary>Beds of the room type, station, hospital and room category whose number, station or room type alias matches.</summary>
        Public Function GettingBedDetails(ByVal rtCode As String, ByVal nsCode As String, ByVal mhCode As String, ByVal searchval As String,
                                          ByVal selectionStatus As String, ByVal rcCode As String, ByVal x As String) As DataTable
            ' Binding order is rtCode, nsCode, mhCode, rcCode, searchval, which differs from the
            ' parameter order. selectionStatus and x are not part of the query. Each exact filter
            ' is skipped when blank. ROOMCATEGORY is left-joined, so the C columns are null for a
            ' room type without a category.
            Return Query("Select B.BD_CODE, B.BDC_NO, B.BDC_OCCUP, B.BDC_VIPBED, B.BDC_SHAREDBED, B.BDC_ALLOWCATGCHANGE, N.NS_CODE, N.NSC_DESC, N.NSC_ALIAS," &
                         " T.RT_CODE, T.RTC_DESC, T.RTC_ALIAS, C.RC_CODE, C.RCC_DESC From BED B Join ROOMTYPE T On T.RT_CODE = B.RT_CODE" &
                         " Left Join NURSINGSTATION N On N.NS_CODE = B.NS_CODE Left Join ROOMCATEGORY C On C.RC_CODE = T.RC_CODE" &
                         " Where (@p0 = '' Or B.RT_CODE = @p0) And (@p1 = '' Or B.NS_CODE = @p1) And (@p2 = '' Or B.MH_CODE = @p2) And (@p3 = '' Or T.RC_CODE = @p3)" &
                         " And (B.BDC_NO Like Concat('%', @p4, '%') Or N.NSC_ALIAS Like Concat('%', @p4, '%') Or T.RTC_ALIAS Like Concat('%', @p4, '%')) Order By B.BDC_NO",
                         rtCode, nsCode, mhCode, rcCode, searchval)
        End Function

        Public Function GetMultiDoctor(ByVal mhCode As String, ByVal searchval As String) As DataTable
            ' Distinct folds a doctor with several DOCTOR_MULTI rows, such as several hospitals
            ' when mhCode is blank, into one row.
            Return Query("Select Distinct D.DO_CODE, D.DOC_NAME From DOCTOR D Join DOCTOR_MULTI M On M.DO_CODE = D.DO_CODE Where (@p0 = '' Or M.MH_CODE = @p0)" &
                         " And D.DOC_NAME Like Concat('%', @p1, '%') Order By D.DOC_NAME", mhCode, searchval)
        End Function

        Public Function GetAdmissionType() As DataTable
            ' This takes no filter and returns every admission type by description.
            Return Query("Select AD_CODE, ADC_DESCRIPTION From ADMISSIONTYPE Order By ADC_DESCRIPTION")
        End Function

        Public Function GetDatatableForPackage(ByVal sWord As String, ByVal code As String) As DataTable
            ' PKN_AMOUNT comes back as AMOUNT. A non-blank code narrows the result to that
            ' package, and sWord must still be part of its description.
            Return Query("Select PK_CODE, PKC_DESC, PKN_AMOUNT AMOUNT From IPPACKAGE Where PKC_DESC Like Concat('%', @p0, '%') And (@p1 = '' Or PK_CODE = @p1) Order By PKC_DESC", sWord, code)
        End Function

        Public Function GetAllScheme(ByVal sWord As String) As DataTable
            ' sWord must be part of the scheme description, and a blank one lists all schemes.
            Return Query("Select SC_CODE, SCC_DESC From SCHEME Where SCC_DESC Like Concat('%', @p0, '%') Order By SCC_DESC", sWord)
        End Function

        Public Function GetID(ByVal searchval As String) As DataTable
            ' searchval must be part of the proof description.
            Return Query("Select ID_CODE, IDC_DESC From IDPROOF Where IDC_DESC Like Concat('%', @p0, '%') Order By IDC_DESC", searchval)
        End Function

        ''' <summary>Currencies matching the where text, which is appended as it is.</summary>
        Public Function GetExchangeRate(ByVal where As String) As DataTable
            ' No parameters are bound, so where must be a complete condition on CURRENCY columns
            ' with any literals already quoted. A blank where leaves nothing after Where and the
            ' query fails.
            Return Query("Select CR_CODE, CR_NAME, CR_RATE, CR_NOTATION From CURRENCY Where " & where & " Order By CR_NAME")
        End Function

        ''' <summary>The hospital's customers matching the where text, which is appended as it is.</summary>
        Public Function GetCustomermulti(ByVal where As String, ByVal hoCode As String) As DataTable
            ' The where text follows "MH_CODE = @p0 And" and is bound with no values of its own.
            ' The page's GetCustomermulti passes name and code conditions built with doubled
            ' quotes.
            Return Query("Select CU_CODE, CUC_NAME, CUC_INSURANCE From CUSTOMER Where MH_CODE = @p0 And " & where & " Order By CUC_NAME", hoCode)
        End Function
    End Class
End Namespace
