' Builds the recapitulative VAT declaration XML for one NIF, year and period received from Main.
' The user may pick a different output path with btn_File. bt_Go then calls Criar_DeclRecap, which
' reads the IVARecap rows for that year and period, fills a dr object tree (rosto header, one
' table item per row and per-type totals) and hands it to WriteXML. WriteXML serializes the tree,
' then reloads the file as plain text in the Editor control to replace the root element before
' saving it again. Both bt_Go and bt_Exit close the form, which ends Application.Run in Main.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text

Partial Public Class FrmMain

    Private m_NifDR As String
    Private m_AnoDR As String
    Private m_MesDR As String
    Private m_sConnect As String
    Private m_Versao As String

    Public Sub New(ByVal sConnect As String, ByVal sNif As String, ByVal sAno As String, ByVal sMes As String)
        InitializeComponent()
        m_sConnect = sConnect
        m_NifDR = sNif
        m_AnoDR = sAno
        m_MesDR = sMes
    End Sub

    Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_Versao = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build
        Me.Text = "Criar Ficheiro - Declaraçao Recapitulativa v" + m_Versao
        ' The default output is PRIRELOR_<NIF>_<ano>_<mes>.XML in the program folder. btn_File can
        ' replace it.
        NomeFile.Text = My.Application.Info.DirectoryPath & "\PRIRELOR_" & m_NifDR & "_" & m_AnoDR & "_" & m_MesDR & ".XML"
        btn_File.Enabled = True
        bt_Go.Enabled = True

    End Sub

    ''' <summary>
    ''' Returns False after showing a message if any step fails. On success, the file at FullNameXml
    ''' holds the serialized Dados with its root element rewritten; any existing file at that path
    ''' is overwritten, since the writer opens with append set to False.
    ''' </summary>
    Private Function WriteXML(ByVal FullNameXml As String, ByVal Dados As dr) As Boolean
        Dim xmlFile As StreamWriter
        Dim bRet As Boolean = True
        Dim stArquivoEsb As String = "<dr xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:xsd='http://www.w3.org/2001/XMLSchema'>"
        Dim stArquivoEsbNew As String = "<dr xmlns='http://www.at.gov.pt/2019/PRIRELORWeb/schema' version='1.0'>"

        ' The literals are written with single quotes and turned into double quotes here so they
        ' match the serializer's output character for character, because Replace only changes
        ' exact matches.
        stArquivoEsb = stArquivoEsb.Replace("'", Chr(34))
        stArquivoEsbNew = stArquivoEsbNew.Replace("'", Chr(34))

        Try
            Dim xmlSerializer As New XmlSerializer(GetType(dr))
            xmlFile = New StreamWriter(FullNameXml, False, Encoding.UTF8)

            Try
                xmlSerializer.Serialize(xmlFile, Dados)
                xmlFile.Close()
                'Alterar Conteúdo
                Editor.LoadFile(FullNameXml, RichTextBoxStreamType.PlainText)
                ' This swaps the serializer's default root element for one carrying the
                ' authority's namespace and a version attribute. Mono's serializer writes xmlns:xsd
                ' before xmlns:xsi, so that order is swapped too.
                Editor.Text = Editor.Text.Replace(stArquivoEsb, stArquivoEsbNew)
                Editor.Text = Editor.Text.Replace("<dr xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">", stArquivoEsbNew)
                ' Saving back to the same path overwrites the serialized file. If neither root
                ' form matched, the text is saved unchanged with the serializer's own root.
                Editor.SaveFile(FullNameXml, RichTextBoxStreamType.PlainText)

            Catch oERRIO As System.IO.IOException
                MsgBox("Erro IO:" & oERRIO.Message)
                bRet = False
            Catch oERRXML As System.Xml.XmlException
                MsgBox("Erro XML:" & oERRXML.Message)
                xmlFile.Close()
                bRet = False
            Catch oERRESQ As System.Xml.Schema.XmlSchemaValidationException
                MsgBox("Erro Esquema:" & oERRESQ.Message)
                xmlFile.Close()
                bRet = False
            Catch oERRGER As Exception
                MsgBox("Erro Geral:" & oERRGER.Message)
                xmlFile.Close()
                bRet = False
            End Try

        Catch oERRGER As Exception
            ' The outer handler catches failures that happen before any writing starts, such as
            ' building the serializer for dr or opening the output path.
            MsgBox("Erro de Serialização:" & oERRGER.Message)
            bRet = False
        End Try

        Return bRet
    End Function


    Private Sub bt_Go_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_Go.Click
        ' The form closes whatever Criar_DeclRecap returns, so one click writes at most one file
        ' and then the program ends.
        Call Criar_DeclRecap()
        Me.Close()
    End Sub

    Private Sub btn_File_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_File.Click
        With Me.oSaveFile
            If NomeFile.Text.Trim.Length > 0 Then
                .FileName = NomeFile.Text
            Else
                .FileName = "PRIRELOR_" & m_NifDR & "_" & m_AnoDR & "_" & m_MesDR & ".XML"
            End If
            .Filter = "Ficheiros XML(*.xml)|*.xml"
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                NomeFile.Text = .FileName
                bt_Go.Enabled = True
            Else
                ' Cancelling the dialog clears the path, disables bt_Go and closes the form, which
                ' ends the program without writing anything.
                NomeFile.Text = ""
                bt_Go.Enabled = False
                Me.Close()
            End If
        End With
    End Sub

    Private Sub bt_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_Exit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns True when the rows were read and the tree was built, even if WriteXML then fails. On
    ''' a database or conversion error inside the Try, it shows the message and returns False
    ''' without writing a file.
    ''' </summary>
    Private Function Criar_DeclRecap() As Boolean
        Dim bOK As Boolean = True
        Dim rdRecap As SqlClient.SqlDataReader = Nothing
        Dim cmdExecIVA As SqlClient.SqlCommand = Nothing

        Dim cn As SqlClient.SqlConnection
        Dim sSql As String
        Dim vTipo As Short
        Dim vPais As String
        Dim vNIF As String
        Dim vValor As Integer
        Dim vCont As Integer

        cn = New SqlClient.SqlConnection(m_sConnect)

        bt_Go.Enabled = False
        bt_Exit.Enabled = False
        lblMsg.Text = "Aguardar por favor..."
        lblMsg.Refresh()

        ' Valor is multiplied by 100 so amounts travel as whole cents: a Valor of 123.45 comes
        ' back as ValorInt 12345. The year goes in as a number, so a non-numeric year throws from
        ' CInt outside the Try below, and this function's Catch does not handle it.
        sSql = "SELECT *, Valor * 100 AS ValorInt " & _
            " FROM IVARecap AS R " & _
            " WHERE R.Ano = " & CInt(m_AnoDR) & _
            " AND R.Mes = @Mes"

        Dim oDR As dr
        oDR = New dr

        Try
            cn.Open()
            cmdExecIVA = cn.CreateCommand
            With cmdExecIVA
                .CommandText = sSql
                .CommandType = CommandType.Text
                .CommandTimeout = 360
                ' The period is bound as a parameter and compared with R.Mes exactly as given, so
                ' a quarterly code such as 03T is matched literally.
                .Parameters.AddWithValue("@Mes", m_MesDR)
                rdRecap = .ExecuteReader
            End With

            'Rosto
            With oDR
                .rosto = New drRosto
                .rosto.quadro01 = New drRostoQuadro01
                .rosto.quadro01.f1 = m_NifDR
                .rosto.quadro02 = New drRostoQuadro02
                .rosto.quadro02.f1 = 1  'Submissão
                .rosto.quadro03 = New drRostoQuadro03
                .rosto.quadro03.f1 = CType(m_AnoDR, Short)
                ' The codes 03T, 06T, 09T and 12T mark a quarterly return: quadro02.f3 becomes 1
                ' and the code goes in quadro03.f3. Any other period is treated as monthly: f3 is
                ' 2 and the text goes in quadro03.f2.
                If m_MesDR = "03T" Or m_MesDR = "06T" Or m_MesDR = "09T" Or m_MesDR = "12T" Then
                    .rosto.quadro02.f3 = 1  'Trimestral
                    .rosto.quadro03.f3 = m_MesDR
                Else
                    .rosto.quadro02.f3 = 2  'Mensal
                    .rosto.quadro03.f2 = m_MesDR
                End If
            End With

            vCont = 0
            Dim VTotal01 As Integer = 0
            Dim VTotal04 As Integer = 0
            Dim VTotal05 As Integer = 0
            Dim VTotalV As Integer = 0

            Do While rdRecap.Read
                ' Prefixing "" makes each value a string, so a null Pais or NIF becomes empty
                ' text. Tipo and ValorInt are then converted to numbers implicitly, and text that
                ' is not numeric throws and sends the run to the Catch.
                vTipo = "" & rdRecap.GetValue(rdRecap.GetOrdinal("Tipo"))
                vValor = "" & rdRecap.GetValue(rdRecap.GetOrdinal("ValorInt"))
                vPais = "" & rdRecap.GetValue(rdRecap.GetOrdinal("Pais"))
                vNIF = "" & rdRecap.GetValue(rdRecap.GetOrdinal("NIF"))

                'Quadro 4 - table
                If vCont = 0 Then
                    ' The 0405 block is created on the first row only. With no rows it stays
                    ' Nothing, so setting the totals after the loop throws and the run ends in the
                    ' Catch with no file written.
                    oDR.rosto.quadro0405 = New drRostoQuadro0405
                End If
                With oDR.rosto.quadro0405
                    ' ReDim Preserve grows the array by one element per row and keeps the earlier
                    ' items, so index vCont is always the new last slot.
                    ReDim Preserve .table(vCont)
                    .table(vCont) = New drRostoQuadro0405TableItem
                    With .table(vCont)    'Quadro 4 (cont.)
                        .f2 = vPais
                        .f3 = vNIF
                        .f4 = vValor
                        .f5 = vTipo
                    End With
                End With
                vCont += 1

                ' Only types 1, 4 and 5 feed the totals; rows of any other type appear in the
                ' table but in no total.
                Select Case vTipo
                    Case 1
                        VTotal01 += vValor
                    Case 4
                        VTotal04 += vValor
                    Case 5
                        VTotal05 += vValor
                End Select
            Loop
            With oDR.rosto.quadro0405
                .f10 = VTotal01
                .f17 = VTotal04
                .f18 = VTotal05
                ' f19 adds types 1 and 5 only. For example, a type 1 row of 10000 and a type 5 row
                ' of 5000 give f10 10000, f18 5000 and f19 15000, while a type 4 row would change
                ' only f17.
                .f19 = VTotal01 + VTotal05
            End With

            oDR.rosto.quadro06 = New drRostoQuadro06
            oDR.rosto.quadro06.f1 = ""
       
            bOK = True
            rdRecap.Close()

        Catch ex As Exception
            bOK = False
            MsgBox(ex.Message)
        Finally
            ' The connection is closed on both paths before the XML is written, so WriteXML works
            ' only from the in-memory tree.
            cn.Close()
        End Try

        If bOK Then
            If WriteXML(Me.NomeFile.Text, oDR) Then
                MsgBox("Ficheiro criado com sucesso.", MsgBoxStyle.Information)
            End If
        End If

        Return bOK

    End Function

    Private Function CortaTamanho(ByVal sPal As String, ByVal vTam As Long) As String
        Dim sRet As String

        sRet = sPal
        ' The text is cut to at most vTam characters, then passed to
        ' Cyraren.Rotinas.LimparCharSEPA.
        If sRet.Length > vTam Then
            sRet = sPal.Substring(0, vTam)
        End If

        Return Cyraren.Rotinas.LimparCharSEPA(sRet)
    End Function

    Private Function RemoverCharErros(ByVal s As String) As String
        Dim sRet As String
        Dim sCarErr As String
        Dim sCarOk As String
        Dim i As Integer

        sRet = s
        ' Characters are paired by position: character i of sCarErr becomes character i of sCarOk.
        ' Both strings must keep the same length (39), or Substring throws. ª and º become dots.
        sCarErr = "àáãâéèêíìîóòõôúúüùûçªºÁÀÃÂÉÈÊÍÌÎÓÒÕÔÚÙÛ"
        sCarOk = "aaaaeeeiiioooouuuuuc..AAAAEEEIIIOOOOUUU"
        ' Each pair is applied in turn over the whole string. For example, Ação becomes Acao,
        ' since ç maps to c and ã maps to a.
        For i = 0 To sCarErr.Length - 1
            sRet = sRet.Replace(sCarErr.Substring(i, 1), sCarOk.Substring(i, 1))
        Next

        Return sRet

    End Function

End Class
