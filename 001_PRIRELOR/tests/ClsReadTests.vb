Imports System.IO

Public Class ClsReadTests
    ''' <summary>
    ''' Each test instance gets a new, empty temporary folder.
    ''' </summary>
    Private ReadOnly m_Pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ' Writes SAFTv5.txt: key, "=", the code cls2004Criptar gives the value with an empty key, a
    ' space and the value.
    Private Sub EscreverSaft(ByVal ParamArray aRegistos() As String)
        Dim oCodigo As New cls2004Criptar
        Dim oLinhas As New List(Of String) From {"Dados da empresa"}
        For Each sRegisto As String In aRegistos
            ' Substring(3) is the value after the "NN=" key; the code is computed with the same
            ' class and the empty key that ClsRead checks against.
            oCodigo.DoEncrypta(sRegisto.Substring(3), "")
            oLinhas.Add(sRegisto.Substring(0, 3) & oCodigo.CodigoSeguranca & " " & sRegisto.Substring(3))
        Next
        File.WriteAllLines(Path.Combine(m_Pasta, "SAFTv5.txt"), oLinhas)
    End Sub

    <Fact>
    Public Sub GetDadosCTB_LeSaftAssinado()
        ' "08=1Loja Norte" is read as TipoSistema 1 followed by Estabelecimento "Loja Norte", and
        ' record 99 gives AnoCTB 2023.
        EscreverSaft("01=Empresa Exemplo Lda", "02=Rua Direita 10", "03=Porto", "04=4000-123", "05=123456789",
                     "06=Matosinhos", "07=42", "08=1Loja Norte", "99=2023")
        ' A blank line and a line too short for a record are skipped.
        File.AppendAllText(Path.Combine(m_Pasta, "SAFTv5.txt"), vbCrLf & "01=" & vbCrLf)
        ' "ctb" here and "CTB" below both take the file path, so the type is matched without
        ' regard to case.
        Dim oRead As New ClsRead("", "ctb", m_Pasta)
        Assert.True(oRead.GetDados())
        Assert.Equal({"Empresa Exemplo Lda", "Rua Direita 10", "Porto", "4000-123", "123456789", "Matosinhos", "42", "Loja Norte"},
                     {oRead.Empresa, oRead.Morada, oRead.Cidade, oRead.CPostal.Trim, oRead.NIF, oRead.CSCity, oRead.CSNumero, oRead.Estabelecimento})
        Assert.Equal(1, oRead.TipoSistema)
        Assert.Equal(2023, oRead.AnoCTB)
    End Sub

    <Fact>
    Public Sub GetDadosCTB_CodigoErradoOuSemFicheiro_Falha()
        EscreverSaft("01=Empresa Exemplo Lda")
        ' The code has the right shape but does not match the value, and this one bad record makes
        ' the whole load fail.
        File.AppendAllText(Path.Combine(m_Pasta, "SAFTv5.txt"), "02=000-000000 Rua Falsa" & vbCrLf)
        Dim oRead As New ClsRead("", "CTB", m_Pasta)
        Assert.False(oRead.GetDados())
        Assert.Equal("Valores da Empresa Inválidos.", oRead.Mensagem)

        ' A folder that does not exist gives an open error rather than an exception.
        oRead = New ClsRead("", "CTB", Path.Combine(m_Pasta, "nada"))
        Assert.False(oRead.GetDados())
        Assert.StartsWith("ERRO AO ABRIR SAFTv5.txt", oRead.Mensagem)
    End Sub
End Class
