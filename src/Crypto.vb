Module Crypto

    ' Funktion zur Verschlüsselung von Texten
    ' strText : Übergabeparameter; Es ist der zu verschlüsselnde Klartext 
    ' strPwd : Übergabeparametr; Hier ist das Kennwort anzugeben
    Public Function EncryptText(ByVal strText As String, ByVal strPwd As String)
        Dim i As Integer
        Dim c As Integer
        Dim strCrypt As String


        strPwd = UCase(strPwd)

        If Len(strPwd) Then
            For i = 1 To Len(strText)
                c = Asc(Mid(strText, i, 1))
                c = c + Asc(Mid(strPwd, (i Mod Len(strPwd)) + 1, 1))
                strCrypt = strCrypt + Chr(c And 255)
            Next i
        Else
            strCrypt = strText
        End If

        EncryptText = strCrypt

    End Function


    ' Funktion zur Entschlüsselung von Texten
    ' strText : Übergabeparameter; Es ist der zu entschlüsselnde Text
    ' strPwd : Übergabeparametr; Hier ist das Kennwort anzugeben
    Public Function DecryptText(ByVal strText As String, ByVal strPwd As String)
        Dim intCount As Integer
        Dim intASC As Integer
        Dim strOrigin As String

        strPwd = UCase(strPwd)

        If Len(strPwd) Then
            For intCount = 1 To Len(strText)
                intASC = Asc(Mid(strText, intCount, 1))
                intASC = intASC - Asc(Mid(strPwd, (intCount Mod Len(strPwd)) + 1, 1))
                strOrigin = strOrigin + Chr(intASC And 255)
            Next intCount
        Else
            strOrigin = strText
        End If

        DecryptText = strOrigin

    End Function

End Module
