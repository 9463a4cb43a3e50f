' Stand-in for Optima's COM API (CDNBase, CDNHeal, CDNRVAT). Optima is a host program that can't be had
' here and is not rebuilt: this holds only the members that JK Import VAT XLS 6 calls. Its store lives in
' memory for the process, shared by all sessions, and starts as a new Optima company does, with the
' contractor !NIEOKREŚLONY! and the payment form przelew. Each VAT record saved is printed on standard output.

Namespace CDNBase
    Public Class Application
        Public HASPServerCommandLine As String = ""
        ' There is no HASP key to read here; a test may set this.
        Public Shared HASPErrorDesc As String = ""

        Public Function Login(Operator_ As String, Haslo As String, Firma As String, Optional KP As Boolean = False, Optional KH As Boolean = False, Optional KH_P As Boolean = False, Optional ST As Boolean = False, Optional FA As Boolean = False, Optional MAG As Boolean = False, Optional PK As Boolean = False, Optional PK_P As Boolean = False, Optional CRM As Boolean = False, Optional ANL As Boolean = False, Optional DET As Boolean = False, Optional BIU As Boolean = False, Optional SRW As Boolean = False, Optional OBD As Boolean = False, Optional KB As Boolean = False, Optional KB_P As Boolean = False, Optional HA_P As Boolean = False, Optional CRM_P As Boolean = False) As Login
            If Operator_ = "" OrElse Firma = "" Then Throw New Exception("Nie podano operatora lub firmy.")
            Return New Login
        End Function

        Public Sub UnlockApp()
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Login
        Public Function CreateSession() As Session
            Return New Session
        End Function
    End Class

    Public Class Session
        ' What AddNew made in this session, with the collection of the store that it goes to.
        Private ReadOnly Nowe As New Dictionary(Of Object, List(Of Object))

        Public Function CreateObject(Nazwa As String) As Kolekcja
            Return New Kolekcja(Nazwa, Nowe)
        End Function

        Public Sub Save()
            For Each n In Nowe
                n.Value.Add(n.Key)
                If TypeOf n.Key Is CDNRVAT.VAT Then Console.WriteLine(n.Key.ToString)
            Next
            Nowe.Clear()
        End Sub
    End Class

    Public Class Kolekcja
        Private ReadOnly Nazwa As String
        Private ReadOnly Nowe As Dictionary(Of Object, List(Of Object))

        Friend Sub New(_Nazwa As String, _Nowe As Dictionary(Of Object, List(Of Object)))
            Nazwa = _Nazwa
            Nowe = _Nowe
        End Sub

        Public Function AddNew() As Object
            Dim o As Object
            Select Case Nazwa
                Case "CDN.Kontrahenci" : o = New CDNHeal.KontrahentClass
                Case "CDN.RejestryVat" : o = New CDNRVAT.VAT
                Case Else : o = New FormaPlatnosci
            End Select
            Nowe.Add(o, Baza.Zbiory(Nazwa))
            Return o
        End Function

        ''' <summary>
        ''' A copy of the first stored item that fits a filter Column='value' ('' stands for a quote); throws
        ''' when none does.
        ''' </summary>
        Public Function Item(Filtr As String) As Object
            Dim p As Integer = Filtr.IndexOf("='")
            Dim Pole As String = Baza.Pola(Filtr.Substring(0, p).Trim)
            Dim Wartosc As String = Filtr.Substring(p + 2, Filtr.Length - p - 3).Replace("''", "'")
            For Each o In Baza.Zbiory(Nazwa)
                If CStr(CallByName(o, Pole, CallType.Get)) = Wartosc Then Return o.Kopia
            Next
            Throw New Exception("Nie znaleziono: " & Filtr)
        End Function
    End Class

    Public Class FormaPlatnosci
        Public Property Nazwa As String

        Public Function Kopia() As FormaPlatnosci
            Return CType(MemberwiseClone(), FormaPlatnosci)
        End Function
    End Class

    Public Module Baza
        Public ReadOnly Zbiory As New Dictionary(Of String, List(Of Object)) From {
            {"CDN.Kontrahenci", New List(Of Object) From {New CDNHeal.KontrahentClass With {.Akronim = "!NIEOKREŚLONY!", .Nazwa1 = "!NIEOKREŚLONY!", .Finalny = 1}}},
            {"CDN.RejestryVat", New List(Of Object)},
            {"CDN.FormyPlatnosci", New List(Of Object) From {New FormaPlatnosci With {.Nazwa = "przelew"}}}}
        Friend ReadOnly Pola As New Dictionary(Of String, String) From {{"Knt_Kod", "Akronim"}, {"Knt_Nip", "NipE"}, {"FPl_Nazwa", "Nazwa"}}
    End Module
End Namespace

Namespace CDNHeal
    Public Interface Kontrahent
        Property Akronim As String
        Property Nazwa1 As String
        Property Nazwa2 As String
        Property Nazwa3 As String
        Property Finalny As Integer
        Property KrajISO As String
        Property NipE As String
        Property Adres2 As String
        Property Adres As Adres
        Property NumerNIP As NumerNIP
    End Interface

    Public Class KontrahentClass
        Implements Kontrahent
        Public Property Akronim As String = "" Implements Kontrahent.Akronim
        Public Property Nazwa1 As String = "" Implements Kontrahent.Nazwa1
        Public Property Nazwa2 As String = "" Implements Kontrahent.Nazwa2
        Public Property Nazwa3 As String = "" Implements Kontrahent.Nazwa3
        Public Property Finalny As Integer Implements Kontrahent.Finalny
        Public Property KrajISO As String = "" Implements Kontrahent.KrajISO
        Public Property NipE As String = "" Implements Kontrahent.NipE
        Public Property Adres2 As String = "" Implements Kontrahent.Adres2
        Public Property Adres As New Adres Implements Kontrahent.Adres
        Public Property NumerNIP As New NumerNIP Implements Kontrahent.NumerNIP

        Public Function Kopia() As KontrahentClass
            Dim k As KontrahentClass = CType(MemberwiseClone(), KontrahentClass)
            k.Adres = Adres.Kopia
            k.NumerNIP = NumerNIP.Kopia
            Return k
        End Function
    End Class

    Public Class Adres
        Public Ulica, Dodatkowe, KodPocztowyZKreska, Miasto As String

        Public Function Kopia() As Adres
            Return CType(MemberwiseClone(), Adres)
        End Function
    End Class

    Public Class NumerNIP
        Public NIPKraj As String = ""

        ''' <summary>
        ''' 0 when the NIP is invalid. With an empty country or PL it must be ten digits that pass the Polish
        ''' checksum; for another country any number that is not empty passes.
        ''' </summary>
        Public Function SprawdzNIP(Kraj As String, NIP As String) As Integer
            If Kraj <> "" AndAlso Kraj.ToUpper <> "PL" Then Return If(NIP = "", 0, 1)
            If Not Text.RegularExpressions.Regex.IsMatch(NIP, "^[0-9]{10}$") Then Return 0
            Dim Wagi() As Integer = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            Dim Suma As Integer = 0
            For i As Integer = 0 To 8
                Suma += Wagi(i) * Val(NIP(i))
            Next
            Return If(Suma Mod 11 = Val(NIP(9)), 1, 0)
        End Function

        Public Function Kopia() As NumerNIP
            Return CType(MemberwiseClone(), NumerNIP)
        End Function
    End Class
End Namespace

Namespace CDNRVAT
    Public Class VAT
        Public Dokument, Rejestr, NipE, Nazwa1, Nazwa2, Nazwa3 As String
        Public JPK_FA, Typ, PodID, Finalny As Integer
        Public DataZap, DataOpe, DataWys, Termin As Date
        Public Podmiot As CDNHeal.Kontrahent
        Public FormaPlatnosci As Object
        Public ReadOnly Elementy As New VATElementy

        ''' <summary>
        ''' The document numbers of the stored records of the same register with the same Dokument and NipE,
        ''' joined with ", "; "" when there are none.
        ''' </summary>
        Public Function SprawdzDuplikatVATEx(Tryb As Integer) As String
            Return String.Join(", ", From v As VAT In CDNBase.Baza.Zbiory("CDN.RejestryVat")
                                     Where v.Rejestr = Rejestr AndAlso v.Dokument = Dokument AndAlso v.NipE = NipE
                                     Select v.Dokument)
        End Function

        Public Overrides Function ToString() As String
            Dim Opis As String = Rejestr & " " & Dokument & " zapis " & DataZap.ToString("yyyy-MM-dd") & " operacja " & DataOpe.ToString("yyyy-MM-dd") &
                " wystawienie " & DataWys.ToString("yyyy-MM-dd") & " termin " & Termin.ToString("yyyy-MM-dd") & " " &
                If(NipE <> "", "NIP " & NipE, If(IsNothing(Podmiot), Nazwa1, Podmiot.Nazwa1))
            For Each e As VATElement In Elementy
                Opis &= " | " & e.Stawka & "% netto " & e.Netto.ToString("0.00") & " VAT " & e.VAT.ToString("0.00")
            Next
            Return Opis
        End Function
    End Class

    Public Class VATElementy
        Inherits List(Of VATElement)

        Public Function AddNew() As VATElement
            Dim e As New VATElement
            Add(e)
            Return e
        End Function
    End Class

    Public Class VATElement
        Public Stawka, Netto, VAT As Double
        Public Odliczenia, RodzajZakupu As Integer
    End Class
End Namespace
