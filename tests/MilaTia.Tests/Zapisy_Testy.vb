Imports System.Text.RegularExpressions

''' <summary>
''' The write methods: in DEMO each ends at its licence gate ("Wersja demo nie zapisuje danych
''' do Optimy! ") after the checks that come before it; a contractor's bank account runs through SQL. Rows: contractor 500.
''' </summary>
Public Class Zapisy_Testy
    ''' <summary>
    ''' The exact refusal envelope, including the space before the closing quote of the message;
    ''' every licence-gate assertion compares against it whole.
    ''' </summary>
    Friend Const Demo As String = "{""success"":false,""results"":{""error"":""Wersja demo nie zapisuje danych do Optimy! ""},""totalcount"":0}"

    ''' <summary>
    ''' Builds the failure envelope around tekst, inserted as is, so expected messages must be
    ''' written exactly as the service returns them, trailing spaces included.
    ''' </summary>
    Friend Shared Function Blad(tekst As String) As String
        Return "{""success"":false,""results"":{""error"":""" & tekst & """},""totalcount"":0}"
    End Function

    ''' <summary>Calls a method with the fields listed ("_A,_B"): a JSON field gets {}, any other 1, unless given in inne (name, value, …).</summary>
    Friend Shared Function Wolaj(metoda As String, pola As String, klucz As String, ParamArray inne() As String) As String
        ' Maps field names to values; a later assignment to the same name replaces the earlier
        ' one, which is how inne and the key override the defaults.
        Dim f As New Dictionary(Of String, String)
        For Each p In pola.Split(","c)
            ' Any name containing JSON gets an empty object, e.g. _JSON_Nag becomes {} while
            ' _TrnID becomes 1.
            f(p) = If(p.Contains("JSON"), "{}", "1")
        Next
        ' inne must hold name, value pairs; e.g. Wolaj(m, "_A,_JSON", k, "_A", "x") sends _A=x,
        ' _JSON={} and _KEY=k.
        For i = 0 To inne.Length - 1 Step 2
            f(inne(i)) = inne(i + 1)
        Next
        ' Set last, so the klucz argument always wins over any _KEY given in pola or inne.
        f("_KEY") = klucz
        ' Flattens the dictionary into the name, value, name, value sequence that Wywolaj takes,
        ' and passes the response through Tekst.
        Return Tekst(Wywolaj(metoda, f.SelectMany(Function(x) {x.Key, x.Value}).ToArray))
    End Function

    ''' <summary>Every write method answers the DEMO refusal; those that check the session first (sesja) refuse a bad key before it.</summary>
    <Theory>
    <InlineData("JK_dodaj_kontrahenta", "_JSON", True)>
    <InlineData("JK_JSON_dodaj_kontrahenta", "_JSON", True)>
    <InlineData("JK_zmien_kontrahenta", "_JSON,_KntID", True)>
    <InlineData("JK_JSON_zmien_kontrahenta", "_JSON,_KntID", True)>
    <InlineData("JK_dodaj_osoby_kontrahenta", "_KntID,_JSON", True)>
    <InlineData("JK_JSON_dodaj_osoby_kontrahenta", "_KntID,_JSON", True)>
    <InlineData("JK_dodaj_atrybut_kontrahenta", "_Knt_KntID,_DAt_DeAId,_DAt_WartoscTxt", True)>
    <InlineData("JK_JSON_dodaj_atrybut_kontrahenta", "_Knt_KntID,_DAt_DeAId,_DAt_WartoscTxt", True)>
    <InlineData("JK_dodaj_towar", "_JSON", False)>
    <InlineData("JK_JSON_dodaj_towar", "_JSON", False)>
    <InlineData("JK_dodaj_Towar_dodaj_stawkiOSS", "_TwrID", False)>
    <InlineData("JK_JSON_dodaj_Towar_dodaj_stawkiOSS", "_TwrID", False)>
    <InlineData("JK_dodaj_atrybutTWR", "_Twr_TwrID,_DAt_DeAId,_DAt_WartoscTxt,_PrzenosicNaDostawy,_PrzenosicNaDokumenty,_Obowiazkowy", True)>
    <InlineData("JK_JSON_dodaj_atrybutTWR", "_Twr_TwrID,_DAt_DeAId,_DAt_WartoscTxt,_PrzenosicNaDostawy,_PrzenosicNaDokumenty,_Obowiazkowy", True)>
    <InlineData("JK_Towar_Ceny_Zmien", "_TwrID,_TwCNumer,_JSON", False)>
    <InlineData("JK_JSON_Towar_Ceny_Zmien", "_TwrID,_TwCNumer,_JSON", False)>
    <InlineData("JK_Towar_Receptura_dodaj", "_JSON_Nag,_JSON_Elem", False)>
    <InlineData("JK_Towar_Receptura_Zmien", "_PdRId,_JSON_Nag", False)>
    <InlineData("JK_Towar_Receptura_Usun", "_PdRId", False)>
    <InlineData("JK_Towar_Receptura_Pozycja_Zmien", "_PdSId,_JSON_Elem", False)>
    <InlineData("JK_Towar_Receptura_Pozycja_Usun", "_PdEId", False)>
    <InlineData("JK_dodaj_dokumentHA", "_JSON_Nag,_JSON_Elem", False)>
    <InlineData("JK_JSON_dodaj_dokumentHA", "_JSON_Nag,_JSON_Elem", False)>
    <InlineData("JK_zmien_dokumentHA", "_TrnID,_JSON_Nag", False)>
    <InlineData("JK_JSON_zmien_dokumentHA", "_TrnID,_JSON_Nag", False)>
    <InlineData("JK_dodaj_pozycje_dokumentHA", "_TrnID,_JSON_Elem", False)>
    <InlineData("JK_JSON_dodaj_pozycje_dokumentHA", "_TrnID,_JSON_Elem", False)>
    <InlineData("JK_zmien_pozycje_dokumentuHA", "_TrnID,_TreID,_JSON_Elem", False)>
    <InlineData("JK_JSON_zmien_pozycje_dokumentuHA", "_TrnID,_TreID,_JSON_Elem", False)>
    <InlineData("JK_usun_dokumentHA", "_ID_Dokumentu", True)>
    <InlineData("JK_JSON_usun_dokumentHA", "_ID_Dokumentu", True)>
    <InlineData("JK_usun_pozycjeHA", "_ID_Dokumentu,_ID_Pozycji", True)>
    <InlineData("JK_przeksztalc_dokumentHA", "_ID_Dokumentu,_NEW_TrN_TypDokumentu", True)>
    <InlineData("JK_JSON_przeksztalc_dokumentHA", "_ID_Dokumentu,_NEW_TrN_TypDokumentu", True)>
    <InlineData("JK_przeksztalc_dokumentyHA", "_ID_Dokumentu,_NEW_TrN_TypDokumentu", True)>
    <InlineData("JK_przeksztalc_dokumentyHA_DleteInsert", "_ID_Dokumentu,_NEW_TrN_TypDokumentu,_Kasuj_Pozycje,_JSON_Elem", True)>
    <InlineData("JK_przeksztalc_dokumentHA_FPF_do_Zaliczki", "_ID_Dokumentu_FPF,_Kwota_Zaliczki", True)>
    <InlineData("JK_przeksztalc_dokumentHA_FPF_do_Zaliczki_DleteInsert", "_TrN_TrNID_FPF,_Kwota_Zaliczki,_Kasuj_Pozycje,_JSON_Elem,_NumerNr,_Rejestr,_DDfID,_DDf_Symbol", True)>
    <InlineData("JK_dodaj_dokumentHA_Korekta_DokumentuHA", "_TrnID,_Typ_Korekty,_JSON_Nag,_JSON_Elem", False)>
    <InlineData("JK_JSON_dodaj_dokumentHA_Korekta_DokumentuHA", "_TrnID,_Typ_Korekty,_JSON_Nag,_JSON_Elem", False)>
    <InlineData("JK_dodaj_dokumentHA_KorektaGraniczna", "_TrnID,_JSON_Nag,_JSON_Elem", False)>
    <InlineData("JK_JSON_dodaj_dokumentHA_KorektaGraniczna", "_TrnID,_JSON_Nag,_JSON_Elem", False)>
    <InlineData("JK_pobierz_liste_dostaw_towaru", "_TwrID,_MagID", False)>
    <InlineData("JK_JSON_pobierz_liste_dostaw_towaru", "_TwrID,_MagID", False)>
    <InlineData("JK_ustaw_dostawy_pozycji_dokumentuHA", "_TrnID,_JSON_Dostawy", False)>
    <InlineData("JK_JSON_ustaw_dostawy_pozycji_dokumentuHA", "_TrnID,_JSON_Dostawy", False)>
    <InlineData("JK_dodaj_dostawy_pozycji_dokumentuHA", "_TrnID,_JSON_Dostawy", False)>
    <InlineData("JK_JSON_dodaj_dostawy_pozycji_dokumentuHA", "_TrnID,_JSON_Dostawy", False)>
    <InlineData("JK_dodaj_atrybut_dokumentu", "_TrN_TrNID,_DAt_DeAId,_DAt_WartoscTxt", True)>
    <InlineData("JK_dodaj_atrybut_pozycji_HA", "_TrN_TrNID,_Tre_TreID,_TrA_DeAId,_TrA_Wartosc", True)>
    <InlineData("JK_zmien_atrybut_dokumentu", "_TrN_TrNID,_DAt_DeAId,_DAt_WartoscTxt", True)>
    <InlineData("JK_usun_atrybut_dokumentu", "_TrN_TrNID,_DAt_DeAId", True)>
    <InlineData("JK_usun_atrybut_pozycji_dokumentu", "_TrN_TrNID,_TrE_TrEID,_DAt_DeAId", True)>
    <InlineData("JK_Generuj_Wydruk", "TrnID,Standardowy,Wydruk_ID,Plik_Wynikowy_Sciezka,Wydruk_Nazwa", False)>
    <InlineData("JK_JSON_Generuj_Wydruk", "TrnID,Standardowy,Wydruk_ID,Plik_Wynikowy_Sciezka,Wydruk_Nazwa", False)>
    Public Sub Zapis_konczy_sie_na_licencji_DEMO(metoda As String, pola As String, sesja As Boolean)
        ' With a valid key each method must reach its licence gate, so every earlier check must
        ' accept the default values Wolaj sends.
        Assert.Equal(Demo, Wolaj(metoda, pola, Klucz()))
        ' Rows marked False assert nothing about a bad key.
        If sesja Then Assert.Equal(Blad("Sesja wygasła."), Wolaj(metoda, pola, "zly500"))
    End Sub

    <Fact> Public Sub Rachunek_kontrahenta_przez_SQL_kolejny_numer()
        ' Makes sure contractor 500 exists and clears its payment schemes, so the two accounts
        ' added below are numbered 1 and 2.
        Sql("cdn_demo", "INSERT INTO CDN.Kontrahenci (Knt_KntID, Knt_Kod) VALUES (500, 'KNT500') ON CONFLICT DO NOTHING; DELETE FROM CDN.SchematPlatnosci WHERE Spl_PodmiotID = 500")
        ' Index 9 holds the _RachunekNr value, which is changed before the second call.
        Dim pola = {"_KntID", "500", "_Fpl_Nazwa", "przelew", "_BNa_Numer", "10201010", "_Opis", "T500", "_RachunekNr", "11 500", "_Waluta", "PLN", "_KEY", Klucz()}
        Dim wzor = "^\{""success"":true,""results"":\{""Spl_SplID"":(\d+)\},""totalcount"":0\}$"
        ' The anchored pattern captures the new Spl_SplID; this method's response goes through
        ' Tekst, while the JSON variant's response below does not.
        Dim id1 = Regex.Match(Tekst(Wywolaj("JK_dodaj_rachunek_KNT", pola)), wzor).Groups(1).Value
        pola(9) = "22 500"
        Dim id2 = Regex.Match(Wywolaj("JK_JSON_dodaj_rachunek_KNT", pola), wzor).Groups(1).Value
        ' Sorted by Spl_SplID, the expected rows put id1 first, so the second insert must get a
        ' larger ID; Spl_LiczbaPorz going from 1 to 2 shows that each account takes the next
        ' number for the contractor.
        Assert.Equal(id1 & "|1|11 500|PLN" & vbLf & id2 & "|2|22 500|PLN", Sql("cdn_demo", "SELECT Spl_SplID, Spl_LiczbaPorz, Spl_RachunekNr0, Spl_Waluta FROM CDN.SchematPlatnosci WHERE Spl_PodmiotID = 500 ORDER BY 1"))
    End Sub

    <Fact> Public Sub Ostrzezenie_procedury_bledem_zly_klucz_odrzucony()
        ' Removing 599 guarantees the procedure's missing-contractor message, which must come back
        ' as an ordinary error envelope.
        Sql("cdn_demo", "DELETE FROM CDN.Kontrahenci WHERE Knt_KntID = 599")
        ' Text fields are sent empty; the missing contractor is reported regardless.
        Dim pola = {"_KntID", "599", "_Fpl_Nazwa", "", "_BNa_Numer", "", "_Opis", "", "_RachunekNr", "1", "_Waluta", "PLN", "_KEY", Klucz()}
        Assert.Equal(Blad("Brak kontrahenta o identyfikatorze 599."), Tekst(Wywolaj("JK_dodaj_rachunek_KNT", pola)))
        ' Index 13 holds the _KEY value; with a bad key the session error comes back instead of
        ' the contractor message.
        pola(13) = "zly500"
        Assert.Equal(Blad("Sesja wygasła."), Wywolaj("JK_JSON_dodaj_rachunek_KNT", pola))
    End Sub

    <Fact> Public Sub JSON_identyfikatory_musza_byc_liczbami()
        Const p = "_Twr_TwrID,_DAt_DeAId,_DAt_WartoscTxt,_PrzenosicNaDostawy,_PrzenosicNaDokumenty,_Obowiazkowy"
        ' The error names the field, not the method; the other fields keep Wolaj's default of 1.
        Assert.Equal(Blad("_Twr_TwrID - Liczba: abc nie jest typu Integer"), Wolaj("JK_JSON_dodaj_atrybutTWR", p, Klucz(), "_Twr_TwrID", "abc"))
        ' Only the second ID is bad here, so the check is not limited to the first field.
        Assert.Equal(Blad("_DAt_DeAId - Liczba: x nie jest typu Integer"), Wolaj("JK_JSON_dodaj_atrybutTWR", p, Klucz(), "_DAt_DeAId", "x"))
    End Sub

    <Fact> Public Sub Pusty_naglowek_lub_pozycje_odrzucone_przed_licencja()
        ' A blank header is refused even with a bad key, so the emptiness check runs before the
        ' session check and treats whitespace as empty.
        Assert.Equal(Blad("Błąd! JSON_Nag nie może być pusty!"), Wolaj("JK_dodaj_dokumentHA", "_JSON_Nag,_JSON_Elem", "zly500", "_JSON_Nag", " "))
        ' With a valid key, an empty _JSON_Elem is still refused before the licence gate.
        Assert.Equal(Blad("Błąd! JSON_Elem nie może być pusty!"), Wolaj("JK_JSON_dodaj_dokumentHA", "_JSON_Nag,_JSON_Elem", Klucz(), "_JSON_Elem", ""))
    End Sub

    <Fact> Public Sub SOAP_bez_pol_opcjonalnych_konczy_sie_na_licencji_DEMO()
        ' Leaves out _NumerNr, _Rejestr, _DDfID and _DDf_Symbol, which the Theory row sends, yet
        ' the call still reaches the licence gate.
        Assert.Equal(Demo, WywolajSOAP("JK_przeksztalc_dokumentHA_FPF_do_Zaliczki_DleteInsert", "_TrN_TrNID_FPF", "1", "_Kwota_Zaliczki", "1", "_Kasuj_Pozycje", "Nie", "_JSON_Elem", "{}", "_KEY", Klucz()))
    End Sub

    <Fact> Public Sub Typ_korekty_spoza_0_1_2_odrzucony_przed_licencja()
        ' The message ends with a space, and the assertion needs that space.
        Dim b = Blad("Dopuszczalne parametry dla _Typ_Korekty to: 0 - zwrot całkowity; 1 - korekta ilości; 2 - korekta wartości ")
        ' Values above and below the range, 5 and -1, both get the same refusal before the licence
        ' gate.
        Assert.Equal(b, Wolaj("JK_dodaj_dokumentHA_Korekta_DokumentuHA", "_TrnID,_Typ_Korekty,_JSON_Nag,_JSON_Elem", Klucz(), "_Typ_Korekty", "5"))
        Assert.Equal(b, Wolaj("JK_JSON_dodaj_dokumentHA_Korekta_DokumentuHA", "_TrnID,_Typ_Korekty,_JSON_Nag,_JSON_Elem", Klucz(), "_Typ_Korekty", "-1"))
    End Sub

    ''' <summary>The WMS document comes as XML in a form field, as the WMS posts it.</summary>
    <Fact> Public Sub Import_WMS_konczy_sie_na_licencji_DEMO()
        ' A minimal document header with DocType GI and DocId 500 is enough to reach the licence
        ' gate.
        Dim xml = "<ass:WMS_DOC_CREATE><ass:Document><ass:Header><ass:DocType>GI</ass:DocType><ass:DocId>500</ass:DocId></ass:Header></ass:Document></ass:WMS_DOC_CREATE>"
        Assert.Equal(Demo, Tekst(Wywolaj("JK_dodaj_dokumentHA_Assecobs", "_Soap_1_1_Body", xml, "_KEY", Klucz())))
    End Sub
End Class
