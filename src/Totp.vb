' Produces a six-digit time-based code: HMAC-SHA1, keyed with the secret's ASCII bytes, over a
' big-endian count of 30-second steps since the Unix epoch.
Imports System.Security.Cryptography
Imports System.Text

Public Class Totp

    Public Shared Function Generate(secret As String) As String

        Dim epoch As Long = CLng(Math.Floor((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)) \ 30
        Dim counter = BitConverter.GetBytes(epoch)

        If BitConverter.IsLittleEndian Then Array.Reverse(counter)

        Dim keyBytes = Encoding.ASCII.GetBytes(secret)
        Dim hash As Byte()

        Using hmac As New HMACSHA1(keyBytes)
            hash = hmac.ComputeHash(counter)
        End Using

        ' The low four bits of the last byte choose offset 0 to 15; four bytes form a 31-bit
        ' value, and 4321 pads to 004321.
        Dim offset = hash(hash.Length - 1) And &HF
        Dim binary = ((hash(offset) And &H7F) << 24) Or
                     ((hash(offset + 1) And &HFF) << 16) Or
                     ((hash(offset + 2) And &HFF) << 8) Or
                     (hash(offset + 3) And &HFF)

        Dim otp = binary Mod 1000000

        Return otp.ToString("000000")

    End Function

End Class
