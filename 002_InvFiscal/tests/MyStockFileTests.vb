Imports System.IO
Imports System.Xml.Linq

Public Class MyStockFileTests
    ''' <summary>
    ''' Each test instance gets a new, empty temporary folder.
    ''' </summary>
    Private ReadOnly m_Pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Function Item(ByVal nCategoria As StockFileStockProductCategory, ByVal sCodigo As String, ByVal sDescricao As String, ByVal nQtd As Decimal) As StockFileStock
        ' The number code is the code with "N" in front, so that a mix-up between the two fields
        ' shows in the read-back.
        Return New StockFileStock With {.ProductCategory = nCategoria, .ProductCode = sCodigo, .ProductDescription = sDescricao,
                                        .ProductNumberCode = "N" & sCodigo, .ClosingStockQuantity = nQtd, .UnitOfMeasure = "UN"}
    End Function

    <Fact>
    Public Sub EscreverELer_DaOsMesmosDadosEmIso88591()
        Dim sFicheiro As String = Path.Combine(m_Pasta, "stock.xml")
        Dim oEscrita As New MyStockFile
        oEscrita.Dados.StockHeader = New StockFileStockHeader With {.FileVersion = "1_01", .TaxRegistrationNumber = "123456789",
                                                                    .FiscalYear = 2024, .EndDate = New Date(2024, 12, 31), .NoStock = False}
        oEscrita.Dados.Stock = {Item(StockFileStockProductCategory.M, "A1", "Açúcar", 12.5D), Item(StockFileStockProductCategory.T, "B2", "Caixa", 3D)}
        Assert.True(oEscrita.WriteXML(sFicheiro))

        Dim aBytes() As Byte = File.ReadAllBytes(sFicheiro)
        ' The prolog lies within the first 60 bytes and is plain ASCII, so it can be read without
        ' knowing the encoding.
        Assert.Contains("encoding=""iso-8859-1""", Text.Encoding.ASCII.GetString(aBytes, 0, 60))
        ' In ISO-8859-1 "ç" is the single byte E7; UTF-8 would write two bytes instead.
        Assert.Contains(CByte(&HE7), aBytes)
        Assert.Equal(XName.Get("StockFile", "urn:StockFile:PT_1_01"), XDocument.Load(sFicheiro).Root.Name)

        Dim oLeitura As New MyStockFile
        Assert.True(oLeitura.ReadXML(sFicheiro))
        With oLeitura.Dados.StockHeader
            ' The values are compared as strings, with the date as yyyy-MM-dd.
            Assert.Equal({"1_01", "123456789", "2024", "2024-12-31", "False"}, {.FileVersion, .TaxRegistrationNumber, .FiscalYear.ToString(), .EndDate.ToString("yyyy-MM-dd"), .NoStock.ToString()})
        End With
        Assert.Equal({"M|A1|Açúcar|NA1|12.5|UN", "T|B2|Caixa|NB2|3|UN"},
                     oLeitura.Dados.Stock.Select(Function(s) String.Join("|", s.ProductCategory, s.ProductCode, s.ProductDescription, s.ProductNumberCode,
                                                                           s.ClosingStockQuantity.ToString(Globalization.CultureInfo.InvariantCulture), s.UnitOfMeasure)))
    End Sub

    <Fact>
    Public Sub LerEEscrever_Erros()
        Dim oStock As New MyStockFile
        Dim oDados As StockFile = oStock.Dados
        ' A missing file gives an IO message instead of an exception.
        Assert.False(oStock.ReadXML(Path.Combine(m_Pasta, "naoexiste.xml")))
        Assert.StartsWith("Erro IO:", oStock.Mensagem)

        Dim sOutro As String = Path.Combine(m_Pasta, "outro.xml")
        ' This file is well-formed XML but has another root, so the deserializer rejects it;
        ' Mensagem is cleared first so that the check sees what this call set.
        File.WriteAllText(sOutro, "<dr><rosto/></dr>")
        oStock.Mensagem = ""
        Assert.False(oStock.ReadXML(sOutro))
        Assert.NotEqual("", oStock.Mensagem)
        ' A failed read keeps the same Dados object.
        Assert.Same(oDados, oStock.Dados)
        ' The failed read has let the file go, so it can be written over.
        Assert.True(oStock.WriteXML(sOutro))

        ' A folder that does not exist makes the write fail with an IO message.
        Assert.False(oStock.WriteXML(Path.Combine(m_Pasta, "naoexiste", "stock.xml")))
        Assert.StartsWith("Erro IO:", oStock.Mensagem)
    End Sub
End Class
