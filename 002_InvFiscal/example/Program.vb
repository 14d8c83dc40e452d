' Example of the InvFiscal library: writes a stock inventory file with a header and two items,
' reads it back and prints what it read. The file name may be given as the first argument.
Module Program
    Sub Main(ByVal args() As String)
        ' When no argument is given, the file goes to the current folder.
        Dim sFile As String = If(args.Length > 0, args(0), "Stock_example.xml")
        Dim oFile As New InvFiscal.MyStockFile
        ' Dados is the StockFile root that WriteXML serializes, so it must be filled before the
        ' write.
        With oFile.Dados
            .StockHeader = New InvFiscal.StockFileStockHeader
            ' "1_01" matches the urn:StockFile:PT_1_01 namespace of the classes.
            .StockHeader.FileVersion = "1_01"
            .StockHeader.TaxRegistrationNumber = "123456789"
            .StockHeader.FiscalYear = 2024
            .StockHeader.EndDate = New Date(2024, 12, 31)
            .StockHeader.NoStock = False
            ' Each array element is written as one Stock element.
            .Stock = {NovoItem(InvFiscal.StockFileStockProductCategory.M, "A001", "Açúcar branco", 12.5D, "KG"), NovoItem(InvFiscal.StockFileStockProductCategory.P, "B002", "Caixa de cartão", 40D, "UN")}
        End With
        ' WriteXML and ReadXML return False and leave the reason in Mensagem, so each result is
        ' checked before going on.
        If Not oFile.WriteXML(sFile) Then
            Console.WriteLine(oFile.Mensagem)
            Return
        End If

        ' A second instance shows that the printed data comes from the file and not from memory.
        Dim oRead As New InvFiscal.MyStockFile
        If Not oRead.ReadXML(sFile) Then
            Console.WriteLine(oRead.Mensagem)
            Return
        End If
        With oRead.Dados.StockHeader
            Console.WriteLine("{0}: NIF {1}, ano {2}, fim {3:yyyy-MM-dd}", sFile, .TaxRegistrationNumber, .FiscalYear, .EndDate)
        End With
        For Each oItem In oRead.Dados.Stock
            Console.WriteLine("{0} {1} {2} {3} {4}", oItem.ProductCategory, oItem.ProductCode, oItem.ProductDescription, oItem.ClosingStockQuantity, oItem.UnitOfMeasure)
        Next
    End Sub

    Private Function NovoItem(ByVal nCat As InvFiscal.StockFileStockProductCategory, ByVal sCod As String, ByVal sDesc As String, ByVal nQtd As Decimal, ByVal sUn As String) As InvFiscal.StockFileStock
        Dim oItem As New InvFiscal.StockFileStock
        oItem.ProductCategory = nCat
        oItem.ProductCode = sCod
        oItem.ProductDescription = sDesc
        ' The code is used as the number code as well.
        oItem.ProductNumberCode = sCod
        oItem.ClosingStockQuantity = nQtd
        oItem.UnitOfMeasure = sUn
        Return oItem
    End Function
End Module
