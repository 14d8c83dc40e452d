Option Strict Off
Option Explicit On

''' <summary>
''' Encryption runs Initializa, Encrypta, then FazTexto, and decryption runs Initializa,
''' DesFazTexto, then Descrypta, each step undoing its counterpart. Texto and Cripta both return the
''' one working string, mvarTexto.
''' </summary>
Public Class cls2004Criptar
    Private mvarChave As String
    Private mvarSaltoInicial As Integer
    Private mvarSaltoFinal As Integer
    Private mvarTexto As String
    Private mvarMsgErro As String
    ''' <summary>
    ''' Status code read by MsgErro, NumErro and Valido: 0 succeeded, 1 empty input, 2 checksum
    ''' mismatch, 3 nothing run yet, 4 decrypted text too short, 5 error in DesFazTexto.
    ''' </summary>
    Private mvarValido As Short
    Private mvarCodSeguranca As String

    Public Sub New()
        mvarTexto = ""
        mvarChave = ""
        mvarValido = 3
        mvarMsgErro = ""
    End Sub

    Public ReadOnly Property CodigoInterno() As Integer
        Get
            CodigoInterno = Val("" & mvarCodSeguranca)
        End Get
    End Property
    Public ReadOnly Property CodigoSeguranca() As String
        Get
            On Error GoTo erro
            Dim Seg As Integer
            ' For a checksum string "000001234", 1234 × 34 = 41956, which gives "234-041956"; if
            ' this raises an error, the handler repeats it with half the checksum value.
            Seg = Int(Val(mvarCodSeguranca) * Val(Right(mvarCodSeguranca, 2))) Mod 100000
            CodigoSeguranca = Right(mvarCodSeguranca, 3) & "-" & CStr(Seg.ToString("000000"))
            Exit Property
erro:
            Seg = Int(Val(mvarCodSeguranca) / 2 * Val(Right(mvarCodSeguranca, 2))) Mod 100000
            CodigoSeguranca = Right(mvarCodSeguranca, 3) & "-" & CStr(Seg.ToString("000000"))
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
            ' The message returned always comes from this Select and replaces whatever text
            ' DoDescrypta or Descrypta stored in mvarMsgErro.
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
            Return (mvarValido = 0)
        End Get
    End Property
    ''' <summary>
    ''' On empty input the code becomes 1 and no checksum is computed; otherwise success is reported
    ''' unconditionally.
    ''' </summary>
    Public Sub DoEncrypta(ByRef stext As String, ByRef sKeyString As String)
        mvarChave = LCase(Trim(sKeyString))
        mvarTexto = Trim(stext)
        If Len(mvarTexto) > 0 Then
            Initializa()
            Encrypta()
            FazTexto()
            mvarValido = 0
        Else
            mvarValido = 1
        End If
    End Sub
    ''' <summary>
    ''' Unlike DoEncrypta, the text is not trimmed. Descrypta assigns mvarValido on every path, so
    ''' its result replaces the 5 that DesFazTexto sets on error.
    ''' </summary>
    Public Sub DoDescrypta(ByRef stext As String, ByRef sKeyString As String)
        mvarTexto = stext
        mvarChave = LCase(Trim(sKeyString))
        If Len(mvarTexto) > 0 Then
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
        Dim Seg As Integer = 0
        Dim ss As Integer
        Dim O As Short
        Dim W As Short
        Dim Ch As String

        ' Checksum: each character code times (position Mod 13 + 1); for "AB", 65×2 + 66×3 = 328,
        ' so the text becomes "000000328AB000000328".
        For i = 1 To Len(mvarTexto)
            Seg = Seg + (Asc(Mid(mvarTexto, i, 1)) * (i Mod 13 + 1))
        Next

        If Len(mvarTexto) > 0 Then
            mvarCodSeguranca = Seg.ToString("000000000")
            mvarTexto = Seg.ToString("000000000") & mvarTexto & Seg.ToString("000000000")
        Else
            mvarCodSeguranca = "000000000"
        End If

        ' Each pass swaps positions i and Len+1−i while stepping inward by the jump, so a pass is
        ' its own inverse; Descrypta runs the two passes in the opposite order.
        i = 1
        ss = Len(mvarTexto)
        While i < ss
            Ch = Mid(mvarTexto, i, 1)
            Mid(mvarTexto, i, 1) = Mid(mvarTexto, ss, 1)
            Mid(mvarTexto, ss, 1) = Ch
            i = i + mvarSaltoInicial
            ss = ss - mvarSaltoInicial
        End While

        i = 1
        ss = Len(mvarTexto)
        While i < ss
            Ch = Mid(mvarTexto, i, 1)
            Mid(mvarTexto, i, 1) = Mid(mvarTexto, ss, 1)
            Mid(mvarTexto, ss, 1) = Ch
            i = i + mvarSaltoFinal
            ss = ss - mvarSaltoFinal
        End While

        ' Each character is XORed with a value from 40 to 253 drawn from Rnd; Initializa seeds the
        ' generator from the key, so Descrypta, making the same calls, draws the same values.
        For i = 1 To Len(mvarTexto)
            W = Asc(Mid(mvarTexto, i, 1))
            O = Int(Rnd() * 7)
            ss = 40
            While O > 0
                ss = ss + Int(Rnd() * 7)
                O = O - 1
            End While
            O = Int(ss + Rnd() * 178)
            Mid(mvarTexto, i, 1) = Chr(W Xor O)
        Next

    End Sub
    Private Sub Descrypta()

        Dim i As Integer
        Dim j As Integer
        Dim s As Integer
        Dim seg As Integer
        Dim O As Short
        Dim W As Short
        Dim Ch As String
        Dim scod As String
        Dim cod As String
        Dim Msgsistema As String

        scod = ""
        cod = ""
        Msgsistema = ""
        ' This loop must make exactly the same Rnd calls as Encrypta's last loop (per character
        ' one, then O more, then one more), or the XOR values drift.
        For i = 1 To Len(mvarTexto)
            W = Asc(Mid(mvarTexto, i, 1))
            O = Int(Rnd() * 7)
            s = 40
            While O > 0
                s = s + Int(Rnd() * 7)
                O = O - 1
            End While
            O = Int(s + Rnd() * 178)
            Mid(mvarTexto, i, 1) = Chr(W Xor O)
        Next

        i = 1
        j = Len(mvarTexto)
        While i < j
            Ch = Mid(mvarTexto, i, 1)
            Mid(mvarTexto, i, 1) = Mid(mvarTexto, j, 1)
            Mid(mvarTexto, j, 1) = Ch
            i = i + mvarSaltoFinal
            j = j - mvarSaltoFinal
        End While

        i = 1
        j = Len(mvarTexto)
        While i < j
            ch = Mid(mvarTexto, i, 1)
            Mid(mvarTexto, i, 1) = Mid(mvarTexto, j, 1)
            Mid(mvarTexto, j, 1) = ch
            i = i + mvarSaltoInicial
            j = j - mvarSaltoInicial
        End While

        ' More than 18 characters means both 9-digit checksum copies plus some text are present;
        ' the text between them is checked against the same sum Encrypta used.
        If Len(mvarTexto) > 18 Then

            cod = Right(mvarTexto, 9)
            scod = Left(mvarTexto, 9)
            mvarTexto = Mid(mvarTexto, 10, Len(mvarTexto) - 18)
            seg = 0
            For i = 1 To Len(mvarTexto)
                seg = seg + (Asc(Mid(mvarTexto, i, 1)) * (i Mod 13 + 1))
            Next i
            If Val(cod) = seg And cod = scod Then
                mvarValido = 0
                mvarMsgErro = ""
            Else
                Msgsistema = CStr(seg)
                If scod = Mid(Msgsistema, 1, Len(scod)) Then
                    mvarValido = 0
                    mvarMsgErro = ""
                Else
                    mvarValido = 2
                    mvarTexto = ""
                End If
            End If
        Else
            ' An empty result counts as valid; 1 to 18 characters cannot hold both checksum
            ' copies, so the code becomes 4.
            If Len(mvarTexto) = 0 Then
                scod = ""
                mvarValido = 0
                mvarMsgErro = ""
            Else
                scod = ""
                mvarValido = 4
                mvarMsgErro = "Texto de encriptação curto"
                mvarTexto = ""
            End If
        End If

        ' On success, CodigoInterno and CodigoSeguranca are derived from the trailing checksum
        ' copy.
        If mvarValido > 0 Then
            mvarTexto = ""
            mvarCodSeguranca = "000000000"
        Else
            mvarCodSeguranca = cod
        End If

    End Sub
    ''' <summary>
    ''' The low six bits of each character become one character offset by 59, and the top two bits
    ''' of every three characters are packed into one extra character (bits 4–5, 2–3, then 0–1). The
    ''' string is then reversed, so 20 characters become 20 + 7 = 27.
    ''' </summary>
    Private Sub FazTexto()
        Dim lenText As Integer
        lenText = Len(mvarTexto)
        Dim i, j As Integer
        Dim ini, fim As Integer
        Dim ss, sc As Short, temp As String
        Dim ss1 As String
        ss1 = Space(lenText + (lenText + 2) \ 3)
        For i = 1 To lenText
            sc = Asc(Mid(mvarTexto, i, 1))
            j = j + 1
            Mid(ss1, j, 1) = Chr((sc And &H3F&) + 59)
            Select Case i Mod 3
                Case 1 : ss = ss Or ((sc \ &H40&) * &H10)
                Case 2 : ss = ss Or ((sc \ &H40&) * &H4)
                Case 0 : ss = ss Or sc \ &H40&
                    j = j + 1
                    Mid(ss1, j, 1) = Chr(ss + 59)
                    ss = 0
            End Select
        Next i
        ' A final group of one or two characters still gets its extra character.
        If lenText Mod 3 <> 0 Then
            j = j + 1
            Mid(ss1, j, 1) = Chr(ss + 59)
        End If
        mvarTexto = ss1
        ini = 1
        fim = Len(mvarTexto)
        While ini < fim
            temp = Mid(mvarTexto, ini, 1)
            Mid(mvarTexto, ini, 1) = Mid(mvarTexto, fim, 1)
            Mid(mvarTexto, fim, 1) = temp
            ini = ini + 1
            fim = fim - 1
        End While
    End Sub
    ''' <summary>
    ''' Undoes FazTexto by reversing the string and then rebuilding L − 1 − (L − 1)\4 characters;
    ''' for L = 27 that is 27 − 1 − 6 = 20.
    ''' </summary>
    Private Sub DesFazTexto()
        On Error GoTo Erro
        Dim i, j As Integer
        Dim ini, fim As Integer
        Dim lenText, lenText2, k As Integer
        Dim ss, sc As Short, temp As String
        ini = 1
        fim = Len(mvarTexto)
        While ini < fim
            temp = Mid(mvarTexto, ini, 1)
            Mid(mvarTexto, ini, 1) = Mid(mvarTexto, fim, 1)
            Mid(mvarTexto, fim, 1) = temp
            ini = ini + 1
            fim = fim - 1
        End While
        lenText = Len(mvarTexto)
        lenText2 = lenText - 1 - (lenText - 1) \ 4
        temp = Space(lenText2)
        For i = 1 To lenText2
            j = j + 1
            sc = Asc(Mid(mvarTexto, j, 1)) - &H3B&
            Select Case i Mod 3
                ' k jumps ahead 4 to the current group's extra character; in the last partial
                ' group that character is the final one, so k is capped at L (for 27, 28 becomes
                ' 27).
                Case 1 : k = k + 4
                    If k > lenText Then k = lenText
                    ss = Asc(Mid(mvarTexto, k, 1)) - &H3B&
                    sc = sc Or (ss \ &H10& And 3) * &H40&
                Case 2 : sc = sc Or (ss \ 4& And 3) * &H40&
                Case 0 : sc = sc Or (ss And 3) * &H40&
                    j = j + 1
            End Select
            Mid(temp, i, 1) = Chr(sc)
        Next i
        mvarTexto = temp
        Exit Sub
' By the time an error lands here, the string has already been reversed in place.
Erro:
        mvarValido = 5
        mvarMsgErro = "Encriptação inválida"
    End Sub
    ''' <summary>
    ''' The key codes feed Rnd with negative arguments and Randomize, so the generator state after
    ''' this loop depends on the key, letting Encrypta and Descrypta draw the same values for the
    ''' same key.
    ''' </summary>
    Private Sub Initializa()
        mvarSaltoFinal = 0
        mvarSaltoInicial = 0
        Randomize(Rnd(-1))
        For s As Short = 1 To Len(mvarChave)
            Dim a As Double = Rnd(-Rnd() * Asc(Mid(mvarChave, s, 1)))
            Randomize(a)
            mvarSaltoFinal = mvarSaltoFinal + (Asc(Mid(mvarChave, s, 1)) * s)
        Next
        ' For key "ab" the weighted sum is 97 + 196 = 293, giving SaltoInicial 293 Mod 3 + 1 = 3
        ' and SaltoFinal 293 Mod 5 + 1 = 4; both are at least 1, so the swap loops always end.
        mvarSaltoInicial = mvarSaltoFinal Mod 3 + 1
        mvarSaltoFinal = mvarSaltoFinal Mod 5 + 1
    End Sub
End Class
