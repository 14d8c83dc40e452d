Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Linq
Imports PRIRELOR.Cyraren

' The jobs that read the database, against the SQL Server stand-in.
Public Class BaseDadosTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly m_Sql As StandIn
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test writes to its own random temporary
    ''' file, which does not exist beforehand.
    ''' </summary>
    Private ReadOnly m_Ficheiro As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
    Private Shared ReadOnly ns As XNamespace = "http://www.at.gov.pt/2019/PRIRELORWeb/schema"

    Public Sub New(ByVal oSql As StandIn)
        m_Sql = oSql
    End Sub

    ' Presses "Criar ficheiro" on the window for 2024 and the period, and returns its messages.
    Private Function Criar(ByVal sBase As String, ByVal sMes As String) As List(Of String)
        ' The click runs synchronously inside NaJanela, so the file is written by the time it
        ' returns, and the list holds every message box the job showed.
        Return NaJanela(
            Sub()
                Dim oForm As New FrmMain(m_Sql.Ligacao(sBase), "123456789", "2024", sMes)
                oForm.Show()
                ' Replacing the default name sends the output to the temporary file.
                oForm.NomeFile.Text = m_Ficheiro
                oForm.bt_Go.PerformClick()
            End Sub)
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing element, so the asserts can tell a field that is absent from
    ''' one that is empty.
    ''' </summary>
    Private Function Campo(ByVal oXml As XDocument, ByVal sQuadro As String, ByVal sCampo As String) As String
        Dim oCampo As XElement = oXml.Root.Element(ns + "rosto").Element(ns + sQuadro).Element(ns + sCampo)
        Return If(oCampo Is Nothing, Nothing, oCampo.Value)
    End Function

    <Fact>
    Public Sub CriarFicheiro_TrimestreEMes()
        ' The columns are year, period, type, country, VAT number and value; the 06T row and the
        ' 2023 row must not reach the 03T file, and the 05 row only reaches the monthly one.
        For Each sLinha As String In {"2024|03T|1|ES|B12345678|1234.56", "2024|03T|4|FR|FR999|200", "2024|03T|5|DE|DE777|300",
                                      "2024|03T|3|IT|IT555|50", "2024|06T|1|ES|B12345678|999", "2023|03T|1|ES|B12345678|999",
                                      "2024|05|1|ES|B12345678|10.5"}
            m_Sql.Inserir("Periodos", "IVARecap", sLinha.Split("|"c))
        Next
        Assert.Equal({"Ficheiro criado com sucesso."}, Criar("Periodos", "03T"))
        Dim oXml As XDocument = XDocument.Load(m_Ficheiro)
        Assert.Equal(ns + "dr", oXml.Root.Name)
        Assert.Equal("1.0", oXml.Root.Attribute("version").Value)
        Assert.Equal("123456789", Campo(oXml, "quadro01", "f1"))
        ' quadro02 f3 is 1 for a quarter here and 2 for a month at the second run.
        Assert.Equal({"1", "1"}, {Campo(oXml, "quadro02", "f1"), Campo(oXml, "quadro02", "f3")})
        Assert.Equal({"2024", Nothing, "03T"}, {Campo(oXml, "quadro03", "f1"), Campo(oXml, "quadro03", "f2"), Campo(oXml, "quadro03", "f3")})
        Dim oItens = oXml.Descendants(ns + "tableItem").Select(Function(x) String.Join("|", x.Elements().Select(Function(e) e.Value))).ToList()
        ' Each item is country, number, value in cents and type, so 1234.56 becomes 123456 and 50
        ' becomes 5000, in the order the rows were inserted.
        Assert.Equal({"ES|B12345678|123456|1", "FR|FR999|20000|4", "DE|DE777|30000|5", "IT|IT555|5000|3"}, oItens)
        ' f10 is the type 1 row alone (123456), f17 the type 4 row (20000) and f18 the type 5 row
        ' (30000).
        Assert.Equal({"123456", "20000", "30000", "153456"}, {"f10", "f17", "f18", "f19"}.Select(Function(f) Campo(oXml, "quadro0405", f)))

        Assert.Equal({"Ficheiro criado com sucesso."}, Criar("Periodos", "05"))
        oXml = XDocument.Load(m_Ficheiro)
        ' For a month, quadro03 gets the month in f2 and leaves f3 out, the reverse of the
        ' quarterly file.
        Assert.Equal({"2", "05", Nothing}, {Campo(oXml, "quadro02", "f3"), Campo(oXml, "quadro03", "f2"), Campo(oXml, "quadro03", "f3")})
        ' Only the 05 row counts: 10.5 gives 1050 cents in both f10 and the total f19.
        Assert.Equal({"1050", "1050"}, {Campo(oXml, "quadro0405", "f10"), Campo(oXml, "quadro0405", "f19")})
    End Sub

    <Fact>
    Public Sub CriarFicheiro_TipoVazio_MostraErroSemFicheiro()
        ' Nothing becomes DBNull in Inserir, which leaves the type column empty.
        m_Sql.Inserir("TipoVazio", "IVARecap", 2024, "09T", Nothing, "ES", "B12345678", "10")
        Dim oMsgs As List(Of String) = Criar("TipoVazio", "09T")
        Assert.Single(oMsgs)
        Assert.NotEqual("Ficheiro criado com sucesso.", oMsgs(0))
        ' A failed job must leave no output file, not even a partial one.
        Assert.False(File.Exists(m_Ficheiro))
    End Sub

    <Fact>
    Public Sub GetDados_DasTabelasConfig()
        ' The last column holds the postal code and the city together; GetDados splits "4000-123
        ' Porto" into CPostal and Cidade.
        m_Sql.Inserir("Config", "Config", 2, "Empresa Exemplo Lda", "123456789", "7.1", "Rua Direita 10", "4000-123 Porto")
        ' The surrounding spaces of this value are removed by the time it reaches PathFile.
        m_Sql.Inserir("Config", "ConfigBig", "P010", " /dados/saft ")
        ' The SF_ keys fill CSCity, CSNumero and Estabelecimento; the XX_ES row must be ignored.
        For Each sLinha As String In {"SF_CY|Matosinhos", "SF_NU|42", "SF_ES|Loja Norte", "SF_TE|2", "XX_ES|Outra"}
            m_Sql.Inserir("Config", "ConfigParam", sLinha.Split("|"c))
        Next
        ' Each load gives its connection back, so two go through a pool of one.
        Dim oRead As New ClsRead(m_Sql.Ligacao("Config") & ";Max Pool Size=1", "FACT", "/inicial")
        Assert.True(oRead.GetDados())
        Assert.True(oRead.GetDados())
        Assert.Equal({"Empresa Exemplo Lda", "123456789", "7.1", "Rua Direita 10", "4000-123", "Porto", "/dados/saft", "Matosinhos", "42", "Loja Norte"},
                     {oRead.Empresa, oRead.NIF, oRead.Versao, oRead.Morada, oRead.CPostal.Trim, oRead.Cidade, oRead.PathFile, oRead.CSCity, oRead.CSNumero, oRead.Estabelecimento})
        Assert.Equal(2, oRead.TipoSistema)

        ' Here the last column has no city part, and the load fails with a "Carregar parametros:"
        ' message instead of throwing.
        m_Sql.Inserir("ConfigCurta", "Config", 2, "Empresa Exemplo Lda", "123456789", "7.1", "Rua Direita 10", "4000")
        oRead = New ClsRead(m_Sql.Ligacao("ConfigCurta"), "FACT", "")
        Assert.False(oRead.GetDados())
        Assert.StartsWith("Carregar parametros:", oRead.Mensagem)
    End Sub

    <Fact>
    Public Sub ComandoSQL_ExecutaFalhaENaTransacao()
        Using oConn As New SqlConnection(m_Sql.Ligacao("Comando"))
            oConn.Open()
            Dim oComando As New ComandoSQL(oConn, 30)
            Dim nExecutou As Integer = 0
            Dim sErro As String = Nothing
            AddHandler oComando.OnExecute, Sub(n) nExecutou = n
            AddHandler oComando.OnError, Sub(s) sErro = s
            ' Execute returns the number of affected rows and raises OnExecute with that same
            ' count.
            Assert.Equal(1, oComando.Execute("INSERT INTO ConfigBig (FieldCFG, ValueCFG) VALUES ('P020', 'x')"))
            Assert.Equal(1, nExecutou)
            Assert.False(oComando.Falhou)

            ' A failed statement returns -1, sets Falhou, prefixes Mensagem and passes
            ' MensagemErro to OnError.
            Assert.Equal(-1, oComando.Execute("DELETE FROM TabelaQueNaoExiste"))
            Assert.True(oComando.Falhou)
            Assert.StartsWith("ERRO (SQL): ", oComando.Mensagem)
            Assert.Equal(oComando.MensagemErro, sErro)

            ' In the caller's transaction: rolled back, the row is gone; committed, it stays.
            For Each bCommit As Boolean In {False, True}
                Dim oTrans As SqlTransaction = oConn.BeginTransaction()
                ' SqlClient refuses to run a command on a connection that has an open transaction
                ' unless the command is enlisted in it, so the transaction must be passed.
                Assert.Equal(1, oComando.Execute("INSERT INTO ConfigBig (FieldCFG, ValueCFG) VALUES ('P030', 'x')", oTrans))
                If bCommit Then oTrans.Commit() Else oTrans.Rollback()
                Dim oConta As New SqlCommand("SELECT COUNT(*) FROM ConfigBig WHERE FieldCFG = 'P030'", oConn)
                ' ExecuteScalar returns a boxed object, so the count must come back as a 64-bit
                ' integer for this comparison to hold.
                Assert.Equal(If(bCommit, 1L, 0L), oConta.ExecuteScalar())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TestaLigacao_E_CampoExistetabela()
        Assert.True(Rotinas.TestaLigacao(m_Sql.Ligacao("Ligacao")))
        ' PortaLivre returns a port it has just released, so nothing is listening there; the short
        ' Connect Timeout keeps the failure quick.
        Assert.False(Rotinas.TestaLigacao("Server=127.0.0.1," & PortaLivre() & ";Database=x;UID=sa;PWD=x;Connect Timeout=3"))
        Using oConn As New SqlConnection(m_Sql.Ligacao("Ligacao"))
            oConn.Open()
            ' The schema gives IVARecap a Mes column but no Semestre column.
            Assert.True(Rotinas.CampoExistetabela("Mes", "IVARecap", oConn))
            Assert.False(Rotinas.CampoExistetabela("Semestre", "IVARecap", oConn))
        End Using
    End Sub
End Class
