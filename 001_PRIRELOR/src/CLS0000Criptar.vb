''' <summary>
''' Encrypts and decrypts text with a key, and reports a status code and a formatted security code.
''' DoEncrypta seeds Rnd from the key (Initializa), wraps key plus text between two copies of a
''' nine-digit checksum, and scrambles positions with two mirror-swap passes. It then XORs each
''' character with a key-driven Rnd mask and packs the result into printable characters (FazTexto).
''' DoDescrypta repeats the seeding, unpacks with DesFazTexto and undoes each step in Descrypta,
''' which also checks the key prefix and the checksum. Shared state lives in fields: mvarTexto holds
''' the output of the last call, mvarValido the status, and mvarCodSeguranca the checksum that
''' CodigoSeguranca and Seguranca format.
''' </summary>
Public Class cls0000Criptar

    Private mvarChave As String
    ''' <summary>
    ''' Mirror-swap step for the first pass, 1 to 3, derived from the key by Initializa.
    ''' </summary>
    Private mvarSaltoInicial As Integer
    ''' <summary>
    ''' Mirror-swap step for the second pass, 1 to 5, also set by Initializa.
    ''' </summary>
    Private mvarSaltoFinal As Integer
    Private mvarTexto As String
    Private mvarMsgErro As String
    ''' <summary>
    ''' Status code: 0 success, 1 empty input, 2 checksum mismatch, 3 not yet run or wrong key, 4
    ''' decrypted data too short, 5 error while unpacking.
    ''' </summary>
    Private mvarValido As Short
    ''' <summary>
    ''' Nine-digit checksum string after encryption, or the trailing checksum copy after a
    ''' successful decryption.
    ''' </summary>
    Private mvarCodSeguranca As String

    Public Sub New()
        mvarTexto = ""
        mvarChave = ""
        ' Starting at 3 makes Valido False until an operation succeeds.
        mvarValido = 3
        mvarMsgErro = ""
    End Sub

    Public ReadOnly Property CodigoSeguranca() As String
        Get
            Dim iVal As Integer
            Try
                ' Example: "000012345" gives 12345 * 45 = 555525, Mod 100000 = 55525. If the
                ' calculation throws, the catch branch repeats it with the value halved.
                iVal = Int(Val(mvarCodSeguranca) * Val(Right(mvarCodSeguranca, 2))) Mod 100000
                ' Continuing the example, the result is "345-055525": three characters, a dash and
                ' six digits.
                CodigoSeguranca = Right(mvarCodSeguranca, 3) & "-" & iVal.ToString("000000")
            Catch ex As Exception
                iVal = Int(Val(mvarCodSeguranca) / 2 * Val(Right(mvarCodSeguranca, 2))) Mod 100000
                CodigoSeguranca = Right(mvarCodSeguranca, 3) & "-" & iVal.ToString("000000")
            End Try

        End Get
    End Property

    Public ReadOnly Property Texto() As String
        Get
            Texto = mvarTexto
        End Get
    End Property

    Public ReadOnly Property Cripta() As String
        Get
            Cripta = mvarTexto
        End Get
    End Property

    Public ReadOnly Property MsgErro() As String
        Get
            ' Every code mvarValido can take (0 to 5) is listed, so the text always comes from
            ' this table, replacing any message stored directly in mvarMsgErro.
            Select Case mvarValido
                Case 0
                    mvarMsgErro = ""
                Case 1
                    mvarMsgErro = "Texto a encriptar vazio"
                Case 2
                    mvarMsgErro = "Código de Segurãnça inválido"
                Case 3
                    mvarMsgErro = "Inicialização(vazio)"
                Case 5
                    mvarMsgErro = "Texto de encriptação curto < 6"
                Case 4
                    mvarMsgErro = "Encriptação inválida"

            End Select
            MsgErro = mvarMsgErro
        End Get
    End Property

    Public ReadOnly Property NumErro() As Short
        Get
            NumErro = mvarValido
        End Get
    End Property

    Public ReadOnly Property Valido() As Boolean
        Get
            Valido = (mvarValido = 0)
        End Get
    End Property

    Public ReadOnly Property Seguranca() As String
        Get
            Dim wVal As Short
            Dim wVal2 As Short
            Dim wVal3 As Short
            Dim wVal4 As Short
            Dim wVal5 As Short
            Dim sPassCod As String
            Dim sVolta As String
            sPassCod = CodigoSeguranca
            ' Works on fixed positions 1, 3, 5, 6 and 10 of the code. With "345-055525" the digit
            ' at position 5 is 0, so positions 1, 3, 6 and 10 become "D", "P", "F" and "P", and
            ' zeros then become "Z", giving "D4P-ZF552P".
            wVal = Val(Mid(sPassCod, 5, 1))
            wVal2 = Val(Mid(sPassCod, 1, 1)) + wVal
            wVal4 = Val(Mid(sPassCod, 3, 1)) + wVal
            wVal5 = Val(Mid(sPassCod, 6, 1)) + wVal
            wVal3 = Val(Mid(sPassCod, 10, 1)) + wVal
            Mid(sPassCod, 1, 1) = Chr(Asc("A") + wVal2)
            Mid(sPassCod, 3, 1) = Chr(Asc("U") - wVal4)
            Mid(sPassCod, 6, 1) = Chr(Asc("A") + wVal5)
            Mid(sPassCod, 10, 1) = Chr(Asc("U") - wVal3)

            sVolta = Replace(sPassCod, "0", "Z")
            Seguranca = sVolta

        End Get
    End Property

    Public Sub DoEncrypta(ByRef stext As String, ByRef sKeyString As String)

        ' The key is lowercased and trimmed because Descrypta compares it against the decrypted
        ' prefix.
        mvarChave = LCase(Trim(sKeyString))

        mvarTexto = Trim(stext)
        If Len(mvarTexto) > 0 Then
            ' Initializa must run immediately before Encrypta, because the XOR masks come from the
            ' Rnd stream it seeds. The checksum and swap steps draw no Rnd values, so the stream
            ' stays aligned with decryption.
            Initializa()
            Encrypta()
            FazTexto()

            mvarValido = 0
        Else
            mvarValido = 1
        End If

    End Sub

    Public Sub DoDescrypta(ByRef stext As String, ByRef sKeyString As String)

        ' Unlike encryption, the incoming text is not trimmed, since trailing packed characters
        ' belong to the data.
        mvarTexto = stext
        mvarChave = LCase(Trim(sKeyString))

        If Len(mvarTexto) > 0 Then
            ' DesFazTexto draws no Rnd values, so Descrypta's XOR loop sees the same mask sequence
            ' Encrypta used.
            Initializa()
            DesFazTexto()
            Descrypta()
        Else
            mvarValido = 1
            mvarMsgErro = "Texto a encriptar vazio"
        End If

    End Sub

    Private Sub Encrypta()
        Dim i As Integer
        Dim j As Integer
        Dim lTexto As Integer
        Dim Aparecencia As Integer
        Dim nMask As Short
        Dim cA As Short
        Dim nChar As Short

        Dim stemp As String
        ' Prepending the key lets Descrypta detect a wrong key by checking this prefix.
        mvarTexto = mvarChave + mvarTexto

        lTexto = 0
        For j = 1 To Len(mvarTexto)
            ' Weighted sum with weights cycling 2 to 14. Example: "ab" gives 97*2 + 98*3 = 488,
            ' stored as "000000488".
            lTexto = lTexto + Asc(Mid(mvarTexto, j, 1)) * (j Mod 13 + 1)
        Next

        If Len(mvarTexto) > 0 Then
            mvarCodSeguranca = lTexto.ToString("000000000")
            ' Layout is checksum(9) + key + text + checksum(9). Because the text is non-empty, the
            ' result is at least 19 characters, which is the length Descrypta requires.
            mvarTexto = lTexto.ToString("000000000") + mvarTexto + lTexto.ToString("000000000")
        Else
            mvarCodSeguranca = "000000000"
        End If

        ' Swaps mirrored pairs while stepping inward. The pairs never overlap, so running the same
        ' pass again undoes it. Example: length 20 with step 3 swaps 1↔20, 4↔17, 7↔14 and 10↔11.
        i = 1
        Aparecencia = Len(mvarTexto)
        While i < Aparecencia
            stemp = Mid(mvarTexto, i, 1)
            Mid(mvarTexto, i, 1) = Mid(mvarTexto, Aparecencia, 1)
            Mid(mvarTexto, Aparecencia, 1) = stemp
            i = i + mvarSaltoInicial
            Aparecencia = Aparecencia - mvarSaltoInicial
        End While
        i = 1
        Aparecencia = Len(mvarTexto)
        While i < Aparecencia
            stemp = Mid(mvarTexto, i, 1)
            Mid(mvarTexto, i, 1) = Mid(mvarTexto, Aparecencia, 1)
            Mid(mvarTexto, Aparecencia, 1) = stemp
            i = i + mvarSaltoFinal
            Aparecencia = Aparecencia - mvarSaltoFinal
        End While

        ' Each mask is 40 plus up to six draws of 0 to 6, plus Rnd*178, giving 40 to 253. Because
        ' XOR is its own inverse, the identical loop in Descrypta restores the characters.
        For i = 1 To Len(mvarTexto)
            cA = Asc(Mid(mvarTexto, i, 1))
            nMask = Int(Rnd * 7)
            Aparecencia = 40
            While nMask > 0
                Aparecencia = Aparecencia + Int(Rnd * 7)
                nMask = nMask - 1
            End While
            nMask = Int(Aparecencia + Rnd * 178)
            nChar = cA Xor nMask
            Mid(mvarTexto, i, 1) = Chr(nChar)
        Next

    End Sub

    Private Sub Descrypta()
        Dim i As Integer
        Dim lTexto As Integer
        Dim lPosicao As Integer
        Dim Aparecencia As Integer
        Dim cTmp As String
        Dim nMask As Short
        Dim cA As Short
        Dim nChar As Short
        Dim sCodOriginal As String
        Dim sCodigo As String
        Dim sSegur As String
        sSegur = ""
        sCodOriginal = ""

        ' Same loop as in Encrypta with the same Rnd sequence, so XOR cancels the masks.
        For i = 1 To Len(mvarTexto)
            cA = Asc(Mid(mvarTexto, i, 1))
            nMask = Int(Rnd * 7)
            Aparecencia = 40
            While nMask > 0
                Aparecencia = Aparecencia + Int(Rnd * 7)
                nMask = nMask - 1
            End While
            nMask = Int(Aparecencia + Rnd * 178)
            nChar = cA Xor nMask
            Mid(mvarTexto, i, 1) = Chr(nChar)
        Next
        'Faz passagens Inversas
        lPosicao = 1
        ' The passes are undone in reverse order: the second-pass step first, then the first-pass
        ' step.
        Aparecencia = Len(mvarTexto)
        While lPosicao < Aparecencia
            cTmp = Mid(mvarTexto, lPosicao, 1)
            Mid(mvarTexto, lPosicao, 1) = Mid(mvarTexto, Aparecencia, 1)
            Mid(mvarTexto, Aparecencia, 1) = cTmp
            lPosicao = lPosicao + mvarSaltoFinal
            Aparecencia = Aparecencia - mvarSaltoFinal
        End While
        lPosicao = 1
        Aparecencia = Len(mvarTexto)
        While lPosicao < Aparecencia
            cTmp = Mid(mvarTexto, lPosicao, 1)
            Mid(mvarTexto, lPosicao, 1) = Mid(mvarTexto, Aparecencia, 1)
            Mid(mvarTexto, Aparecencia, 1) = cTmp
            lPosicao = lPosicao + mvarSaltoInicial
            Aparecencia = Aparecencia - mvarSaltoInicial
        End While
        'Retira codigo seguranca
        If Len(mvarTexto) > 18 Then
            ' Separates the trailing copy, the leading copy and the key-plus-text middle.
            sSegur = Right(mvarTexto, 9)
            sCodOriginal = Left(mvarTexto, 9)
            mvarTexto = Mid(mvarTexto, 10, Len(mvarTexto) - 18)

            lTexto = 0
            For lPosicao = 1 To Len(mvarTexto)
                ' Recomputes the checksum over key plus text, exactly as Encrypta did before
                ' wrapping.
                lTexto = lTexto + Asc(Mid(mvarTexto, lPosicao, 1)) * (lPosicao Mod 13 + 1)
            Next

            'Valida KEY
            lPosicao = Len(mvarChave)
            ' A wrong key yields code 3 and discards the text.
            If Left(mvarTexto, lPosicao) <> LCase(mvarChave) Then
                mvarValido = 3
                mvarTexto = ""
            Else
                mvarTexto = Mid(mvarTexto, lPosicao + 1)
                ' Accepts when both stored copies match each other and the recomputed sum.
                If Val(sSegur) = lTexto And sSegur = sCodOriginal Then
                    mvarValido = 0
                    mvarMsgErro = ""
                Else
                    ' Fallback check: compares the leading copy with the unpadded decimal text of
                    ' the recomputed sum.
                    sCodigo = lTexto
                    If sCodOriginal = Mid(sCodigo, 1, Len(sCodOriginal)) Then
                        mvarValido = 0
                        mvarMsgErro = ""
                    Else
                        mvarValido = 2
                        mvarTexto = ""
                    End If
                End If
            End If
        ElseIf Len(mvarTexto) = 0 Then
            ' Empty unpacked data counts as success with empty output.
            sCodOriginal = ""
            mvarValido = 0
            mvarMsgErro = ""
        Else
            sCodOriginal = ""
            mvarValido = 4
            mvarMsgErro = "Texto de encriptação curto"
            mvarTexto = ""
        End If

        ' On any failure, both outputs are reset. On success, the trailing checksum becomes the
        ' security code.
        If mvarValido > 0 Then
            mvarTexto = ""
            mvarCodSeguranca = "000000000"
        Else
            mvarCodSeguranca = sSegur
        End If

    End Sub

    Private Sub FazTexto()
        Dim lTexto As Integer
        Dim lPosicao As Integer
        Dim Aparecencia As Integer
        Dim lInicio As Integer
        Dim lFim As Integer
        Dim nMask As Short
        Dim cA As Short
        Dim sNewB64 As String
        Dim cTmp As String

        lTexto = Len(mvarTexto)
        Aparecencia = 0
        ' Each group of three characters becomes four. Example: 4 characters need 4 + 2 = 6 slots.
        sNewB64 = Space(lTexto + ((lTexto + 2) \ 3))
        For lPosicao = 1 To lTexto
            cA = Asc(Mid(mvarTexto, lPosicao, 1))
            Aparecencia = Aparecencia + 1
            ' The low 6 bits plus 59 give characters 59 to 122.
            Mid(sNewB64, Aparecencia, 1) = Chr((cA And &H3F) + 59)
            ' The top two bits of each character in a group go into one extra character: bits 5-4
            ' from the first, 3-2 from the second and 1-0 from the third. Example: "ABC" packs to
            ' "<=>P".
            Select Case lPosicao Mod 3
                Case 1 : nMask = nMask Or ((cA \ 64) * 16)
                Case 2 : nMask = nMask Or ((cA \ 64) * 4)
                Case 0 : nMask = nMask Or (cA \ 64)
                    Aparecencia = Aparecencia + 1
                    Mid(sNewB64, Aparecencia, 1) = Chr(nMask + 59)
                    nMask = 0
            End Select
        Next
        ' A final partial group still gets its high-bits character.
        If lTexto Mod 3 <> 0 Then
            Aparecencia = Aparecencia + 1
            Mid(sNewB64, Aparecencia, 1) = Chr(nMask + 59)
        End If
        mvarTexto = sNewB64

        ' Reverses the whole packed string. DesFazTexto reverses it first to undo this.
        lInicio = 1
        lFim = Len(mvarTexto)
        While lInicio < lFim
            cTmp = Mid(mvarTexto, lInicio, 1)
            Mid(mvarTexto, lInicio, 1) = Mid(mvarTexto, lFim, 1)
            Mid(mvarTexto, lFim, 1) = cTmp
            lInicio = lInicio + 1
            lFim = lFim - 1
        End While

    End Sub

    Private Sub DesFazTexto()
        Dim lTexto As Integer
        Dim lTamanho As Integer
        Dim lPosicao As Integer
        Dim Aparecencia As Integer
        Dim lMaskPos As Integer
        Dim lInicio As Integer
        Dim lFim As Integer
        Dim nMask As Short
        Dim nBits As Short
        Dim cA As Short
        Dim sNewB64 As String
        Dim cTmp As String

        On Error GoTo PERRO

        lInicio = 1
        lFim = Len(mvarTexto)
        While lInicio < lFim
            cTmp = Mid(mvarTexto, lInicio, 1)
            Mid(mvarTexto, lInicio, 1) = Mid(mvarTexto, lFim, 1)
            Mid(mvarTexto, lFim, 1) = cTmp
            lInicio = lInicio + 1
            lFim = lFim - 1
        End While

        lTexto = Len(mvarTexto)
        ' Drops the high-bits characters from the count: 6 packed characters give 5 - 1 = 4 bytes,
        ' and 7 give 6 - 1 = 5.
        lTamanho = lTexto - 1 - ((lTexto - 1) \ 4)
        sNewB64 = Space(lTamanho)
        For lPosicao = 1 To lTamanho
            Aparecencia = Aparecencia + 1
            cA = Asc(Mid(mvarTexto, Aparecencia, 1)) - 59
            Select Case lPosicao Mod 3
                Case 1
                    ' Points at the high-bits character of the current group, at 4, 8 and so on.
                    ' For a short final group it is clamped to the last character, where FazTexto
                    ' placed it.
                    lMaskPos = lMaskPos + 4
                    If lMaskPos > lTexto Then
                        lMaskPos = lTexto
                    End If
                    nMask = (Asc(Mid(mvarTexto, lMaskPos, 1)) - 59)
                    nBits = ((nMask \ 16 And 3) * 64)
                Case 2
                    nBits = ((nMask \ 4 And 3) * 64)
                Case 0
                    nBits = ((nMask And 3) * 64)
                    Aparecencia = Aparecencia + 1
            End Select
            ' Rejoins the low 6 bits with the two high bits taken from the group's high-bits
            ' character.
            Mid(sNewB64, lPosicao, 1) = Chr(cA Or nBits)
        Next

        mvarTexto = sNewB64


        Exit Sub

' Any runtime error while unpacking sets code 5. Descrypta then still runs and sets its own code.
PERRO:
        mvarValido = 5
        mvarMsgErro = "Encriptação inválida"

    End Sub

    Private Sub Initializa()
        Dim i As Short

        mvarSaltoFinal = 0
        mvarSaltoInicial = 0
        ' Rnd(-1) resets the generator to a fixed sequence, so the reseeding below depends only on
        ' the key.
        Randomize(Rnd(-1))

        For i = 1 To Len(mvarChave)
            Dim holdseed As Double
            ' Reseeds from a negative value built from each key character, making the later mask
            ' stream repeatable for the same key.
            holdseed = Rnd(-(Rnd * Asc(Mid(mvarChave, i, 1))))
            Randomize(holdseed)
            mvarSaltoFinal = mvarSaltoFinal + Asc(Mid(mvarChave, i, 1)) * i
        Next

        ' Example: key "ab" gives a sum of 97*1 + 98*2 = 293, so the first step is 2 + 1 = 3 and
        ' the second is 3 + 1 = 4. An empty key gives steps of 1 and 1.
        mvarSaltoInicial = mvarSaltoFinal Mod 3 + 1
        mvarSaltoFinal = mvarSaltoFinal Mod 5 + 1

    End Sub

End Class
