''' <summary>Cash/bank: every KB_ method, SOAP (_XML) and JSON, first asks for licence level 3.</summary>
Public Class KasaBank_Testy
    ''' <summary>
    ''' Parameter names of every list method, in calling order, comma-separated as the pola argument
    ''' expects.
    ''' </summary>
    Private Const Lista As String = "_Kolumny,_Warunek,_Sortowanie,_Od,_Ile"

    ''' <summary>
    ''' Each row names one method and its parameters. The bare name and its _XML form are both
    ''' checked against the same answer.
    ''' </summary>
    <Theory>
    <InlineData("KB_Rejestr_pobierz_liste_pagination", Lista)>
    <InlineData("KB_Rejestr_dodaj", "_JSON")>
    <InlineData("KB_Rejestr_edytuj", "_BRa_BRaID,_JSON")>
    <InlineData("KB_Rejestr_usun", "_BRa_BRaID")>
    <InlineData("KB_Raport_pobierz_liste_pagination", Lista)>
    <InlineData("KB_Raport_dodaj", "_JSON")>
    <InlineData("KB_Raport_edytuj", "_BRp_BRpID,_JSON")>
    <InlineData("KB_Raport_usun", "_BRp_BRpID")>
    <InlineData("KB_Zapis_pobierz_liste_pagination", Lista)>
    <InlineData("KB_Zapis_dodaj", "_JSON")>
    <InlineData("KB_Zapis_edytuj", "_BZp_BZpID,_JSON")>
    <InlineData("KB_Zapis_usun", "_BZp_BZpID")>
    <InlineData("KB_Zapis_RozliczeniaKB_dodaj", "_BZp_BZpID,_BZd_DokumentTyp,_BZd_DokumentID,_Kwota")>
    <InlineData("KB_Forma_Platnosci_dodaj", "_JSON")>
    <InlineData("KB_Forma_Platnosci_edytuj", "_BRa_BRaID,_JSON")>
    <InlineData("KB_Forma_Platnosci_usun", "_BRa_BRaID")>
    <InlineData("KB_Banki_pobierz_liste_pagination", Lista)>
    Public Sub Kasa_Bank_wymaga_licencji_PLUS_3(metoda As String, pola As String)
        ' Every method is expected to refuse with this licence-level error before its parameters
        ' are looked at, since no row supplies values for them.
        Dim b = Zapisy_Testy.Blad("Posiadasz licencję DEMO, do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        Assert.Equal(b, Zapisy_Testy.Wolaj(metoda & "_XML", pola, Klucz()))
        Assert.Equal(b, Zapisy_Testy.Wolaj(metoda, pola, Klucz()))
    End Sub
End Class
