''' <summary>
''' Runs the jobs as a user would: starts the service stand-in with a store, and presses a button
''' of a new Form1, collecting every message the click shows.
''' </summary>
Public Class Servico
    Implements IDisposable

    Private ReadOnly Processo As Process
    Private ReadOnly Loja As String = IO.Path.GetTempFileName()

    ''' <summary>
    ''' Starts the service with a copy of the store file dados, or with an empty store when it is
    ''' Nothing, and points the library at it.
    ''' </summary>
    Public Sub New(ByVal dados As String)
        If dados Is Nothing Then IO.File.Delete(Loja) Else IO.File.Copy(dados, Loja, True)
        Dim porta = PortaLivre()
        Processo = Process.Start(New ProcessStartInfo("mono", "LoteRps.exe " & porta & " " & Loja) With { _
            .UseShellExecute = False, .RedirectStandardOutput = True, _
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
        Processo.StandardOutput.ReadLine()
    End Sub

    ''' <summary>
    ''' Points the library at a free port of this machine, and gives that port.
    ''' </summary>
    Public Shared Function PortaLivre() As Integer
        Dim ouvinte As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ouvinte.Start()
        Dim porta = CType(ouvinte.LocalEndpoint, Net.IPEndPoint).Port
        ouvinte.Stop()
        Environment.SetEnvironmentVariable("DMS_NFSE_SERVIDOR", "127.0.0.1:" & porta)
        Return porta
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Processo.Kill()
        Processo.WaitForExit()
        IO.File.Delete(Loja)
    End Sub

End Class

Public Module Janela

    Public Function Clicar(ByVal ParamArray botoes() As String) As List(Of String)
        Dim mensagens As New List(Of String)
        Using form As New Form1(), relogio As New Timer With {.Interval = 50}
            AddHandler relogio.Tick, _
                Sub()
                    For Each aberto In Application.OpenForms.Cast(Of Form)().ToList()
                        Dim texto = aberto.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If texto IsNot Nothing Then
                            mensagens.Add(CStr(texto.GetValue(aberto)))
                            aberto.Close()
                        End If
                    Next
                End Sub
            form.Show()
            relogio.Start()
            For Each botao In botoes
                DirectCast(form.Controls(botao), Button).PerformClick()
            Next
        End Using
        Return mensagens
    End Function

End Module
