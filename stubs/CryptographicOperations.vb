' Stand-in for the framework member CryptographicOperations.FixedTimeEquals, which .NET Framework
' 4.8 lacks (Microsoft.Bcl.Cryptography holds it only as Friend). Compiled with the program.
Namespace Global.System.Security.Cryptography
    Friend NotInheritable Class CryptographicOperations
        ''' <summary>
        ''' False when the lengths differ; otherwise every byte is compared, so the time does not
        ''' depend on where the first difference lies.
        ''' </summary>
        Public Shared Function FixedTimeEquals(left As Byte(), right As Byte()) As Boolean
            If left.Length <> right.Length Then Return False
            Dim diff As Integer = 0
            For i As Integer = 0 To left.Length - 1
                diff = diff Or (left(i) Xor right(i))
            Next
            Return diff = 0
        End Function
    End Class
End Namespace
