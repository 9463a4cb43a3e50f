' Stand-in for JK_Bibliotekax_4, the maker's library, which can't be had here. It holds only the members
' that JK Import VAT XLS 6 calls, written from their callers. The licence always answers unlicensed: the
' demo version, which transfers at most 10 documents in a run of the program.

Public Module JK_Biblioteka
    Public _Czy_Wersja_Demo As Boolean = True
    Public _Licencja_WersjaNr As Integer = 0
    Public Okno_Status As Form_Status
    Private Liczba_Dokumentow As Integer = 0

    ''' <summary>
    ''' Adds the text to the status window as a new entry, where '|' starts another line. A leading "#C"
    ''' (error) colours the entry red and "#P" (warning) blue; neither is shown.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(_Opis As String, _Opcja As Boolean)
        If IsNothing(Okno_Status) OrElse Okno_Status.IsDisposed Then Okno_Status = New Form_Status
        Dim Kolor As Color = Color.Black
        If _Opis.StartsWith("#C") Then Kolor = Color.Red
        If _Opis.StartsWith("#P") Then Kolor = Color.Blue
        If Kolor <> Color.Black Then _Opis = _Opis.Substring(2)
        With Okno_Status.RichTextBox_Opis
            .SelectionStart = .TextLength
            .SelectionColor = Kolor
            .AppendText(_Opis.Replace("|", vbNewLine) & vbNewLine)
        End With
        If Not Okno_Status.Visible Then Okno_Status.Show()
    End Sub

    ''' <summary>
    ''' The reversible encoding under which passwords are kept: True encodes, False decodes. An empty key
    ''' means the library's own key, and an empty text stays empty.
    ''' </summary>
    Public Function JK_Kr(_Tekst As String, _Koduj As Boolean, _Klucz As String) As String
        If _Tekst = "" Then Return ""
        If _Klucz = "" Then _Klucz = "JK_Bibliotekax_4"
        Dim Klucz() As Byte = Text.Encoding.UTF8.GetBytes(_Klucz)
        Dim Bajty() As Byte = If(_Koduj, Text.Encoding.UTF8.GetBytes(_Tekst), Convert.FromBase64String(_Tekst))
        For i As Integer = 0 To Bajty.Length - 1
            Bajty(i) = Bajty(i) Xor Klucz(i Mod Klucz.Length)
        Next
        Return If(_Koduj, Convert.ToBase64String(Bajty), Text.Encoding.UTF8.GetString(Bajty))
    End Function

    ''' <summary>The country prefix of a NIP: its first two characters when both are letters, else "".</summary>
    Public Function JK_NIP_oddaj_Kraj(_NIP As String) As String
        If _NIP.Length >= 2 AndAlso Char.IsLetter(_NIP(0)) AndAlso Char.IsLetter(_NIP(1)) Then Return _NIP.Substring(0, 2)
        Return ""
    End Function

    Public Function JK_Null(_Wartosc As Object, _Domyslna As Object) As Object
        If IsNothing(_Wartosc) OrElse IsDBNull(_Wartosc) Then Return _Domyslna
        Return _Wartosc
    End Function

    ''' <summary>
    ''' Called once for each document that a transfer starts. The demo version stops the program at the
    ''' 11th document of a run, so that at most 10 are saved.
    ''' </summary>
    Public Sub oo()
        Liczba_Dokumentow += 1
        If _Czy_Wersja_Demo AndAlso Liczba_Dokumentow > 10 Then
            MsgBox("Wersja DEMO przenosi max 10 dokumentów.", MsgBoxStyle.Exclamation)
            Environment.Exit(0)
        End If
    End Sub
End Module

''' <summary>Settings kept as strings under HKEY_CURRENT_USER\Software\JK\ and the program's product name.</summary>
Public Module JK_Rejestry
    Private ReadOnly Klucz As String = "HKEY_CURRENT_USER\Software\JK\" & Application.ProductName

    Public Function Rejestr_Odczytaj(_Nazwa As String, _Opcja As Boolean) As String
        Return CStr(Registry.GetValue(Klucz, _Nazwa, ""))
    End Function

    Public Sub Rejestr_Zapisz(_Nazwa As String, _Wartosc As String, _Opcja As Boolean)
        Registry.SetValue(Klucz, _Nazwa, _Wartosc)
    End Sub

    Public Function Rejestr_Czy_jest(_Nazwa As String, _Opcja As Boolean) As Boolean
        Return Not IsNothing(Registry.GetValue(Klucz, _Nazwa, Nothing))
    End Function

    Public Function Rejestr_Odczytaj_Sciezka_Optima() As String
        Return Rejestr_Odczytaj("Sciezka_Optima", False)
    End Function
End Module

Public Class Form_Status
    Inherits Form
    Public RichTextBox_Opis As New RichTextBox With {.ReadOnly = True, .Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Status"
        Size = New Size(600, 400)
        Controls.Add(RichTextBox_Opis)
    End Sub
End Class

Public Class JK_Progress
    Inherits Form
End Class
