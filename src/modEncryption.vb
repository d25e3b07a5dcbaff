Option Explicit On
Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Wraps AES with a 128-bit key and block, CBC mode and PKCS7 padding around UTF-8 text.
''' EncryptString and DecryptString build the key and IV the same way, so bytes from one decrypt in
''' the other only when the same 16-byte password is given.
''' </summary>
Module modEncryption

    '文字列をAES暗号化し、バイト型配列にして返す
    Private Function EncryptString(ByVal inStr As String, ByVal password As String) As Byte()

        ' The password becomes the key byte for byte. No hashing or stretching is applied, so the
        ' password's UTF-8 bytes are the AES key itself.
        Dim password_byte() As Byte
        ' The check counts UTF-8 bytes, not characters. Sixteen ASCII characters pass, and so do 8
        ' two-byte characters (16 bytes), but 16 two-byte characters (32 bytes) throw
        ' ArgumentException.
        If Encoding.UTF8.GetByteCount(password) <> 16 Then
            Throw New ArgumentException( _
                "RijndaelEx.EncryptStringに渡されるキーの長さは16でなければなりません。")
        Else
            password_byte = Encoding.UTF8.GetBytes(password)
        End If

        'バイト型配列に変換
        Dim byteIn As Byte() = Encoding.UTF8.GetBytes(inStr)

        '暗号化する
        'RijndaelマネージオブジェクトのコードブックサイズをBlockSizeに設定
        '譛邂暗号鍵をKeyオブジェクトに設定
        'RijndaelマネージオブジェクトのInitializeベクトル (IV)をIVオブジェクトに設定
        Dim msEncrypt As New MemoryStream()
        ' Declared before the Try so the Finally can tell whether the CryptoStream was ever built.
        ' If creating the encryptor throws, only the MemoryStream gets closed.
        Dim csEncrypt As CryptoStream = Nothing
        Try
            '暗号化するためのオブジェクトを作成
            Dim rijndael As New RijndaelManaged()
            ' The copy loop cannot run past password_byte because the length check guarantees
            ' exactly 16 bytes.
            Dim key_byte(15) As Byte
            ' The IV is fixed and must stay identical to the one in DecryptString, or decryption
            ' no longer reproduces the original text.
            Dim iv_byte() As Byte = {64, 11, 35, 253, 23, 15, 135, 5, 86, 11, 52, 36, 74, 124, 88, 30}
            For i As Integer = 0 To 15
                key_byte(i) = password_byte(i)
            Next i

            ' These four settings must match DecryptString exactly. With PKCS7 the output is
            ' always a whole number of 16-byte blocks, e.g. 20 input bytes become 32, and 16 input
            ' bytes also become 32 because a full padding block is added.
            rijndael.BlockSize = 128
            rijndael.KeySize = 128
            rijndael.Mode = CipherMode.CBC
            rijndael.Padding = PaddingMode.PKCS7

            rijndael.Key = key_byte
            rijndael.IV = iv_byte

            csEncrypt = New CryptoStream(msEncrypt, rijndael.CreateEncryptor(), CryptoStreamMode.Write)
            csEncrypt.Write(byteIn, 0, byteIn.Length)

        Finally
            '閉じる
            If Not (csEncrypt Is Nothing) Then
                ' FlushFinalBlock writes the last padded block into the MemoryStream; without it
                ' the result would lack its final block.
                csEncrypt.FlushFinalBlock()
                csEncrypt.Close()
            End If
            ' MemoryStream.ToArray still works after Close, which is why the ciphertext can be
            ' returned after the stream is closed in Finally.
            msEncrypt.Close()
        End Try

        '結果を返す
        Return msEncrypt.ToArray()
    End Function

    ' 暗号化されたバイト配列を文字列にして返す
    Private Function DecryptString(ByVal encryptByte() As Byte, ByVal password As String) As String
        ' パスワードはEncryptStringと等しいものを使用すること
        Dim password_byte() As Byte
        ' Same 16-byte UTF-8 rule as EncryptString, so any password that encrypted data is also
        ' accepted here.
        If Encoding.UTF8.GetByteCount(password) <> 16 Then
            Throw New ArgumentException( _
            "RijndaelEx.EncryptStringに渡されるキーの長さは16でなければなりません。")
        Else
            password_byte = Encoding.UTF8.GetBytes(password)
        End If

        '複号化する
        '譛邂暗号鍵をKeyオブジェクトに設定
        Dim str As String = Nothing

        '暗号化されたデータを復号化するためのオブジェクトを作成
        Dim rijndael As New RijndaelManaged()
        Dim key_byte(15) As Byte
        Dim iv_byte() As Byte = {64, 11, 35, 253, 23, 15, 135, 5, 86, 11, 52, 36, 74, 124, 88, 30}

        For i As Integer = 0 To 15
            key_byte(i) = password_byte(i)
        Next i

        rijndael.BlockSize = 128
        rijndael.KeySize = 128
        rijndael.Mode = CipherMode.CBC
        rijndael.Padding = PaddingMode.PKCS7

        rijndael.Key = key_byte
        rijndael.IV = iv_byte

        '複号化するためのオブジェクトを作成
        Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor()

        '複号化する
        Dim destream As New MemoryStream(encryptByte)
        Dim csDecrypt As New CryptoStream(destream, decryptor, CryptoStreamMode.Read)
        ' The reader pulls plaintext through the CryptoStream as it reads. The True argument lets
        ' a byte-order mark choose the encoding, and UTF-8 is used otherwise, which matches how
        ' EncryptString encoded the text.
        Dim sr As New StreamReader(csDecrypt, True)

        str = sr.ReadToEnd
        ' Closing the reader also closes the CryptoStream it wraps.
        sr.Close()
        destream.Close()

        Return str
    End Function


    ' ファイルを暗号化してファイルに格納する
    Public Function EncryptFileString(ByVal inFileName As String, ByVal outFileName As String, ByVal password As String) As Boolean

        ' The output file is opened, and truncated by FileMode.Create, before the input is read.
        ' If reading or encryption throws, an empty output file is left behind and the exception
        ' reaches the caller. True is returned only when nothing threw.
        Using fs As New FileStream(outFileName, FileMode.Create, FileAccess.Write)
            ' FileStream open
            Dim encryptByte() As Byte = EncryptString(File.ReadAllText(inFileName), password)
            fs.Write(encryptByte, 0, encryptByte.Length)
        End Using
        ' FileStream close
        Return True
    End Function

    ' ファイルを復号化する
    Public Function DecryptFileString(ByVal inFileName As String, ByVal password As String) As String()
        ' Reads the whole file as UTF-16 text and splits it on CRLF; a trailing CRLF yields a
        ' final empty element.
        Dim everything As String = System.IO.File.ReadAllText(inFileName, System.Text.Encoding.Unicode)
        Dim Lines() As String = System.Text.RegularExpressions.Regex.Split(everything, vbCrLf)
        Return Lines
    End Function

    ' ファイルを復号化する
    Public Function DecryptFileStringUTF8(ByVal inFileName As String, ByVal password As String) As String
        ' Reads the file as text, detecting a byte-order mark and otherwise using UTF-8, and
        ' returns it whole. Main splits the result into lines itself.
        Dim everything As String = System.IO.File.ReadAllText(inFileName)
        Return everything
    End Function

End Module
