Imports System.IO
Imports System.Security.Cryptography

''' <summary>Builds a small VAT flat file yyyyMMdd.7z (yyyyMMdd.json + yyyyMMdd.json.sha512sum) in the stand-in's folder stubs/vat.</summary>
Public Module PlikVAT
    Public Const Rachunek As String = "12345678901234567890123456"

    ''' <summary>The checkout the service runs from: MILATIA_ROOT, else five folders up from the test dll (tests/MilaTia.Tests/bin/Debug/net48).</summary>
    Public Function Katalog() As String
        Dim k = Environment.GetEnvironmentVariable("MILATIA_ROOT")
        If String.IsNullOrEmpty(k) Then k = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(PlikVAT).Assembly.Location), "../../../../.."))
        Return k
    End Function

    ''' <summary>SHA-512 (lower-case hex) of date+NIP+account, taken again on itself `razy` times, as the tax office lists payers.</summary>
    Public Function Skrot(d As String, nip As String, rachunek As String, razy As Integer) As String
        Dim s = d & nip & rachunek
        Using sha As New SHA512Managed
            For i = 1 To razy
                s = BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(s))).Replace("-", "").ToLower
            Next
        End Using
        Return s
    End Function

    ''' <summary>Packs the flat file of date `data` (yyyy-MM-dd) listing NIP+Rachunek as a payer, its sha512sum as sha512sum writes it (two spaces); zepsuty gives one that doesn't match.</summary>
    Public Sub Zrob(data As String, nip As String, Optional zepsuty As Boolean = False)
        Dim d = data.Replace("-", ""), tmp = Path.Combine(Path.GetTempPath(), "vat_" & d), cel = Path.Combine(Katalog(), "stubs/vat/" & d & ".7z")
        Directory.CreateDirectory(tmp)
        Dim json = Text.Encoding.UTF8.GetBytes(String.Join(vbLf, "{", "  ""naglowek"": {", "    ""dataGenerowaniaDanych"": """ & d & """,",
            "    ""liczbaTransformacji"": ""5000"",", "    ""schemat"": ""RRRRMMDDNNNNNNNNNNBBBBBBBBBBBBBBBBBBBBBBBBBB""", "  },", "  ""skrotyPodatnikowCzynnych"": [",
            "    """ & Skrot(d, "9999999999", Rachunek, 5000) & """,", "    """ & Skrot(d, nip, Rachunek, 5000) & """", "  ],", "  ""skrotyPodatnikowZwolnionych"": [],", "  ""maski"": []", "}", ""))
        File.WriteAllBytes(Path.Combine(tmp, d & ".json"), json)
        If zepsuty Then json = Text.Encoding.UTF8.GetBytes("inny")
        Using sha As New SHA512Managed
            File.WriteAllText(Path.Combine(tmp, d & ".json.sha512sum"), BitConverter.ToString(sha.ComputeHash(json)).Replace("-", "").ToLower & "  " & d & ".json" & vbLf)
        End Using
        File.Delete(cel)
        Dim p As New ProcessStartInfo("7z", "a """ & cel & """ " & d & ".json " & d & ".json.sha512sum") With {.WorkingDirectory = tmp, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using pr = Process.Start(p)
            pr.StandardOutput.ReadToEnd() : pr.WaitForExit()
            Assert.Equal(0, pr.ExitCode)
        End Using
    End Sub

    Public Function Pobierz(data As String, kontrola As String) As String
        Return Tekst(Wywolaj("Plik_Plaski_VAT_pobierz", "data_pliku", data, "kontrola_pliku", kontrola))
    End Function
End Module

Public Class VAT_Testy
    ' Downloaded from the stand-in, unpacked by 7z, checked against its sha512sum (and without the check)
    <Fact> Public Sub Pobierz_plik_plaski()
        PlikVAT.Zrob("2031-01-15", "1234567890")
        For Each k In {"1", "0"}
            Dim odp = Pobierz("2031-01-15", k)
            Assert.StartsWith("{""success"":true,""results"":""", odp)
            Assert.EndsWith("Plik_Plaski_VAT\Plik_Plaski_VAT_20310115.7z", Json(odp)("results"))
        Next
        Assert.True(File.Exists(Path.Combine(Katalog(), "src/Plik_Plaski_VAT/Plik_Plaski_VAT_20310115/20310115.json")))
    End Sub

    ' NIP and account (dashes and spaces dropped) hashed liczbaTransformacji times and found in that date's file, or not
    <Fact> Public Sub Sprawdz_NIP_i_rachunek()
        PlikVAT.Zrob("2036-06-16", "5260250274")
        Pobierz("2036-06-16", "0")
        Assert.Equal("{""success"":true,""results"":""Zarejestrowany"",""totalcount"":0}",
                     Tekst(Wywolaj("Plik_Plaski_VAT_sprawdz", "data", "2036-06-16", "NIP", "526-025-02-74", "rachunek_bankowy", "1234 5678 9012 3456 7890 1234 56")))
        Assert.Equal("{""success"":false,""results"":{""error"":""NieZarejestrowany""},""totalcount"":0}",
                     Tekst(Wywolaj("Plik_Plaski_VAT_sprawdz", "data", "2036-06-16", "NIP", "5260250275", "rachunek_bankowy", Rachunek)))
    End Sub

    <Fact> Public Sub Brak_pliku_na_serwerze()
        File.Delete(Path.Combine(Katalog(), "stubs/vat/20410404.7z"))
        Assert.Equal("{""success"":false,""results"":{""error"":""Wystąpił błąd sieci: The remote server returned an error: (404) Not Found.""},""totalcount"":0}", Pobierz("2041-04-04", "1"))
    End Sub

    <Fact> Public Sub Zla_suma_kontrolna()
        PlikVAT.Zrob("2046-08-08", "1234567890", zepsuty:=True)
        Assert.Equal("{""success"":false,""results"":{""error"":""Błąd podczas kontroli spójności pliku!""},""totalcount"":0}", Pobierz("2046-08-08", "TRUE"))
    End Sub
End Class
