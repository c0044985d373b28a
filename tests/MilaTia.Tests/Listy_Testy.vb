''' <summary>
''' Lists, stock, photos, XML feed, and the SQL Server stand-in under them. Rows 200–499, codes "L…".
''' In DEMO a list answers the first row of its table (all columns) with totalcount = the count of the caller's filter.
''' </summary>
Public MustInherit Class Listy_Baza
    ''' <summary>
    ''' Shared flag: once the rows are inserted by any class derived from Listy_Baza, later calls of
    ''' Wstaw in the same run return at once.
    ''' </summary>
    Private Shared _wstawione As Boolean

    ''' <summary>The rows of these tests, put in once per run.</summary>
    Protected Shared Sub Wstaw()
        ' The flag is set only after both batches succeed, so a failed insert leaves it False and
        ' the next test inserts again.
        If _wstawione Then Return
        ' Each table first deletes IDs 200 to 499 and then inserts, so the batch can rerun over
        ' rows left by an earlier run. Values with an apostrophe and a backslash (K'L\203, L'cło\)
        ' are read back later to check JSON escaping. The three TwrIlosci rows for goods 201 in
        ' warehouse 201 let the stock test pick the latest one not after its date.
        Sql("cdn_demo", "DELETE FROM CDN.Magazyny WHERE Mag_MagID BETWEEN 200 AND 499; INSERT INTO CDN.Magazyny VALUES (201, 'LMAG1'), (202, 'LMAG2');
DELETE FROM CDN.Towary WHERE Twr_TwrID BETWEEN 200 AND 499; INSERT INTO CDN.Towary (Twr_TwrID, Twr_Kod, Twr_Nazwa) VALUES (201, 'LTWR1', 'Towar 1'), (202, 'LTWR2', 'Towar 2'), (203, 'K''L\203', 'Towar 3');
DELETE FROM CDN.TwrIlosci WHERE TwI_TwrID BETWEEN 200 AND 499; INSERT INTO CDN.TwrIlosci (TwI_TwrID, TwI_MagID, TwI_Data, TwI_Ilosc, TwI_Rezerwacje) VALUES
  (201, 201, '2024-01-01', 10, 1), (201, 201, '2024-02-01', 20, 5), (201, 201, '2024-03-01', 30, 0), (201, 202, '2024-01-15', 7, 2), (203, 201, '2024-01-01', 1, 0);
DELETE FROM CDN.TwrESklep WHERE TeS_TeSID BETWEEN 200 AND 499; INSERT INTO CDN.TwrESklep VALUES (201, 201);
DELETE FROM CDN.TwrJezykObcy WHERE TwJ_TwJID BETWEEN 200 AND 499; INSERT INTO CDN.TwrJezykObcy VALUES (201, 201, 'Goods one');
DELETE FROM CDN.Zamienniki WHERE ZAM_ZAMID BETWEEN 200 AND 499; INSERT INTO CDN.Zamienniki VALUES (201, 201, 1);
DELETE FROM CDN.TwrGrupy WHERE TwG_TwGID BETWEEN 200 AND 499; INSERT INTO CDN.TwrGrupy VALUES (201, -16, 201, -16, 0, 'LGRP', 'Grupa L'), (202, 16, 201, -16, 201, 'LTWR1', 'Towar 1'), (203, 16, 202, -16, 201, 'LTWR2', 'Towar 2');
DELETE FROM CDN.TwrGrupyJezykObcy WHERE TGJ_TGJID BETWEEN 200 AND 499; INSERT INTO CDN.TwrGrupyJezykObcy VALUES (201, 201, 'Group L');
DELETE FROM CDN.DefAtrybuty WHERE DeA_DeAID BETWEEN 200 AND 499; INSERT INTO CDN.DefAtrybuty VALUES (201, 'LKOLOR');
DELETE FROM CDN.DefAtrElem WHERE DAE_DAEID BETWEEN 200 AND 499; INSERT INTO CDN.DefAtrElem VALUES (201, 201, 1, 'czerwony'), (202, 201, 2, 'zielony');
DELETE FROM CDN.TwrAtrybuty WHERE TwA_TwAID BETWEEN 200 AND 499; INSERT INTO CDN.TwrAtrybuty VALUES (201, 201, 201, 'czerwony');
DELETE FROM CDN.DefCeny WHERE DfC_DfCID BETWEEN 200 AND 499; INSERT INTO CDN.DefCeny VALUES (201, 'LDETAL');
DELETE FROM CDN.TwrCeny WHERE TwC_TwCID BETWEEN 200 AND 499; INSERT INTO CDN.TwrCeny VALUES (201, 201, 2, 10), (202, 201, 5, 12.3);
DELETE FROM CDN.Marki WHERE Mrk_MrkID BETWEEN 200 AND 499; INSERT INTO CDN.Marki VALUES (201, 'LMARKA', 201);
DELETE FROM CDN.Producenci WHERE Prd_PrdID BETWEEN 200 AND 499; INSERT INTO CDN.Producenci VALUES (201, 'LPROD', 201), (202, 'LPROD2', NULL);
DELETE FROM CDN.Kategorie WHERE Kat_KatID BETWEEN 200 AND 499; INSERT INTO CDN.Kategorie VALUES (201);
DELETE FROM CDN.FormyPlatnosci WHERE FPl_FPlID BETWEEN 200 AND 499; INSERT INTO CDN.FormyPlatnosci VALUES (201, 'Lgotówka');
DELETE FROM CDN.Kontrahenci WHERE Knt_KntID BETWEEN 200 AND 499; INSERT INTO CDN.Kontrahenci (Knt_KntID, Knt_Kod, Knt_Export, Knt_Ulica, Knt_NrDomu, Knt_NrLokalu,
  Knt_KodPocztowy, Knt_Miasto, Knt_Rodzaj_Odbiorca, Knt_Rodzaj_Dostawca, Knt_Finalny) VALUES (201, 'LKNT1', 0, 'Leśna', '5', '2', '00-950', 'Lublin', 1, 1, 0),
  (202, 'LKNT2', 1, 'Polna', '1', '', '11-111', 'Łódź', 1, 0, 1), (203, 'LKNT3', 0, 'Długa', '3', NULL, '22-222', 'Gdańsk', 0, 1, 0);
DELETE FROM CDN.KntAtrybuty WHERE KnA_KnAID BETWEEN 200 AND 499; INSERT INTO CDN.KntAtrybuty VALUES (201, 201, 1, 201, 'tak');
DELETE FROM CDN.TraNag WHERE TrN_TrNID BETWEEN 200 AND 499; INSERT INTO CDN.TraNag VALUES (201, 0, 'FA/L/1'), (202, 0, 'FA/L/2'), (203, 0, 'FA/L/3');
DELETE FROM CDN.TraElem WHERE TrE_TrEID BETWEEN 200 AND 499; INSERT INTO CDN.TraElem VALUES (201, 201, 201, 'LTWR1');
DELETE FROM CDN.DokAtrybuty WHERE DAt_DAtID BETWEEN 200 AND 499; INSERT INTO CDN.DokAtrybuty VALUES (201, 201, 201, 'LATR', 'x');
DELETE FROM CDN.KwotyCelne WHERE KCe_KCeID BETWEEN 200 AND 499; INSERT INTO CDN.KwotyCelne VALUES (201, 'L''cło\');
DELETE FROM CDN.ProdReceptury WHERE PdR_PdRID BETWEEN 200 AND 499; INSERT INTO CDN.ProdReceptury VALUES (201, 201);
-- settlements: document 201 settled in full, 202 in part, 203 not at all
DELETE FROM CDN.BnkZdarzenia WHERE BZd_BZdID BETWEEN 200 AND 499; INSERT INTO CDN.BnkZdarzenia VALUES (201, 1, 201, 100, 100, 'PLN'), (202, 1, 202, 50, 20, 'PLN');
DELETE FROM CDN.BnkZapisy WHERE BZp_BZpID BETWEEN 200 AND 499; INSERT INTO CDN.BnkZapisy (BZp_BZpID, BZp_Kierunek, BZp_Kwota, BZp_KwotaRoz, BZp_NumerPelny, BZp_NumerObcy, BZp_Waluta)
  VALUES (201, 1, 100, 100, 'KP/L/1', '', 'PLN'), (202, 1, 20, 20, 'KP/L/2', '', 'PLN');
DELETE FROM CDN.BnkRozKwoty WHERE BRK_BRKID BETWEEN 200 AND 499; INSERT INTO CDN.BnkRozKwoty VALUES (201, 201, 201), (202, 202, 202);
-- a picture of goods 201, the logo of brand 201 and producer 201
DELETE FROM CDN.DaneBinarne WHERE DAB_DABID BETWEEN 200 AND 499; INSERT INTO CDN.DaneBinarne VALUES (201, '2024-01-01', '\x010203');
DELETE FROM CDN.DaneBinarneLinki WHERE DBL_DBLID BETWEEN 200 AND 499; INSERT INTO CDN.DaneBinarneLinki VALUES (201, 201, 201, 4);")
        ' These rows go to the configuration database. The JK_Session row with key Lwygasly has
        ' old date and time values, and the tests that pass this key expect "Sesja wygasła."
        Sql("cdn_knf_www", "DELETE FROM CDN.Wydruki WHERE Wdr_ID BETWEEN 200 AND 499; INSERT INTO CDN.Wydruki VALUES (201, 0, 'LFaktura', 1), (202, 0, 'LParagon', 2);
DELETE FROM CDN.WdrZestawy WHERE WdZ_ID BETWEEN 200 AND 499; INSERT INTO CDN.WdrZestawy VALUES (201, 0, 'LZestaw');
DELETE FROM CDN.WdrPodlaczeniaWydrukow WHERE WdPW_WdrID BETWEEN 200 AND 499; INSERT INTO CDN.WdrPodlaczeniaWydrukow VALUES (201, 0, 201), (202, 0, 201);
DELETE FROM CDN.WdrPodlaczeniaZestawow WHERE WdPZ_WdZID BETWEEN 200 AND 499; INSERT INTO CDN.WdrPodlaczeniaZestawow VALUES (201, 1, 1, 1);
DELETE FROM JK_Session WHERE JK_Session_KEY = 'Lwygasly'; INSERT INTO JK_Session (JK_Session_User, JK_Session_Baza, JK_Session_Pass, JK_Session_KEY, JK_Session_Date,
  JK_Session_Time, JK_Session_Arch) VALUES ('ADMIN', 'DEMO', '', 'Lwygasly', '2020-01-01 00:00:00', '2020-01-01 00:30:00', 0);")
        _wstawione = True
    End Sub

    ''' <summary>
    ''' The text is placed between the quotes as given, with no JSON escaping, so it matches an
    ''' answer only when the message has no quote or backslash.
    ''' </summary>
    Protected Shared Function Blad(tekst As String) As String
        Return "{""success"":false,""results"":{""error"":""" & tekst & """},""totalcount"":0}"
    End Function

    ''' <summary>A DEMO list answer: the table's first row (its first column as the database gives it), totalcount = ile.</summary>
    Protected Shared Sub Pierwszy(odp As String, tabela As String, id As String, ile As Integer, Optional baza As String = "cdn_demo")
        ' The expected first id is read with LIMIT 1 and no ORDER BY, over the whole table and
        ' without the caller's filter, matching a DEMO answer of the table's first row. It is
        ' compared as a quoted string. Only the start and end are checked, so columns after the
        ' first are not.
        Assert.StartsWith("{""success"":true,""results"":[{""" & id & """:""" & Sql(baza, "SELECT " & id & " FROM " & tabela & " LIMIT 1") & """", odp)
        Assert.EndsWith("}],""totalcount"":" & ile & "}", odp)
    End Sub

    ''' <summary>List methods called with a filter (a _pagination one with _Od/_Ile, and refusing _Od="a"), each answer checked.</summary>
    Protected Shared Sub Lista(tabela As String, id As String, warunek As String, ile As Integer, ParamArray metody() As String)
        ' Rows are inserted first, so the counts hold whichever test runs first.
        Wstaw()
        For Each m In metody
            ' Name and value pairs, flattened in one array.
            Dim pola = {"_Kolumny", "", "_Warunek", warunek, "_Sortowanie", "", "_KEY", Klucz()}
            If m.EndsWith("_pagination") Then
                ' A non-numeric _Od must be refused. The message names both paging values, here
                ' _Ile:=5 as well.
                Assert.Equal(Blad("IsNumeric(_Od:=a)=false or IsNumeric(_Ile:=5)=false"), Tekst(Wywolaj(m, pola.Concat({"_Od", "a", "_Ile", "5"}).ToArray)))
                ' With valid paging, totalcount must still equal ile, so paging does not change
                ' the count.
                pola = pola.Concat({"_Od", "1", "_Ile", "5"}).ToArray
            End If
            Pierwszy(Tekst(Wywolaj(m, pola)), tabela, id, ile)
        Next
    End Sub
End Class

''' <summary>The lists through Pobierz_Liste.</summary>
Public Class Listy_Testy
    Inherits Listy_Baza

    <Fact> Public Sub Towary_eSklep_jezyki_zamienniki()
        ' Of the three goods inserted, only LTWR1 and LTWR2 start with L. K'L\203 starts with K,
        ' hence 2.
        Lista("CDN.Towary", "Twr_TwrID", "Twr_Kod LIKE 'L%'", 2, "JK_pobierz_liste_towarow", "JK_JSON_pobierz_liste_towarow", "JK_pobierz_liste_towarow_pagination", "JK_JSON_pobierz_liste_towarow_pagination")
        Lista("CDN.TwrESklep", "TeS_TeSID", "TeS_TwrID = 201", 1, "JK_pobierz_liste_towarow_eSklep", "JK_JSON_pobierz_liste_towarow_eSklep")
        Lista("CDN.TwrJezykObcy", "TwJ_TwJID", "TwJ_Nazwa = 'Goods one'", 1, "JK_pobierz_jezyki_towarow", "JK_JSON_pobierz_jezyki_towarow")
        Lista("CDN.Zamienniki", "ZAM_ZAMID", "ZAM_TwrID = 201", 1, "JK_pobierz_liste_zamiennikow_towarow", "JK_JSON_pobierz_liste_zamiennikow__towarow",
              "JK_pobierz_liste_zamiennikow_towarow_pagination", "JK_JSON_pobierz_liste_zamiennikow_towarow_pagination")
    End Sub

    <Fact> Public Sub Grupy_towarow_powiazania_grup_jezyki()
        Lista("CDN.TwrGrupy", "TwG_TwGID", "TwG_GrONumer = 201", 2, "JK_pobierz_liste_grup_towaru", "JK_JSON_pobierz_liste_grup_towaru",
              "JK_pobierz_liste_grup_towaru_pagination", "JK_JSON_pobierz_liste_grup_towaru_pagination")
        ' All three TwrGrupy rows have codes starting with L, yet 1 is expected here while the
        ' view below counts 3.
        Lista("CDN.TwrGrupy", "TwG_TwGID", "TwG_Kod LIKE 'L%'", 1, "JK_pobierz_liste_grup_towarow", "JK_JSON_pobierz_liste_grup_towarow")
        Lista("CDN.TwrGrupyJezykObcy", "TGJ_TGJID", "TGJ_TwGID = 201", 1, "JK_pobierz_liste_grup_towarow_jezyki", "JK_JSON_pobierz_liste_grup_towarow_jezyki")
        Lista("CDN.TwrGrupyView", "TwG_TwGID", "TwG_Kod LIKE 'L%'", 3, "JK_pobierz_liste_grup_towarow2", "JK_JSON_pobierz_liste_grup_towarow2")
    End Sub

    <Fact> Public Sub Atrybuty_definicje_wartosci()
        Lista("CDN.DefAtrybuty", "DeA_DeAID", "DeA_Kod = 'LKOLOR'", 1, "JK_pobierz_liste_definicji_atrybutow", "JK_JSON_pobierz_liste_definicji_atrybutow")
        Lista("CDN.TwrAtrybuty", "TwA_TwAID", "TwA_TwrID = 201", 1, "JK_pobierz_liste_atrybutow_towarow", "JK_JSON_pobierz_liste_atrybutow_towarow")
        For Each m In {"JK_pobierz_liste_wartosci_atrybutu", "JK_JSON_pobierz_liste_wartosci_atrybutu"}
            ' This method takes the attribute id in place of a filter. Attribute 201 has two
            ' elements (DefAtrElem 201 and 202), hence 2.
            Pierwszy(Tekst(Wywolaj(m, "_ID_Atrybutu", "201", "_KEY", Klucz())), "CDN.DefAtrElem", "DAE_DAEID", 2)
            Assert.Equal(Blad("IsNumeric(_ID_Atrybutu:=x)=false"), Tekst(Wywolaj(m, "_ID_Atrybutu", "x", "_KEY", Klucz())))
        Next
    End Sub

    <Fact> Public Sub Magazyny()
        ' Of LMAG1 and LMAG2, only the second matches.
        Lista("CDN.Magazyny", "Mag_MagID", "Mag_Symbol = 'LMAG2'", 1, "JK_pobierz_liste_magazynow", "JK_JSON_pobierz_liste_magazynow")
    End Sub

    <Fact> Public Sub Rodzaje_cen_ceny_towarow()
        Lista("CDN.DefCeny", "DfC_DfCID", "DfC_Nazwa = 'LDETAL'", 1, "JK_pobierz_liste_cen", "JK_JSON_pobierz_liste_cen")
        ' Both price rows, 201 and 202, belong to goods 201.
        Lista("CDN.TwrCeny", "TwC_TwCID", "TwC_TwrID = 201", 2, "JK_pobierz_liste_cen_towarow", "JK_JSON_pobierz_liste_cen_towarow")
    End Sub

    <Fact> Public Sub Marki_producenci()
        Lista("CDN.Marki", "Mrk_MrkID", "Mrk_Nazwa = 'LMARKA'", 1, "JK_pobierz_liste_marek", "JK_JSON_pobierz_liste_marek", "JK_pobierz_liste_marek_pagination", "JK_JSON_pobierz_liste_marek_pagination")
        ' LIKE 'LPROD%' matches LPROD and LPROD2, hence 2, even though LPROD2 has NULL in its last
        ' column.
        Lista("CDN.Producenci", "Prd_PrdID", "Prd_Kod LIKE 'LPROD%'", 2, "JK_pobierz_liste_producentow", "JK_JSON_pobierz_liste_producentow",
              "JK_pobierz_liste_producentow_pagination", "JK_JSON_pobierz_liste_producentow_pagination")
    End Sub

    <Fact> Public Sub Kategorie()
        Lista("CDN.Kategorie", "Kat_KatID", "Kat_KatID = 201", 1, "JK_pobierz_liste_kategorii_pagination", "JK_JSON_pobierz_liste_kategorii_pagination")
    End Sub

    <Fact> Public Sub Formy_platnosci()
        Lista("CDN.FormyPlatnosci", "FPl_FPlID", "FPl_Nazwa = 'Lgotówka'", 1, "JK_pobierz_liste_form_platnosci_pagination", "JK_JSON_pobierz_liste_form_platnosci_pagination")
        ' a SOAP caller may leave out the optional _Kolumny and _Warunek
        Assert.StartsWith("{""success"":true,""results"":[{", WywolajSOAP("JK_pobierz_liste_form_platnosci_pagination", "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", Klucz()))
    End Sub

    <Fact> Public Sub Kontrahenci_atrybuty_kontrahentow()
        ' LKNT1 to LKNT3 are the three inserted contractors.
        Lista("CDN.Kontrahenci", "Knt_KntID", "Knt_Kod LIKE 'L%'", 3, "JK_pobierz_liste_kontrahentow", "JK_JSON_pobierz_liste_kontrahentow",
              "JK_pobierz_liste_kontrahentow_pagination", "JK_JSON_pobierz_liste_kontrahentow_pagination")
        Lista("CDN.KntAtrybuty", "KnA_KnAID", "KnA_PodmiotID = 201", 1, "JK_pobierz_liste_atrybutow_kontrahentów", "JK_JSON_pobierz_liste_atrybutow_kontrahentów")
    End Sub

    <Fact> Public Sub Dokumenty_HA_pozycje_atrybuty()
        Lista("CDN.TraNag", "TrN_TrNID", "TrN_NumerPelny LIKE 'FA/L/%'", 3, "JK_pobierz_liste_dokumentowHA", "JK_JSON_pobierz_liste_dokumentowHA",
              "JK_pobierz_liste_dokumentowHA_pagination", "JK_JSON_pobierz_liste_dokumentowHA_pagination")
        Lista("CDN.TraElem", "TrE_TrEID", "TrE_TrNID = 201", 1, "JK_pobierz_liste_pozycji_dokumentuHA", "JK_JSON_pobierz_liste_pozycji_dokumentuHA", "JK_JSON_pobierz_liste_pozycji_dokumentuHA_pagination")
        Lista("CDN.DokAtrybuty", "DAt_DAtID", "DAt_TrNID = 201", 1, "JK_pobierz_liste_atrybutow_dokumentu", "JK_JSON_pobierz_liste_atrybutow_dokumentu")
    End Sub

    <Fact> Public Sub Rozliczenia_dokumentu_HA()
        Wstaw()
        ' The join is passed as the table, so Pierwszy reads the expected first id from the same
        ' join.
        Dim tabela = "CDN.BnkRozKwoty INNER JOIN CDN.BnkZdarzenia ON BRK_PDokID = BZd_BZdID INNER JOIN CDN.TraNag ON BZd_DokumentID = TrN_TrNID INNER JOIN CDN.BnkZapisy ON BRK_LDokID = BZp_BZpID"
        ' Document 202 has one settlement, through event 202 and amount row 202.
        Pierwszy(Tekst(Wywolaj("JK_pobierz_liste_rozliczen_dokumentuHA", "_TrnID", "202", "_KEY", Klucz())), tabela, "BRK_BRKID", 1)
        Pierwszy(Wywolaj("JK_JSON_pobierz_liste_rozliczen_dokumentuHA", "_TrnID", "202", "_KEY", Klucz()), tabela, "BRK_BRKID", 1)
        ' Document 203 has no payment event, so totalcount is 0. The answer still starts with the
        ' join's first row, as a DEMO list always does.
        Pierwszy(Tekst(Wywolaj("JK_pobierz_liste_rozliczen_dokumentuHA_pagination", "_TrnID", "203", "_Od", "1", "_Ile", "5", "_KEY", Klucz())), tabela, "BRK_BRKID", 0)
        Assert.Equal(Blad("IsNumeric(_TrnID:=x)=false"), Tekst(Wywolaj("JK_pobierz_liste_rozliczen_dokumentuHA", "_TrnID", "x", "_KEY", Klucz())))
        Assert.Equal(Blad("IsNumeric(_Od:=a)=false or IsNumeric(_Ile:=5)=false"), Tekst(Wywolaj("JK_pobierz_liste_rozliczen_dokumentuHA_pagination", "_TrnID", "202", "_Od", "a", "_Ile", "5", "_KEY", Klucz())))
    End Sub

    <Fact> Public Sub Nazwy_kwot_celnych()
        Lista("CDN.KwotyCelne", "KCe_KCeID", "KCe_KCeID = 201", 1, "JK_pobierz_liste_nazw_KorektaGraniczna", "JK_JSON_pobierz_liste_nazw_KorektaGraniczna")
        ' a value with an apostrophe and a backslash stays valid JSON
        Dim odp = Tekst(Wywolaj("JK_pobierz_liste_nazw_KorektaGraniczna", "_Kolumny", "", "_Warunek", "KCe_KCeID = 201", "_Sortowanie", "", "_KEY", Klucz()))
        Assert.Equal("L'cło\", Json(odp)("results")(0)("KCe_Nazwa"))
    End Sub

    <Fact> Public Sub Receptury_skladniki_brak_rekordow()
        Lista("CDN.ProdReceptury", "PdR_PdRID", "PdR_TwrID = 201", 1, "JK_Towar_Receptury_pobierz_liste")
        ' Components left by an earlier run (inserted below and never deleted) are removed, so the
        ' empty case really is empty.
        Sql("cdn_demo", "DELETE FROM CDN.ProdSkladniki WHERE PdS_PdSID BETWEEN 200 AND 499")
        Dim pola = {"_Kolumny", "", "_Warunek", "PdS_PdRID = 201", "_Sortowanie", "", "_KEY", Klucz()}
        ' An empty result is an error answer, not an empty list.
        Assert.Equal(Blad("Brak rekordów (kolumny: top(1) * oraz warunek: empty)"), Tekst(Wywolaj("JK_Towar_Receptury_Pozycje_pobierz_liste", pola)))
        ' Two components of recipe 201, hence 2 below.
        Sql("cdn_demo", "INSERT INTO CDN.ProdSkladniki VALUES (201, 201), (202, 201)")
        Pierwszy(Tekst(Wywolaj("JK_Towar_Receptury_Pozycje_pobierz_liste", pola)), "CDN.ProdSkladniki", "PdS_PdSID", 2)
    End Sub

    <Fact> Public Sub Spis_wydrukow_baza_konfiguracyjna()
        Wstaw()
        Dim tabela = "CDN.Wydruki JOIN CDN.WdrPodlaczeniaWydrukow ON Wdr_ID = WdPW_WdrID AND Wdr_Standardowy = WdPW_Standardowy JOIN CDN.WdrZestawy ON WdPW_WdZID = WdZ_ID AND WdPW_Standardowy = WdZ_Standardowy JOIN CDN.WdrPodlaczeniaZestawow ON WdZ_ID = WdPZ_WdZID"
        ' The last argument makes Pierwszy read the expected row from the configuration database,
        ' where these tables are.
        Pierwszy(Tekst(Wywolaj("JK_Wydruk_Spis", "_Warunek", "Wdr_Nazwa LIKE 'L%'", "_Od", "0", "_Ile", "0", "_KEY", Klucz())), tabela, "Wdr_ID", 1, "cdn_knf_www")
        Assert.Equal(Blad("IsNumeric(_Od:=x)=false or IsNumeric(_Ile:=0)=false"), Tekst(Wywolaj("JK_Wydruk_Spis", "_Warunek", "", "_Od", "x", "_Ile", "0", "_KEY", Klucz())))
    End Sub

    <Fact> Public Sub Lista_z_wygaslym_kluczem_Sesja_wygasla()
        Wstaw()
        For Each m In {"JK_pobierz_liste_magazynow", "JK_JSON_pobierz_liste_magazynow"}
            ' The key inserted by Wstaw with old session dates is refused for both forms.
            Assert.Equal(Blad("Sesja wygasła."), Tekst(Wywolaj(m, "_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_KEY", "Lwygasly")))
        Next
    End Sub
End Class

''' <summary>Module_SQL.Predefiniowane_Kolumny: a P_… token in a list's filter counts as its meaning says; other text stays.</summary>
Public Class Listy_Predefiniowane_Kolumny
    Inherits Listy_Baza

    ''' <summary>
    ''' Only the three L contractors count. Export 0 (LKNT1, LKNT3) is 'krajowy', giving 2, and
    ''' export 1 (LKNT2) is the other, giving 1. Receiver and supplier both set is LKNT1 only, and
    ''' supplier only is LKNT3. Finalny is LKNT2. The address is street, number, "/flat" only when
    ''' the flat is neither empty nor NULL, then postcode and town, so all 3 match. A token inside a
    ''' quoted string with more letters after it stays text, giving 3.
    ''' </summary>
    <Theory>
    <InlineData("P_KNT_EXPORT = 'inny'", 1)>
    <InlineData("p_knt_export = 'krajowy'", 2)>
    <InlineData("P_KNT_RODZAJ = 'odbiorca / dostawca'", 1)>
    <InlineData("P_KNT_RODZAJ = 'dostawca'", 1)>
    <InlineData("P_KNT_FINALNY = 'finalny'", 1)>
    <InlineData("P_ADRES_KNT IN ('Leśna 5/2, 00-950 Lublin', 'Polna 1, 11-111 Łódź', 'Długa 3, 22-222 Gdańsk')", 3)>
    <InlineData("Knt_Kod <> 'P_KNT_EXPORTS'", 3)>
    Public Sub Token_w_warunku_kontrahentow(warunek As String, ile As Integer)
        Lista("CDN.Kontrahenci", "Knt_KntID", "Knt_Kod LIKE 'L%' AND " & warunek, ile, "JK_pobierz_liste_kontrahentow")
    End Sub

    <Fact> Public Sub P_TRN_ROZLICZONY_wedlug_zdarzen_platnosci()
        ' Document 201 is settled 100 of 100, so 1. Document 202 (20 of 50) and 203 (no event)
        ' count as 0, hence 2.
        Lista("CDN.TraNag", "TrN_TrNID", "TrN_TrNID BETWEEN 200 AND 499 AND P_TRN_ROZLICZONY = 1", 1, "JK_pobierz_liste_dokumentowHA")
        Lista("CDN.TraNag", "TrN_TrNID", "TrN_TrNID BETWEEN 200 AND 499 AND P_TRN_ROZLICZONY = 0", 2, "JK_pobierz_liste_dokumentowHA")
    End Sub
End Class

''' <summary>Any table, stock, photos and logos, XML feed.</summary>
Public Class Listy_Stany_Zdjecia_XML
    Inherits Listy_Baza

    <Fact> Public Sub Lista_SQL_licencja_po_sprawdzeniu_sesji()
        For Each m In {"JK_pobierz_liste_SQL", "JK_JSON_pobierz_liste_SQL", "JK_pobierz_liste_SQL_pagination", "JK_JSON_pobierz_liste_SQL_pagination"}
            ' The first 8 entries leave out _Od and _Ile for the methods without paging. The
            ' paging ones get the non-numeric _Od "a", and the valid key still gets the licence
            ' error, so the licence is checked before the paging values.
            Dim pola = {"_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_Tabela", "CDN.Magazyny", "_Od", "a", "_Ile", "5"}.Take(If(m.EndsWith("_pagination"), 12, 8))
            Assert.Equal(Blad(m & " => Posiadasz licencję DEMO, do uruchomienia tej metody wymagana jest licencja minimum PLUS 1!"), Tekst(Wywolaj(m, pola.Concat({"_KEY", Klucz()}).ToArray)))
            ' An expired key gets the session error instead, so the session is checked before the
            ' licence.
            Assert.Equal(Blad("Sesja wygasła."), Tekst(Wywolaj(m, pola.Concat({"_KEY", "Lwygasly"}).ToArray)))
        Next
    End Sub

    <Fact> Public Sub Stan_towaru_ostatni_do_daty_dostepne_ilosc_minus_rezerwacje()
        Wstaw()
        ' Goods 201 in warehouse 201 on the given date uses the latest row not after it: quantity
        ' 20, reservations 5, available 15.
        Dim w201 = "{""Twr_TwrId"":""201"",""Mag_MagId"":""201"",""Twr_Kod"":""LTWR1"",""TwI_Dostepne"":""15.0000"",""TwI_Ilosc"":""20.0000"",""TwI_Braki"":""0.0000"",""TwI_Rezerwacje"":""5.0000"",""TwI_Zamowienia"":""0.0000"",""Mag_Symbol"":""LMAG1""}"
        ' Warehouse 202 has one row: 7 minus 2 reserved is 5 available.
        Dim w202 = "{""Twr_TwrId"":""201"",""Mag_MagId"":""202"",""Twr_Kod"":""LTWR1"",""TwI_Dostepne"":""5.0000"",""TwI_Ilosc"":""7.0000"",""TwI_Braki"":""0.0000"",""TwI_Rezerwacje"":""2.0000"",""TwI_Zamowienia"":""0.0000"",""Mag_Symbol"":""LMAG2""}"
        For Each odp In {Tekst(Wywolaj("JK_pobierz_stan_towaru", "_Data", "2024.02.15", "_Twr_ID", "201", "_KEY", Klucz())), Wywolaj("JK_JSON_pobierz_stan_towaru", "_Data", "2024.02.15", "_Twr_ID", "201", "_KEY", Klucz())}
            Assert.Contains(w201, odp) : Assert.Contains(w202, odp) : Assert.EndsWith("}],""totalcount"":1}", odp)
        Next
        Assert.Equal("{""success"":true,""results"":[" & w202 & "],""totalcount"":1}", Tekst(Wywolaj("JK_pobierz_stan_towaru_by_Warunek", "_Data", "2024.02.15", "_Warunek", "Mag_Symbol = 'LMAG2'", "_KEY", Klucz())))
        Assert.Equal("{""success"":true,""results"":[" & w202 & "],""totalcount"":1}", Wywolaj("JK_JSON_pobierz_stan_towaru_by_Warunek", "_Data", "2024.02.15", "_Warunek", "Mag_Symbol = 'LMAG2'", "_KEY", Klucz()))
        ' At the later date the third row wins: quantity 30, reservations 0. Order of the
        ' replacements matters. "15.0000" is replaced before "5.0000", else 15 would turn into
        ' 10.0000.
        Dim w30 = "{""success"":true,""results"":[" & w201.Replace("15.0000", "30.0000").Replace("20.0000", "30.0000").Replace("5.0000", "0.0000") & "],""totalcount"":1}"
        Assert.Equal(w30, Tekst(Wywolaj("JK_pobierz_stan_towaru_magazyn", "_Data", "2024.12.31", "_MAG_ID", "201", "_Twr_ID", "201", "_KEY", Klucz())))
        Assert.Equal(w30, Wywolaj("JK_JSON_pobierz_stan_towaru_magazyn", "_Data", "2024.12.31", "_MAG_ID", "201", "_Twr_ID", "201", "_KEY", Klucz()))
        ' An apostrophe and a backslash in a code come back intact through the JSON answer.
        Assert.Equal("K'L\203", Json(Tekst(Wywolaj("JK_pobierz_stan_towaru", "_Data", "2024.02.15", "_Twr_ID", "203", "_KEY", Klucz())))("results")(0)("Twr_Kod"))
        Assert.Equal(Blad("IsNumeric(_Twr_ID:=x)=false"), Tekst(Wywolaj("JK_pobierz_stan_towaru", "_Data", "2024.02.15", "_Twr_ID", "x", "_KEY", Klucz())))
        Assert.Equal(Blad("Sesja wygasła."), Tekst(Wywolaj("JK_pobierz_stan_towaru", "_Data", "2024.02.15", "_Twr_ID", "201", "_KEY", "Lwygasly")))
    End Sub

    <Fact> Public Sub Zdjecia_i_logo_sesja_lista_SQL_potem_DEMO()
        Wstaw()
        Dim demo = Blad("Wersja demo nie zapisuje danych do Optimy! ")
        ' Goods 201 has a picture, so the DEMO refusal comes only after the records were found.
        ' Goods 202 has none and gets "Brak rekordów." instead.
        Assert.Equal(demo, Tekst(Wywolaj("JK_pobierz_liste_zdjec_towarow", "_Czy_Pobierac_z_Bazy", "TAK", "_TwrIDs", "201", "_KEY", Klucz())))
        Assert.Equal(Blad("Brak rekordów."), Tekst(Wywolaj("JK_pobierz_liste_zdjec_towarow", "_Czy_Pobierac_z_Bazy", "TAK", "_TwrIDs", "202", "_KEY", Klucz())))
        Assert.Equal(Blad("Niepoprawna lista _TwrIDs."), Tekst(Wywolaj("JK_pobierz_liste_zdjec_towarow", "_Czy_Pobierac_z_Bazy", "TAK", "_TwrIDs", "201,a", "_KEY", Klucz())))
        Assert.Equal(Blad("Sesja wygasła."), Tekst(Wywolaj("JK_pobierz_liste_zdjec_towarow", "_Czy_Pobierac_z_Bazy", "TAK", "_TwrIDs", "201", "_KEY", "Lwygasly")))
        Assert.Equal(demo, Wywolaj("JK_JSON_pobierz_liste_zdjec_towarow", "_Czy_Pobierac_z_Bazy", "TAK", "_TwrIDs", "201", "_KEY", Klucz()))
        ' Brand 201 and producer 201 have a logo linked. Producer 202 has none.
        Assert.Equal(demo, Wywolaj("JK_JSON_pobierz_liste_zdjec_marek", "_Czy_Pobierac_z_Bazy", "TAK", "_MrkIds", "201", "_KEY", Klucz()))
        Assert.Equal(Blad("Nieprawidłowa lista identyfikatorów."), Wywolaj("JK_JSON_pobierz_liste_zdjec_marek", "_Czy_Pobierac_z_Bazy", "TAK", "_MrkIds", "a", "_KEY", Klucz()))
        Assert.Equal(demo, Wywolaj("JK_JSON_pobierz_liste_zdjec_producentow", "_Czy_Pobierac_z_Bazy", "TAK", "_PrdIds", "201", "_KEY", Klucz()))
        Assert.Equal(Blad("Brak rekordów."), Wywolaj("JK_JSON_pobierz_liste_zdjec_producentow", "_Czy_Pobierac_z_Bazy", "TAK", "_PrdIds", "202", "_KEY", Klucz()))
    End Sub

    <Fact> Public Sub XML_Stany_licencja_po_sprawdzeniu_Od()
        For Each m In {"JK_pobierz_XML_Stany", "JK_JSON_pobierz_XML_Stany"}
            Dim pola = {"_Baza", "DEMO", "_XML_Wersja", "1", "_Aktualizuj_FOTO", "0", "_Od", "0", "_Ile", "0", "_KEY_CONST", "L"}
            ' With a numeric _Od, the licence error answers.
            Assert.Equal(Blad("Posiadasz licencję DEMO, do uruchomienia tej metody wymagana jest licencja minimum PLUS 2!"), Tekst(Wywolaj(m, pola)))
            ' Index 7 is the value of _Od, since names and values alternate. A non-numeric _Od is
            ' refused before the licence check.
            pola(7) = "x"
            Assert.Equal(Blad("IsNumeric(_Od:=x)=false or IsNumeric(_Ile:=0)=false"), Tekst(Wywolaj(m, pola)))
        Next
    End Sub
End Class

''' <summary>Issue 6: a list through the SQL Server stand-in — columns spelt as the schema spells them, PostgreSQL's error text.</summary>
Public Class Listy_SqlServer
    Inherits Listy_Baza

    <Fact> Public Sub Lista_kolumny_jak_w_schemacie_i_blad_PostgreSQL()
        Wstaw()
        ' PostgreSQL concatenates id, the JSON separator and symbol into one value. Placed in the
        ' expected text, it gives both keys with the capitals the schema files use. LMAG1 and
        ' LMAG2 match the filter, hence totalcount 2.
        Dim wiersz = Sql("cdn_demo", "SELECT Mag_MagID || '"",""Mag_Symbol"":""' || Mag_Symbol FROM CDN.Magazyny LIMIT 1")
        Assert.Equal("{""success"":true,""results"":[{""Mag_MagID"":""" & wiersz & """}],""totalcount"":2}",
                     Tekst(Wywolaj("JK_pobierz_liste_magazynow", "_Kolumny", "", "_Warunek", "Mag_Symbol LIKE 'LMAG%'", "_Sortowanie", "", "_KEY", Klucz())))
        ' Mono's SqlException.Message repeats the server's one message (base text + each error), so only its start is fixed
        Assert.StartsWith("{""success"":false,""results"":{""error"":""column \""mag_brak\"" does not exist",
                          Tekst(Wywolaj("JK_pobierz_liste_magazynow", "_Kolumny", "", "_Warunek", "Mag_Brak = 1", "_Sortowanie", "", "_KEY", Klucz())))
    End Sub
End Class
