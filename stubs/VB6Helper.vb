' Stand-in for the VB6 helper library that src/ imports: VB6's Format over Microsoft.VisualBasic's.
Namespace Mellaria.SAF.VB6Helper

    Public Class VB6Helper

        ''' <summary>
        ''' VB6's Format: a numeric string is formatted as its number, as VB6 does.
        ''' </summary>
        Public Shared Function Vb6Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If TypeOf Expression Is String AndAlso IsNumeric(Expression) Then Expression = CDbl(Expression)
            Return Format(Expression, Style)
        End Function

    End Class

End Namespace
