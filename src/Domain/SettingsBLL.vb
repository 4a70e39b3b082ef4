Namespace Cylaza.Mediware.CAS.Domain
    Public Class SettingsBLL
        ''' <summary>The settings of the first hospital.</summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim settings As New HospitalSettingsDto
            ' Only the first row by MH_CODE is used. With no hospital rows the DTO keeps 0
            ' discharge hours and a blank image path.
            Dim dt As DataTable = Query("Select MHN_DISCHARGEHOURS, MHC_WEBIMAGEPATH From HOSPITAL Order By MH_CODE")
            If dt.Rows.Count > 0 Then
                ' CInt throws on a null MHN_DISCHARGEHOURS, so this column must hold a number.
                settings.DichargeHours = CInt(dt.Rows(0)("MHN_DISCHARGEHOURS"))
                settings.WebImagePath = dt.Rows(0)("MHC_WEBIMAGEPATH").ToString()
            End If
            Return settings
        End Function

        Public Function GetRelations(ByVal sWord As String, ByVal code As String) As DataTable
            Return Query("Select RELATIONCODE, RELATIONSHIP From RELATION Where RELATIONSHIP Like Concat('%', @p0, '%') And (@p1 = '' Or RELATIONCODE = @p1) Order By RELATIONSHIP", sWord, code)
        End Function
    End Class
End Namespace
