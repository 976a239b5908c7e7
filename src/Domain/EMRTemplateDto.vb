Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' One row of a template as SaveEMRTemplate inserts it; only the first row's TemplateSlno picks
    ''' the template number, with 0 asking for a new one.
    ''' </summary>
    Public Class EMRTemplateDto
        Public Property TemplateSlno As Integer
        Public Property TemplateType As String
        Public Property TemplateDescription As String
        Public Property TemplateMainDesc As String
        Public Property TemplateKeyWord As String
        Public Property TemplateDoCode As String
        Public Property TemplateStatus As String
    End Class

End Namespace
