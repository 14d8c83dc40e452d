Imports System.Diagnostics
Imports System.IO

Public Class ArranqueTests
    ''' <summary>
    ''' The assembly that holds FrmMain is run as a separate program under mono, and the Stop6.txt
    ''' it is checked for sits in that assembly's folder.
    ''' </summary>
    Private ReadOnly m_Exe As String = GetType(FrmMain).Assembly.Location
    Private ReadOnly m_Stop As String = Path.Combine(Path.GetDirectoryName(m_Exe), "Stop6.txt")

    Private Function Iniciar(ByVal ParamArray aArgs() As String) As Process
        ' The stop file is removed first, so that the later File.Exists checks only see what this
        ' run of the program made or removed.
        File.Delete(m_Stop)
        ' Only the program path is quoted; the arguments are joined with single spaces, so no
        ' argument here may itself contain a space.
        Return Process.Start(New ProcessStartInfo("mono", """" & m_Exe & """ " & String.Join(" ", aArgs)) With {.UseShellExecute = False})
    End Function

    <Fact>
    Public Sub Arranque_AbreJanela_ComStop6EnquantoAberta()
        Dim oProc As Process = Iniciar("v1A.XML.DRECA", "127.0.0.1,1", "Empresa", "sa", "xxxxsenha", "5", "123456789", "2024", "03T")
        Try
            ' With --sync, xdotool waits for the window, within Xdo's 30 seconds; an empty result
            ' means no window appeared.
            Dim sJanela As String = Xdo("search --sync --onlyvisible --name Recapitulativa")
            Assert.NotEqual("", sJanela)
            Assert.True(File.Exists(m_Stop))
            ' Tab moves from "Criar ficheiro" to "Terminar", which space presses.
            Xdo("key --window " & sJanela & " Tab space")
            Assert.True(oProc.WaitForExit(30000))
            ' The file was there while the window was open and is gone once the process has ended.
            Assert.False(File.Exists(m_Stop))
        Finally
            If Not oProc.HasExited Then oProc.Kill()
        End Try
    End Sub

    <Theory>
    <InlineData("Chamada", "v1A.XML.ERRADO 127.0.0.1,1 Empresa sa xxxxsenha 5 123456789 2024 03T")>
    <InlineData("Valida", "v1A.XML.DRECA 127.0.0.1,1 Empresa sa xxxxsenha 5 123456789 2024")>
    Public Sub Arranque_Recusado_SoMostraAviso(ByVal sTitulo As String, ByVal sArgs As String)
        ' The first case has an unknown first argument and the second has eight arguments instead
        ' of nine; each names the title of the warning window expected.
        Dim oProc As Process = Iniciar(sArgs.Split(" "c))
        Try
            Dim sAviso As String = Xdo("search --sync --onlyvisible --name " & sTitulo)
            Assert.NotEqual("", sAviso)
            ' There is no --sync here, so this is a single check that no main window is showing
            ' next to the warning.
            Assert.Equal("", Xdo("search --onlyvisible --name Recapitulativa"))
            Assert.False(File.Exists(m_Stop))
            Xdo("key --window " & sAviso & " Return")
            Assert.True(oProc.WaitForExit(30000))
        Finally
            If Not oProc.HasExited Then oProc.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Janela_NomePorOmissao_TerminarFecha()
        NaJanela(
            Sub()
                Dim oForm As New FrmMain("Server=127.0.0.1,1", "123456789", "2024", "05")
                oForm.Show()
                Dim sNome As String = oForm.NomeFile.Text
                ' The default name is built from the NIF, the year and the period, and it uses
                ' backslash separators, which the Substring below relies on.
                Assert.EndsWith("\PRIRELOR_123456789_2024_05.XML", sNome)
                Assert.True(Directory.Exists(sNome.Substring(0, sNome.LastIndexOf("\"))))
                oForm.bt_Exit.PerformClick()
                Assert.True(oForm.IsDisposed)
            End Sub)
    End Sub
End Class
