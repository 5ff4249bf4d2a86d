Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Selection criteria of a Retrieve; an empty one selects every row.
    ''' </summary>
    Public Class Criteria
    End Class

    Public Class HospitalDto
        Public HospitalCode As String
        Public HospitalName As String
        Public HospitalAddress As String
        ''' <summary>
        ''' Number of decimals the hospital prints amounts with.
        ''' </summary>
        Public HospitalDecimal As Integer
    End Class

End Namespace
