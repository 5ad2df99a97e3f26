Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' Reversible character-shift cipher used to decode settings read from localdata.ini. Each
''' character is shifted by the code of a key character, and fndecript undoes fnencrypt by
''' subtracting the same shift modulo 256. Both functions uppercase the key first, so the key's case
''' does not matter.
''' </summary>
Module ModEncrypt

    Public hKey As Long
    Public Const MSGERR_ERROR = 1
    Public Const KEY_ALL_ACCESS = &H3F
    Public Const REG_DWORD = 4&
    Public strname As String
    Public cmdvalue
    Public cmdpatch
    Public dbvalue As Integer
    Public patchvalue As Integer
    Public Clssublic


    'Decryption
    Public Function fndecript(ByVal strtext As String, Optional ByVal strpwd As String = "lambent")
        Dim strout As String
        Dim i As Integer
        Dim c As Integer
        strout = ""
        strpwd = UCase(strpwd)
        If Len(strpwd) <> 0 Then
            For i = 1 To Len(strtext)
                c = Asc(Mid(strtext, i, 1))
                ' The key index i Mod Len + 1 starts at the second key character and wraps: with a
                ' 7-character key, text position 7 uses key character 1. A negative result wraps,
                ' for example 65 - 76 = -11 becomes 245 after And 255.
                c = c - Asc(Mid(strpwd, i Mod Len(strpwd) + 1, 1))
                strout = strout & ChrW(c And 255)
            Next
        Else
            strout = strtext
        End If
        fndecript = strout
    End Function
    Public Function fnencrypt(ByVal strtext As String, ByVal strpwd As String)
        Dim strout As String
        Dim i As Integer
        Dim c As Integer
        strout = ""
        If Len(strpwd) = 0 Then strpwd = "lambent"
        strpwd = UCase(strpwd)
        If Len(strpwd) <> 0 Then
            For i = 1 To Len(strtext)
                c = Asc(Mid(strtext, i, 1))
                c = c + Asc(Mid(strpwd, i Mod Len(strpwd) + 1, 1))
                strout = strout & Chr(c And 255)
            Next
        Else
            strout = strtext
        End If
        fnencrypt = strout
    End Function

End Module
