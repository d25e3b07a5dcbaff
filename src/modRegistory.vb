Imports Microsoft.Win32
Imports System

Module modRegistory

    Public Function setRegistoryStr(ByVal vKey As String, ByVal vValue As String) As Boolean
        Dim rs As Boolean = True
        Try
            ' vKey must start with a root hive name; its last segment is the value name, as
            ' getRegistoryStr reads it.
            Dim i As Integer = InStrRev(vKey, "\")
            Registry.SetValue(Left(vKey, i - 1), Mid(vKey, i + 1), vValue)
        Catch ex As Exception
            rs = False
        End Try
        Return rs
    End Function


    Public Function getRegistoryStr(ByVal vKey As String) As String
        Try

            ' The last path segment is the value name, e.g. HKEY_CURRENT_USER\Software\App\Name
            ' reads "Name" from ...\App.
            Dim i As Integer = InStrRev(vKey, "\")
            Return DirectCast(Registry.GetValue(Left(vKey, i - 1), Mid(vKey, i + 1), ""), String)

        Catch ex As Exception
            Return ""
        End Try
    End Function

End Module
