Imports System.Security.Cryptography

''' <summary>
''' 接続文字列の暗号化とライセンスキーの復号
''' </summary>
Module CryptUtil

    ''' <summary>接続文字列の鍵の元</summary>
    Private Const CONSTRING_PHRASE As String = "rapidreport.designer/constring"

    Private Function _ConStringKey() As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(CONSTRING_PHRASE))
        End Using
    End Function

    ''' <summary>
    ''' AES with a new IV for every call; the IV is written in front of the cipher text and the
    ''' whole is given as Base64. Nothing stays Nothing.
    ''' </summary>
    Public Function EncryptConString(ByVal conString As String) As String
        If conString Is Nothing Then
            Return Nothing
        End If
        Using alg As Aes = Aes.Create()
            alg.Key = _ConStringKey()
            alg.GenerateIV()
            Using enc As ICryptoTransform = alg.CreateEncryptor()
                Dim plain As Byte() = Encoding.UTF8.GetBytes(conString)
                Dim cipher As Byte() = enc.TransformFinalBlock(plain, 0, plain.Length)
                Dim all(alg.IV.Length + cipher.Length - 1) As Byte
                Array.Copy(alg.IV, 0, all, 0, alg.IV.Length)
                Array.Copy(cipher, 0, all, alg.IV.Length, cipher.Length)
                Return Convert.ToBase64String(all)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The reverse of EncryptConString. A token that was not made by it throws.
    ''' </summary>
    Public Function DecryptConString(ByVal token As String) As String
        If token Is Nothing Then
            Return Nothing
        End If
        Dim all As Byte() = Convert.FromBase64String(token)
        Using alg As Aes = Aes.Create()
            alg.Key = _ConStringKey()
            Dim iv(alg.BlockSize \ 8 - 1) As Byte
            Array.Copy(all, 0, iv, 0, iv.Length)
            alg.IV = iv
            Using dec As ICryptoTransform = alg.CreateDecryptor()
                Dim plain As Byte() = dec.TransformFinalBlock(all, iv.Length, all.Length - iv.Length)
                Return Encoding.UTF8.GetString(plain)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Would read the expiry month ("YYYYMM") out of a licence key. The key scheme is not part
    ''' of this program, so no key is decoded: the result is always empty, which Regist refuses
    ''' as INVALID.
    ''' </summary>
    Public Function DecryptExpiryDate(ByVal serialNo As String, ByVal token As String) As String
        Return String.Empty
    End Function

End Module
