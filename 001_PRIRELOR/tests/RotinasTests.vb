Imports PRIRELOR.Cyraren

Public Class RotinasTests
    <Fact>
    Public Sub DescodificarSenha_SenhaSSComChaveSa()
        ' The clear text holds a two-digit code (here 10, so each character is shifted by 10 Mod 7 = 3),
        ' the shifted characters and two closing characters.
        Dim sSenha As String = "10" & String.Concat("segredo".Select(Function(c) Chr(Asc(c) - 3))) & "99"
        Dim oCripta As New Cls2001Criptar
        oCripta.DoEncrypta(sSenha, "sa")
        ' The [SS] prefix marks a password encrypted by Cls2001Criptar with the key "sa"; it is
        ' decrypted, the code and the closing characters are dropped, and each character is
        ' shifted back.
        Assert.Equal("segredo", Rotinas.DescodificarSenha("[SS]" & oCripta.Cripta))
        ' A damaged ciphertext gives an empty string rather than an exception.
        Assert.Equal("", Rotinas.DescodificarSenha("[SS]" & oCripta.Cripta.Substring(5)))
        ' Text without the prefix comes back unchanged.
        Assert.Equal("semprefixo", Rotinas.DescodificarSenha("semprefixo"))
    End Sub

    <Fact>
    Public Sub Texto_CortaAlinhaELimpa()
        Assert.Equal("abc", Rotinas.SubSTR("abcdef", 3))
        ' SubSTR cuts, but never pads a shorter text.
        Assert.Equal("ab", Rotinas.SubSTR("ab", 5))
        ' LeftPad trims first and then pads on the right, while RightPad pads on the left.
        Assert.Equal("ab   ", Rotinas.LeftPad(" ab ", 5))
        Assert.Equal("   ab", Rotinas.RightPad("ab", 5))
        ' CenterPad puts the odd space on the right, so "ab" in 5 gets one space before it and two
        ' after, and a longer text is cut to the width.
        Assert.Equal(" ab  ", Rotinas.CenterPad("ab", 5))
        Assert.Equal("abc", Rotinas.CenterPad("abcdef", 3))
        Assert.Equal("abc", Rotinas.RetirarEspacos(" a b c "))
        ' The apostrophe becomes an acute accent and the text is quoted; CVTextoLeftSQL cuts to
        ' three characters before quoting.
        Assert.Equal("'D´Ávila'", Rotinas.CVTextoSQL("D'Ávila"))
        Assert.Equal("'D´Á'", Rotinas.CVTextoLeftSQL("D'Ávila", 3))
        Dim sCampo As String = "D´Ávila"
        Assert.Equal("D'Ávila", Rotinas.CVReverteSQL(sCampo))
        ' The length stays 18: accents are dropped, "&" becomes "e", "º" becomes "." and "$#"
        ' become two spaces.
        Assert.Equal("Acao e Joao n. 1  ", Rotinas.LimparCharSEPA("Ação & João nº 1$#"))
        ' The country is matched without regard to case; for PT the code is taken from the front
        ' of the text, blanks give 0000-000, and other countries are left unchanged.
        Assert.Equal("4000-123", Rotinas.CvPostalCode("4000-123 Porto", "pt"))
        Assert.Equal("0000-000", Rotinas.CvPostalCode("  ", "PT"))
        Assert.Equal("28001 Madrid", Rotinas.CvPostalCode("28001 Madrid", "ES"))
    End Sub

    <Fact>
    Public Sub NumerosDatasEIva()
        ' A comma or a point is accepted as the decimal separator.
        Assert.Equal(1234.5D, Rotinas.ValSQL("1234,50"))
        Assert.Equal(1234.5D, Rotinas.ValSQL("1234.50"))
        ' 12.346 rounded to 2 places gives 12.35.
        Assert.Equal(12.35D, Rotinas.ValMoeda("12,346", 2))
        Assert.Equal("12.5", Rotinas.ConverteNumeroSQL("12,5"))
        ' The count is the digits after the point in the format, and 0 when there is no point.
        Assert.Equal(3, Rotinas.nCasasDecimais("#,##0.000"))
        Assert.Equal(0, Rotinas.nCasasDecimais("#,##0"))
        ' 12.5 × 0.23 = 2.875, which rounds to 2.88; with True as the first argument the tax is 0
        ' whatever the amount.
        Assert.Equal(23D, Rotinas.CalculoIva(False, 100D, 0.23D, 2))
        Assert.Equal(2.88D, Rotinas.CalculoIva(False, 12.5D, 0.23D, 2))
        Assert.Equal(0D, Rotinas.CalculoIva(True, 100D, 0.23D, 2))
        ' The tax is taken out of a gross amount: 123 − 123 / 1.23 = 23.
        Assert.Equal(23D, Rotinas.CalculoIvaInc(False, 123D, 0.23, 2))
        Assert.Equal(0D, Rotinas.CalculoIvaInc(True, 123D, 0.23, 2))
        ' Both year-first and day-first texts are read, and an empty text gives today's date.
        Assert.Equal(New Date(2024, 3, 9), Rotinas.CVTextoData("2024-03-09"))
        Assert.Equal(New Date(2024, 3, 9), Rotinas.CVTextoData("09-03-2024"))
        Assert.Equal(Today, Rotinas.CVTextoData(""))
        ' InverteData swaps the order of the date parts in either direction.
        Assert.Equal("09-03-2024", Rotinas.InverteData("2024-03-09"))
        Assert.Equal("2024-03-09", Rotinas.InverteData("09-03-2024"))
        Assert.Equal("'2024-03-09'", Rotinas.CVDataTextoSQL(New Date(2024, 3, 9)))
        Assert.Equal("15:30", Rotinas.CVHoraTexto(New Date(2024, 3, 5, 15, 30, 0)))
        Assert.Equal("'15:30'", Rotinas.CVHoraTextoSQL(New Date(2024, 3, 5, 15, 30, 0)))
    End Sub

    <Fact>
    Public Sub Ligacao_BaseDadosEChaves()
        ' The DATABASE key is found without regard to case and replaced where it stands, written
        ' in upper case; when it is missing it is appended, and the outer spaces are trimmed.
        Assert.Equal("SERVER=s1;DATABASE=nova;UID=u", Rotinas.InserirDATABASE("SERVER=s1;database=velha;UID=u", "nova"))
        Assert.Equal("SERVER=s1;DATABASE=nova", Rotinas.InserirDATABASE("SERVER=s1;DATABASE=velha", "nova"))
        Assert.Equal("SERVER=s1;DATABASE=nova", Rotinas.InserirDATABASE(" SERVER=s1 ", "nova"))

        Dim sServidor As String = "", sBase As String = "", sUser As String = "", sPwd As String = ""
        Assert.True(Rotinas.LerDadosLigacao("SERVER=s1;DATABASE=db1;UID=u1;PWD=p1", sServidor, sBase, sUser, sPwd))
        Assert.Equal({"s1", "db1", "u1", "p1"}, {sServidor, sBase, sUser, sPwd})
        ' The four outputs still hold the previous call's values here, so this shows that keys
        ' which are missing reset them to "".
        Assert.True(Rotinas.LerDadosLigacao("SERVER=s1", sServidor, sBase, sUser, sPwd))
        Assert.Equal({"s1", "", "", ""}, {sServidor, sBase, sUser, sPwd})

        Dim sValor As String = ""
        ' The key name is matched without regard to case; a missing key returns False and sets the
        ' value to "".
        Assert.True(Rotinas.GetKeyConnection("uid", "SERVER=s1;UID=u1;PWD=p1", sValor))
        Assert.Equal("u1", sValor)
        Assert.True(Rotinas.GetKeyConnection("PWD", "SERVER=s1;UID=u1;PWD=p1", sValor))
        Assert.Equal("p1", sValor)
        Assert.False(Rotinas.GetKeyConnection("DATABASE", "SERVER=s1", sValor))
        Assert.Equal("", sValor)
    End Sub
End Class
