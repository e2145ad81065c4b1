Imports System.Text
Imports NanoXLSX
Public Module Miscelaneas
    ''' <summary>
    ''' The three fields below pass data from the public entry points to their worker threads: SLst
    ''' for the Excel export, SB for the CSV export, and Import, Filtros and RD for the import.
    ''' </summary>
    Private SLst As New ListView
    Private SB As New StringBuilder
    Private Import As String(), Filtros As String, RD As Boolean
    ''' <summary>
    ''' Keeps the list in SLst, then runs the dialog and the save on a new thread. A True result
    ''' only means that thread started, not that the file was saved. Without Join the function
    ''' returns at once.
    ''' </summary>
    Public Function SalvarEx(SeguidoresLst As ListView, Optional Join As Boolean = False) As Boolean
        Try
            SLst = SeguidoresLst
            Dim S As New Threading.Thread(AddressOf SalvarExT)
            ' SaveFileDialog and OpenFileDialog need a single-threaded apartment, so each worker
            ' thread is set to STA before Start.
            S.SetApartmentState(Threading.ApartmentState.STA)
            S.Start()
            If Join Then S.Join()
            SalvarEx = True
        Catch
            SalvarEx = False
        End Try
    End Function
    Private Sub SalvarExT()
        Dim Salvara As New SaveFileDialog
        Salvara.Filter = "*.Xlsx|*.Xlsx"
        If Salvara.ShowDialog = DialogResult.OK Then
            ' If the name lacks the extension, ".Xlsx" is added. For example, "dados" becomes
            ' "dados.Xlsx".
            If Not Salvara.FileName.ToLower.EndsWith(".xlsx") Then Salvara.FileName &= ".Xlsx"
            ' The workbook is named after the last path segment, and its first worksheet is
            ' "Pasta1".
            Dim W As New Workbook(Salvara.FileName.Split("\"c).Last, "Pasta1")
            For Each item As ListViewItem In SLst.Items
                ' Each subitem becomes the next cell in the current row. Subitem 0 is the item's
                ' own text, so each ListView item becomes one spreadsheet row.
                For Each st In item.SubItems
                    W.CurrentWorksheet.AddNextCell(st.text)
                Next
                W.CurrentWorksheet.GoToNextRow()
            Next

            W.CurrentWorksheet.RecalculateColumns()
            Try
                W.SaveAs(Salvara.FileName)
            Catch ex As Exception
                MsgBox(String.Format("Erro ao salvar: {0}", ex.Message))
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Builds the whole CSV text into SB on the calling thread. Only the dialog and the file write
    ''' run on the worker thread, which reads SB afterward.
    ''' </summary>
    Public Function SalvarCSV(SeguidoresLst As ListView, Optional cabeçalho As Boolean = False, Optional Join As Boolean = False) As Boolean
        Try
            If SeguidoresLst.Items.Count > 0 Then
                SB = New StringBuilder

                Dim Linha As String = ""
                If cabeçalho Then
                    ' Line breaks inside a column title become spaces before quoting, so the
                    ' header stays on one line.
                    For Each coluna In SeguidoresLst.Columns : Linha += CampoCSV(coluna.text.replace(vbNewLine, " ")) + "," : Next
                    ' Drops the trailing comma left by the loop.
                    If Linha.EndsWith(",") Then Linha = Linha.Remove(Linha.Length - 1)
                    SB.Append(Linha) : SB.AppendLine()
                End If

                For Each item As ListViewItem In SeguidoresLst.Items
                    Linha = ""
                    For Each col In item.SubItems
                        ' A blank or whitespace-only field is written as nothing. For example,
                        ' subitems "a", " ", "b,c" give the line a,,"b,c".
                        If col.text.trim = String.Empty Then : Linha += "," : Else : Linha += CampoCSV(col.text.replace(vbNewLine, " ")) + "," : End If
                    Next
                    If Linha.EndsWith(",") Then Linha = Linha.Remove(Linha.Length - 1)
                    SB.Append(Linha) : SB.AppendLine()
                Next
                Try
                    Dim S As New Threading.Thread(AddressOf SalvarCSVT)
                    S.SetApartmentState(Threading.ApartmentState.STA)
                    S.Start()
                    If Join Then S.Join()
                Catch ex As Exception
                    MsgBox(String.Format("Erro ao salvar: {0}", ex.Message))
                End Try
                ' As in SalvarEx, True means the text was built and the thread was started.
                SalvarCSV = True
            Else
                MsgBox("Lista Vazia?")
                SalvarCSV = False
            End If
        Catch ex As Exception
            MsgBox(String.Format("Erro ao salvar: {0}", ex.Message))
            SalvarCSV = False
        End Try
    End Function
    Private Sub SalvarCSVT()
        Dim Salvara As New SaveFileDialog
        Salvara.Filter = "*.txt;*.csv|*.txt;*.csv"
        If Salvara.ShowDialog = DialogResult.OK Then
            Try
                Dim st As New System.IO.StreamWriter(Salvara.FileName)
                ' TrimEnd removes the line break left after the last row, along with any trailing
                ' spaces.
                st.Write(SB.ToString.TrimEnd)
                st.Close() : st.Dispose()
            Catch ex As Exception
                MsgBox(String.Format("Erro ao salvar: {0}", ex.Message))
            End Try
        End If
    End Sub
    ' A field with a comma, quote or line break goes in quotes, its quotes doubled.
    Private Function CampoCSV(Texto As String) As String
        ' Text with none of these characters is returned unchanged. For example, ab"c becomes
        ' "ab""c".
        If Texto.IndexOfAny({","c, """"c, vbCr(0), vbLf(0)}) < 0 Then Return Texto
        Return """" & Texto.Replace("""", """""") & """"
    End Function
    ''' <summary>
    ''' Always joins the thread, so the caller blocks until the dialog closes. It then returns
    ''' Import, which stays at its reset value if the dialog is cancelled or the read fails.
    ''' </summary>
    Public Function ImportarArquivos(Optional Filtro As String = "CSV ou TXT|*.csv;*.txt", Optional RemoverDuplicados As Boolean = False) As String()
        RD = RemoverDuplicados : Filtros = Filtro
        Import = Split("", "|")
        Dim st As New Threading.Thread(AddressOf ImportarCSVT)
        st.SetApartmentState(Threading.ApartmentState.STA)
        st.Start()
        st.Join()

        Return Import
    End Function
    Private Sub ImportarCSVT()
        Dim Importar As New OpenFileDialog With {.Filter = Filtros}
        If Importar.ShowDialog = DialogResult.OK Then
            Try
                ' Every semicolon becomes a comma, including any inside field values, so
                ' semicolon-separated files come back comma-separated.
                Dim lida As New System.IO.StreamReader(Importar.FileName) : Dim tx As String = lida.ReadToEnd.Replace(";", ",") : lida.Close()
                If RD Then
                    ' Lines may end in CRLF, CR or LF; pieces are compared trimmed, as they are returned.
                    Dim Linhas = tx.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None).Select(Function(l) l.TrimEnd.TrimStart)
                    Dim fnl As New List(Of String)
                    ' Keeps the first occurrence of each trimmed line, in order. For example, "x",
                    ' " x", "y" gives "x", "y".
                    For Each st In Linhas
                        Dim b As Boolean = False
                        Try
                            For Each s In fnl
                                If s = st Then b = True
                            Next
                        Catch
                        End Try
                        If Not b Then fnl.Add(st)
                    Next
                    Import = fnl.ToArray
                Else : Import = tx.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None) : End If

                Dim i As Integer = 0
                ' Trims each line in place. In the deduplicating branch the lines are already
                ' trimmed.
                For Each St In Import : Import(i) = St.TrimEnd.TrimStart : i += 1 : Next
            Catch ex As Exception
                MsgBox(String.Format("Erro ao importar: {0}", ex.Message))
            End Try
        End If
    End Sub
End Module
