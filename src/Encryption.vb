Option Strict Off

Imports Microsoft.VisualBasic
Module Encryption

    Public Function EnCrypt(ByVal In_Str As String) As String
        Dim S_Ret As String = ""
        Dim j As Integer
        Dim I_Asc As Integer

        ' Hier legt man seinen Key fest, der zum Verschlüsseln gebraucht wird - wer ihn kennt, kann theoretisch
        ' den Text wieder entschlüsseln.
        Dim arKey(10) As Integer
        arKey(0) = 0
        arKey(1) = 0
        arKey(2) = 0
        arKey(3) = 0
        arKey(4) = 0
        arKey(5) = 0
        arKey(6) = 0
        arKey(7) = 0
        arKey(8) = 0
        arKey(9) = 0
        For j = 1 To Len(In_Str)
            I_Asc = Asc(Mid$(In_Str, j, 1))
            I_Asc = I_Asc + (arKey(j Mod 10) ^ 2) + arKey(j Mod 10)
            If I_Asc > 126 Then
                I_Asc = I_Asc - 126 + 32
            End If

            S_Ret = S_Ret & Chr(I_Asc)

        Next
        EnCrypt = S_Ret
    End Function

    Public Function DeCrypt(ByVal In_Str As String) As String
        Dim S_Ret As String = ""
        Dim j As Integer
        Dim I_Asc As Integer

        ' Hier legt man seinen Key fest, der zum Verschlüsseln gebraucht wird - wer ihn kennt, kann theoretisch
        ' den Text wieder entschlüsseln.
        Dim arKey(10) As Integer
        arKey(0) = 0
        arKey(1) = 0
        arKey(2) = 0
        arKey(3) = 0
        arKey(4) = 0
        arKey(5) = 0
        arKey(6) = 0
        arKey(7) = 0
        arKey(8) = 0
        arKey(9) = 0
        For j = 1 To Len(In_Str)
            I_Asc = Asc(Mid$(In_Str, j, 1))
            I_Asc = I_Asc - (arKey(j Mod 10) ^ 2) - arKey(j Mod 10)
            If I_Asc < 33 Then
                I_Asc = 94 + I_Asc
            End If

            S_Ret = S_Ret & Chr(I_Asc)

        Next
        DeCrypt = S_Ret
    End Function

    Public Function EnCrypt2(ByVal In_Str As String) As String
        Dim S_Ret As String = ""
        Dim j As Integer
        Dim I_Asc As Integer

        ' Hier legt man seinen Key fest, der zum Verschlüsseln gebraucht wird - wer ihn kennt, kann theoretisch
        ' den Text wieder entschlüsseln.
        Dim arKey(10) As Integer
        arKey(0) = 0
        arKey(1) = 0
        arKey(2) = 0
        arKey(3) = 0
        arKey(4) = 0
        arKey(5) = 0
        arKey(6) = 0
        arKey(7) = 0
        arKey(8) = 0
        arKey(9) = 0
        For j = 1 To Len(In_Str)
            I_Asc = Asc(Mid$(In_Str, j, 1))
            I_Asc = I_Asc + (arKey(j Mod 10) ^ 2) + arKey(j Mod 10)
            If I_Asc > 126 Then
                I_Asc = I_Asc - 126 + 32
            End If

            S_Ret = S_Ret & Chr(I_Asc)

        Next
        EnCrypt2 = S_Ret
    End Function

    Public Function DeCrypt2(ByVal In_Str As String) As String
        Dim S_Ret As String = ""
        Dim j As Integer
        Dim I_Asc As Integer

        ' Hier legt man seinen Key fest, der zum Verschlüsseln gebraucht wird - wer ihn kennt, kann theoretisch
        ' den Text wieder entschlüsseln.
        Dim arKey(10) As Integer
        arKey(0) = 0
        arKey(1) = 0
        arKey(2) = 0
        arKey(3) = 0
        arKey(4) = 0
        arKey(5) = 0
        arKey(6) = 0
        arKey(7) = 0
        arKey(8) = 0
        arKey(9) = 0

        For j = 1 To Len(In_Str)
            I_Asc = Asc(Mid$(In_Str, j, 1))
            I_Asc = I_Asc - (arKey(j Mod 10) ^ 2) - arKey(j Mod 10)

            If I_Asc < 33 Then
                I_Asc = 94 + I_Asc
            End If

            S_Ret = S_Ret & Chr(I_Asc)

        Next
        DeCrypt2 = S_Ret
    End Function
End Module
