Imports System.IO
Imports MiniExcelLibs
' One class: its tests run one at a time, as the module's fields and one open dialog need.
Public Class Testes
    Private ReadOnly Pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName

    ' Answers the next windows as a user would: xdotool waits for each, searching again when a
    ' window vanishes under its search, then acts once on it ($W), so no key lands twice.
    Private Function Responder(ParamArray Passos As String()) As Process
        Return Process.Start("sh", "-c """ & String.Join("; ", Passos.Select(Function(p) "until W=$(xdotool search --sync --onlyvisible --name " & p.Substring(0, p.IndexOf("' ") + 1) & " | head -1); test $W; do sleep 0.2; done; xdotool" & p.Substring(p.IndexOf("' ") + 1))) & """")
    End Function
    ' A click into the file name gives it the keys; type takes the rest, so Return comes apart.
    Private Const Campo = "'^File name:$' mousemove --window $W 150 8 click 1 sleep 0.3 "
    Private Function Digitar(Caminho As String, ParamArray Depois As String()) As Process
        Return Responder({Campo & "type --delay 20 " & Caminho, "'^File name:$' key --window $W Return"}.Concat(Depois).ToArray)
    End Function
    Private Const Erro = "'^HighbornBD$' key --window $W Return", Sobrescrever = "'^OK$' key --window $W Return"
    ' With the file in use elsewhere, the job must show its error; Janelas answers any prompt before it.
    Private Sub EmUso(Caminho As String, Trabalho As Action, ParamArray Janelas As String())
        Using New FileStream(Caminho, FileMode.Open, FileAccess.Read, FileShare.None)
            Dim Resposta = Digitar(Caminho, Janelas.Append(Erro).ToArray) : Trabalho() : Assert.True(Resposta.WaitForExit(9000))
        End Using
    End Sub

    Private Function Lista(ParamArray Linhas As String()()) As ListView
        Lista = New ListView
        For Each l In Linhas : Lista.Items.Add(New ListViewItem(l)) : Next
    End Function

    <Fact> Public Sub SalvarCSVGravaCabecalhoELinhas()
        Dim L = Lista({"a", " ", "b" & vbNewLine & "c", "d, ""e"""})
        L.Columns.Add("Nome") : L.Columns.Add("Obs" & vbNewLine & "1") : L.Columns.Add("Fim, 2")
        Dim Caminho = Path.Combine(Pasta, "saida.csv")
        Digitar(Caminho)
        Assert.True(SalvarCSV(L, True, True))
        Assert.Equal("Nome,Obs 1,""Fim, 2""" & Environment.NewLine & "a,,b c,""d, """"e""""""", File.ReadAllText(Caminho))
        EmUso(Caminho, Sub() SalvarCSV(L, True, True), Sobrescrever)
    End Sub

    <Fact> Public Sub SalvarCSVListaVazia()
        Responder(Erro)
        Assert.False(SalvarCSV(New ListView, True, True))
    End Sub

    <Fact> Public Sub SalvarExGravaPasta1()
        Dim Caminho = Path.Combine(Pasta, "saida")
        Digitar(Caminho)
        Assert.True(SalvarEx(Lista({"a", "b"}, {"c", "d"}), True))
        Dim Linhas = MiniExcel.Query(Caminho & ".Xlsx", sheetName:="Pasta1").Select(Function(r) $"{r.A},{r.B}")
        Assert.Equal({"a,b", "c,d"}, Linhas)
        EmUso(Caminho & ".Xlsx", Sub() SalvarEx(Lista({"x"}), True), Sobrescrever)
    End Sub

    <Fact> Public Sub ImportarArquivosRemoveDuplicadosECancela()
        Dim Caminho = Path.Combine(Pasta, "dados.csv")
        File.WriteAllText(Caminho, "a;b" & vbCrLf & "c,d" & vbLf & "a;b" & vbCrLf & "  e" & vbCrLf)
        Digitar(Caminho)
        Assert.Equal({"a,b", "c,d", "e", ""}, ImportarArquivos(RemoverDuplicados:=True))
        Digitar(Caminho)
        Assert.Equal({"a,b", "c,d", "a,b", "e", ""}, ImportarArquivos())
        Responder(Campo & "key Escape")
        Assert.Equal({""}, ImportarArquivos())
        EmUso(Caminho, Sub() Assert.Equal({""}, ImportarArquivos()))
    End Sub
End Class
