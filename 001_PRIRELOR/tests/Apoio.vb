Imports System.Diagnostics
Imports System.IO
Imports System.Reflection

' What the tests share: a UI thread whose message boxes are closed as they open, xdotool for a
' program started in its own process, and the SQL Server stand-in on a free loopback port.
Module Apoio
    Public ReadOnly Raiz As String = AcharRaiz()

    Private Function AcharRaiz() As String
        Dim sPasta As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(sPasta, "stubs"))
            sPasta = Path.GetDirectoryName(sPasta.TrimEnd("/"c))
        Loop
        Return sPasta
    End Function

    ' Runs the action on a thread of its own and returns the texts of the message boxes it showed.
    Public Function NaJanela(ByVal oAcao As Action) As List(Of String)
        Dim oTextos As New List(Of String)
        Dim oErro As Exception = Nothing
        Dim oThread As New Threading.Thread(
            Sub()
                Dim oTimer As New Timer With {.Interval = 100}
                AddHandler oTimer.Tick,
                    Sub()
                        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                            Dim oCampo = oForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                            If oCampo IsNot Nothing Then
                                oTextos.Add(oCampo.GetValue(oForm))
                                oForm.Close()
                            End If
                        Next
                    End Sub
                oTimer.Start()
                Try
                    oAcao()
                    ' Lets the closed windows go before the thread ends.
                    Application.DoEvents()
                Catch ex As Exception
                    oErro = ex
                End Try
                oTimer.Dispose()
            End Sub)
        oThread.SetApartmentState(Threading.ApartmentState.STA)
        oThread.Start()
        oThread.Join()
        If oErro IsNot Nothing Then Throw New Exception(oErro.Message, oErro)
        Return oTextos
    End Function

    ' Runs xdotool, for at most 30 seconds, and returns the first line it printed.
    Public Function Xdo(ByVal sArgs As String) As String
        Dim oInfo As New ProcessStartInfo("timeout", "30 xdotool " & sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using oProc As Process = Process.Start(oInfo)
            Dim sLinha As String = oProc.StandardOutput.ReadLine()
            oProc.WaitForExit()
            Return If(sLinha, "")
        End Using
    End Function

    Public Function PortaLivre() As Integer
        Dim oLista As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oLista.Start()
        PortaLivre = CType(oLista.LocalEndpoint, Net.IPEndPoint).Port
        oLista.Stop()
    End Function
End Module

Public Class StandIn
    Implements IDisposable

    Private ReadOnly m_Proc As Process
    Private ReadOnly m_Porta As Integer

    Public Sub New()
        Dim sArgs As String = String.Format("""{0}"" 0 ""{1}"" ""{2}""",
            Path.Combine(Raiz, "stubs", "bin", "Debug", "net10.0", "SqlServerStandIn.dll"),
            Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()),
            Path.Combine(Raiz, "001_PRIRELOR", "sql", "schema.sql"))
        m_Proc = Process.Start(New ProcessStartInfo("dotnet", sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        m_Porta = CInt(m_Proc.StandardOutput.ReadLine().Split(","c)(1))
    End Sub

    Public Function Ligacao(ByVal sBase As String) As String
        Return "Server=127.0.0.1," & m_Porta & ";Database=" & sBase & ";UID=sa;PWD=x;Connect Timeout=10"
    End Function

    ' Runs an INSERT on the base, with the values as parameters @p0, @p1, ...
    Public Sub Inserir(ByVal sBase As String, ByVal sTabela As String, ByVal ParamArray aValores() As Object)
        Using oConn As New SqlClient.SqlConnection(Ligacao(sBase))
            oConn.Open()
            Dim oCmd As SqlClient.SqlCommand = oConn.CreateCommand()
            oCmd.CommandText = "INSERT INTO " & sTabela & " VALUES (" & String.Join(", ", aValores.Select(Function(v, i) "@p" & i)) & ")"
            For i As Integer = 0 To aValores.Length - 1
                oCmd.Parameters.AddWithValue("@p" & i, If(aValores(i), DBNull.Value))
            Next
            oCmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Proc.Kill()
        m_Proc.WaitForExit()
    End Sub
End Class
