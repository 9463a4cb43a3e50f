Public Class Form1
    ' "CSV" for a .csv file, "XLS" for a workbook.
    Public pom_TYP_PLIKU As String = ""

    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then Wczytaj_PLIK(OpenFileDialog1.FileName)
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub

    ''' <summary>
    ''' Reads the first sheet into a new _DataTable. The header row is skipped, column n becomes "#K" & n
    ''' as text, and an empty cell is stored as DBNull.
    ''' </summary>
    Public Sub Wczytaj_PLIK(_Plik As String)
        pom_TYP_PLIKU = IIf(IO.Path.GetExtension(_Plik).ToUpper = ".CSV", "CSV", "XLS")
        _DataTable = New DataTable
        Using Strumien As IO.Stream = IO.File.OpenRead(_Plik)
            Using Czytnik As IExcelDataReader = If(pom_TYP_PLIKU = "CSV", ExcelReaderFactory.CreateCsvReader(Strumien), ExcelReaderFactory.CreateReader(Strumien))
                For i As Integer = 1 To Czytnik.FieldCount
                    _DataTable.Columns.Add("#K" & i, GetType(String))
                Next
                Czytnik.Read()
                While Czytnik.Read()
                    Dim Wiersz As DataRow = _DataTable.NewRow
                    For i As Integer = 0 To Czytnik.FieldCount - 1
                        Dim Wartosc As Object = Czytnik.GetValue(i)
                        If CStr(Wartosc & "") <> "" Then Wiersz(i) = Wartosc.ToString
                    Next
                    _DataTable.Rows.Add(Wiersz)
                End While
            End Using
        End Using
        DataGridView1.DataSource = _DataTable
        Button_Zapisz.Enabled = True
    End Sub
End Class
