Imports System.Text.RegularExpressions

''' <summary>
''' Session, server time, licence, predefined columns. The logins go to an own company SESJA100 (CDN.Bazy row 100, the
''' same database CDN_DEMO; the ERP stand-in's login opens an empty cdn_sesja100), so that archiving "the user's older sessions"
''' never ends the ADMIN/DEMO sessions of other tests.
''' </summary>
Public Class Sesja_Testy
    ''' <summary>
    ''' Every session row these tests plant or count is filtered by this name, both as Baz_Nazwa in
    ''' CDN.Bazy and as JK_Session_Baza.
    ''' </summary>
    Friend Const Firma As String = "SESJA100"

    ''' <summary>
    ''' Can run any number of times: ON CONFLICT DO NOTHING keeps the company row once, and the
    ''' database is created only when missing. Returns the 64-hex key of a fresh ADMIN login.
    ''' </summary>
    Friend Shared Function Zaloguj() As String
        ' psql's \gexec runs each row of the SELECT as a statement, which makes CREATE DATABASE
        ' conditional. \gexec must start its own line, hence the vbLf.
        Sql("cdn_knf_www", "INSERT INTO CDN.Bazy (Baz_BazID, Baz_Nazwa, Baz_Nieaktywna, Baz_Dostep) VALUES (100, '" & Firma & "', 0, 'xxx=CDN_DEMO,yyy') ON CONFLICT DO NOTHING;" &
            "SELECT 'CREATE DATABASE cdn_sesja100' WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = 'cdn_sesja100')" & vbLf & "\gexec")
        Dim odp = Tekst(Wywolaj("JK_Login", "_Baza", Firma, "_User", "ADMIN", "_Pass", "admin123"))
        ' The pattern is anchored, so any extra field fails here. JK_Login's answer carries only
        ' the key, while JK_JSON_Login's also has Wersja_DEMO (see the login test).
        Assert.Matches("^\{""success"":true,""results"":\{""key"":""[0-9a-f]{64}""\},""totalcount"":0\}$", odp)
        ' The whole answer has already matched, so the first 64-hex run is the key.
        Return Regex.Match(odp, "[0-9a-f]{64}").Value
    End Function

    Friend Shared Function Blad(tekst As String) As String
        ' tekst goes in unescaped, so callers pass only messages with no quotes or backslashes.
        Return "{""success"":false,""results"":{""error"":""" & tekst & """},""totalcount"":0}"
    End Function

    ''' <summary>A list method (categories): its answer passes the session check (S) or is "Sesja wygasła.".</summary>
    Friend Shared Function Lista(klucz As String) As String
        ' Empty filters and zero paging: only whether the session check passes matters to callers.
        Return Tekst(Wywolaj("JK_pobierz_liste_kategorii_pagination", "_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucz))
    End Function

    Friend Shared Function Sesja_Pole(klucz As String, pole As String) As String
        ' Only the unarchived row is read. psql prints nothing when no row matches, so an archived
        ' or unknown key gives "".
        Return Sql("cdn_knf_www", "SELECT " & pole & " FROM JK_Session WHERE JK_Session_KEY = '" & klucz & "' AND JK_Session_Arch = 0")
    End Function

    <Fact> Public Sub Login_klucz_otwiera_sesje_starsze_sesje_archiwizowane_zle_haslo()
        Zaloguj()
        ' The old key is deleted first so reruns don't duplicate it. Its expiry is set far in the
        ' future, so only the login's archiving can end it.
        Sql("cdn_knf_www", "DELETE FROM JK_Session WHERE JK_Session_KEY = 'stary100'; INSERT INTO JK_Session (JK_Session_User, JK_Session_Baza, JK_Session_Pass, JK_Session_KEY, JK_Session_Date, JK_Session_Time, JK_Session_Arch) " &
            "VALUES ('ADMIN', '" & Firma & "', 'x', 'stary100', '2000-01-01 00:00:00', '2999-01-01 00:00:00', 0)")
        ' Confirms the planted session is valid before the new login.
        Assert.DoesNotContain("Sesja wygasła.", Lista("stary100"))
        Dim odp = Wywolaj("JK_JSON_Login", "_Baza", Firma, "_User", "ADMIN", "_Pass", "admin123")
        Dim klucz = Regex.Match(odp, "^\{""success"":true,""results"":\{""Wersja_DEMO"":true, ""key"":""([0-9a-f]{64})""\},""totalcount"":0\}$").Groups(1).Value
        Assert.True(klucz <> "", odp)
        Assert.Equal(Blad("Sesja wygasła."), Lista("stary100"))
        ' string_agg joins all active keys with commas, so any second active session for the
        ' company would break the equality.
        Assert.Equal(klucz, Sql("cdn_knf_www", "SELECT string_agg(JK_Session_KEY, ',') FROM JK_Session WHERE JK_Session_Baza = '" & Firma & "' AND JK_Session_Arch = 0"))
        Assert.DoesNotContain("Sesja wygasła.", Lista(klucz))
        ' A wrong password and an unknown company both answer with the same error prefix.
        Assert.StartsWith("{""success"":false,""results"":{""error"":""BŁĄD logowania do Optimy! ", Tekst(Wywolaj("JK_Login", "_Baza", Firma, "_User", "ADMIN", "_Pass", "zle")))
        Assert.StartsWith("{""success"":false,""results"":{""error"":""BŁĄD logowania do Optimy! ", Tekst(Wywolaj("JK_Login", "_Baza", "NIEMA", "_User", "ADMIN", "_Pass", "admin123")))
    End Sub

    <Fact> Public Sub Sprawdzenie_sesji_przesuwa_jej_wygasniecie()
        Dim klucz = Zaloguj()
        ' Expiry is moved to five minutes ahead, so the check's own extension can be seen.
        Sql("cdn_knf_www", "UPDATE JK_Session SET JK_Session_Time = '" & Format(Now.AddMinutes(5), "yyyy-MM-dd HH:mm:ss") & "' WHERE JK_Session_KEY = '" & klucz & "'")
        Lista(klucz)
        ' After one check, expiry is about 30 minutes from now. The 29 to 31 range allows for
        ' clock and runtime slack.
        Assert.InRange(Date.ParseExact(Sesja_Pole(klucz, "JK_Session_Time"), "yyyy-MM-dd HH:mm:ss", Nothing), Now.AddMinutes(29), Now.AddMinutes(31))
    End Sub

    <Fact> Public Sub Logout_dezaktywuje_sesje()
        Dim klucz = Zaloguj()
        Assert.Equal("Sesja dezaktywowana.", Tekst(Wywolaj("JK_Logout", "_API_KEY", klucz)))
        Assert.Equal(Blad("Sesja wygasła."), Lista(klucz))
        ' The JSON twin's answer is plain text, not wrapped in XML, so it is compared without
        ' Tekst.
        Assert.Equal("Sesja dezaktywowana.", Wywolaj("JK_JSON_Logout", "_API_KEY", Zaloguj()))
        Assert.Equal(Blad("Brak aktywnej sesji."), Tekst(Wywolaj("JK_Logout", "_API_KEY", "nieznany100")))
        Assert.Equal(Blad("Brak aktywnej sesji."), Wywolaj("JK_JSON_Logout", "_API_KEY", "nieznany100"))
    End Sub

    <Fact> Public Sub Sprawdz_Key_podaje_wygasniecie_lub_Key_wygasl()
        Dim klucz = Zaloguj()
        ' The reported expiry must equal the stored JK_Session_Time text exactly.
        Assert.Equal("{""success"":true,""results"":{""Data wygaśnięcia"":""" & Sesja_Pole(klucz, "JK_Session_Time") & """},""totalcount"":0}",
                     Tekst(Wywolaj("JK_Sprawdz_Key", "_KEY", klucz)))
        ' A time one minute in the past makes the key expired; it then answers like an unknown
        ' key.
        Sql("cdn_knf_www", "UPDATE JK_Session SET JK_Session_Time = '" & Format(Now.AddMinutes(-1), "yyyy-MM-dd HH:mm:ss") & "' WHERE JK_Session_KEY = '" & klucz & "'")
        Assert.Equal(Blad("Key wygasł!"), Tekst(Wywolaj("JK_Sprawdz_Key", "_KEY", klucz)))
        Assert.Equal(Blad("Key wygasł!"), Tekst(Wywolaj("JK_Sprawdz_Key", "_KEY", "nieznany100")))
    End Sub

    <Fact> Public Sub Czas_serwera()
        For Each odp In {Tekst(Wywolaj("JK_czas_serwera")), Wywolaj("JK_JSON_czas_serwera")}
            ' 19 characters of digits, spaces, colons and dashes, parsed next as yyyy-MM-dd
            ' HH:mm:ss.
            Dim czas = Regex.Match(odp, "^\{""success"":true,""results"":\{""Data i czas serwera"":""([\d :-]{19})""\},""totalcount"":0\}$").Groups(1).Value
            Assert.InRange(Date.ParseExact(czas, "yyyy-MM-dd HH:mm:ss", Nothing), Now.AddMinutes(-1), Now.AddMinutes(1))
        Next
    End Sub

    <Fact> Public Sub Licencja_DEMO()
        For Each odp In {Tekst(Wywolaj("JK_Licencja", "_Baza", "DEMO")), Wywolaj("JK_JSON_Licencja", "_Baza", "DEMO")}
            ' The version is digits and dots, the production date is empty, and every other field
            ' reads DEMO.
            Assert.Matches("^\{""success"":true,""results"":\{""Wersja aplikacji: "":""[\d.]+"",""Licencja w wersji: "":""DEMO"",""Licencja udzielona dla: "":""DEMO""," &
                           """Licencja do dnia: "":""DEMO"",""Data produkcji tej wersji programu: "":"""",""Asysta do dnia: "":""DEMO""\},""totalcount"":0\}$", odp)
        Next
    End Sub

    <Fact> Public Sub Kolumny_predefiniowane()
        For Each m In {New String() {"KNT", "{""Adres kontrahenta"":""P_ADRES_KNT"",""krajowy / inny"":""P_KNT_EXPORT"",""odbiorca / dostawca"":""P_KNT_RODZAJ"",""firma / finalny"":""P_KNT_FINALNY""}"},
                       New String() {"TRN", "{""Czy dokument rozliczony"":""P_TRN_ROZLICZONY""}"},
                       New String() {"KB", "{""Nazwa banku"":""P_NAZWA_BANKU"",""RKB obroty"":""P_RKB_Obroty"",""RKB przychody"":""P_RKB_Przychody"",""RKB rozchody"":""P_RKB_Rozchody"",""RKB stan końcowy"":""P_RKB_Stkoncowy""}"}}
            ' Each pair is a method suffix and the single object expected inside the results
            ' array. The SOAP and JSON twins must give identical text.
            Dim ocz = "{""success"":true,""results"":[" & m(1) & "],""totalcount"":0}"
            Assert.Equal(ocz, Tekst(Wywolaj("JK_Lista_Kolumn_Predefiniowanych_" & m(0))))
            Assert.Equal(ocz, Wywolaj("JK_JSON_Lista_Kolumn_Predefiniowanych_" & m(0)))
        Next
    End Sub
End Class

Public Class Licencja_Testy
    ''' <summary>The licence server refuses: the read leaves DEMO, and the gates that every write and KB job rests on answer.</summary>
    <Fact> Public Sub Odczyt_licencji_zostawia_DEMO_zapis_i_KB_odmawiaja()
        Dim klucz = Sesja_Testy.Zaloguj()
        Assert.Contains("""Licencja w wersji: "":""DEMO""", Tekst(Wywolaj("JK_Licencja", "_Baza", Sesja_Testy.Firma)))
        ' Compared exactly, including the trailing space in the message.
        Assert.Equal(Sesja_Testy.Blad("Wersja demo nie zapisuje danych do Optimy! "), Tekst(Wywolaj("JK_usun_dokumentHA", "_ID_Dokumentu", "100", "_KEY", klucz)))
        Assert.Equal(Sesja_Testy.Blad("Posiadasz licencję DEMO, do uruchomienia tej metody wymagana jest licencja PLUS 3!"),
                     Tekst(Wywolaj("KB_Banki_pobierz_liste_pagination_XML", "_Kolumny", "", "_Warunek", "", "_Sortowanie", "", "_Od", "0", "_Ile", "0", "_KEY", klucz)))
    End Sub
End Class
