#Region "Stock_1_01.xsd"

''' <summary>
''' Root of the stock inventory file: one StockHeader, then zero or more Stock elements, all in
''' the namespace urn:StockFile:PT_1_01.
''' </summary>
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StockFile:PT_1_01"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:StockFile:PT_1_01", IsNullable:=False), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class StockFile

    Private stockHeaderField As StockFileStockHeader

    ''' <summary>
    ''' The array is Nothing when there are no items, and then XmlSerializer writes no Stock
    ''' element.
    ''' </summary>
    Private stockField() As StockFileStock

    ''' <summary>
    ''' XmlSerializer writes the elements in the order the properties are declared, so StockHeader
    ''' comes before the items.
    ''' </summary>
    Public Property StockHeader() As StockFileStockHeader
        Get
            Return Me.stockHeaderField
        End Get
        Set(value As StockFileStockHeader)
            Me.stockHeaderField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlElement on an array writes each item as a Stock element directly under the root, with no
    ''' wrapping element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Stock")> _
    Public Property Stock() As StockFileStock()
        Get
            Return Me.stockField
        End Get
        Set(value As StockFileStock())
            Me.stockField = value
        End Set
    End Property
End Class

''' <summary>
''' An anonymous type has no named type of its own in the schema; the header's children are
''' qualified by the same namespace.
''' </summary>
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StockFile:PT_1_01"), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class StockFileStockHeader

    Private fileVersionField As String

    Private taxRegistrationNumberField As String

    ''' <summary>
    ''' FiscalYear is a value type, so it is always written, even when it is 0.
    ''' </summary>
    Private fiscalYearField As Integer

    Private endDateField As Date

    Private noStockField As Boolean

    Public Property FileVersion() As String
        Get
            Return Me.fileVersionField
        End Get
        Set(value As String)
            Me.fileVersionField = value
        End Set
    End Property

    Public Property TaxRegistrationNumber() As String
        Get
            Return Me.taxRegistrationNumberField
        End Get
        Set(value As String)
            Me.taxRegistrationNumberField = value
        End Set
    End Property

    Public Property FiscalYear() As Integer
        Get
            Return Me.fiscalYearField
        End Get
        Set(value As Integer)
            Me.fiscalYearField = value
        End Set
    End Property

    ''' <summary>
    ''' DataType "date" writes only the date part as yyyy-MM-dd; the time is dropped and reads back
    ''' as midnight.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property EndDate() As Date
        Get
            Return Me.endDateField
        End Get
        Set(value As Date)
            Me.endDateField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as true or false.
    ''' </summary>
    Public Property NoStock() As Boolean
        Get
            Return Me.noStockField
        End Get
        Set(value As Boolean)
            Me.noStockField = value
        End Set
    End Property
End Class

<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StockFile:PT_1_01"), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class StockFileStock

    ''' <summary>
    ''' Written by the enum member's name, so any other text in the file fails deserialization.
    ''' </summary>
    Private productCategoryField As StockFileStockProductCategory

    Private productCodeField As String

    Private productDescriptionField As String

    Private productNumberCodeField As String

    ''' <summary>
    ''' Decimal is written in invariant format, with a point, such as 12.5.
    ''' </summary>
    Private closingStockQuantityField As Decimal

    Private unitOfMeasureField As String

    Public Property ProductCategory() As StockFileStockProductCategory
        Get
            Return Me.productCategoryField
        End Get
        Set(value As StockFileStockProductCategory)
            Me.productCategoryField = value
        End Set
    End Property

    Public Property ProductCode() As String
        Get
            Return Me.productCodeField
        End Get
        Set(value As String)
            Me.productCodeField = value
        End Set
    End Property

    Public Property ProductDescription() As String
        Get
            Return Me.productDescriptionField
        End Get
        Set(value As String)
            Me.productDescriptionField = value
        End Set
    End Property

    Public Property ProductNumberCode() As String
        Get
            Return Me.productNumberCodeField
        End Get
        Set(value As String)
            Me.productNumberCodeField = value
        End Set
    End Property

    Public Property ClosingStockQuantity() As Decimal
        Get
            Return Me.closingStockQuantityField
        End Get
        Set(value As Decimal)
            Me.closingStockQuantityField = value
        End Set
    End Property

    Public Property UnitOfMeasure() As String
        Get
            Return Me.unitOfMeasureField
        End Get
        Set(value As String)
            Me.unitOfMeasureField = value
        End Set
    End Property
End Class

''' <summary>
''' The member names are the text that goes in the file; their numeric values are not written.
''' </summary>
<System.Serializable(), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StockFile:PT_1_01"), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Enum StockFileStockProductCategory
    M
    P
    A
    S
    T
End Enum
#End Region
