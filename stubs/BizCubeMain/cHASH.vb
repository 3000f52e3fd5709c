' Stand-in for the BizCubeMain library of the product family: cHASH, keyed hashes for link tokens.
Imports System.Security.Cryptography
Imports System.Text

Namespace BizCubeMain

    Public Class cHASH

        ''' <summary>MD5 of the UTF-8 bytes of Input followed by Key, as 32 lowercase hex digits.</summary>
        Public Shared Function GetHASH_MD5(ByVal Input As String, ByVal Key As String) As String
            Dim sb As New StringBuilder
            Using md5 As MD5 = MD5.Create()
                For Each b As Byte In md5.ComputeHash(Encoding.UTF8.GetBytes(Input & Key))
                    sb.Append(b.ToString("x2"))
                Next
            End Using
            Return sb.ToString()
        End Function

    End Class

End Namespace
