Imports System.Text.RegularExpressions

Module Module_SQL
    ''' <summary>
    ''' The predefined columns that JK_Lista_Kolumn_Predefiniowanych_KNT/_TRN/_KB announce, as SQL over the columns
    ''' of the list they belong to: KNT cdn.kontrahenci, TRN cdn.tranag, KB cdn.BnkRaporty (cash/bank reports).
    ''' </summary>
    Private ReadOnly _Kolumny_Predefiniowane As New Dictionary(Of String, String) From {
        {"P_ADRES_KNT", "CONCAT(Knt_Ulica, ' ', Knt_NrDomu, CASE WHEN Knt_NrLokalu <> '' THEN CONCAT('/', Knt_NrLokalu) END, ', ', Knt_KodPocztowy, ' ', Knt_Miasto)"},
        {"P_KNT_EXPORT", "CASE WHEN Knt_Export = 0 THEN 'krajowy' ELSE 'inny' END"},
        {"P_KNT_RODZAJ", "CASE WHEN Knt_Rodzaj_Odbiorca <> 0 AND Knt_Rodzaj_Dostawca <> 0 THEN 'odbiorca / dostawca' WHEN Knt_Rodzaj_Dostawca <> 0 THEN 'dostawca' WHEN Knt_Rodzaj_Odbiorca <> 0 THEN 'odbiorca' ELSE '' END"},
        {"P_KNT_FINALNY", "CASE WHEN Knt_Finalny <> 0 THEN 'finalny' ELSE 'firma' END"},
        {"P_TRN_ROZLICZONY", "CASE WHEN (SELECT SUM(ABS(BZd_Kwota - BZd_KwotaRoz)) FROM CDN.BnkZdarzenia WHERE BZd_DokumentTyp = 1 AND BZd_DokumentID = TrN_TrNID) = 0 THEN 1 ELSE 0 END"},
        {"P_NAZWA_BANKU", "(SELECT BNa_Nazwa1 FROM CDN.BnkNazwy INNER JOIN CDN.BnkRachunki ON BNa_BNaID = BRa_BNaID WHERE BRa_BRaID = BRp_BRaID)"},
        {"P_RKB_Obroty", "COALESCE((SELECT SUM(BZp_Kwota) FROM CDN.BnkZapisy WHERE BZp_BRpID = BRp_BRpID), 0)"},
        {"P_RKB_Przychody", "COALESCE((SELECT SUM(BZp_Kwota) FROM CDN.BnkZapisy WHERE BZp_BRpID = BRp_BRpID AND BZp_Kierunek > 0), 0)"},
        {"P_RKB_Rozchody", "COALESCE((SELECT SUM(BZp_Kwota) FROM CDN.BnkZapisy WHERE BZp_BRpID = BRp_BRpID AND BZp_Kierunek < 0), 0)"},
        {"P_RKB_Stkoncowy", "COALESCE((SELECT BRa_SaldoBO FROM CDN.BnkRachunki WHERE BRa_BRaID = BRp_BRaID), 0) + COALESCE((SELECT SUM(CASE WHEN BZp_Kierunek > 0 THEN BZp_Kwota ELSE -BZp_Kwota END) FROM CDN.BnkZapisy WHERE BZp_BRaID = BRp_BRaID AND BZp_BRpID <= BRp_BRpID), 0)"}
    }

    ''' <summary>
    ''' Replaces each predefined column name in a column list (_Czy_Kolumny = True: "expression AS name"), a filter or a
    ''' sort order (the bare expression); any other text stays as it is.
    ''' </summary>
    Public Function Predefiniowane_Kolumny(_Tekst As String, _Czy_Kolumny As Boolean) As String
        For Each _Kolumna In _Kolumny_Predefiniowane
            _Tekst = Regex.Replace(_Tekst, "\b" & _Kolumna.Key & "\b", _Kolumna.Value & If(_Czy_Kolumny, " AS " & _Kolumna.Key, ""), RegexOptions.IgnoreCase)
        Next
        Return _Tekst
    End Function
End Module
