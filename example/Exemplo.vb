Module Exemplo
    Sub Main()
        Dim Linhas = ImportarArquivos(RemoverDuplicados:=True), Lista As New ListView
        ' The first line gives the columns, each other line an item.
        For Each Campo In Linhas(0).Split(","c) : Lista.Columns.Add(Campo) : Next
        For Each Linha In Linhas.Skip(1) : Lista.Items.Add(New ListViewItem(Linha.Split(","c))) : Next
        Console.WriteLine("SalvarCSV: " & SalvarCSV(Lista, True, True))
        Console.WriteLine("SalvarEx: " & SalvarEx(Lista, True))
    End Sub
End Module
