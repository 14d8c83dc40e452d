''' <summary>
''' Loads and saves a StockFile as XML through XmlSerializer, using the same single-byte encoding
''' for reading and writing so that a saved file reads back the same way. Dados holds the current
''' data, and a successful ReadXML replaces it. Neither method throws: each returns False and stores
''' in Mensagem the exception text, prefixed by its kind. Mensagem is never cleared on success, so
''' it only means something after a False result.
''' </summary>
Public Class MyStockFile
    ' variaveis 
    Private m_dados As StockFile
    Private m_Mensagem As String
    Private m_Ficheiro As String

    ' propriedades 
    ' construtores
    Sub New()
        ' Starts with an empty StockFile, so WriteXML called before any read writes an empty
        ' document rather than nothing.
        m_dados = New StockFile

    End Sub

    Property Dados() As StockFile
        Get
            Return m_dados
        End Get
        Set(ByVal value As StockFile)
            m_dados = value
        End Set
    End Property
    Property Mensagem() As String
        Get
            Return m_Mensagem
        End Get
        Set(ByVal value As String)
            m_Mensagem = value
        End Set
    End Property

    ' métodos 
    Function ReadXML(ByVal FullNameXml As String) As Boolean
        ReadXML = True
        Dim reader As IO.TextReader = Nothing
        Dim serializer = New System.Xml.Serialization.XmlSerializer(GetType(StockFile))

        Try
            ' The file is read in ISO-8859-1, the encoding WriteXML writes it in.
            reader = New IO.StreamReader(FullNameXml, Text.Encoding.GetEncoding(28591))
            ' If deserialization throws, this assignment is skipped and the previous Dados stays
            ' in place.
            m_dados = serializer.Deserialize(reader)
            reader.Close()
        Catch ex As IO.IOException
            m_Mensagem = "Erro IO:" + ex.Message
            ReadXML = False
        Catch ex As Xml.XmlException
            m_Mensagem = "Erro XML:" + ex.Message
            ReadXML = False
        Catch ex As Exception
            m_Mensagem = "Erro Geral:" + ex.Message
            ReadXML = False
        Finally
            ' Releases the file when an exception skips the earlier Close, and a second Close on
            ' the reader does nothing.
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Function

    Function WriteXML(ByVal FullNameXml As String) As Boolean
        WriteXML = True
        Dim writer As IO.StreamWriter = Nothing
        Dim serializer = New System.Xml.Serialization.XmlSerializer(GetType(StockFile))
        Dim enc As Text.Encoding = Text.Encoding.GetEncoding(28591)

        Try
            ' The False argument overwrites any existing file instead of appending to it.
            writer = New IO.StreamWriter(FullNameXml, False, enc)
            serializer.Serialize(writer, m_dados)

            writer.Close()
        Catch ex As IO.IOException
            m_Mensagem = "Erro IO:" + ex.Message
            WriteXML = False
        Catch ex As Xml.XmlException
            m_Mensagem = "Erro XML:" + ex.Message
            WriteXML = False
        Catch ex As Exception
            m_Mensagem = "Erro Geral:" + ex.Message
            WriteXML = False
        Finally
            If writer IsNot Nothing Then writer.Close()
        End Try
    End Function
End Class
