Imports System.Data

Namespace Cylaza.Mediware.CAS.Domain
    Public Class SurgeryRequestBLL
        ''' <summary>
        ''' The diagnoses of a surgery request line: ICC_desc, ic_code, ICC_VERSION,
        ''' sdn_primary (1 Principal, 2 Secondary) and sdn_report (1 Provisional, 2 Final).
        ''' </summary>
        Public Function GetSurgeryDiagnosis(ByVal srSlno As Integer, ByVal srCode As String) As DataTable
            Return Db.Fill("SELECT icc_desc, ic_code, icc_version, sdn_primary, sdn_report FROM surgery_diagnosis " &
                           "WHERE sr_slno = @p0 AND sr_code = @p1 ORDER BY sdn_primary, ic_code", srSlno, srCode)
        End Function
    End Class
End Namespace
