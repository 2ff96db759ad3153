''' <summary>
''' The project's MD5 helper: the lower-case hex digest of a string, as GetHashMD5 computes it.
''' </summary>
Public Class MD5
    Public Function DigestStrToHexStr(ByVal Text As String) As String
        Return GetHashMD5(Text)
    End Function
End Class
