Namespace Cylaza.Sysatro.CAS.Core

    Public Class PatientHistoryBLL

        Public Function LoadPastHistoryCD(ByVal PtNo As String, ByVal DoCode As String, ByVal VisitNo As String, ByVal Option1 As String) As DataTable
            ' Filters by patient and visit only, returning each past-history text under the column
            ' name PASTHISTORY.
            Return DBHelper.GetDataTable("SELECT PHC_PASTHISTORY AS PASTHISTORY FROM EMR_PASTHISTORY WHERE PHC_PTNO = @p0 AND PHC_VISITNO = @p1", PtNo, VisitNo)
        End Function

    End Class

End Namespace
