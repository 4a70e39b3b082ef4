Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Only MHN_DECIMAL reaches each DTO. MH_CODE is read solely for sorting, so each list position
    ''' follows hospital code order.
    ''' </summary>
    Public Class HospitalBLL
        ''' <summary>The hospitals, in code order.</summary>
        Public Function Retrieve(ByVal criteria As Criteria) As List(Of HospitalDto)
            Return (From r In Query("Select MH_CODE, MHN_DECIMAL From HOSPITAL Order By MH_CODE").AsEnumerable()
                    Select New HospitalDto With {.HospitalDecimal = r("MHN_DECIMAL").ToString()}).ToList()
        End Function
    End Class
End Namespace
