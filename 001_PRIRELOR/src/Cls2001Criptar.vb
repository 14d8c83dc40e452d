''' <summary>
''' Turns a text into a printable scrambled string keyed by a password, and turns it back, keeping a
''' checksum that serves as a security code. Encryption appends a six-character position-weighted
''' checksum, swaps alternate characters from both ends, XORs each character with a key-seeded Rnd
''' stream, then packs the bytes into characters 59–122 and reverses the result. Decryption runs the
''' same steps backwards under the same key. State lives in fields: msText holds the working and
''' final text, mnValido and msErro the outcome, and mvarCodSeguranca the checksum. Initializa must
''' run before the XOR pass so both directions draw the same random values.
''' </summary>
Public Class Cls2001Criptar
    Dim msKeyString As String
    Dim msText As String
    Dim msErro As String
    Dim mnValido As Short
    Dim mvarCodSeguranca As String
    Public Sub New()
        MyBase.New()
        msText = ""
        msKeyString = ""
        ' Code 3 means no operation has run yet. The codes set below are 0 success, 1 empty input,
        ' 2 checksum mismatch, 4 too short and 5 decode error.
        mnValido = 3
        msErro = "Vazio"
    End Sub
    Public ReadOnly Property CodigoInterno() As Integer
        Get
            ' Concatenating with "" makes an unset code read as 0.
            CodigoInterno = Val("" & mvarCodSeguranca)
        End Get
    End Property
    Public ReadOnly Property CodigoSeguranca() As String
        Get
            On Error GoTo L0
            ' Multiplies the checksum by its own last two digits, keeps five digits, pads to six
            ' and appends the last three characters. For example, "000197" gives 197*97=19109, so
            ' the result is "019109-197". On a runtime error the fallback first halves the
            ' checksum by integer division.
            CodigoSeguranca = (Int((Val(mvarCodSeguranca) * Val(Right(mvarCodSeguranca, 2))) Mod 100000)).ToString("000000") & "-" & Right(mvarCodSeguranca, 3)
            Exit Property
L0:         CodigoSeguranca = (Int((Val(mvarCodSeguranca) \ 2 * Val(Right(mvarCodSeguranca, 2))) Mod 100000)).ToString("000000") & "-" & Right(mvarCodSeguranca, 3)

        End Get
    End Property

    Public ReadOnly Property Texto() As String
        Get
            Texto = msText
        End Get
    End Property
    ''' <summary>
    ''' Same value as Texto: after DoEncrypta it holds the ciphertext, and after DoDescrypta it
    ''' holds the plaintext.
    ''' </summary>
    Public ReadOnly Property Cripta() As String
        Get
            Cripta = msText
        End Get
    End Property
    Public ReadOnly Property Erro() As String
        Get
            If mnValido > 0 Then
                Erro = msErro
            Else
                Erro = ""
            End If
        End Get
    End Property
    Public ReadOnly Property nErro() As Short
        Get
            nErro = mnValido
        End Get
    End Property
    Public ReadOnly Property Valido() As Boolean
        Get
            Valido = True
            If mnValido > 0 Then
                Valido = False
            End If
        End Get
    End Property
    Public Sub DoEncrypta(ByRef stext As String, ByRef sKeyString As String)
        ' The key is trimmed and lowercased, so keys that differ only in case or outer spaces
        ' encrypt identically.
        msKeyString = LCase(Trim(sKeyString))
        msText = Trim(stext)
        If Len(msText) > 0 Then
            Initializa()
            Encrypta()
            FazTexto()
            mnValido = 0
        Else
            mnValido = 1
            msErro = "Texto a encriptar vazio"
        End If
    End Sub
    Public Sub DoDescrypta(ByRef stext As String, ByRef sKeyString As String)
        msText = stext
        msKeyString = LCase(Trim(sKeyString))
        If Len(msText) > 0 Then
            Initializa()
            ' DesFazTexto draws no random numbers, so the Rnd stream seeded just above is still at
            ' its start when Descrypta XORs.
            DesFazTexto()
            Descrypta()
        Else
            mnValido = 1
            msErro = "Texto a encriptar vazio"
        End If
    End Sub
    Private Sub Encrypta()
        Dim i As Integer, ln As Integer, lk As Integer, lSoma As Integer
        Dim nRand As Short, nAscii As Short
        Dim sTemp As String
        lSoma = 0
        For i = 1 To Len(msText)
            ' Position-weighted sum: "AB" gives 65*1+66*2=197, which is appended as "   197" and
            ' stored as the code "000197".
            lSoma = lSoma + Asc(Mid(msText, i, 1)) * i
        Next
        If Len(msText) > 0 Then
            msText = msText & StrLen(lSoma, 6)
            mvarCodSeguranca = lSoma.ToString("000000")
        Else
            mvarCodSeguranca = "000000"
        End If
        i = 1
        ln = Len(msText)
        ' Swaps positions 1↔n, 3↔n-2 and so on; for 8 characters the pairs are (1,8) and (3,6).
        ' Running it again swaps the same pairs, which undoes it, and Descrypta relies on this.
        While i < ln
            sTemp = Mid(msText, i, 1)
            Mid(msText, i, 1) = Mid(msText, ln, 1)
            Mid(msText, ln, 1) = sTemp
            i = i + 2
            ln = ln - 2
        End While
        For i = 1 To Len(msText)
            nAscii = Asc(Mid(msText, i, 1))
            ' The XOR value is 40, plus up to six draws of 0–6, plus a draw of 0–177, so it lies
            ' in 40..253. The number of Rnd calls varies per character, so only the same seed and
            ' the same text length reproduce the stream.
            nRand = Int(Rnd * 7)
            lk = 40
            While nRand > 0
                lk = lk + Int(Rnd * 7)
                nRand = nRand - 1
            End While
            nRand = Int(lk + Rnd * 178)
            Mid(msText, i, 1) = Chr(nAscii Xor nRand)
        Next
    End Sub
    Private Sub Descrypta()
        Dim i As Integer, lsoma As Integer, ln As Integer, lk As Integer
        Dim nRand As Short, nAscii As Short
        Dim sTemp As String, sNum As String, sNumCorrect As String
        ' Must consume Rnd exactly as Encrypta did, so this XOR runs before the swap and checksum
        ' steps.
        For i = 1 To Len(msText)
            nAscii = Asc(Mid(msText, i, 1))
            nRand = Int(Rnd * 7)
            lk = 40
            While nRand > 0
                lk = lk + Int(Rnd * 7)
                nRand = nRand - 1
            End While
            nRand = Int(lk + Rnd * 178)
            Mid(msText, i, 1) = Chr(nAscii Xor nRand)
        Next
        i = 1
        ln = Len(msText)
        While i < ln
            sTemp = Mid(msText, i, 1)
            Mid(msText, i, 1) = Mid(msText, ln, 1)
            Mid(msText, ln, 1) = sTemp
            i = i + 2
            ln = ln - 2
        End While
        ' The last six characters are the checksum suffix. A result of one to six characters
        ' cannot hold both text and checksum, so it gets code 4, while an empty result counts as
        ' valid.
        If Len(msText) > 6 Then
            sNum = Mid(msText, Len(msText) - 5, 6)
            msText = Mid(msText, 1, Len(msText) - 6)
            lsoma = 0
            For i = 1 To Len(msText)
                lsoma = lsoma + Asc(Mid(msText, i, 1)) * i
            Next
            If Val(sNum) = lsoma Then
                mnValido = 0
                msErro = ""
                mvarCodSeguranca = lsoma.ToString("000000")
            Else
                sNumCorrect = lsoma
                ' StrLen keeps only the leading six digits of a longer sum, so 1234567 was
                ' appended as "123456"; matching that prefix accepts such texts.
                If sNum = Mid(sNumCorrect, 1, Len(sNum)) Then
                    mnValido = 0
                    msErro = ""
                    mvarCodSeguranca = ((Val(sNum)).ToString("000000"))
                Else
                    mnValido = 2
                    msErro = "[Inválido]"
                    mvarCodSeguranca = "000000"
                End If
            End If
        ElseIf Len(msText) = 0 Then
            sNum = ""
            mnValido = 0
            msErro = ""
            mvarCodSeguranca = "000000"
        Else
            sNum = ""
            mnValido = 4
            msErro = "Texto de encriptação curto"
            mvarCodSeguranca = "000000"
        End If
    End Sub
    Private Sub FazTexto()
        ' Fase 2 - encapsular o texto para ficar distribuido pelo alfanumerico
        ' Está em ASCII 0 - 255
        Dim ln As Integer = Len(msText)
        Dim cn As Integer
        Dim regLocal As Integer
        Dim lo As Integer
        Dim reg As Short
        Dim nReg1st As Short
        Dim sCh As String
        Dim sTemp As String
        Dim lfator As Integer
        ' The output gets one extra character for every three input bytes, rounded up: 4 bytes
        ' give 4+2=6.
        sTemp = Space(ln + (ln + 2) \ 3)
        For cn = 1 To ln
            reg = Asc(Mid(msText, cn, 1))
            regLocal = regLocal + 1
            ' The low six bits plus 59 map each byte into characters 59–122. The top two bits of
            ' each group of three bytes are packed into a following character, weighted 16, 4 and
            ' 1. For example, byte 200 gives Chr(67) and contributes 3.
            Mid(sTemp, regLocal, 1) = Chr((reg And 63) + 59)
            Select Case cn Mod 3
                Case 1
                    nReg1st = nReg1st Or ((reg \ 64) * 16)
                Case 2
                    nReg1st = nReg1st Or ((reg \ 64) * 4)
                Case 0
                    nReg1st = nReg1st Or (reg \ 64)
                    regLocal = regLocal + 1
                    Mid(sTemp, regLocal, 1) = Chr(nReg1st + 59)
                    nReg1st = 0
            End Select
        Next
        ' A trailing group of one or two bytes still gets its high-bits character.
        If ln Mod 3 <> 0 Then
            regLocal = regLocal + 1
            Mid(sTemp, regLocal, 1) = Chr(nReg1st + 59)
        End If
        msText = sTemp
        lo = 1
        lfator = Len(msText)
        ' Reverses the whole string, unlike the alternate-pair swap in Encrypta.
        While lo < lfator
            sCh = Mid(msText, lo, 1)
            Mid(msText, lo, 1) = Mid(msText, lfator, 1)
            Mid(msText, lfator, 1) = sCh
            lo = lo + 1
            lfator = lfator - 1
        End While

    End Sub
    Private Sub DesFazTexto()
        Dim ln As Integer
        Dim cn As Integer
        Dim regLocal As Integer, reg As Short
        Dim nTamanho As Integer 'Tamanho do texto a rebater
        Dim lo As Integer
        Dim regHigh1st As Short, regFinal As Short

        Dim lkPos As Integer
        Dim sCh As String
        Dim sTemp As String
        Dim lfator As Integer

        On Error GoTo LocalErro
        lo = 1
        lfator = Len(msText)
        While lo < lfator
            sCh = Mid(msText, lo, 1)
            Mid(msText, lo, 1) = Mid(msText, lfator, 1)
            Mid(msText, lfator, 1) = sCh
            lfator = lfator - 1
            lo = lo + 1
        End While
        ln = Len(msText)
        ' Recovers the byte count from the encoded length: 6 characters give 5-1=4 bytes, and 4
        ' characters give 3.
        nTamanho = ln - 1 - (ln - 1) \ 4
        sTemp = Space(nTamanho)
        For cn = 1 To nTamanho
            regLocal = regLocal + 1
            reg = Asc(Mid(msText, regLocal, 1)) - 59
            Select Case cn Mod 3
                Case 1
                    ' High-bits characters sit at positions 4, 8, 12 and so on. For a final
                    ' partial group the next position would pass the end, so it is clamped to the
                    ' last character, where FazTexto placed it.
                    lkPos = lkPos + 4
                    If lkPos > ln Then
                        lkPos = ln
                    End If
                    regHigh1st = Asc(Mid(msText, lkPos, 1)) - 59
                    regFinal = (((regHigh1st \ 16) And 3) * 64)
                Case 2
                    regFinal = (((regHigh1st \ 4) And 3) * 64)

                Case 0
                    regFinal = ((regHigh1st And 3) * 64)
                    ' Skips the high-bits character that follows each full group of three.
                    regLocal = regLocal + 1
            End Select
            Mid(sTemp, cn, 1) = Chr(reg Or regFinal)
        Next
        msText = sTemp
        Exit Sub
LocalErro:
        ' Any runtime error during decoding lands here and records code 5.
        mnValido = 5
        msErro = "Encriptação inválida"
    End Sub
    Private Sub Initializa()
        ' Rnd with a negative argument reseeds from that argument, so the sequence restarts the
        ' same way on every call. Each key character then reseeds from the previous value, so the
        ' stream depends only on the key. An empty key leaves only this fixed reset.
        Randomize(Rnd(-1))
        Dim i As Short
        Dim r As Double
        For i = 1 To Len(msKeyString)
            r = Rnd(-Rnd * Asc(Mid(msKeyString, i, 1)))
            Randomize((r))
        Next
    End Sub
    ''' <summary>
    ''' Pads on the left to nChar characters and keeps the first nChar: 197 becomes "   197", and
    ''' 1234567 becomes "123456".
    ''' </summary>
    Private Function StrLen(ByRef lNum As Integer, ByRef nChar As Short) As String
        Dim t As String
        t = Trim(Str(lNum))
        If Len(t) < nChar Then
            t = Space(nChar - Len(t)) & t
        End If
        t = Mid(t, 1, nChar)
        StrLen = t
    End Function

End Class
