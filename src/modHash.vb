''' <summary>
''' Computes the MD5 digest of a string's UTF-8 bytes and returns it as uppercase hexadecimal, two
''' digits per byte, which always gives 32 characters.
''' </summary>
Module modHAsh
    Public Function GetHash(ByVal theInput As String) As String

        Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()

            Dim dbytes As Byte() = hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(theInput))
            Dim sBuilder As New System.Text.StringBuilder()

            For n As Integer = 0 To dbytes.Length - 1
                sBuilder.Append(dbytes(n).ToString("X2"))
            Next n

            Return sBuilder.ToString()

        End Using

    End Function
End Module
