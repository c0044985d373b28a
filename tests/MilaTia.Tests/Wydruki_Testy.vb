Imports System.Text.RegularExpressions

''' <summary>Download of a print file, the print queue (JK_Cron in the configuration database) and its status.</summary>
Public Class Wydruki_Testy
    ''' <summary>
    ''' Queues a print of document 500 (filter TrN_TrNID = 500, print ID 7, file W500.pdf) with the
    ''' given type and key, and returns the response as text; both queue tests drive the queue
    ''' through it.
    ''' </summary>
    Private Shared Function Kolejkuj(typ As String, klucz As String) As String
        Return Tekst(Wywolaj("JK_Wydruk_Generuj_Crone", "_Wydruk_Filtr", "TrN_TrNID = 500", "_Wydruk_TYP", typ, "_Wydruk_ID", "7", "_Wydruk_Nazwa", "W500.pdf", "_KEY", klucz))
    End Function

    <Fact> Public Sub Pobierz_Wydruk_plik_w_base64()
        Dim kat = IO.Path.Combine(IO.Path.GetTempPath(), "MilaTia500")
        IO.Directory.CreateDirectory(kat)
        ' The expected Base64 in ok encodes exactly these six bytes, so changing the array means
        ' changing that string too.
        IO.File.WriteAllBytes(IO.Path.Combine(kat, "W500.pdf"), {37, 80, 68, 70, 0, 255})
        Dim ok = "{""success"":true,""results"":{""Dane_Wydruku_Base64"":""JVBERgD/""},""totalcount"":0}"
        Assert.Equal(ok, Tekst(Wywolaj("JK_Pobierz_Wydruk", "Sciezka_Pliku_Wydruku", kat, "Nazwa_Wydruku", "W500.pdf", "_KEY", Klucz())))
        ' The JK_JSON_ variant must return the same envelope; its result is compared as returned,
        ' without Tekst.
        Assert.Equal(ok, Wywolaj("JK_JSON_Pobierz_Wydruk", "Sciezka_Pliku_Wydruku", kat, "Nazwa_Wydruku", "W500.pdf", "_KEY", Klucz()))
        ' Only the start of the message is pinned; whatever follows the fixed text is not checked.
        Assert.StartsWith("{""success"":false,""results"":{""error"":""Could not find file", Tekst(Wywolaj("JK_Pobierz_Wydruk", "Sciezka_Pliku_Wydruku", kat, "Nazwa_Wydruku", "brak.pdf", "_KEY", Klucz())))
        Assert.Equal(Zapisy_Testy.Blad("Sesja wygasła."), Tekst(Wywolaj("JK_Pobierz_Wydruk", "Sciezka_Pliku_Wydruku", kat, "Nazwa_Wydruku", "W500.pdf", "_KEY", "zly500")))
    End Sub

    <Fact> Public Sub Wydruk_do_kolejki_JK_Cron_typ_musi_byc_liczba()
        ' The anchored pattern pins the whole success envelope and captures the new JK_Cron_ID for
        ' the query below.
        Dim id = Regex.Match(Kolejkuj("1", Klucz()), "^\{""success"":true,""results"":\{""JK_Cron_ID"":(\d+)\},""totalcount"":0\}$").Groups(1).Value
        ' The JSON column holds filter, type, print ID, file name and key joined by #, in that
        ' order, and both flags start at 0; the subquery finds the row only if it belongs to the
        ' caller's session.
        Assert.Equal("Wydruk|TrN_TrNID = 500#1#7#W500.pdf#" & Klucz() & "|0|0", Sql("cdn_knf_www", "SELECT JK_Cron_Dzialanie, JK_Cron_JSON, JK_Cron_Zakonczony, JK_Cron_Poprawnie FROM JK_Cron WHERE JK_Cron_ID = " & id &
            " AND JK_Cron_SessionID IN (SELECT JK_Session_ID FROM JK_Session WHERE JK_Session_KEY = '" & Klucz() & "')"))
        Assert.Equal(Zapisy_Testy.Blad("JK_Wydruk_Generuj_Crone - Liczba: a nie jest typu Integer"), Kolejkuj("a", Klucz()))
        Assert.Equal(Zapisy_Testy.Blad("Sesja wygasła."), Kolejkuj("1", "zly500"))
    End Sub

    ''' <summary>In DEMO the list shows the first queued row (all columns); totalcount counts the rows of the caller's filter.</summary>
    <Fact> Public Sub Sprawdz_Cron_stan_zadania_z_kolejki()
        ' The first run of digits in the success envelope is the JK_Cron_ID.
        Dim id = Regex.Match(Kolejkuj("1", Klucz()), "\d+").Value
        Dim pola = {"_Cron_ID", id, "_Cron_KEY", Klucz(), "_KEY", Klucz()}
        Dim odp = Tekst(Wywolaj("JK_Sprawdz_Cron", pola))
        Assert.StartsWith("{""success"":true,""results"":[{", odp)
        Assert.EndsWith("}],""totalcount"":1}", odp)
        Assert.Contains("""JK_Cron_Zakonczony"":""False""", odp, StringComparison.OrdinalIgnoreCase)
        Assert.Contains("}],""totalcount"":1}", Wywolaj("JK_JSON_Sprawdz_Cron", pola))
        ' Index 3 is the _Cron_KEY value; with a foreign key the results still end in an object,
        ' but totalcount falls to 0.
        pola(3) = "inny500"
        Assert.EndsWith("}],""totalcount"":0}", Tekst(Wywolaj("JK_Sprawdz_Cron", pola)))
        ' Index 1 is the _Cron_ID value; the non-number is rejected even while the foreign key is
        ' still set.
        pola(1) = "x"
        Assert.Equal(Zapisy_Testy.Blad("JK_Sprawdz_Cron - Liczba: x nie jest typu Integer"), Tekst(Wywolaj("JK_Sprawdz_Cron", pola)))
    End Sub
End Class
