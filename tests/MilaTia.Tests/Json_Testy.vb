''' <summary>Module1.dekoduj_dane (Friend in MilaTia.dll, reached by reflection): the JSON text of the write jobs as the rows they read.</summary>
Public Class Json_Testy
    ''' <summary>
    ''' Both lookups go by assembly-qualified name with throwOnError True, so a renamed type in
    ''' MilaTia fails here with TypeLoadException rather than as a null further on.
    ''' </summary>
    Private Shared Function Dekoduj(json As String) As Object
        ' The error path logs (Return_Blad) to My.Settings.WS_LOGI; Mono's settings provider reads no test config, so set it here.
        Dim ustawienia As Object = Type.GetType("MilaTia.My.MySettings, MilaTia", True).GetProperty("Default").GetValue(Nothing)
        ustawienia("WS_LOGI") = "/tmp/milatia/LOG"
        Return Type.GetType("MilaTia.Module1, MilaTia", True).GetMethod("dekoduj_dane").Invoke(Nothing, {json})
    End Function

    Private Shared Function Wiersze(json As String) As List(Of String)
        Dim wynik As New List(Of String)
        ' Each decoded row is an object array of level, name and value.
        For Each w As Object() In Dekoduj(json)
            ' The value is formatted with the invariant culture, so 2.5 stays "2.5" whatever the
            ' machine's locale. A null value becomes an empty string, as in "0|Uwagi|".
            wynik.Add(w(0) & "|" & w(1) & "|" & Convert.ToString(w(2), Globalization.CultureInfo.InvariantCulture))
        Next
        Return wynik
    End Function

    <Fact> Public Sub Obiekt_zagniezdzony_daje_wiersze_poziom_nazwa_z_przedrostkiem_wartosc()
        ' A nested object moves its fields one level down with its name and one underscore as
        ' prefix (Adres_Miasto). Array items go a further level down with a double underscore
        ' (Pozycje__Kod). The empty array Puste gives no row.
        Assert.Equal({"0|Knt_Kod|K100", "0|Knt_Rabat|2.5", "0|Knt_Export|True", "0|Uwagi|", "1|Adres_Miasto|Kraków",
                      "2|Pozycje__Kod|T1", "2|Pozycje__Ilosc|3", "2|Pozycje__Kod|T2"},
                     Wiersze("{""Knt_Kod"":""K100"",""Knt_Rabat"":2.5,""Knt_Export"":true,""Uwagi"":null,""Adres"":{""Miasto"":""Kraków""}," &
                             """Pozycje"":[{""Kod"":""T1"",""Ilosc"":3},{""Kod"":""T2""}],""Puste"":[]}"))
        ' Items of a top-level array are numbered from 000001, and that number is the prefix in
        ' place of a name.
        Assert.Equal({"0|000001__Kod|T1", "0|000002__Kod|T2", "1|000002__Cechy_Kolor|zielony"},
                     Wiersze("[{""Kod"":""T1""},{""Kod"":""T2"",""Cechy"":{""Kolor"":""zielony""}}]"))
    End Sub

    <Fact> Public Sub Tekst_nie_JSON_daje_blad()
        Dim odp = Dekoduj("{""Knt_Kod"":""K100"",")
        ' Malformed JSON gives the error envelope as a single string, not an array of rows.
        Assert.IsType(Of String)(odp)
        Assert.StartsWith("{""success"":false,""results"":{""error"":""", odp)
        Assert.EndsWith("""},""totalcount"":0}", odp)
    End Sub
End Class
