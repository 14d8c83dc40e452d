''' <summary>
''' Reads nine command-line arguments and checks that the first one equals the fixed token
''' "v1A.XML.DRECA". It builds a SQL Server connection string from the second to sixth arguments.
''' The last three arguments (NIF, year and period) go, with that connection string, to FrmMain,
''' whose message loop runs until the form closes. While the form is open, a marker file Stop6.txt
''' holding "ENTRADA" sits in the program folder, and it is deleted once Application.Run returns.
''' Any exception is shown in a message box and ends the program.
''' </summary>
Module Arranque
    Sub Main()
        Dim args As New ArrayList
        Dim i As Integer
        Dim sPath As String
        Dim vbrow As Integer
        Dim sVersao As String = ""

        sVersao = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build
        Dim param, sNifDR, sAnoDR, sMesDR As String
        param = ""
        vbrow = 0

        Try
            For i = 0 To My.Application.CommandLineArgs.Count - 1
                args.Add(My.Application.CommandLineArgs.Item(i))
                param = param & "/" & My.Application.CommandLineArgs.Item(i)
            Next

            ' Fewer than nine arguments stops the program here, and arguments after the ninth are
            ' accepted but not read below.
            If args.Count < 9 Then
                MsgBox(My.Application.Info.ProductName & " - Parametros incompletos.", MsgBoxStyle.Critical, "Validação de entrada - v" & sVersao)
                Exit Sub
            ElseIf args.Item(0) <> "v1A.XML.DRECA" Then
                MsgBox(My.Application.Info.ProductName & " - Acesso não autorizado.", MsgBoxStyle.Critical, "Chamada Inválida- v" & sVersao)
                Exit Sub
            Else
                Dim oSqlCon As New System.Data.SqlClient.SqlConnectionStringBuilder
                vbrow = 1
                oSqlCon.Item("SERVER") = args.Item(1)
                vbrow = 2
                oSqlCon.Item("DATABASE") = args.Item(2)
                vbrow = 3
                oSqlCon.Item("UID") = args.Item(3)
                Try
                    ' The first four characters of the fifth argument are dropped. A value shorter
                    ' than four characters makes Substring throw, and the password is then left
                    ' empty.
                    oSqlCon.Item("PWD") = args.Item(4).ToString.Substring(4)
                Catch ex As Exception
                    oSqlCon.Item("PWD") = ""
                End Try

                vbrow = 4
                oSqlCon.Item("Connect Timeout") = args.Item(5)
                vbrow = 5
                sNifDR = args.Item(6)
                vbrow = 6
                sAnoDR = args.Item(7)
                vbrow = 7
                sMesDR = args.Item(8)

                sPath = My.Application.Info.DirectoryPath & "\Stop6.txt"
                Dim stopFile As IO.StreamWriter = IO.File.CreateText(sPath)
                stopFile.WriteLine("ENTRADA")
                stopFile.Close()

                System.Windows.Forms.Application.Run(New FrmMain(sConnect:=oSqlCon.ConnectionString, sNif:=sNifDR, sAno:=sAnoDR, sMes:=sMesDR))

                ' This line is reached only if Application.Run returns normally; an exception from
                ' the form goes to the outer Catch and leaves Stop6.txt in place.
                IO.File.Delete(sPath)
            End If
        Catch ex As Exception
            MsgBox("MAIN (Erro):" & ex.Message)
        End Try
    End Sub
End Module
