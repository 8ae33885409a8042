' Stand-in for two .NET 5+ members that .NET Framework 4.8 lacks and no package serves for it:
' CryptographicOperations.FixedTimeEquals and SHA256.HashData. Only what the editor calls.
Imports System.Security.Cryptography

Friend Module CryptographicOperations
    ''' <summary>
    ''' Different lengths give False. Otherwise every byte is compared, whichever differs first.
    ''' </summary>
    Friend Function FixedTimeEquals(left As Byte(), right As Byte()) As Boolean
        If left.Length <> right.Length Then Return False
        Dim difference As Integer = 0
        For index As Integer = 0 To left.Length - 1
            difference = difference Or (left(index) Xor right(index))
        Next
        Return difference = 0
    End Function
End Module

Friend NotInheritable Class SHA256
    Friend Shared Function HashData(source As Byte()) As Byte()
        Using hasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Return hasher.ComputeHash(source)
        End Using
    End Function
End Class
