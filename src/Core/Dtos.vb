Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Search criteria of HospitalBLL.Retrieve; none is set by the page, so every hospital is read.</summary>
    Public Class Criteria
    End Class

    Public Class HospitalDto
        ''' <summary>Decimal places of amounts, as text.</summary>
        Public Property HospitalDecimal As String = ""
    End Class

    Public Class HospitalSettingsDto
        ''' <summary>Hours after discharge during which a patient still shows on the lists.</summary>
        Public Property DichargeHours As Integer
        Public Property WebImagePath As String = ""
    End Class
End Namespace
