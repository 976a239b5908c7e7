Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class OpConsultBLL

        Public Function GetOpConsultation(ByVal VisitNo As String, ByVal PtNo As String, ByVal DoCode As String, ByVal Option1 As String) As OpConsultDto
            Dim dto As OpConsultDto = New OpConsultDto
            ' Only the first matching row is used; with no match, OpnKey keeps the Long default of
            ' 0.
            Dim dt As DataTable = DBHelper.GetDataTable("SELECT OPN_KEY FROM EMR_OPCONSULT WHERE OPC_VISITNO = @p0 AND OPC_PTNO = @p1 AND OPC_DOCODE = @p2", VisitNo, PtNo, DoCode)
            If dt.Rows.Count > 0 Then
                dto.OpnKey = dt.Rows(0)("OPN_KEY")
            End If
            Return dto
        End Function

    End Class

End Namespace
