Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' OpnKey is 0 when GetOpConsultation finds no matching consultation.
    ''' </summary>
    Public Class OpConsultDto
        Public Property OpnKey As Long
    End Class

End Namespace
