Imports System.Data.SqlClient

Namespace Cyraren
Public Module Rotinas
    Function Path() As String
        Return (My.Application.Info.DirectoryPath)
    End Function

    ''' <summary>
    ''' Blank input returns the "0000-000" placeholder. For country "PT" (any letter case) the code
    ''' is cut to at most 8 characters, trimmed by SubSTR and then cut at the first NUL character;
    ''' any other country returns sCode unchanged. Example: "1000-001 Lisboa" with "pt" gives
    ''' "1000-001".
    ''' </summary>
    Public Function CvPostalCode(ByVal sCode As String, ByVal sCountry As String) As String
        Dim nPos As Integer = 0
        Dim sPostalCode As String = "0000-000"

        If sCode.Trim.Length = 0 Then
            sPostalCode = "0000-000"
        Else

            If sCountry.ToUpper = "PT" Then
                sPostalCode = SubSTR(sCode, 8)
                ' Char.ConvertFromUtf32(0) is the NUL character. Because the test is nPos > 0, a
                ' NUL in the very first position is left in place.
                nPos = sPostalCode.IndexOf(Char.ConvertFromUtf32(0))
                If nPos > 0 Then
                    sPostalCode = sPostalCode.Trim.Substring(0, nPos)

                End If
            Else
                sPostalCode = sCode
            End If
        End If

        Return sPostalCode
    End Function
    ''' <summary>
    ''' Appending Tamanho spaces first means Substring never runs past the end on short input. The
    ''' final Trim means the result can be shorter than Tamanho: SubSTR("AB", 4) gives "AB".
    ''' </summary>
    Public Function SubSTR(ByVal s As String, ByVal Tamanho As Integer) As String
        Return (s & Space(Tamanho)).Substring(0, Tamanho).Trim
    End Function

    ''' <summary>
    ''' The single quotes let the result be concatenated straight into SQL text as a literal.
    ''' </summary>
    Public Function CVHoraTextoSQL(dt As Date) As String
        Return "'" & dt.ToString("HH:mm") & "'"
    End Function
    Public Function CVHoraTexto(dt As Date) As String
        Return dt.ToString("HH:mm")
    End Function
    ''' <summary>
    ''' Tells the two layouts apart by a dash at position 5; blank input means today. Val turns
    ''' non-numeric parts into 0, and DateSerial rolls out-of-range parts over, so "2024-13-01"
    ''' becomes 1 January 2025.
    ''' </summary>
    Public Function CVTextoData(sData As String) As System.DateTime
        'Formato esperado YYYY-MM-DD
        Dim dt As Date
        If Len(Trim(sData)) = 0 Then
            sData = Today.ToString("yyyy-MM-dd")
        End If

        If Mid(sData, 5, 1) = "-" Then
            dt = DateSerial(Val(Left(sData, 4)), Val(Mid(sData, 6, 2)), Val(Right(sData, 2)))
        Else
            ' Example: "25-12-2023" gives year 2023, month 12 and day 25.
            dt = DateSerial(Val(Right(sData, 4)), Val(Mid(sData, 4, 2)), Val(Left(sData, 2)))   'dd-mm-yyyy
        End If

        Return dt
    End Function
    ''' <summary>
    ''' Uses the same position-5 dash test as CVTextoData to swap layouts. "2023-12-25" becomes
    ''' "25-12-2023" and back again, so two calls return the original text.
    ''' </summary>
    Public Function InverteData(ByVal dt As String) As String
        If Mid(dt, 5, 1) = "-" Then
            InverteData = Right(dt, 2) & "-" & Mid(dt, 6, 2) & "-" & Left(dt, 4)
        Else
            InverteData = Right(dt, 4) & "-" & Mid(dt, 4, 2) & "-" & Left(dt, 2)
        End If

    End Function
    Public Function CVDataTextoSQL(dt As Date) As String
        Return "'" & dt.ToString("yyyy-MM-dd") & "'"
    End Function

    ''' <summary>
    ''' Formatting 1 as "0.0" exposes the current culture's decimal separator. Both comma and dot
    ''' are mapped to it, so "1,5" and "1.5" both parse as 1.5 in any locale. Text holding two
    ''' separators, such as "1.234,5", or empty text is not a valid number for CDec and raises an
    ''' exception.
    ''' </summary>
    Public Function ValSQL(ByVal sNumero As String) As Decimal
        Dim x = 1.ToString("0.0")
        sNumero = sNumero.Replace(",", x.Substring(1, 1))
        sNumero = sNumero.Replace(".", x.Substring(1, 1))
        Return CDec("" & sNumero)

    End Function
    Public Function ValMoeda(ByVal sNumero As String, nDec As Short) As Decimal
        ' The value goes through Double before Math.Round, whose default is round-half-to-even.
        ' ValMoeda("2.125", 2) therefore gives 2.12, not 2.13.
        Return Math.Round(CDbl(ValSQL(sNumero)), nDec)
    End Function
    ''' <summary>
    ''' Only commas become dots; the text is not otherwise checked.
    ''' </summary>
    Public Function ConverteNumeroSQL(Num As String) As String
        Num = Num.Replace(",", ".")
        Return Num
    End Function


    ''' <summary>
    ''' Apostrophes are swapped for the acute accent ´ rather than doubled. The stored text
    ''' therefore holds ´, which CVReverteSQL turns back into apostrophes.
    ''' </summary>
    Public Function CVTextoSQL(ByVal sCampo As String) As String

        sCampo = sCampo.Replace("'", "´")

        Return "'" & sCampo & "'"
    End Function
    Public Function CVTextoLeftSQL(ByVal Campo As String, iLen As Int16) As String

        ' Truncation happens before quoting, so the result is at most iLen characters plus the two
        ' quotes.
        Campo = Left(Campo, iLen)
        Campo = Campo.Replace("'", "´")

        Return "'" & Campo & "'" ' estes apostrofes não eram colocados, pelo que os textos tinham de terminar com um apostrofe.....
    End Function
    ''' <summary>
    ''' Campo is ByRef, so the caller's variable is changed as well as returned.
    ''' </summary>
    Public Function CVReverteSQL(ByRef Campo As String) As String

        Campo = Campo.Replace("´", "'")
        Return Campo

    End Function


    ''' <summary>
    ''' Tax is Incidencia times nTxIva, rounded half-up to nCasasDec decimals: scale by 10^n, take
    ''' Int, then add one when the dropped fraction is at least 0.5. Example: 12.345 × 0.23 =
    ''' 2.83935, scaled to 283.935, Int 283, fraction 0.935, so 284, giving 2.84. Exempt items give
    ''' 0.
    ''' </summary>
    Public Function CalculoIva(IsentoIva As Boolean, Incidencia As Decimal, nTxIva As Decimal, nCasasDec As Integer) As Decimal
        Dim Valor As Decimal
        Dim ValorT As Decimal
        Dim ValorT_ArredIva As Decimal
        If IsentoIva = False Then
            Valor = Incidencia * nTxIva
            ValorT = Valor * 10 ^ nCasasDec
            ' Int floors toward minus infinity, so a negative midpoint such as -2.5 becomes -3 + 1
            ' = -2.
            ValorT_ArredIva = Int(ValorT)
            If ValorT - ValorT_ArredIva >= 0.5 Then
                ValorT_ArredIva = ValorT_ArredIva + 1
            End If
            Valor = ValorT_ArredIva / 10 ^ nCasasDec
        Else
            Valor = 0
        End If
        CalculoIva = Valor
    End Function
    ''' <summary>
    ''' Extracts the tax contained in a tax-inclusive amount: base = Incidencia / (1 + rate), and
    ''' tax is the difference. It then rounds half-up exactly like CalculoIva. Example: 123 at 0.23
    ''' gives base 100 and tax 23.00.
    ''' </summary>
    Public Function CalculoIvaInc(IsentoIva As Boolean, Incidencia As Decimal, nTxIva As Double, nCasasDec As Integer) As Decimal
        Dim Valor As Decimal
        Dim ValorB As Decimal
        Dim ValorT As Decimal
        Dim ValorT_ArredIva As Decimal
        If IsentoIva = False Then
            ValorB = Incidencia / (1 + nTxIva)
            Valor = Incidencia - ValorB
            ValorT = Valor * 10 ^ nCasasDec
            ValorT_ArredIva = Int(ValorT)
            If ValorT - ValorT_ArredIva >= 0.5 Then
                ValorT_ArredIva = ValorT_ArredIva + 1
            End If


            Valor = ValorT_ArredIva / 10 ^ nCasasDec
        Else
            Valor = 0
        End If
        CalculoIvaInc = Valor
    End Function

    Public Function LeftPad(ByVal ImpCampo As String, ByVal Espacos As Integer) As String
        'Era a function semelhante a SUBSTR, contudo após o erro COM onde existiam caracteres com 3 bytes, 
        'o sistema deixou de funcionar e portanto acertou-se a situação com esta correção
        'Em principio faria a mesma coisa, mas não provou nada. 
        'Esta rotina é utilizada para imprimir a esquerda nos mapas, e pretendese criar uma identica para imprimir a direita e ao centro

        LeftPad = Left(Trim(ImpCampo) & Space(Espacos), Espacos)


    End Function
    Public Function RightPad(ByVal ImpCampo As String, ByVal Espacos As Integer) As String
        'Era a function semelhante a SUBSTR, contudo após o erro COM onde existiam caracteres com 3 bytes, 
        'o sistema deixou de funcionar e portanto acertou-se a situação com esta correção
        'Em principio faria a mesma coisa, mas não provou nada. 

        RightPad = Right(Space(Espacos) & Trim(ImpCampo), Espacos)


    End Function
    Public Function CenterPad(ByVal ImpCampo As String, ByVal Espacos As Integer) As String
        'Era a function semelhante a SUBSTR, contudo após o erro COM onde existiam caracteres com 3 bytes, 
        'o sistema deixou de funcionar e portanto acertou-se a situação com esta correção
        'Em principio faria a mesma coisa, mas não provou nada. 
        Dim tamTexto As Integer
        Dim LadosE As Integer
        tamTexto = Len(Trim(ImpCampo))
        ' Integer division puts the odd extra space on the right: CenterPad("ab", 5) has LadosE 1
        ' and gives " ab  ". When the text is longer than Espacos, LadosE is negative but unused
        ' because of the branch below.
        LadosE = (Espacos - tamTexto) \ 2


        If tamTexto > Espacos Then
            CenterPad = Mid(Trim(ImpCampo), 1, Espacos)
        Else
            CenterPad = Mid(Space(LadosE) & Trim(ImpCampo) & Space(Espacos), 1, Espacos)
        End If
    End Function

    ''' <summary>
    ''' Only values longer than 4 characters that start with "[SS]" are decoded; anything else is
    ''' returned unchanged. Cls2001Criptar is tried first and cls0000Criptar second. If neither
    ''' reports Valido, the result is an empty string.
    ''' </summary>
    Public Function DescodificarSenha(Senha As String) As String
        Dim cripto As New Cls2001Criptar
        Dim Criptoa As New cls0000Criptar
        Dim Codigo As Short
        Dim Codigo_1 As Short
        Dim CodigoDCripto As String
        Dim Validou As Boolean
        DescodificarSenha = Senha
        If Len(Senha) > 4 Then
            If Mid(Senha, 1, 4) = "[SS]" Then
                Senha = Mid(Senha, 5)
                Validou = True
                cripto.DoDescrypta(Senha, "sa")
                If cripto.Valido = False Then
                    Criptoa.DoDescrypta(Senha, "sa")
                    If Criptoa.Valido Then
                        Senha = Criptoa.Texto
                    Else
                        Validou = False
                    End If
                Else
                    Senha = cripto.Texto
                End If
                If Validou = True Then
                    ' The first two decoded characters give a shift of 0–6 (Val of non-numeric
                    ' text is 0). The last two characters are dropped, and each middle character
                    ' is raised by the shift. Example: "09abcXY" has shift 2, middle "abc", and
                    ' gives "cde".
                    Codigo = Val(Left(Senha, 2)) Mod 7
                    CodigoDCripto = Mid(Senha, 3, Len(Senha) - 4)
                    Senha = ""
                    For Codigo_1 = 1 To CInt(Len(CodigoDCripto))
                        Senha = Senha & Chr(Asc(Mid(CodigoDCripto, Codigo_1, 1)) + Codigo)
                    Next
                Else
                    Senha = ""
                End If
                DescodificarSenha = Senha
            End If
        End If
    End Function
    Public Function HaspEspecial(ID As Integer) As Boolean

        'Função que acerta a validação entre topo a 5,6 e a versão 7 do programa

        HaspEspecial = ID = 1079312338 Or ID = 774074755 Or ID = 1776788123 Or ID = 627859935

    End Function
    Public Function RetirarEspacos(ByVal s As String) As String
        Return s.Replace(" ", "")
    End Function
    ''' <summary>
    ''' Replaces the value of an existing DATABASE= key, found case-insensitively, or appends the
    ''' key; the key is always written back upper-case. Example: "Server=x;Database=a;UID=u" with
    ''' "b" gives "Server=x;DATABASE=b;UID=u". Any exception returns "".
    ''' </summary>
    Public Function InserirDATABASE(ByVal sconn As String, ByVal sdataBase As String) As String
        'Função que cria ou substitui a database numa Conn String
        Dim nPos As Short
        Dim nAteAqui As Short
        Dim Retorno As String = ""

        Try
            Retorno = ""
            nPos = InStr(1, UCase(sconn), "DATABASE=")
            If nPos > 0 Then
                nAteAqui = InStr(nPos + Len("DATABASE="), sconn, ";")
                If nAteAqui > 0 Then
                    ' Mid from nAteAqui starts at the semicolon itself, so the rest of the string
                    ' keeps its separator.
                    Retorno = Mid(sconn, 1, nPos - 1) & "DATABASE=" & sdataBase & Mid(sconn, nAteAqui)
                Else
                    Retorno = Mid(sconn, 1, nPos - 1) & "DATABASE=" & sdataBase
                End If
            Else
                Retorno = Trim(sconn)
                ' For empty sconn, Mid with start 0 throws, and the Catch turns that into "".
                If Mid(Retorno, Len(Retorno), 1) <> ";" Then
                    Retorno = Retorno & ";"
                End If
                Retorno = Retorno & "DATABASE=" & sdataBase
            End If
        Catch ex As Exception
            Retorno = ""
        End Try

        Return Retorno
    End Function

    ''' <summary>
    ''' All outputs are cleared first, so missing keys come back as "". Each key is matched
    ''' case-insensitively at its first occurrence, and its value runs to the next ";" or the end,
    ''' untrimmed. Returns False only on an exception; fields already found keep their values.
    ''' </summary>
    Public Function LerDadosLigacao(ByVal sconn As String, ByRef Servidor As String, _
                       ByRef BaseDados As String, ByRef User As String, ByRef Pwd As String) As Boolean
        'Função que lê dados da ligação
        Dim nPos As Short
        Dim nAteAqui As Short
        Dim sLinha As String
        User = ""
        Servidor = ""
        BaseDados = ""
        Pwd = ""

        sLinha = sconn
        Try


            nPos = InStr(1, UCase(sLinha), "SERVER=")
            If nPos > 0 Then
                nAteAqui = InStr(nPos, sLinha, ";")
                If nAteAqui > 0 Then
                    Servidor = Mid(sLinha, (nPos + 7), nAteAqui - nPos - 7)
                Else
                    Servidor = Mid(sLinha, (nPos + 7))
                End If
            End If
            nPos = InStr(1, UCase(sLinha), "UID=")
            If nPos > 0 Then
                nAteAqui = InStr(nPos, sLinha, ";")
                If nAteAqui > 0 Then
                    User = Mid(sLinha, (nPos + 4), nAteAqui - nPos - 4)
                Else
                    User = Mid(sLinha, (nPos + 4))
                End If
            End If

            nPos = InStr(1, UCase(sLinha), "PWD=")
            If nPos > 0 Then
                nAteAqui = InStr(nPos, sLinha, ";")
                If nAteAqui > 0 Then
                    Pwd = Mid(sLinha, (nPos + 4), nAteAqui - nPos - 4)
                Else
                    Pwd = Mid(sLinha, (nPos + 4))
                End If
            End If

            nPos = InStr(1, UCase(sLinha), "DATABASE=")
            If nPos > 0 Then

                nAteAqui = InStr(nPos, sLinha, ";")
                If nAteAqui > 0 Then
                    BaseDados = Mid(sLinha, (nPos + 9), nAteAqui - nPos - 9)
                Else
                    BaseDados = Mid(sLinha, (nPos + 9))
                End If
            End If

            LerDadosLigacao = True

        Catch ex As Exception

            LerDadosLigacao = False
        End Try


    End Function
    ''' <summary>
    ''' Works like LerDadosLigacao for any key name: l skips the key and its "=". Returns True when
    ''' the key is present even if its value is empty.
    ''' </summary>
    Public Function GetKeyConnection(ByVal Key As String, ByVal sConnStr As String, ByRef KeyValue As String) As Boolean
        Dim nPos As Short
        Dim nAteAqui As Short
        Dim sLinha As String
        Dim l As Integer
        sLinha = sConnStr
        l = Key.Length + 1

        KeyValue = ""
        Key = Key & "="
        Try
            nPos = InStr(1, sLinha.ToUpper, Key.ToUpper)
            If nPos > 0 Then
                nAteAqui = InStr(nPos, sLinha, ";")
                If nAteAqui > 0 Then
                    KeyValue = Mid(sLinha, (nPos + l), nAteAqui - nPos - l)
                Else
                    KeyValue = Mid(sLinha, (nPos + l))
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The SqlConnection is built before the Try, so an exception from parsing sconn reaches the
    ''' caller; only failures in Open or Close give False.
    ''' </summary>
    Public Function TestaLigacao(sconn As String) As Boolean
        'Função que testa se existe ligação
        Dim conn As New SqlConnection(sconn)
        Try
            conn.Open()
            conn.Close()
            TestaLigacao = True
        Catch ex As Exception
            TestaLigacao = False
        End Try
    End Function

    ''' <summary>
    ''' Counts the characters after the first dot: "#,##0.00" gives 8 - 6 = 2, while "0." or a
    ''' format with no dot gives 0.
    ''' </summary>
    Public Function nCasasDecimais(ByRef sFormato As String) As Short
        'Função que verifica quandas casas dem´cimais são definidas no sformato
        'Assume no formato variveis "." onde separa as casas decimais,
        '... um ponto com Zeros depois, ou nadaa depois significa 0 casas decimais.

        Dim Ndec As Short
        Dim Nposi As Short

        Ndec = 0
        Nposi = InStr(1, sFormato, ".")
        If Nposi <> 0 Then
            Ndec = Len(sFormato) - Nposi
        End If
        nCasasDecimais = Ndec
    End Function

    ''' <summary>
    ''' Probes by selecting the column. Any SqlException, including one for a missing table, gives
    ''' False. oConn must already be open, since an error raised for a closed connection is not a
    ''' SqlException and is not caught here.
    ''' </summary>
    Public Function CampoExistetabela(ByVal Campo As String, ByVal Tabela As String, ByVal oConn As SqlConnection) As Boolean
        Dim dbcommand As New SqlCommand()
        CampoExistetabela = True
        Try

            With dbcommand
                .CommandType = CommandType.Text
                .CommandText = "SELECT TOP 1 " & Tabela & "." & Campo & " FROM " & Tabela
                .Connection = oConn
                .ExecuteScalar()
            End With
        Catch ex As SqlException

            CampoExistetabela = False
        End Try
    End Function

    ''' <summary>
    ''' Each character maps to exactly one character, so the output has the input's length. Select
    ''' Case compares exactly, so only listed characters change; uppercase Ú, for instance, passes
    ''' through. Example: "Ação &amp; Cª" gives "Acao e C.".
    ''' </summary>
    Public Function LimparCharSEPA(ByVal s As String) As String
        Dim result As String = ""
        Dim old As String = ""
        Dim temp As String = ""


        For n As Integer = 0 To s.Length - 1

            ' get one char from string
            old = s.Substring(n, 1)
            temp = old

            ' will filter weird char

            Select Case old
                Case "ú", "ù", "û", "ü"
                    temp = "u"
                Case "ç"
                    temp = "c"
                Case "Ç"
                    temp = "C"
                Case "ã", "á", "à"
                    temp = "a"
                Case "Ã", "Á", "À"
                    temp = "A"
                Case "é", "è", "ê"
                    temp = "e"
                Case "É", "È", "Ê"
                    temp = "E"
                Case "õ", "ó", "ò", "ô"
                    temp = "o"
                Case "Õ", "Ó", "Ò", "Ô"
                    temp = "O"
                Case "î", "í", "ì"
                    temp = "i"
                Case "Î", "Í", "Ì"
                    temp = "I"
                Case "ª", "º"
                    temp = "."
                Case "&"
                    temp = "e"
                Case "$", "#", "%"
                    temp = " "
            End Select

            ' add tempored char
            result += temp
        Next

        Return result

    End Function

End Module
End Namespace
