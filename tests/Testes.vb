Imports System.IO
Imports MiniExcelLibs
' One class: its tests run one at a time, as the module's fields and one open dialog need.
Public Class Testes
    Private ReadOnly Pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName

    ' Answers the next window as a user would: xdotool waits for it, then each step runs; a step
    ' is tried again when a window vanishes under xdotool's search.
    Private Sub Responder(ParamArray Passos As String())
        Process.Start("sh", "-c """ & String.Join("; ", Passos.Select(Function(p) "until xdotool search --sync --onlyvisible --name " & p & "; do sleep 0.2; done")) & """")
    End Sub
    ' A click into the file name gives it the keys; type takes the rest, so Return comes apart.
    Private Const Campo = "'^File name:$' mousemove --window %1 150 8 click 1 sleep 0.3 "
    Private Sub Digitar(Caminho As String)
        Responder(Campo & "type --delay 20 " & Caminho, "'^File name:$' key Return")
    End Sub

    Private Function Lista(ParamArray Linhas As String()()) As ListView
        Lista = New ListView
        For Each l In Linhas : Lista.Items.Add(New ListViewItem(l)) : Next
    End Function

    <Fact> Public Sub SalvarCSVGravaCabecalhoELinhas()
        Dim L = Lista({"a", " ", "b" & vbNewLine & "c"})
        L.Columns.Add("Nome") : L.Columns.Add("Obs" & vbNewLine & "1") : L.Columns.Add("Fim")
        Dim Caminho = Path.Combine(Pasta, "saida.csv")
        Digitar(Caminho)
        Assert.True(SalvarCSV(L, True, True))
        Assert.Equal("Nome,Obs 1,Fim" & Environment.NewLine & "a,,b c", File.ReadAllText(Caminho))
    End Sub

    <Fact> Public Sub SalvarCSVListaVazia()
        Responder("'^HighbornBD$' key Return")
        Assert.False(SalvarCSV(New ListView, True, True))
    End Sub

    <Fact> Public Sub SalvarExGravaPasta1()
        Dim Caminho = Path.Combine(Pasta, "saida")
        Digitar(Caminho)
        Assert.True(SalvarEx(Lista({"a", "b"}, {"c", "d"}), True))
        Dim Linhas = MiniExcel.Query(Caminho & ".Xlsx", sheetName:="Pasta1").Select(Function(r) $"{r.A},{r.B}")
        Assert.Equal({"a,b", "c,d"}, Linhas)
    End Sub

    <Fact> Public Sub ImportarArquivosRemoveDuplicadosECancela()
        Dim Caminho = Path.Combine(Pasta, "dados.csv")
        File.WriteAllText(Caminho, "a;b" & vbCrLf & "c,d" & vbCrLf & "a;b" & vbCrLf & "  e" & vbCrLf)
        Digitar(Caminho)
        Assert.Equal({"a,b", "c,d", "e", ""}, ImportarArquivos(RemoverDuplicados:=True))
        Digitar(Caminho)
        Assert.Equal({"a,b", "c,d", "a,b", "e", ""}, ImportarArquivos())
        Responder(Campo & "key Escape")
        Assert.Equal({""}, ImportarArquivos())
    End Sub
End Class
