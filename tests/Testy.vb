' The program as it is joined: settings in the registry, Form1's default instance, records read from
' the Optima stand-in's store. All tests share one store and one demo licence (at most 10 documents in
' a run), so each uses its own NIPs and document numbers.
Public Class Testy
    ''' <summary>
    ''' My.Forms hands back one default Form1 for the whole process, so every test loads its file
    ''' into the same window, and each load replaces its _DataTable and grid source.
    ''' </summary>
    Private ReadOnly Okno As Form1 = JK_ImportVAT_XLS6.My.MyProject.Forms.Form1

    ''' <summary>
    ''' xUnit makes a new instance for each test, so these settings are written again before every
    ''' test. This restores any value that an earlier test deleted, and the automatic login needs
    ''' all four.
    ''' </summary>
    Public Sub New()
        Rejestr_Zapisz("Nakladka_Operator", "ADMIN", False)
        ' The password is written through JK_Kr in encoding mode, the same form in which the
        ' settings keep it.
        Rejestr_Zapisz("Nakladka_Haslo", JK_Kr("haslo", True, ""), False)
        Rejestr_Zapisz("Serwer_Baza_Akronim", "CDN_Firma", False)
        Rejestr_Zapisz("Sciezka_Optima", IO.Path.GetTempPath, False)
    End Sub

    Private Function Status() As String
        ' Status is "" until Form_Status_Dodaj_Opis first creates the window. The window's text
        ' only grows, so callers compare lengths to pick out new output.
        Return If(IsNothing(Okno_Status), "", Okno_Status.RichTextBox_Opis.Text)
    End Function

    ' Under the test host, Mono names the settings key after the library that reads it.
    Private Sub Usun_Ustawienie(_Nazwa As String)
        Dim Produkt As Reflection.AssemblyProductAttribute = Attribute.GetCustomAttribute(GetType(JK_Rejestry).Assembly, GetType(Reflection.AssemblyProductAttribute))
        ' Passing False to DeleteValue means a value that is already absent raises no error.
        Registry.CurrentUser.OpenSubKey("Software\JK\" & Produkt.Product, True).DeleteValue(_Nazwa, False)
    End Sub

    Private Sub Wczytaj_CSV(_Wiersze As String)
        ' GetTempFileName creates an empty file without a .csv extension. Appending ".csv" makes
        ' Wczytaj_PLIK choose the CSV reader and leaves that empty file behind.
        Dim Plik As String = IO.Path.GetTempFileName & ".csv"
        ' Wczytaj_PLIK skips the first row it reads, so this header line keeps the first data row
        ' from being lost.
        IO.File.WriteAllText(Plik, "NIP;Nazwa;Dokument;Data;Opis;Netto;Brutto;Termin" & vbLf & _Wiersze)
        Okno.Show()
        Okno.Wczytaj_PLIK(Plik)
    End Sub

    ' Loads the rows under a header as a CSV file and presses Button_Zapisz; returns what the status window got.
    Private Function Przenies(_Wiersze As String, _Grupuj As Boolean) As String
        ' Taking the length before the load means the Substring below returns only what this
        ' transfer added to the status window.
        Dim Poczatek As Integer = Status.Length
        Wczytaj_CSV(_Wiersze)
        Okno.CheckBox_GrupujParagon.Checked = _Grupuj
        Okno.Button_Zapisz.PerformClick()
        Return Status.Substring(Poczatek)
    End Function

    Private Function Zapis(_Dokument As String) As CDNRVAT.VAT
        ' Assert.Single also fails when the number appears twice, so each lookup checks that no
        ' duplicate record was stored.
        Return Assert.Single(CDNBase.Zbiory("CDN.RejestryVat").Cast(Of CDNRVAT.VAT).Where(Function(v) v.Dokument = _Dokument))
    End Function

    Private Function Kontrahenci(_NipE As String) As List(Of CDNHeal.Kontrahent)
        ' Filtering by NipE lets the tests count contractors, which shows whether a transfer
        ' created a second one for the same NIP.
        Return CDNBase.Zbiory("CDN.Kontrahenci").Cast(Of CDNHeal.Kontrahent).Where(Function(k) k.NipE = _NipE).ToList
    End Function

    <Fact>
    Public Sub Przeniesienie_faktur_do_rejestru_VAT()
        ' Both FV/1 rows are expected to become one record with two elements. 100.00 gross over
        ' 81.30 net gives 18.70 VAT at 23%, and 108.00 over 100.00 gives 8.00 at 8%.
        Przenies("7740001454;Firma A;FV/1/03/24;05-Mar-24;;81,30;100,00;19-Mar-24" & vbLf &
                 "7740001454;Firma A;FV/1/03/24;05-Mar-24;;100,00;108,00;19-Mar-24" & vbLf &
                 "1234563218;Firma B;FV/2/03/24;06-Mar-24;;10,00;12,30;20-Mar-24", False)

        Dim Faktura As CDNRVAT.VAT = Zapis("FV/1/03/24")
        Assert.Equal({"SPRZEDAŻ", "7740001454", "Firma A"}, {Faktura.Rejestr, Faktura.NipE, Faktura.Podmiot.Nazwa1})
        Assert.Equal({#3/5/2024#, #3/5/2024#, #3/5/2024#, #3/19/2024#}, {Faktura.DataZap, Faktura.DataOpe, Faktura.DataWys, Faktura.Termin})
        Assert.Equal({23.0, 81.3, 18.7, 8.0, 100.0, 8.0}, Faktura.Elementy.SelectMany(Function(e) {e.Stawka, Math.Round(e.Netto, 2), Math.Round(e.VAT, 2)}))
        ' The new contractor's Akronim is its bare NIP.
        Assert.Equal("7740001454", Assert.Single(Kontrahenci("7740001454")).Akronim)

        Faktura = Zapis("FV/2/03/24")
        Assert.Equal({"1234563218", "Firma B"}, {Faktura.NipE, Faktura.Podmiot.Nazwa1})
        Assert.Equal({#3/6/2024#, #3/20/2024#}, {Faktura.DataZap, Faktura.Termin})
        Assert.Equal({23.0, 10.0, 2.3}, Faktura.Elementy.SelectMany(Function(e) {e.Stawka, Math.Round(e.Netto, 2), Math.Round(e.VAT, 2)}))
    End Sub

    <Fact>
    Public Sub Paragony_w_jednym_zapisie_przy_grupowaniu()
        ' The three rows with an empty NIP are receipts. With grouping on, they are expected to be
        ' summed into one record for the month instead of stored as PA documents.
        Dim Postep As String = Przenies("3982597916;Firma D;FV/3/04/24;10-kwi-24;;100,00;123,00;24-kwi-24" & vbLf &
                 ";Jan Kowalski;PA/1/04/24;11-kwi-24;;10,00;12,30;11-kwi-24" & vbLf &
                 ";Jan Kowalski;PA/1/04/24;11-kwi-24;;20,00;24,60;11-kwi-24" & vbLf &
                 ";Anna Nowak;PA/2/04/24;12-kwi-24;;30,00;36,90;12-kwi-24", True)

        ' The progress counter is expected to reach 4 of 4, one step per data row.
        Assert.Contains("(4 z 4 ) Generuję zapisy VAT dla kontrahenta: Anna Nowak", Postep)
        Assert.Equal("3982597916", Zapis("FV/3/04/24").NipE)
        Assert.DoesNotContain(CDNBase.Zbiory("CDN.RejestryVat").Cast(Of CDNRVAT.VAT), Function(v) v.Dokument.StartsWith("PA/"))
        Dim Paragony As CDNRVAT.VAT = Zapis("Paragony z 2024-04")
        Assert.Equal({"!NIEOKREŚLONY!", "Paragony z 2024-04"}, {Paragony.Podmiot.Akronim, Paragony.Podmiot.Nazwa1})
        ' The grouped record's dates all fall on the last day of the receipts' month.
        Assert.Equal({#4/30/2024#, #4/30/2024#, #4/30/2024#}, {Paragony.DataZap, Paragony.DataOpe, Paragony.DataWys})
        Dim Element As CDNRVAT.VATElement = Assert.Single(Paragony.Elementy)
        ' Net 10 + 20 + 30 gives 60.00, and 23% of that gives 13.80 VAT.
        Assert.Equal({23.0, 60.0, 13.8}, {Element.Stawka, Math.Round(Element.Netto, 2), Math.Round(Element.VAT, 2)})
    End Sub

    <Fact>
    Public Sub Logowanie_odmowione_bez_ustawien_i_przy_bledzie_HASP()
        Dim Poczatek As Integer = Status.Length
        ' Without the Optima path, the login must fail and report the error in the status window.
        Usun_Ustawienie("Sciezka_Optima")
        Assert.False(JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing))
        Assert.Contains("Błąd logowania do Optimy!", Status.Substring(Poczatek))

        Rejestr_Zapisz("Sciezka_Optima", IO.Path.GetTempPath, False)
        Usun_Ustawienie("Nakladka_Operator")
        Poczatek = Status.Length
        Assert.False(JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing))
        Assert.Contains("Błąd logowania do Optimy!", Status.Substring(Poczatek))

        Rejestr_Zapisz("Nakladka_Operator", "ADMIN", False)
        ' HASPErrorDesc is Shared. The Finally block clears it even if an assertion fails, so
        ' later logins in any test are not refused.
        CDNBase.Application.HASPErrorDesc = "Brak klucza HASP"
        Poczatek = Status.Length
        Try
            Assert.False(JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing))
        Finally
            CDNBase.Application.HASPErrorDesc = ""
        End Try
        Assert.Contains("HASPError", Status.Substring(Poczatek))
        ' Once the HASP error is cleared and the settings are restored, the same call is expected
        ' to succeed.
        Assert.True(JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing))
    End Sub

    <Fact>
    Public Sub Lista_modulow_zapisana_przy_pierwszym_logowaniu()
        Const Klucz As String = "Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>"
        ' The setting is named after the list of modules. The first login writes the modules it
        ' asked for, and later logins leave that value alone.
        Usun_Ustawienie(Klucz)
        Assert.True(JK_CDN_LogowanieAutomatyczne("KH;KH+", Nothing))
        Assert.Equal("KH;KH+", Rejestr_Odczytaj(Klucz, False))
        Assert.True(JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing))
        Assert.Equal("KH;KH+", Rejestr_Odczytaj(Klucz, False))
    End Sub

    <Fact>
    Public Sub Kontrahent_dodany_z_NIP_albo_nieokreslony()
        Assert.True(JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing))
        ' The NIP "PL 526-025-02-74" is expected to lose its spaces and dashes. PL becomes
        ' KrajISO, NipE keeps only the digits and Akronim keeps the prefix.
        Dim Kontrahent As CDNHeal.Kontrahent = Dodaj_KNT(Nothing, False, False, "", "PL 526-025-02-74", "Firma E", "00-950", "Warszawa", "Ulica 1")
        Assert.Equal({"PL5260250274", "PL", "5260250274", "Firma E", "Warszawa"}, {Kontrahent.Akronim, Kontrahent.KrajISO, Kontrahent.NipE, Kontrahent.Nazwa1, Kontrahent.Adres.Miasto})
        Assert.Equal(0, Kontrahent.Finalny)
        Assert.Single(Kontrahenci("5260250274"))

        Dim Liczba As Integer = CDNBase.Zbiory("CDN.Kontrahenci").Count
        Dim Nazwa As String = New String("A"c, 50) & "Sklep"
        ' 1234567890 fails the checksum: 6·1+5·2+7·3+2·4+3·5+4·6+5·7+6·8+7·9 = 230, and 230 mod 11
        ' = 10, not 0. Like the empty NIP, it should give the unspecified contractor and add none.
        For Each NIP As String In {"1234567890", ""}
            Kontrahent = Dodaj_KNT(Nothing, False, False, "", NIP, Nazwa, "", "", "")
            ' Fifty characters of the name go to Nazwa1 and the rest to Nazwa2.
            Assert.Equal({"!NIEOKREŚLONY!", New String("A"c, 50), "Sklep"}, {Kontrahent.Akronim, Kontrahent.Nazwa1, Kontrahent.Nazwa2})
        Next
        Assert.Equal(Liczba, CDNBase.Zbiory("CDN.Kontrahenci").Count)
    End Sub

    <Fact>
    Public Sub Przeniesienie_bez_duplikatow_i_pustych_pozycji()
        ' The second row has zero amounts and is expected to add no element. The last row has no
        ' NIP, and since grouping is off it becomes its own record.
        Const Wiersze As String = "9074833787;Firma F;FV/7/03/24;07-Mar-24;;50,00;61,50;21-Mar-24" & vbLf &
                                  "9074833787;Firma F;FV/7/03/24;07-Mar-24;;0;0;21-Mar-24" & vbLf &
                                  "9074833787;Firma F;FV/8/03/24;08-Mar-24;;40,00;49,20;22-Mar-24" & vbLf &
                                  ";Jan Nowak;FV/9/03/24;09-Mar-24;;20,00;24,60;23-Mar-24"
        Przenies(Wiersze, False)
        Assert.Equal(50.0, Assert.Single(Zapis("FV/7/03/24").Elementy).Netto)
        Assert.Equal("Firma F", Zapis("FV/8/03/24").Podmiot.Nazwa1)
        Assert.Single(Kontrahenci("9074833787"))
        Dim Paragon As CDNRVAT.VAT = Zapis("FV/9/03/24")
        ' A record without a NIP points at PodID 1 as a final buyer and keeps the buyer's name on
        ' the record itself.
        Assert.Equal({1, 1}, {Paragon.PodID, Paragon.Finalny})
        Assert.Equal("Jan Nowak", Paragon.Nazwa1)

        Dim Liczba As Integer = CDNBase.Zbiory("CDN.RejestryVat").Count
        ' Transferring the same rows again must report the earlier document as a duplicate and
        ' store neither a record nor a contractor.
        Assert.Contains("duplikacja z dokumentem(ami): FV/7/03/24", Przenies(Wiersze, False))
        Assert.Equal(Liczba, CDNBase.Zbiory("CDN.RejestryVat").Count)
        Assert.Single(Kontrahenci("9074833787"))
    End Sub

    <Fact>
    Public Sub Plik_XLS_wczytany_jak_CSV()
        Wczytaj_CSV("5260250274;Firma A;FV/1/03/24;05-Mar-24;;81,3;100;19-Mar-24" & vbLf & ";Jan Kowalski;PA/1/03/24;06-Mar-24;;10;12,3;06-Mar-24")
        Dim CSV As DataTable = _DataTable
        ' Rejestr.xls is expected to hold the same two rows as the CSV above, so both loads must
        ' yield the same columns and the same cell values.
        Okno.Wczytaj_PLIK(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Rejestr.xls"))
        Assert.Equal("XLS", Okno.pom_TYP_PLIKU)
        Assert.Equal({"#K1", "#K2", "#K3", "#K4", "#K5", "#K6", "#K7", "#K8"}, _DataTable.Columns.Cast(Of DataColumn).Select(Function(k) k.ColumnName))
        Assert.Equal(CSV.Rows.Cast(Of DataRow).SelectMany(Function(w) w.ItemArray), _DataTable.Rows.Cast(Of DataRow).SelectMany(Function(w) w.ItemArray))
        ' The second row's empty NIP cell is left unset by Wczytaj_PLIK, so it reads as DBNull
        ' rather than "".
        Assert.Equal(DBNull.Value, _DataTable.Rows(1)("#K1"))
    End Sub
End Class
