' Logs in to the CDNBase application using the operator, password and database read from the
' registry, and keeps the resulting login in the module-level JK_OPT_Login. Uzyj_KNT_Nieokreslony
' and Dodaj_KNT open their sessions from that login, so JK_CDN_LogowanieAutomatyczne must succeed
' before they are called. Dodaj_KNT creates a contractor from a NIP when it can. Otherwise it
' falls back to the shared "!NIEOKREŚLONY!" contractor, filled in with the caller's name and
' address. Progress and errors go to Form_Status_Dodaj_Opis. Wylogowanie releases the login and
' the application object.
Imports JK_Bibliotekax_4

Public Module Module_OPT
    Public JK_OPT_Sesja
    Public JK_OPT_Login
    Public k1 As String
    Public k2 As String
    Public k3 As String
    Public k4 As String
    Public k5 As String
    Public k6 As String
    Public k7 As String
    Public k8 As String
    ''' <summary>
    ''' Created when the module loads, replaced by a new ApplicationClass on each login and set to
    ''' Nothing by Wylogowanie.
    ''' </summary>
    Public JK_OPT_Application As New CDNBase.Application
    Public JK_OPT_Nieokreslony = Nothing

    ''' <summary>
    ''' Returns True only when Login completes and HASPErrorDesc is blank. Any exception in the
    ''' outer Try leaves the result False. _ComboBox_Bazy_Wielofirmowosc may be Nothing.
    ''' </summary>
    Public Function JK_CDN_LogowanieAutomatyczne(_Moduly As String, _ComboBox_Bazy_Wielofirmowosc As ComboBox) As Boolean
        Dim y As Boolean = False
        Form_Status_Dodaj_Opis("Rozpoczynam logowanie do Optimy...", False)
        Try
            Dim Login As String = JK_Rejestry.Rejestr_Odczytaj("Nakladka_Operator", False)
            Dim Haslo As String = JK_Kr(JK_Rejestry.Rejestr_Odczytaj("Nakladka_Haslo", False), False, "")
            Dim Baza As String = ""
            ' With a licence version above 1 and a combo box, the database is the combo text
            ' before the first ";", so "FIRMA1;Opis" gives "FIRMA1". Otherwise it is the registry
            ' acronym with every "CDN_" removed, so "CDN_FIRMA1" gives "FIRMA1".
            If _Licencja_WersjaNr > 1 Then
                If Not IsNothing(_ComboBox_Bazy_Wielofirmowosc) Then
                    Dim tb() As String = _ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
                    Baza = tb(0)
                Else
                    Baza = Replace(JK_Rejestry.Rejestr_Odczytaj("Serwer_Baza_Akronim", False), "CDN_", "")
                End If
            Else
                Baza = Replace(JK_Rejestry.Rejestr_Odczytaj("Serwer_Baza_Akronim", False), "CDN_", "")
            End If
            JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            Environment.CurrentDirectory = JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            My.Computer.FileSystem.CurrentDirectory = JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            JK_OPT_Application = New CDNBase.ApplicationClass
            ' The HASP command line is applied only when the registry value exists and is not
            ' blank after trimming.
            If JK_Rejestry.Rejestr_Czy_jest("Serwer_HASP", False) = True Then
                Dim tmp_HASPServerCommandLine As String = JK_Rejestry.Rejestr_Odczytaj("Serwer_HASP", False).ToString.Trim
                If tmp_HASPServerCommandLine <> "" Then
                    JK_OPT_Application.HASPServerCommandLine = tmp_HASPServerCommandLine
                End If
            End If
            ' On the first run the key is seeded with _Moduly, or with "" when it is blank. Once
            ' the key exists it is never overwritten, so later values of _Moduly have no effect.
            If JK_Rejestry.Rejestr_Czy_jest("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", False) = False Then
                If _Moduly.Trim <> "" Then
                    JK_Rejestry.Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", _Moduly, False)
                Else
                    JK_Rejestry.Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", "", False)
                End If
            End If
            Try
                If JK_Rejestry.Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", False).ToString.Trim <> "" Then
                    ' The value is trimmed as a whole, uppercased and split on ";", and each token
                    ' must match a Case exactly. For example, "kb;ha+;KH" sets tmp_KB, tmp_HA_P
                    ' and tmp_KH. A token with inner spaces, such as " KH", or any unknown token
                    ' is ignored. "MAG" and "HA" set the same flag.
                    Dim tb() As String = JK_Rejestry.Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", False).ToString.Trim.ToUpper.Split(";")
                    Dim tmp_KP As Boolean = False
                    Dim tmp_KH As Boolean = False
                    Dim tmp_ST As Boolean = False
                    Dim tmp_FA As Boolean = False
                    Dim tmp_MAG As Boolean = False
                    Dim tmp_PK As Boolean = False
                    Dim tmp_PK_P As Boolean = False
                    Dim tmp_ANL As Boolean = False
                    Dim tmp_CRM As Boolean = False
                    Dim tmp_CRM_P As Boolean = False
                    Dim tmp_KH_P As Boolean = False
                    Dim tmp_DET As Boolean = False
                    Dim tmp_BIU As Boolean = False
                    Dim tmp_SRW As Boolean = False
                    Dim tmp_OBD As Boolean = False
                    Dim tmp_KB As Boolean = False
                    Dim tmp_KB_P As Boolean = False
                    Dim tmp_HA_P As Boolean = False
                    For Each a As String In tb
                        Select Case a
                            Case "KP" : tmp_KP = True
                            Case "KH" : tmp_KH = True
                            Case "ST" : tmp_ST = True
                            Case "FA" : tmp_FA = True
                            Case "MAG", "HA" : tmp_MAG = True
                            Case "PK" : tmp_PK = True
                            Case "PK+" : tmp_PK_P = True
                            Case "ANL" : tmp_ANL = True
                            Case "CRM" : tmp_CRM = True
                            Case "CRM+" : tmp_CRM_P = True
                            Case "KH+" : tmp_KH_P = True
                            Case "DET" : tmp_DET = True
                            Case "BIU" : tmp_BIU = True
                            Case "SRW" : tmp_SRW = True
                            Case "OBD" : tmp_OBD = True
                            Case "KB" : tmp_KB = True
                            Case "KB+" : tmp_KB_P = True
                            Case "HA+" : tmp_HA_P = True
                        End Select
                    Next
                    ' The flags are passed positionally in an order that differs from their
                    ' declarations: tmp_KH_P comes third, and tmp_CRM comes before tmp_ANL. Any
                    ' edit must keep the positions Login expects.
                    JK_OPT_Login = JK_OPT_Application.Login(Login, Haslo, Baza, tmp_KP, tmp_KH, tmp_KH_P, tmp_ST, tmp_FA, tmp_MAG, tmp_PK, tmp_PK_P, tmp_CRM, tmp_ANL, tmp_DET, tmp_BIU, tmp_SRW, tmp_OBD, tmp_KB, tmp_KB_P, tmp_HA_P, tmp_CRM_P)
                Else
                    ' A blank module list calls Login with all module arguments omitted.
                    JK_OPT_Login = JK_OPT_Application.Login(Login, Haslo, Baza, , , , , , , , , , , , , , , , , , )
                End If
            Catch ex As Exception
                If IsNothing(ex.InnerException) = False Then
                    Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False)
                Else
                    Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message, False)
                End If
                ' A failed module-specific login is retried once with no module arguments. If this
                ' retry throws, the outer Catch returns False.
                JK_OPT_Login = JK_OPT_Application.Login(Login, Haslo, Baza, , , , , , , , , , , , , , , , , , )
            End Try
            ' A nonblank HASPErrorDesc makes the function return False even though JK_OPT_Login
            ' keeps the value Login returned.
            If JK_OPT_Application.HASPErrorDesc.Trim <> "" Then
                Form_Status_Dodaj_Opis("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & JK_OPT_Application.HASPErrorDesc.Trim, False)
                Exit Function
            End If
            y = True
            Form_Status_Dodaj_Opis("Logowanie do Optimy poprawne.", False)
        Catch ex As Exception
            Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy! " & vbNewLine & ex.Message, False)
        End Try
        Return y
    End Function

    ''' <summary>
    ''' Any exception is swallowed. If UnlockApp throws, JK_OPT_Application is not cleared and no
    ''' status line is written.
    ''' </summary>
    Public Sub Wylogowanie()
        Try
            JK_OPT_Login = Nothing
            JK_OPT_Application.UnlockApp()
            JK_OPT_Application = Nothing
            Form_Status_Dodaj_Opis("Wylogowano z Optimy.", False)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Opens a new session from JK_OPT_Login and loads the contractor whose code is
    ''' "!NIEOKREŚLONY!". It overwrites the names and address on that object without calling Save,
    ''' then returns it.
    ''' </summary>
    Public Function Uzyj_KNT_Nieokreslony(pom_tab_TraNag_row1 As DataRow, _czy_Dodatkowe As Boolean, _Dodatkowe As String, _NIP As String, _Nazwa As String, _KodPocztowy As String, _Miasto As String, _Ulica As String)
        Dim Session = JK_OPT_Login.CreateSession
        Dim kontrahent As CDNHeal.Kontrahent = Session.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'") 'Użyj kontrahenta nieokreślonego
        ' The trimmed name is cut into three 50-character parts. A 120-character name gives Nazwa1
        ' = characters 1–50, Nazwa2 = 51–100 and Nazwa3 = 101–120. Anything past 150 is dropped,
        ' and Mid returns "" when the start is beyond the end.
        kontrahent.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
        kontrahent.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
        kontrahent.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)
        kontrahent.Finalny = 1
        If _czy_Dodatkowe = True Then
            ' The extra text is split into characters 1–40 for Ulica and 41–120 for Dodatkowe. On
            ' this branch the postal code and city stay as the loaded contractor already had them.
            kontrahent.Adres.Ulica = Mid(_Dodatkowe.Trim, 1, 40)
            kontrahent.Adres.Dodatkowe = Mid(_Dodatkowe.Trim, 41, 80)
        Else
            kontrahent.Adres.Ulica = _Ulica.Trim
            kontrahent.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
            kontrahent.Adres.Miasto = _Miasto.Trim
        End If
        Return kontrahent
    End Function

    ''' <summary>
    ''' Returns a contractor object. It is either a newly saved contractor keyed by its NIP or, when
    ''' the NIP is blank, invalid or saving fails, the "!NIEOKREŚLONY!" contractor from
    ''' Uzyj_KNT_Nieokreslony.
    ''' </summary>
    Public Function Dodaj_KNT(pom_tab_TraNag_row1 As DataRow, _czy_Nieokreslony As Boolean, _czy_Dodatkowe As Boolean, _Dodatkowe As String, _NIP As String, _Nazwa As String, _KodPocztowy As String, _Miasto As String, _Ulica As String)
        Dim kontrahent As CDNHeal.Kontrahent
        If _czy_Nieokreslony = True Then
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False)
            kontrahent = Uzyj_KNT_Nieokreslony(pom_tab_TraNag_row1, _czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
        Else
            ' Spaces and dashes are removed, so "PL 123-456-32-18" becomes "PL1234563218".
            Dim tmp_NIP As String = _NIP.Replace(" ", "").Replace("-", "").Trim
            If tmp_NIP <> "" Then
                Try
                    Dim Session = JK_OPT_Login.CreateSession
                    Dim Dictionary = Session.CreateObject("CDN.Kontrahenci")
                    kontrahent = Dictionary.addNew()
                    'proponowanie nr VAT
                    If JK_NIP_oddaj_Kraj(tmp_NIP).Trim.ToUpper = "PL" Then tmp_NIP = tmp_NIP.ToUpper.Replace("PL", "")
                    If kontrahent.NumerNIP.SprawdzNIP(JK_NIP_oddaj_Kraj(tmp_NIP).Trim, tmp_NIP) = 0 Then
                        Form_Status_Dodaj_Opis("#PBłędny NIP: " & tmp_NIP & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!", False)
                        tmp_NIP = ""
                        kontrahent = Uzyj_KNT_Nieokreslony(pom_tab_TraNag_row1, _czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                    Else
                        tmp_NIP = _NIP.Replace(" ", "").Replace("-", "").Trim
                        kontrahent.Akronim = tmp_NIP
                        kontrahent.KrajISO = JK_NIP_oddaj_Kraj(tmp_NIP)
                        kontrahent.NumerNIP.NIPKraj = JK_NIP_oddaj_Kraj(tmp_NIP)
                        ' With a nonblank KrajISO, NipE drops the first two characters:
                        ' "PL1234563218" gives "1234563218". Otherwise NipE is the whole NIP.
                        kontrahent.NipE = IIf(kontrahent.KrajISO.Trim <> "", Mid(tmp_NIP, 3), tmp_NIP)
                        kontrahent.Finalny = 0
                        kontrahent.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
                        kontrahent.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
                        kontrahent.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)
                        If _czy_Dodatkowe = True Then
                            kontrahent.Adres.Ulica = Mid(_Dodatkowe.Trim, 1, 40)
                            kontrahent.Adres.Dodatkowe = Mid(_Dodatkowe.Trim, 41, 80)
                        Else
                            kontrahent.Adres.Ulica = _Ulica.Trim
                            kontrahent.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
                            kontrahent.Adres.Miasto = _Miasto.Trim
                        End If
                        ' The new contractor is saved and then reloaded by its code. Single quotes
                        ' are doubled for the filter, so an Akronim of O'B becomes 'O''B'.
                        Session.Save()

                        Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & _Nazwa.Trim & " , NIP: " & tmp_NIP, False)
                        kontrahent = Session.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & kontrahent.Akronim.Replace("'", "''") & "'")
                    End If
                Catch ex As Exception
                    ' Any failure while creating or saving falls back to the "!NIEOKREŚLONY!"
                    ' contractor. The message shows tmp_NIP as it stood when the exception
                    ' occurred.
                    Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & _Nazwa.Trim & " , NIP: " & tmp_NIP & "|Użyję kontrahenta: !NIEOKREŚLONY!", False)
                    kontrahent = Uzyj_KNT_Nieokreslony(pom_tab_TraNag_row1, _czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                End Try
            Else
                ' Reached when nothing is left after removing spaces and dashes.
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & _Nazwa.Trim & "|Użyję kontrahenta: !NIEOKREŚLONY!", False)
                kontrahent = Uzyj_KNT_Nieokreslony(pom_tab_TraNag_row1, _czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
            End If
        End If
        Return kontrahent
    End Function

End Module
