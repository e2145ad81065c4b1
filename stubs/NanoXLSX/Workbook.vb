' Stand-in for the NanoXLSX package, which is not served here: it keeps the cells row by row
' and MiniExcel writes them as a real .xlsx file.
Imports MiniExcelLibs
Public Class Workbook
    Private ReadOnly Planilha As String
    Public ReadOnly Property CurrentWorksheet As New Worksheet
    Public Sub New(fileName As String, sheetName As String)
        Planilha = sheetName
    End Sub
    Public Sub SaveAs(fileName As String)
        ' Rows without cells (the one after the last GoToNextRow) are left out.
        Dim Linhas = CurrentWorksheet.Linhas.Where(Function(l) l.Count > 0).ToList
        Dim Colunas = Enumerable.Range(0, If(Linhas.Count > 0, Linhas.Max(Function(l) l.Count), 0))
        MiniExcel.SaveAs(fileName, Linhas.Select(Function(l) Colunas.ToDictionary(Function(c) c.ToString, Function(c) If(c < l.Count, l(c), Nothing))).ToList, False, Planilha, overwriteFile:=True)
    End Sub
End Class
Public Class Worksheet
    Friend ReadOnly Linhas As New List(Of List(Of Object)) From {New List(Of Object)}
    Public Sub AddNextCell(value As Object)
        Linhas.Last.Add(value)
    End Sub
    Public Sub GoToNextRow()
        Linhas.Add(New List(Of Object))
    End Sub
    ' MiniExcel works the columns out itself: nothing is left to do here.
    Public Sub RecalculateColumns()
    End Sub
End Class
