' Moves the imported sales rows in _DataTable into the VAT sales register through the CDNBase COM
' objects. Zapisz_PLIK logs in, runs Dodaj_Vat and, when receipts are grouped, Dodaj_VatPA, then
' logs out. Dodaj_Vat builds one VAT record for each run of rows sharing a #K3 and adds one rate
' line per row. Dodaj_VatPA sums the rows without #K1 into a single monthly receipts record. Both
' use the global session JK_OPT_Sesja, which is replaced before each new record, and both report
' progress through Form_Status_Dodaj_Opis and the status label.
Imports CDNBase
Imports CDNRVAT
Imports CDNHeal


Module Module_OPT1

    Public Podmioty
    Public GenerujDokumenty_BLAD As Boolean = False
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Import table read by both generators: #K1 holds the NIP, #K2 the name, #K3 the document
    ''' number, #K4 the issue date, #K6 the net amount, #K7 the gross amount and #K8 the payment due
    ''' date.
    ''' </summary>
    Public _DataTable As New DataTable ' Tabela z importem

    Public _load As Boolean = True

    Public _Nip_Nieokreslony As String = ""

    Public tbl_Faktury As New ArrayList
    Public liczba_faktur As Integer = 0

    Public demo As Boolean = True

    Public Sub Zapisz_PLIK()
        ' Any open login is closed first, so the automatic login below starts from a new
        ' application object.
        Wylogowanie()
        JK_OPT_Application = New ApplicationClass ' CDNBase.ApplicationClass
        ' When the login fails, nothing is written and the save button stays enabled.
        If JK_CDN_LogowanieAutomatyczne("KB;KP", Form1.ComboBox_Bazy_Wielofirmowosc) = True Then

            Dim licznik As Integer = 0
            ' #######################################################################
            ' GENEROWANIE VAT
            Call Dodaj_Vat(licznik)
            ' Zapis na PARAGON
            If Form1.CheckBox_GrupujParagon.Checked = True Then Call Dodaj_VatPA(licznik)
            ' #######################################################################

            Wylogowanie()
            ' The button is disabled only after a successful login, so a failed run can be started
            ' again.
            Form1.Button_Zapisz.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' licznik is taken ByRef, so Dodaj_VatPA numbers its rows on from the count made here.
    ''' </summary>
    Public Sub Dodaj_Vat(ByRef licznik As Integer)
        ' An empty table skips all work, but the status label is still reset at the end.
        If _DataTable.Rows.Count > 0 Then
            ' The total counts the whole table, not just the selected rows, so the "x z y"
            ' progress figures are measured against all rows.
            Dim ILoscPozycji As Integer = _DataTable.Rows.Count
            Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis(IIf(JK_Bibliotekax_4._Czy_Wersja_Demo, "#C", "") & "Liczba pozycji dokumentów do przeniesienia: " & ILoscPozycji & IIf(JK_Bibliotekax_4._Czy_Wersja_Demo, " - wersja DEMO przenosi max 10 dokumentów.", ""), False)

            Dim Selected_rows As DataRow()
            If Form1.CheckBox_GrupujParagon.Checked = True Then
                ' With receipt grouping on, only rows that carry a NIP are booked here; the rest
                ' are left to Dodaj_VatPA.
                Selected_rows = _DataTable.Select("not [#K1] is null")
            Else
                Selected_rows = _DataTable.Select()
            End If

            Form1.TSL_Status.TextAlign = ContentAlignment.MiddleLeft
            Form1.TSL_Status.Font = New Font(Form1.TSL_Status.Font.SystemFontName, 8, FontStyle.Regular)

            ' Holds the #K3 of the record being built. Rows with equal #K3 must be adjacent in the
            ' table, since each row is compared only with the previous value.
            Dim ostatni_dokument As String = ""


            ' The record stays open across rows and is saved only when the next document starts or
            ' after the loop ends.
            Dim VAT As VAT
            For Each xRow As DataRow In Selected_rows
                licznik += 1

                ' A failing row is logged and the loop goes on with the next row.
                Try
                    ' KONTRAHENT
                    If ostatni_dokument <> CStr(xRow("#K3") & "").Trim Then

                        ' Skipped on the first row, when no record exists yet.
                        If ostatni_dokument <> "" Then
                            Dim dos As String = ""
                            Try
                                ' SPRAWDZANIE !
                                dos = VAT.SprawdzDuplikatVATEx(0)
                                ' An empty result means no duplicate was found. Otherwise the
                                ' record is not saved, and the returned text names the clashing
                                ' documents.
                                If dos = "" Then
                                    JK_OPT_Sesja.Save()
                                Else
                                    Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & dos, False)
                                End If
                            Catch ex As Exception
                                Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ex.Message, False)
                            End Try
                        End If

                        Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("(" & licznik & " z " & ILoscPozycji & " ) Generuję zapisy VAT dla kontrahenta: " & IIf(CStr(JK_Bibliotekax_4.JK_Null(xRow("#K1"), "")).Trim = "", "Paragon", JK_Bibliotekax_4.JK_Null(xRow("#K1"), "")), False)
                        Form1.TSL_Status.Text = "(" & licznik & " z " & ILoscPozycji & " ) Generuję zapisy VAT dla kontrahenta: " & vbNewLine & IIf(CStr(JK_Bibliotekax_4.JK_Null(xRow("#K1"), "")).Trim = "", "Paragon", JK_Bibliotekax_4.JK_Null(xRow("#K1"), ""))
                        ' Lets the form repaint the status text between records.
                        My.Application.DoEvents()

                        ostatni_dokument = CStr(JK_Bibliotekax_4.JK_Null(xRow("#K3"), "")).Trim

                        ' *********************************************************************
                        ' Nowy rejestr !!! i ustawienie kontekstu na nowy (pusty) rejestr
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession
                        ' *********************************************************************

                        Dim _Knt As Kontrahent
                        If CStr(JK_Bibliotekax_4.JK_Null(xRow("#K1"), "")).Trim <> "" Then
                            ' Spaces and dashes are removed, so 123-456-78-90 becomes 1234567890.
                            Dim NIP As String = CStr(JK_Bibliotekax_4.JK_Null(xRow("#K1"), "")).Replace(" ", "").Replace("-", "").Trim
                            Dim NIPK1 As String = CStr(JK_Bibliotekax_4.JK_NIP_oddaj_Kraj(NIP)).Trim
                            Dim NIP1 As String = NIP
                            ' When JK_NIP_oddaj_Kraj returns a non-empty value, the first two
                            ' characters are dropped for the lookup. Dodaj_KNT below still gets
                            ' the full string.
                            If NIPK1 <> "" Then
                                NIP1 = Mid(NIP, 3)
                            End If

                            Try
                                ' Apostrophes are doubled so the NIP stays a single quoted literal
                                ' inside the filter.
                                _Knt = CType(JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & IIf(CStr(JK_Bibliotekax_4.JK_Null(xRow("#K1"), "")).Trim = "", "Paragon", NIP1).ToString.Replace(" ", "").Replace("-", "").Trim.Replace("'", "''") & "'"), Kontrahent)
                            Catch ex As Exception
                                ' A throw from Item is taken as the cue to create a new contractor
                                ' from this row.
                                _Knt = Dodaj_KNT(xRow, False, (Not Form1.pom_TYP_PLIKU = "CSV"), "", NIP, CStr(xRow("#K2") & ""), "", "", "")
                            End Try
                        Else
                            ' Reachable only without grouping. The record then gets a one-off
                            ' buyer below instead of a contractor.
                            Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & CStr(xRow("#K2") & "").Trim & "|" & "Użyję kontrahenta: !NIEOKREŚLONY!", False)
                        End If

                        ' Created in the session opened above, so the next Save of that session
                        ' stores this record.
                        VAT = CType(JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew, VAT)

                        VAT.Dokument = CStr(xRow("#K3"))
                        VAT.JPK_FA = 1 ' Faktura krajowa
                        VAT.Typ = 2 ' Sprzedaży
                        VAT.Rejestr = "SPRZEDAŻ"

                        Dim dataS As String = xRow("#K4").ToString

                        ' A two-digit year is widened by inserting 20 after the seventh character,
                        ' so 12-JAN-24 becomes 12-JAN-2024.
                        dataS = Mid(dataS, 1, 7) & "20" & Mid(dataS, 8)

                        ' Formatting and parsing the date again drops any time part.
                        VAT.DataZap = CDate(Format(CDate(dataS), "yyyy-MM-dd"))
                        VAT.DataOpe = CDate(Format(CDate(dataS), "yyyy-MM-dd"))
                        VAT.DataWys = CDate(Format(CDate(dataS), "yyyy-MM-dd"))

                        If CStr(JK_Bibliotekax_4.JK_Null(xRow("#K1"), "")).Trim <> "" Then

                            VAT.Podmiot = _Knt
                            VAT.NipE = _Knt.NipE
                        Else
                            ' The buyer name is split into slices of 50 characters over Nazwa1 to
                            ' Nazwa3, so names longer than 150 characters are cut.
                            VAT.PodID = 1
                            Dim nazwa As String = (xRow("#K2") & "").ToString.Trim
                            VAT.Nazwa1 = Mid(nazwa.Trim, 1, 50)
                            VAT.Nazwa2 = Mid(nazwa.Trim, 51, 50)
                            VAT.Nazwa3 = Mid(nazwa.Trim, 101, 50)
                            VAT.Finalny = 1
                        End If

                        VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")

                        Dim dataT As String = xRow("#K8").ToString

                        ' Same two-digit year widening as for #K4.
                        dataT = Mid(dataT, 1, 7) & "20" & Mid(dataT, 8)

                        VAT.Termin = CDate(Format(CDate(dataT), "yyyy-MM-dd"))

                        JK_Bibliotekax_4.oo()
                    End If
                    '#######################################################################

                    If CDbl(CStr(xRow("#K6") & "").Replace(".", ",").Trim) <> 0 Then

                        ' Rows with a zero net amount add no line. Dots become commas so that CDbl
                        ' parses the amounts under a comma-decimal culture.
                        Dim Element As VATElement
                        Element = VAT.Elementy.AddNew

                        ' The rate is derived from net and gross. For net 100 and gross 123 it is
                        ' (123-100)*100/100 = 23, and midpoints round away from zero.
                        Element.Stawka = CInt(Math.Round((((CDbl(CStr(xRow("#K7") & "").Replace(".", ",").Trim) - CDbl(CStr(xRow("#K6") & "").Replace(".", ",").Trim)) * 100) / CDbl(CStr(xRow("#K6") & "").Replace(".", ",").Trim)), 0, MidpointRounding.AwayFromZero))
                        Element.Odliczenia = 1
                        Element.RodzajZakupu = 1
                        Element.Netto = CDbl(CStr(xRow("#K6") & "").Replace(".", ",").Trim)
                        ' The VAT amount is gross minus net, which is 23 in the example above.
                        Element.VAT = CDbl(CStr(xRow("#K7") & "").Replace(".", ",").Trim) - CDbl(CStr(xRow("#K6") & "").Replace(".", ",").Trim)

                    End If
                Catch ex As Exception
                    ' The inner message is added when present, since a wrapping exception can hide
                    ' the cause in its inner one.
                    If Not IsNothing(ex.InnerException) Then
                        Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False)
                    Else
                        Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message, False)
                    End If
                End Try

            Next
            ' Dodanie ostatniego
            Try
                ' SPRAWDZANIE !
                Dim dos As String
                ' Saves the last open record. If no row was selected, VAT is still Nothing and the
                ' catch reports the failure.
                dos = VAT.SprawdzDuplikatVATEx(0)
                If dos = "" Then
                    JK_OPT_Sesja.Save()
                Else
                    Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & dos, False)
                End If
            Catch ex As Exception
                Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & ex.Message, False)
            End Try

            If JK_Bibliotekax_4._Czy_Wersja_Demo Then JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False)

            My.Application.DoEvents()
        End If

        ' The label is cleared whether or not there were rows.
        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = ""
    End Sub
    ''' <summary>
    ''' Books all receipt rows as one record. The amounts are summed over the rows, while the month,
    ''' name and rate are taken from the first row.
    ''' </summary>
    Public Sub Dodaj_VatPA(ByRef licznik As Integer)

        If _DataTable.Rows.Count > 0 Then
            Dim ILoscPozycji As Integer = _DataTable.Rows.Count
            Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis(IIf(JK_Bibliotekax_4._Czy_Wersja_Demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & ILoscPozycji & IIf(JK_Bibliotekax_4._Czy_Wersja_Demo, " - wersja DEMO przenosi max 10 dokumentów.", ""), False)

            Dim pom_kwota_vat As Double
            Dim pom_kwota_net As Double

            Dim Selected_rows As DataRow()
            If Form1.CheckBox_GrupujParagon.Checked = True Then
                ' The complement of the filter in Dodaj_Vat: rows without a NIP.
                Selected_rows = _DataTable.Select("[#K1] is null")
            Else
                Selected_rows = _DataTable.Select()
            End If


            For Each xRow As DataRow In Selected_rows
                licznik += 1

                ' Progress shows the name from #K2 here, since these rows have no NIP.
                Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("(" & licznik & " z " & ILoscPozycji & " ) Generuję zapisy VAT dla kontrahenta: " & IIf(CStr(JK_Bibliotekax_4.JK_Null(xRow("#K2"), "")).Trim = "", "Paragon", JK_Bibliotekax_4.JK_Null(xRow("#K2"), "")), False)
                Form1.TSL_Status.Text = "(" & licznik & " z " & ILoscPozycji & " ) Generuję zapisy VAT dla kontrahenta: " & IIf(CStr(JK_Bibliotekax_4.JK_Null(xRow("#K2"), "")).Trim = "", "Paragon", JK_Bibliotekax_4.JK_Null(xRow("#K2"), ""))
                My.Application.DoEvents()

                ' Blank amounts count as zero and add nothing to the sums.
                pom_kwota_net += CDbl(IIf(CStr(xRow("#K6") & "").Replace(".", ",").Trim = "", 0, CStr(xRow("#K6") & "").Replace(".", ",").Trim))
                ' Adds gross minus net for each row. Rows of 100/123 and 50/61.50 give net 150 and
                ' VAT 34.50.
                pom_kwota_vat += CDbl(IIf(CStr(xRow("#K7") & "").Replace(".", ",").Trim = "", 0, CStr(xRow("#K7") & "").Replace(".", ",").Trim)) - CDbl(IIf(CStr(xRow("#K6") & "").Replace(".", ",").Trim = "", 0, CStr(xRow("#K6") & "").Replace(".", ",").Trim))

            Next


            '-----------------------------------------------------------------
            ' Stawki VAT
            Try
                ' With no receipt rows, Selected_rows(0) below throws and the catch logs it, so
                ' nothing is saved.
                JK_OPT_Sesja = JK_OPT_Login.CreateSession

                Dim VAT As VAT
                VAT = CType(JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew, VAT)

                ' KONTRAHENT
                Dim _Knt As Kontrahent
                ' Called with no row and an empty NIP. Only the first row's #K2 is passed as the
                ' name, and Nazwa1 is replaced just after.
                _Knt = CType(Dodaj_KNT(Nothing, False, (Not Form1.pom_TYP_PLIKU = "CSV"), "", "",
                    CStr(IIf(CStr(Selected_rows(0)("#K2") & "").Trim = "",
                             "",
                             CStr(Selected_rows(0)("#K2") & ""))),
                      "",
                      "",
                        ""), Kontrahent)
                ' The month is found by going to its first day, adding a month and stepping back
                ' one day. A #K4 of 15.03.2024 gives 2024-03-31, shown as 2024-03.
                _Knt.Nazwa1 = "Paragony z " & Format(CDate(Format(CDate(Selected_rows(0)("#K4")), "yyyy-MM-01")).AddMonths(1).AddDays(-1), "yyyy-MM")
                _Knt.Nazwa2 = ""
                _Knt.Nazwa3 = ""
                _Knt.Adres2 = ""

                VAT.Podmiot = _Knt

                VAT.NipE = _Knt.NipE

                VAT.Dokument = "Paragony z " & Format(CDate(Format(CDate(Selected_rows(0)("#K4")), "yyyy-MM-01")).AddMonths(1).AddDays(-1), "yyyy-MM")
                VAT.JPK_FA = 1 ' Faktura krajowa
                VAT.Typ = 2 ' Sprzedaży
                VAT.Rejestr = "SPRZEDAŻ"
                ' Booking, operation and issue dates all fall on the last day of the month of the
                ' first row's #K4.
                VAT.DataZap = CDate(Format(CDate(Mid(Selected_rows(0)("#K4").ToString, 1, 10)), "yyyy-MM-01")).AddMonths(1).AddDays(-1)
                VAT.DataOpe = CDate(Format(CDate(Mid(Selected_rows(0)("#K4").ToString, 1, 10)), "yyyy-MM-01")).AddMonths(1).AddDays(-1)
                VAT.DataWys = CDate(Format(CDate(Mid(Selected_rows(0)("#K4").ToString, 1, 10)), "yyyy-MM-01")).AddMonths(1).AddDays(-1)

                VAT.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")


                Dim Element As VATElement
                Element = VAT.Elementy.AddNew
                ' The rate is worked out from the first row's net and gross, as in Dodaj_Vat.
                Element.Stawka = CInt(Math.Round((((CDbl(CStr(Selected_rows(0)("#K7") & "").Replace(".", ",").Trim) - CDbl(CStr(Selected_rows(0)("#K6") & "").Replace(".", ",").Trim)) * 100) / CDbl(CStr(Selected_rows(0)("#K6") & "").Replace(".", ",").Trim)), 0, MidpointRounding.AwayFromZero))
                Element.Odliczenia = 1
                ' The purchase kind is 4 here, against 1 for the per-invoice lines in Dodaj_Vat.
                Element.RodzajZakupu = 4
                ' The element carries the sums, but its rate comes from the first row, so rows
                ' with other rates are booked at that one rate.
                Element.Netto = pom_kwota_net
                Element.VAT = pom_kwota_vat

                ' Saved without the duplicate check that Dodaj_Vat runs first.
                JK_OPT_Sesja.Save()
            Catch ex As Exception
                If Not IsNothing(ex.InnerException) Then
                    Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False)
                Else
                    Call JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message, False)
                End If
            End Try
            '-----------------------------------------------------------------

            If JK_Bibliotekax_4._Czy_Wersja_Demo Then JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False)

            My.Application.DoEvents()

        End If

        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = ""

    End Sub

End Module
