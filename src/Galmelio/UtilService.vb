Namespace Global.GalmelioServices.EnsinoBasico

    Public Class UtilService

        ''' <summary>The audit string written to ModifiedBy: "user (ip)", cut to maxLength characters.</summary>
        Public Shared Function BuildBySubSonic(user As String, ip As String, maxLength As Integer) As String
            Dim s = $"{user} ({ip})"
            Return If(s.Length > maxLength, s.Substring(0, maxLength), s)
        End Function

    End Class

End Namespace
