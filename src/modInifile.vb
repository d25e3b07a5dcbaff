' Reads and writes values in Windows INI files through the ANSI kernel32 profile-string functions.
' Reading fills a 1024-character null-padded buffer and cuts the value at the first null. Both
' write wrappers pass section, key, value and file through unchanged and return the API's result.
Imports System.Runtime.InteropServices

Module modInifile

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal inifilename As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Public Function GetIniFileData(ByRef fnam As String, ByRef key As String, ByRef nam As String) As String

        ' return the value of the key in the ini file

        Dim strRet As String, lngCh As Integer

        ' Len of this buffer is passed as the size, so longer values are cut to fit.
        strRet = New String(vbNullChar, 1024)

        GetPrivateProfileString(key, nam, "", strRet, Len(strRet), fnam)

        ' The first null ends the value: "abc" gives lngCh = 4, and Left keeps 3 characters.
        lngCh = InStr(1, strRet, vbNullChar)

        Select Case lngCh

            Case 0

                Return strRet

            Case 1

                ' A missing key falls back to the "" default, leaving a null at position 1.
                Return ""

            Case Else

                Return Left$(strRet, lngCh - 1)

        End Select

    End Function


    Public Function WriteIniFileData(ByRef vFilePath As String, _
                                     ByRef vAppName As String, _
                                     ByRef vKeyName As String, _
                                     ByRef vWriteStr As String) As Integer

        WriteIniFileData = WritePrivateProfileString(vAppName, vKeyName, vWriteStr, vFilePath)

    End Function

    Public Function SetIniFileData(ByRef fnam As String, ByRef key As String, ByRef subkey As String, ByRef nam As String) As Integer
        ' Same call as WriteIniFileData, with the file path moved last for the API.
        Return WritePrivateProfileString(key, subkey, nam, fnam)
    End Function

End Module
