' ClsRead loads a company's identification fields and exposes them through read-only properties.
' It reads them either from a keyed text file, where each line carries a code that must match one
' computed by cls2004Criptar, or from three SQL Server configuration tables. GetDados chooses the
' source. GetDadosFACT also changes state that ReadFile depends on: it replaces m_Path and m_Code,
' and it leaves m_Sempre True after success, so a later ReadFile accepts every record without
' checking its code. The classes after it are XmlSerializer types for a document whose root
' element dr holds rosto, which holds quadro01 to quadro06.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.IO

Public Class ClsRead

    Dim m_Empresa As String
    Dim m_Morada As String
    Dim m_Cidade As String
    Dim m_CPostal As String
    Dim m_NIF As String
    ''' <summary>
    ''' Stays "PT" unless GetDadosFACT sets it, and it sets the same value, so no input can change
    ''' it.
    ''' </summary>
    Dim m_Pais As String = "PT"
    Dim m_Path As String
    Dim m_CSCity As String
    Dim m_CSNumero As String
    Dim m_AnoCTB As Integer
    Dim m_TipoSistema As Integer
    Dim m_Estabelecimento As String

    Dim m_Mensagem As String
    ''' <summary>
    ''' Passed to DoEncrypta with each file value. It is blank after construction and becomes "???"
    ''' once GetDadosFACT has run.
    ''' </summary>
    Dim m_Code As String
    ''' <summary>
    ''' When True, ReadFile stores every record even if its code does not match.
    ''' </summary>
    Dim m_Sempre As Boolean
    Dim m_Versao As String
    Dim m_TipoAPP As String
    Dim m_ConnString As String

    ''' <summary>
    ''' Only stores the connection string, the source selector and the folder. Nothing is read until
    ''' GetDados, ReadFile or GetDadosFACT is called, so until then the properties return these
    ''' defaults.
    ''' </summary>
    Public Sub New(ByVal sConn As String, ByVal sCodigo As String, ByVal sPath As String)
        m_Cidade = ""
        m_Morada = ""
        m_CPostal = ""
        m_NIF = ""
        m_Empresa = ""
        m_Path = ""
        m_Code = ""
        m_CSNumero = ""
        m_CSCity = ""
        ' These defaults stay in place unless a file record "08" or the SF_ES and SF_TE rows
        ' replace them.
        m_Estabelecimento = "Sede"
        m_TipoSistema = 0
        ' Defaults to the current year. ReadFile changes it only through a "99" record, and
        ' GetDadosFACT resets it to the current year.
        m_AnoCTB = Now.Year
        m_Versao = ""
        m_Sempre = False

        m_ConnString = sConn
        m_TipoAPP = sCodigo
        m_Path = sPath
    End Sub

    ''' <summary>
    ''' Can be set before ReadFile to turn off the code check. GetDadosFACT overwrites it, setting
    ''' it False at start and True after success.
    ''' </summary>
    Property Sempre() As Boolean
        Get
            Return m_Sempre
        End Get
        Set(ByVal Value As Boolean)
            m_Sempre = Value
        End Set
    End Property

    ReadOnly Property PathFile() As String
        Get
            Return m_Path
        End Get
    End Property

    ReadOnly Property Versao() As String
        Get
            Return m_Versao
        End Get
    End Property

    ''' <summary>
    ''' Set only when a load fails and never cleared, so after a later success it can still hold an
    ''' earlier error.
    ''' </summary>
    ReadOnly Property Mensagem() As String
        Get
            Return m_Mensagem
        End Get
    End Property

    ReadOnly Property Empresa() As String
        Get
            Return m_Empresa
        End Get
    End Property

    ReadOnly Property Morada() As String
        Get
            Return m_Morada
        End Get
    End Property

    ReadOnly Property CPostal() As String
        Get
            ' Appends 20 spaces, so the result is at least 20 characters long even when no postal
            ' code was loaded. A caller taking a fixed-width slice of up to 20 characters will not
            ' run past the end.
            Return m_CPostal + Space(20)
        End Get
    End Property

    ReadOnly Property NIF() As String
        Get
            Return m_NIF
        End Get
    End Property

    ReadOnly Property Cidade() As String
        Get
            Return m_Cidade
        End Get
    End Property

    ReadOnly Property Pais() As String
        Get
            Return m_Pais
        End Get
    End Property

    ReadOnly Property CSCity() As String
        Get
            Return m_CSCity
        End Get
    End Property

    ReadOnly Property CSNumero() As String
        Get
            Return m_CSNumero
        End Get
    End Property

    ReadOnly Property AnoCTB() As Integer
        Get
            Return m_AnoCTB
        End Get
    End Property

    ReadOnly Property Estabelecimento() As String
        Get
            Return m_Estabelecimento
        End Get
    End Property

    ReadOnly Property TipoSistema() As Integer
        Get
            Return m_TipoSistema
        End Get
    End Property

    ''' <summary>
    ''' Reads SAFTv5.txt from the m_Path folder line by line and fills the fields from keyed
    ''' records. It stops at the first record whose code does not match, unless m_Sempre is set.
    ''' Fields assigned before that point keep their new values.
    ''' </summary>
    Public Function ReadFile() As Boolean
        Dim m_Line As String = ""
        Dim m_Number As String
        Dim m_Secur As String

        ' The result stays True unless a code mismatch or an IOException sets it False. Other
        ' exceptions, such as a failed CInt on record "08" or "99", are not caught here and reach
        ' the caller.
        ReadFile = True

        Dim fsInput As FileStream = Nothing
        Try
            ' FileNotFoundException and DirectoryNotFoundException derive from IOException, so a
            ' missing file or folder ends in the catch below with a message.
            fsInput = New FileStream(m_Path & "\SAFTv5.txt", _
          FileMode.Open, FileAccess.Read, FileShare.Read)

            Dim m_FileStream As StreamReader = New StreamReader(fsInput, System.Text.Encoding.Default)
            m_FileStream.BaseStream.Seek(0, SeekOrigin.Begin)

            m_Number = ""
            m_Secur = ""
            Dim m_ValueTemp As String = ""

            Dim m_CodBarras As New cls2004Criptar

            ' The file source always reports this fixed version string, while GetDadosFACT takes
            ' Versao from the Config table.
            m_Versao = "2013.3.1"

            Do While (m_FileStream.Peek() > -1)
                m_Line = m_FileStream.ReadLine()
                ' Only lines with "=" in the third position are records; other lines are skipped.
                ' A record holds a two-character key, "=", a ten-character code in positions 3 to
                ' 12, and the value from position 14. Position 13 is never read.
                ' Lines shorter than 14 characters, blank ones too, are skipped as well.
                If m_Line.Length >= 14 AndAlso m_Line.Substring(2, 1) = "=" Then
                    m_Number = m_Line.Substring(0, 2)
                    m_Secur = m_Line.Substring(3, 10)
                    m_ValueTemp = m_Line.Substring(14)
                    ' DoEncrypta receives the value still untrimmed, exactly as it follows
                    ' position 14, so trailing spaces in the file affect the code that is
                    ' compared.
                    m_CodBarras.DoEncrypta(m_ValueTemp, m_Code)
                    ' Or evaluates both sides, and either a matching code or m_Sempre lets the
                    ' record through. Keys not listed below pass the check but change nothing.
                    If m_Secur = m_CodBarras.CodigoSeguranca Or m_Sempre Then
                        Select Case m_Number
                            Case "01"
                                m_Empresa = m_ValueTemp.Trim
                            Case "02"
                                m_Morada = m_ValueTemp.Trim
                            Case "03"
                                m_Cidade = m_ValueTemp.Trim
                            Case "04"
                                m_CPostal = m_ValueTemp.Trim
                            Case "05"
                                m_NIF = m_ValueTemp.Trim
                            Case "06"
                                m_CSCity = m_ValueTemp.Trim
                            Case "07"
                                m_CSNumero = m_ValueTemp.Trim
                            Case "08"
                                ' The value is trimmed before splitting, so its first non-blank
                                ' character is the system type digit and the rest is the
                                ' establishment. For example, "1Loja Centro" gives TipoSistema 1
                                ' and Estabelecimento "Loja Centro".
                                m_ValueTemp &= "                         "
                                m_Estabelecimento = m_ValueTemp.Trim.Substring(1)
                                m_TipoSistema = CInt(m_ValueTemp.Trim.Substring(0, 1))
                            Case "99"
                                ' For example, "  2015 " trims to "2015" and sets AnoCTB to 2015.
                                m_AnoCTB = CInt(m_ValueTemp.Trim)
                        End Select
                    Else
                        m_Mensagem = "Valores da Empresa Inválidos."
                        ReadFile = False
                        Exit Do
                    End If
                End If

            Loop
            fsInput.Close()
        Catch ioEx As IOException
            m_Mensagem = "ERRO AO ABRIR SAFTv5.txt >" + ioEx.Message
            ReadFile = False
        Finally
            If fsInput IsNot Nothing Then fsInput.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends "CTB", in any letter case, to the text file. Every other selector goes to the
    ''' database.
    ''' </summary>
    Public Function GetDados() As Boolean
        Dim bOK As Boolean = False

        If m_TipoAPP.ToUpper = "CTB" Then
            bOK = ReadFile()
        Else
            bOK = GetDadosFACT()
        End If

        Return bOK

    End Function
    ''' <summary>
    ''' Loads the same fields from the Config, ConfigBig and ConfigParam tables over one connection.
    ''' Any exception, including a short postal code or a non-numeric SF_TE value, sets Mensagem and
    ''' returns False. Fields already assigned before the failure keep their new values.
    ''' </summary>
    Public Function GetDadosFACT() As Boolean
        Dim SQLConnect As New SqlConnection(m_ConnString)
        Dim m_SQLComm As SqlCommand = Nothing
        Dim m_SQLDReader As SqlDataReader = Nothing
        Dim m_SQLString As String = ""
        Dim bOK As Boolean = True

        Dim m_Field As String = ""

        Try
            ' These resets run on every call. m_Sempre becomes True again only if all three
            ' queries finish.
            m_Code = "???"
            m_AnoCTB = Now.Year
            m_Sempre = False

            SQLConnect.Open()

            ' Only the first row returned is used. If there is none, the company fields keep their
            ' previous values.
            m_SQLString = "SELECT * FROM Config WHERE ID = 2 "
            m_SQLComm = SQLConnect.CreateCommand
            With m_SQLComm
                .CommandText = m_SQLString
                .CommandTimeout = 180
                .CommandType = CommandType.Text
                m_SQLDReader = .ExecuteReader()
            End With
            If m_SQLDReader.Read = True Then
                ' Concatenating with "" turns a database null into an empty string instead of
                ' failing the assignment.
                m_Empresa = "" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("Empresa"))
                m_NIF = "" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("NIF"))
                m_Versao = "" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("Versao"))
                m_Morada = "" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("MoradaEmpresa"))
                m_CPostal = "" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("CodPostalEmpresa"))
                m_Pais = "PT"
                ' CodPostalEmpresa holds the postal code in its first 8 characters and the city
                ' from index 9. For example, "1000-001 Lisboa" gives Cidade "Lisboa" and CPostal
                ' "1000-001". The city must be taken before CPostal is cut down. A value shorter
                ' than 9 characters throws and makes the method return False.
                m_Cidade = m_CPostal.Substring(9)
                m_CPostal = m_CPostal.Substring(0, 8)
            End If
            m_SQLDReader.Close()

            ' p_Path ConfigBig
            m_SQLString = "SELECT * FROM ConfigBig WHERE FieldCFG = 'P010' "
            m_SQLComm = SQLConnect.CreateCommand
            With m_SQLComm
                .CommandText = m_SQLString
                .CommandTimeout = 180
                .CommandType = CommandType.Text
                m_SQLDReader = .ExecuteReader()
            End With
            If m_SQLDReader.Read = True Then
                ' Replaces the folder given to the constructor, so a later ReadFile looks for
                ' SAFTv5.txt there. If no P010 row exists, the path is unchanged.
                m_Path = ("" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("ValueCFG"))).Trim
            End If
            m_SQLDReader.Close()

            '    SF_CY String Cidade
            '    SF_NU String Numero
            '    SF_ES String Estabelecimento
            '    SF_TE Int Tipo Sistema

            m_SQLString = "SELECT * FROM ConfigParam WHERE SUBSTRING(FieldCFG,1,3) = 'SF_'"
            m_SQLComm = SQLConnect.CreateCommand
            With m_SQLComm
                .CommandText = m_SQLString
                .CommandTimeout = 180
                .CommandType = CommandType.Text
                m_SQLDReader = .ExecuteReader()
            End With
            ' Rows are handled in the order returned. If a key appears twice the last one wins,
            ' and SF_ keys not listed above are ignored.
            Do While m_SQLDReader.Read = True
                m_Field = ("" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("FieldCFG"))).Trim
                Select Case m_Field
                    Case "SF_CY"
                        m_CSCity = ("" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("ValueCFG"))).Trim
                    Case "SF_NU"
                        m_CSNumero = ("" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("ValueCFG"))).Trim
                    Case "SF_ES"
                        m_Estabelecimento = ("" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("ValueCFG"))).Trim
                    Case "SF_TE"
                        ' CInt converts the text after concatenation, so a null or non-numeric
                        ' value throws and ends the load with False.
                        m_TipoSistema = CInt("" & m_SQLDReader.GetValue(m_SQLDReader.GetOrdinal("ValueCFG")))
                End Select
            Loop
            m_SQLDReader.Close()

            ' Reached only when every query succeeded, and it makes any later ReadFile skip the
            ' code check.
            m_Sempre = True

        Catch ex As Exception
            bOK = False
            m_Mensagem = "Carregar parametros:" + ex.Message
        Finally
            ' Runs on success and failure alike, so the connection is always released before
            ' returning.
            SQLConnect.Close()
        End Try
        Return bOK
    End Function
End Class

#Region "schema_dr_v5.xsd"

''' <summary>
''' XmlRoot with an empty namespace makes the serializer read and write a root element named dr with
''' no namespace. AnonymousType means these classes are not named types in the schema.
''' </summary>
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class dr

    Private rostoField As drRosto

    Public Property rosto() As drRosto
        Get
            Return Me.rostoField
        End Get
        Set(value As drRosto)
            Me.rostoField = value
        End Set
    End Property
End Class

''' <summary>
''' Element names come from the property names, so the rosto element maps here and holds quadro01,
''' quadro02, quadro03, quadro0405 and quadro06. A quadro property left as Nothing is not written.
''' </summary>
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class drRosto

    Private quadro01Field As drRostoQuadro01

    Private quadro02Field As drRostoQuadro02

    Private quadro03Field As drRostoQuadro03

    Private quadro0405Field As drRostoQuadro0405

    Private quadro06Field As drRostoQuadro06

    Public Property quadro01() As drRostoQuadro01
        Get
            Return Me.quadro01Field
        End Get
        Set(value As drRostoQuadro01)
            Me.quadro01Field = value
        End Set
    End Property

    Public Property quadro02() As drRostoQuadro02
        Get
            Return Me.quadro02Field
        End Get
        Set(value As drRostoQuadro02)
            Me.quadro02Field = value
        End Set
    End Property

    Public Property quadro03() As drRostoQuadro03
        Get
            Return Me.quadro03Field
        End Get
        Set(value As drRostoQuadro03)
            Me.quadro03Field = value
        End Set
    End Property

    Public Property quadro0405() As drRostoQuadro0405
        Get
            Return Me.quadro0405Field
        End Get
        Set(value As drRostoQuadro0405)
            Me.quadro0405Field = value
        End Set
    End Property

    Public Property quadro06() As drRostoQuadro06
        Get
            Return Me.quadro06Field
        End Get
        Set(value As drRostoQuadro06)
            Me.quadro06Field = value
        End Set
    End Property
End Class

<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class drRostoQuadro01

    Private f1Field As String

    Public Property f1() As String
        Get
            Return Me.f1Field
        End Get
        Set(value As String)
            Me.f1Field = value
        End Set
    End Property
End Class

''' <summary>
''' SByte limits f1 and f3 to the range -128 to 127, and the serializer rejects any value outside it
''' when reading.
''' </summary>
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class drRostoQuadro02

    Private f1Field As SByte

    Private f3Field As SByte

    Public Property f1() As SByte
        Get
            Return Me.f1Field
        End Get
        Set(value As SByte)
            Me.f1Field = value
        End Set
    End Property

    Public Property f3() As SByte
        Get
            Return Me.f3Field
        End Get
        Set(value As SByte)
            Me.f3Field = value
        End Set
    End Property
End Class

<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class drRostoQuadro03

    Private f1Field As Integer

    Private f2Field As String

    Private f3Field As String

    Public Property f1() As Integer
        Get
            Return Me.f1Field
        End Get
        Set(value As Integer)
            Me.f1Field = value
        End Set
    End Property

    Public Property f2() As String
        Get
            Return Me.f2Field
        End Get
        Set(value As String)
            Me.f2Field = value
        End Set
    End Property

    Public Property f3() As String
        Get
            Return Me.f3Field
        End Get
        Set(value As String)
            Me.f3Field = value
        End Set
    End Property
End Class

''' <summary>
''' The Integer fields are value types, so they are always written, as 0 when unset. On reading, a
''' missing element leaves them at 0.
''' </summary>
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class drRostoQuadro0405

    Private f10Field As Integer

    Private f17Field As Integer

    Private f18Field As Integer

    Private f19Field As Integer

    Private tableField() As drRostoQuadro0405TableItem

    Public Property f10() As Integer
        Get
            Return Me.f10Field
        End Get
        Set(value As Integer)
            Me.f10Field = value
        End Set
    End Property

    Public Property f17() As Integer
        Get
            Return Me.f17Field
        End Get
        Set(value As Integer)
            Me.f17Field = value
        End Set
    End Property

    Public Property f18() As Integer
        Get
            Return Me.f18Field
        End Get
        Set(value As Integer)
            Me.f18Field = value
        End Set
    End Property

    Public Property f19() As Integer
        Get
            Return Me.f19Field
        End Get
        Set(value As Integer)
            Me.f19Field = value
        End Set
    End Property

    ''' <summary>
    ''' Serializes table as a table element wrapping one tableItem element per array entry.
    ''' IsNullable False means null entries are left out instead of written as nil elements.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("tableItem", IsNullable:=False)> _
    Public Property table() As drRostoQuadro0405TableItem()
        Get
            Return Me.tableField
        End Get
        Set(value As drRostoQuadro0405TableItem())
            Me.tableField = value
        End Set
    End Property
End Class

''' <summary>
''' Holds one row of quadro0405's table, with f2 and f3 as text, f4 as an Integer and f5 limited to
''' the SByte range.
''' </summary>
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class drRostoQuadro0405TableItem

    Private f2Field As String

    Private f3Field As String

    Private f4Field As Integer

    Private f5Field As SByte

    Public Property f2() As String
        Get
            Return Me.f2Field
        End Get
        Set(value As String)
            Me.f2Field = value
        End Set
    End Property

    Public Property f3() As String
        Get
            Return Me.f3Field
        End Get
        Set(value As String)
            Me.f3Field = value
        End Set
    End Property

    Public Property f4() As Integer
        Get
            Return Me.f4Field
        End Get
        Set(value As Integer)
            Me.f4Field = value
        End Set
    End Property

    Public Property f5() As SByte
        Get
            Return Me.f5Field
        End Get
        Set(value As SByte)
            Me.f5Field = value
        End Set
    End Property
End Class

''' <summary>
''' Holds the single f1 text element of quadro06, which is left out when it is Nothing.
''' </summary>
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")> _
Public Class drRostoQuadro06

    Private f1Field As String

    Public Property f1() As String
        Get
            Return Me.f1Field
        End Get
        Set(value As String)
            Me.f1Field = value
        End Set
    End Property
End Class
#End Region
