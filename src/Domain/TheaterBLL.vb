Imports System.Data

Namespace Cylaza.Mediware.CAS.Domain
    Public Class TheaterBLL
        ''' <summary>
        ''' The diagnoses of a theatre booking, with the columns of SurgeryRequestBLL.GetSurgeryDiagnosis.
        ''' </summary>
        Public Function GetDiagnosisByTbSlno(ByVal tbSlno As Integer) As DataTable
            Return Db.Fill("SELECT icc_desc, ic_code, icc_version, sdn_primary, sdn_report FROM surgery_diagnosis " &
                           "WHERE tb_slno = @p0 ORDER BY sdn_primary, ic_code", tbSlno)
        End Function

        ''' <summary>
        ''' The patient's consultations at the hospital, latest first.
        ''' </summary>
        Public Function GetConsultationData(ByVal patId As String, ByVal hoCode As String) As DataTable
            Return Db.Fill("SELECT opn_key, vsc_slno, do_code, vsc_date FROM consultation " &
                           "WHERE patid = @p0 AND ho_code = @p1 ORDER BY vsc_date DESC", patId, hoCode)
        End Function

        Public Function GetIPDiagnosis(ByVal patId As String, ByVal opnKey As String, ByVal vscSlno As Integer, ByVal doCode As String, ByVal hoCode As String) As DataTable
            Return GetConsultationDiagnosis("IP", patId, opnKey, vscSlno, doCode, hoCode)
        End Function

        Public Function GetOPDiagnosis(ByVal patId As String, ByVal opnKey As String, ByVal vscSlno As Integer, ByVal doCode As String, ByVal hoCode As String) As DataTable
            Return GetConsultationDiagnosis("OP", patId, opnKey, vscSlno, doCode, hoCode)
        End Function

        ''' <summary>
        ''' A consultation's inpatient or outpatient diagnoses, in the columns that the page's
        ''' list binds: no surgery request yet, and not removed.
        ''' </summary>
        Private Function GetConsultationDiagnosis(ByVal ipop As String, ByVal patId As String, ByVal opnKey As String, ByVal vscSlno As Integer, ByVal doCode As String, ByVal hoCode As String) As DataTable
            Return Db.Fill("SELECT icc_desc AS DiagnosisName, ic_code AS DiagnosisCode, icc_version AS DiagnosisVersion, " &
                           "'' AS SrCode, '' AS Sur_slno, 0 AS Removed FROM consultation_diagnosis " &
                           "WHERE ipop = @p0 AND patid = @p1 AND opn_key = @p2 AND vsc_slno = @p3 AND do_code = @p4 AND ho_code = @p5 " &
                           "ORDER BY ic_code", ipop, patId, opnKey, vscSlno, doCode, hoCode)
        End Function
    End Class
End Namespace
