Imports System.Data.SqlClient


Module ModEncrypt
    Public hKey As Long
    Public Const MSGERR_ERROR As Integer = 1
    Public Const KEY_ALL_ACCESS As Integer = &H3F
    Public Const REG_DWORD As Long = 4
    Public strname As String
    Public cmdvalue, cmdpatch As Object
    Public dbvalue, patchvalue As Integer

    Public Clssublic As Object
    '----------------------------------------------------------
    ' DESCRIPTION: Function to decript text using a password (case-insensitive)
    '----------------------------------------------------------
    Public Function fndecript(ByVal strtext As String, Optional ByVal strpwd As String = "lambent") As Object
        Dim i As Integer, li_char As Integer
        Dim ls_ret As String = ""
        ' The key is upper-cased, so keys that differ only in letter case decode the same way. An
        ' empty key returns the text unchanged.
        strpwd = UCase$(strpwd)
        If Len(strpwd) Then
            For i = 1 To Len(strtext)
                li_char = Asc(Mid$(strtext, i, 1))
                ' Key characters are used in a cycle that starts at the second one. For i = 1 with
                ' a 7-character key, 1 Mod 7 + 1 = 2, so the first key character is used only at i
                ' = 7, 14 and so on. Subtracting undoes the addition in fnencrypt.
                li_char = li_char - Asc(Mid$(strpwd, i Mod Len(strpwd) + 1, 1))
                ' Masking with 255 wraps negative differences into 0–255. For example, 24 - 80 =
                ' -56 becomes 200.
                ls_ret = ls_ret & ChrW(li_char And 255)
            Next i
        Else
            ls_ret = strtext
        End If
        Return ls_ret
    End Function

    '----------------------------------------------------------
    ' DESCRIPTION: Function to encode text using a password (case-insensitive)
    '----------------------------------------------------------
    Public Function fnencrypt(ByVal strtext As String, ByVal strpwd As String) As Object
        Dim i As Integer, li_char As Integer
        Dim ls_ret As String = ""

        ' An empty key falls back to the same default key that fndecript uses when it is called
        ' without one, so the two functions stay paired.
        If Len(strpwd) = 0 Then strpwd = "lambent"

        strpwd = UCase$(strpwd)
        If Len(strpwd) Then
            For i = 1 To Len(strtext)
                li_char = Asc(Mid$(strtext, i, 1))
                li_char = li_char + Asc(Mid$(strpwd, i Mod Len(strpwd) + 1, 1))
                ' Masking wraps sums above 255. For example, 200 + 80 = 280 becomes 24, and
                ' fndecript turns that back into 200.
                ls_ret = ls_ret & Chr(li_char And 255)
            Next i
        Else
            ls_ret = strtext
        End If
        Return ls_ret
    End Function
End Module
