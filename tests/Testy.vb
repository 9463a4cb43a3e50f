' The program as it is joined: settings in the registry, Form1's default instance, records read from
' the Optima stand-in's store. All tests share one store and one demo licence (at most 10 documents in
' a run), so each uses its own NIPs and document numbers.
Public Class Testy
    Private ReadOnly Okno As Form1 = JK_ImportVAT_XLS6.My.MyProject.Forms.Form1

    Public Sub New()
        Rejestr_Zapisz("Nakladka_Operator", "ADMIN", False)
        Rejestr_Zapisz("Nakladka_Haslo", JK_Kr("haslo", True, ""), False)
        Rejestr_Zapisz("Serwer_Baza_Akronim", "CDN_Firma", False)
        Rejestr_Zapisz("Sciezka_Optima", IO.Path.GetTempPath, False)
    End Sub

    Private Function Status() As String
        Return If(IsNothing(Okno_Status), "", Okno_Status.RichTextBox_Opis.Text)
    End Function

    ' Loads the rows under a header as a CSV file and presses Button_Zapisz; returns what the status window got.
    Private Function Przenies(_Wiersze As String, _Grupuj As Boolean) As String
        Dim Plik As String = IO.Path.GetTempFileName & ".csv"
        IO.File.WriteAllText(Plik, "NIP;Nazwa;Dokument;Data;Opis;Netto;Brutto;Termin" & vbLf & _Wiersze)
        Dim Poczatek As Integer = Status.Length
        Okno.Show()
        Okno.Wczytaj_PLIK(Plik)
        Okno.CheckBox_GrupujParagon.Checked = _Grupuj
        Okno.Button_Zapisz.PerformClick()
        Return Status.Substring(Poczatek)
    End Function

    Private Function Zapis(_Dokument As String) As CDNRVAT.VAT
        Return Assert.Single(CDNBase.Zbiory("CDN.RejestryVat").Cast(Of CDNRVAT.VAT).Where(Function(v) v.Dokument = _Dokument))
    End Function

    Private Function Kontrahenci(_NipE As String) As List(Of CDNHeal.Kontrahent)
        Return CDNBase.Zbiory("CDN.Kontrahenci").Cast(Of CDNHeal.Kontrahent).Where(Function(k) k.NipE = _NipE).ToList
    End Function

    <Fact>
    Public Sub Przeniesienie_faktur_do_rejestru_VAT()
        Przenies("7740001454;Firma A;FV/1/03/24;05-Mar-24;;81,30;100,00;19-Mar-24" & vbLf &
                 "7740001454;Firma A;FV/1/03/24;05-Mar-24;;100,00;108,00;19-Mar-24" & vbLf &
                 "1234563218;Firma B;FV/2/03/24;06-Mar-24;;10,00;12,30;20-Mar-24", False)

        Dim Faktura As CDNRVAT.VAT = Zapis("FV/1/03/24")
        Assert.Equal({"SPRZEDAŻ", "7740001454", "Firma A"}, {Faktura.Rejestr, Faktura.NipE, Faktura.Podmiot.Nazwa1})
        Assert.Equal({#3/5/2024#, #3/5/2024#, #3/5/2024#, #3/19/2024#}, {Faktura.DataZap, Faktura.DataOpe, Faktura.DataWys, Faktura.Termin})
        Assert.Equal({23.0, 81.3, 18.7, 8.0, 100.0, 8.0}, Faktura.Elementy.SelectMany(Function(e) {e.Stawka, Math.Round(e.Netto, 2), Math.Round(e.VAT, 2)}))
        Assert.Equal("7740001454", Assert.Single(Kontrahenci("7740001454")).Akronim)

        Faktura = Zapis("FV/2/03/24")
        Assert.Equal({"1234563218", "Firma B"}, {Faktura.NipE, Faktura.Podmiot.Nazwa1})
        Assert.Equal({#3/6/2024#, #3/20/2024#}, {Faktura.DataZap, Faktura.Termin})
        Assert.Equal({23.0, 10.0, 2.3}, Faktura.Elementy.SelectMany(Function(e) {e.Stawka, Math.Round(e.Netto, 2), Math.Round(e.VAT, 2)}))
    End Sub

    <Fact>
    Public Sub Paragony_w_jednym_zapisie_przy_grupowaniu()
        Przenies("3982597916;Firma D;FV/3/04/24;10-kwi-24;;100,00;123,00;24-kwi-24" & vbLf &
                 ";Jan Kowalski;PA/1/04/24;11-kwi-24;;10,00;12,30;11-kwi-24" & vbLf &
                 ";Jan Kowalski;PA/1/04/24;11-kwi-24;;20,00;24,60;11-kwi-24" & vbLf &
                 ";Anna Nowak;PA/2/04/24;12-kwi-24;;30,00;36,90;12-kwi-24", True)

        Assert.Equal("3982597916", Zapis("FV/3/04/24").NipE)
        Assert.DoesNotContain(CDNBase.Zbiory("CDN.RejestryVat").Cast(Of CDNRVAT.VAT), Function(v) v.Dokument.StartsWith("PA/"))
        Dim Paragony As CDNRVAT.VAT = Zapis("Paragony z 2024-04")
        Assert.Equal({"!NIEOKREŚLONY!", "Paragony z 2024-04"}, {Paragony.Podmiot.Akronim, Paragony.Podmiot.Nazwa1})
        Assert.Equal({#4/30/2024#, #4/30/2024#, #4/30/2024#}, {Paragony.DataZap, Paragony.DataOpe, Paragony.DataWys})
        Dim Element As CDNRVAT.VATElement = Assert.Single(Paragony.Elementy)
        Assert.Equal({23.0, 60.0, 13.8}, {Element.Stawka, Math.Round(Element.Netto, 2), Math.Round(Element.VAT, 2)})
    End Sub
End Class
