' Protects a string with DPAPI through ProtectedData and writes the ciphertext to a file, and
' reads such a file back into the string. Both directions share UTF-8 text encoding and fixed
' entropy bytes. Decryption needs the same scope, and the same user or machine context, as
' encryption. File or cryptography failures are passed to App.Close with the exception message.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Module SecretProtection
    Public Sub EncryptDataToFile(stringToProtect As String, scope As DataProtectionScope, fileName As String)
        ' An empty string is rejected the same way as Nothing.
        If stringToProtect Is Nothing OrElse stringToProtect.Length <= 0 Then
            Throw New ArgumentNullException("StringToProtect")
        End If

        If fileName Is Nothing Then
            Throw New ArgumentNullException("fileName")
        End If

        ' UTF-8 keeps every character, and DecryptDataFromFile decodes with UTF-8 as well.
        Dim data As Byte() = Encoding.UTF8.GetBytes(stringToProtect)
        Dim entropy As Byte() = Encoding.ASCII.GetBytes("ENTROPY_PLACEHOLDER")
        ' Encrypt the data.
        Dim encrypted As Byte() = ProtectedData.Protect(data, entropy, scope)
        Try
            ' Write the encrypted data to a file.
            File.WriteAllBytes(fileName, encrypted)
        Catch e As Exception
            App.Close(String.Format("Save data to file failed: {0}", e.Message))
        End Try
    End Sub

    Public Function DecryptDataFromFile(scope As DataProtectionScope, fileName As String) As String
        Dim encrypted As Byte()
        ' Must match the entropy in EncryptDataToFile byte for byte, or Unprotect throws.
        Dim entropy As Byte() = Encoding.ASCII.GetBytes("ENTROPY_PLACEHOLDER")
        ' New Byte(0) holds one zero byte, so its length is one, not zero.
        Dim data As Byte() = New Byte(0) {}
        Try
            encrypted = File.ReadAllBytes(fileName)

            ' Decrypt the data previously protected using ProtectData.
            data = ProtectedData.Unprotect(encrypted, entropy, scope)
        Catch e As Exception
            App.Close(String.Format("Load data from file failed: {0}", e.Message))
        End Try

        If data Is Nothing OrElse data.Length = 0 Then
            App.Close("No data.")
        End If

        Return Encoding.UTF8.GetString(data)
    End Function
End Module
