Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.FileIO

Module modInifile
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, _
                                                                                                         ByVal lpKeyName As String, _
                                                                                                         ByVal lpstring As String, _
                                                                                                         ByVal lpFileName As String) As Integer

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
                                                                                                      ByVal lpKeyName As String, _
                                                                                                      ByVal nDefault As String, _
                                                                                                      ByVal lpReturnedString As Text.StringBuilder, _
                                                                                                      ByVal nSize As Int32, _
                                                                                                      ByVal lpFileName As String) As Int32


    Public Function WriteIniFileData(ByRef vFilePath As String, _
                                     ByRef vAppName As String, _
                                     ByRef vKeyName As String, _
                                     ByRef vWriteStr As String) As Integer

        WriteIniFileData = WritePrivateProfileString(vAppName, vKeyName, vWriteStr, vFilePath)

    End Function

    Public Function GetIniFileData(ByRef vFilePath As String, _
                                   ByRef vAppName As String, _
                                   ByRef vKeyName As String) As String

        Dim vStringBuilder As New Text.StringBuilder(255)
        Dim vLen As Integer = GetPrivateProfileString(vAppName, vKeyName, "", vStringBuilder, vStringBuilder.Capacity, vFilePath)
        GetIniFileData = vStringBuilder.ToString()

    End Function

End Module
