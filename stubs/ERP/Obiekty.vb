' Stand-in for the ERP's COM API (not the real product): its business objects (contractors, goods, warehouse/sales documents,
' cash/bank entries, prints) with the members the program calls. Most are plain values; sub-collections are
' CDNBase.ClientCollectionClass.

Namespace CDNHeal

    Public Class IPodmiot : Inherits ObiektERP : End Class
    Public Class IBank : Inherits ObiektERP : Public Numer As Object : End Class
    Public Class Kategoria : Inherits ObiektERP : End Class
    Public Class Waluta : Inherits ObiektERP : Public Symbol As Object : End Class
    Public Class DefinicjaDokumentu : Inherits ObiektERP : Public Symbol As Object : End Class
    Public Class SchematPlatnosci
        Inherits ObiektERP
        Public RachunekNr, LiczbaPorz As Object

        ''' <summary>The account number as a filter (Spl_RachunekNr0) names it.</summary>
        Public Property RachunekNr0 As Object
            Get
                Return RachunekNr
            End Get
            Set(value As Object)
                RachunekNr = value
            End Set
        End Property
    End Class
    Public Class Pracownik : Inherits ObiektERP : End Class
    Public Class Deklaracja : Inherits ObiektERP : Public Pracownik As New Pracownik : End Class
    Public Class Wyplata : Inherits ObiektERP : End Class
    Public Class NIP : Public NipE, NIPKraj As Object : End Class
    Public Class Kontrahenci : Inherits ClientCollectionClass : End Class

    Public Class IAdres
        Public Kraj, Wojewodztwo, Powiat, Gmina, Ulica, NrDomu, NrLokalu, Miasto, KodPocztowy, KodPocztowyZKreska, Poczta, Dodatkowe As Object
    End Class

    Public Class Kontrahent
        Inherits IPodmiot
        Public Akronim, Nazwa1, Nazwa2, Nazwa3, Pesel, Email, Telefon, OsNazwisko, Finalny, Export, PowiazanyUoV, Kategoria, PodatekVAT, AwfZgoda, AwfZgodaData, ZgodaNaEFaktury, FPlID, EAN, Grupa, TerminPlat, Termin As Object
        Public NumerNIP As New NIP, Adres As New IAdres
        Public Przedstawiciele As ClientCollectionClass = Kolekcja(GetType(Przedstawiciel)), Atrybuty As ClientCollectionClass = Kolekcja(GetType(CDNTwrb1.DokAtrybutClass)), SchematyPlatnosci As ClientCollectionClass = Kolekcja(GetType(SchematPlatnosci))

        ''' <summary>The code as a filter (Knt_Kod) names it: the contractor's Akronim.</summary>
        Public Property Kod As Object
            Get
                Return Akronim
            End Get
            Set(value As Object)
                Akronim = value
            End Set
        End Property
    End Class

    Public Class Przedstawiciel
        Inherits ObiektERP
        Public Tytul, Nazwisko, Plec, Email, Telefon, TelefonSms, GSM, Domyslny As Object
        Public Adres As New IAdres
    End Class

End Namespace

Namespace CDNHlmn

    Public Class DokumentyHaMag : Inherits ClientCollectionClass : End Class
    Public Class ElementAtrybut : Inherits ObiektERP : Public DeAId As Object : End Class
    Public Class ElementAtrybutClass : Inherits ElementAtrybut : Public Kod, Wartosc As Object : End Class
    Public Class KwotaCelnaElement : Inherits ObiektERP : Public Nazwa As Object = "", WartoscPLN, WplywNaPlatnosc As Object : End Class
    Public Class KSeFPodmiot3Class : Inherits ObiektERP : Public PodmiotTyp, PodmiotId, RolaPodmiotu As Object : End Class

    Public Class DokumentHaMag
        Inherits ObiektERP
        Public NumerObcy As Object = ""
        Public Rodzaj, TypDokumentu, OryginalID, Korekta, Bufor, DataDok, DataSprzedazy, DataWys, FormaPlatnosci, Termin, Podmiot, Odbiorca, Platnik, Kategoria, KategoriaOpis, Uwagi As Object
        Public PodNazwa1, PodNazwa2, PodNazwa3, PodNipE, PodNipKraj, OdbNazwa1, OdbNazwa2, OdbNazwa3, OdbNipE, OdbNipKraj, OdbTelefon, OdbEmail, NumerPelnyPrw, BlokadaPlatnosci, TypNB, Finalny, Export As Object
        Public TypSubElementu, PlatnikRachunekLp, PlatnikRachunekNr, MagazynZrodlowyID, MagazynDocelowyID, WalutaSymbol, NumerKursu, KursL As Object
        Public PodAdres As New CDNHeal.IAdres, OdbAdres As New CDNHeal.IAdres, Numerator As New OP_KASBOLib.NumeratorClass
        Public Elementy As ClientCollectionClass = Kolekcja(GetType(ElementHaMag)), Atrybuty As ClientCollectionClass = Kolekcja(GetType(CDNTwrb1.DokAtrybutClass)), KSeFPodmioty3 As ClientCollectionClass = Kolekcja(GetType(KSeFPodmiot3Class))
        Public Zaliczki As ClientCollectionClass = Kolekcja(GetType(DokumentHaMag)), Relacje As New RelacjeHaMag With {.Typ = GetType(DokumentHaMag), .Wlasciciel = Me}

        Public ReadOnly Property PodID As Integer
            Get
                Return If(Podmiot Is Nothing, 0, Podmiot.ID)
            End Get
        End Property

        ''' <summary>Symbol/number/register of the document's numerator, the parts that are set.</summary>
        Public ReadOnly Property NumerPelny As String
            Get
                Return String.Join("/", {Numerator.DefinicjaDokumentu?.Symbol, Numerator.NumerNr, Numerator.Rejestr}.Select(Function(x) Convert.ToString(x)).Where(Function(x) x <> "" AndAlso x <> "0"))
            End Get
        End Property

        ''' <summary>Sum of quantity times price over the lines.</summary>
        Public ReadOnly Property RazemBruttoWal As Double
            Get
                Return Elementy.Cast(Of ElementHaMag).Sum(Function(e) CDbl(e.IloscJM * e.CenaWWD))
            End Get
        End Property

        ''' <summary>An advance invoice gets one line of the advance's amount.</summary>
        Public Sub RozdzielZaliczki(Kwota As Double)
            Dim _Element As ElementHaMag = Elementy.AddNew()
            _Element.IloscJM = 1
            _Element.CenaWWD = Kwota
        End Sub
    End Class

    Public Class ElementHaMag
        Inherits ObiektERP
        Public TowarKod, TowarID, TowarNazwa, TowarOpis, IloscJM, JM, MagID, Cena0, CenaWWD, Rabat, Kategoria, KategoriaOpis, Stawka, Flaga, Lp, LpPow As Object
        Public TraElemKwotyCelne As ClientCollectionClass = Kolekcja(GetType(KwotaCelnaElement)), Atrybuty As ClientCollectionClass = Kolekcja(GetType(ElementAtrybutClass))
        Private _Dostawy As ClientCollectionClass = Kolekcja(GetType(DostawaElem))

        Public ReadOnly Property Dostawy As ClientCollectionClass
            Get
                Return _Dostawy
            End Get
        End Property

        ''' <summary>The product code as a filter (TrE_TwrKod) names it.</summary>
        Public Property TwrKod As Object
            Get
                Return TowarKod
            End Get
            Set(value As Object)
                TowarKod = value
            End Set
        End Property

        Public Sub UstawNazweTowaru(Nazwa As String)
            TowarNazwa = Nazwa
        End Sub

        ''' <summary>The stand-in keeps no warehouse stock, so the list of deliveries starts empty.</summary>
        Public Sub UstawDostawy()
            _Dostawy = Kolekcja(GetType(DostawaElem))
        End Sub

        ''' <summary>Drops the deliveries no quantity was given for.</summary>
        Public Sub UsunDostawy()
            For Each _d As DostawaElem In _Dostawy
                If Not _d.Ilosc > 0 Then _Dostawy.Delete(_d)
            Next
        End Sub

        ''' <summary>Nothing to recompute: the customs amounts hold only what was set on them.</summary>
        Public Sub PrzeliczKwotyCelne()
        End Sub
    End Class

    Public Class DostawaElem
        Inherits ObiektERP
        Public TrSIdDost, IloscDostepna, JM, Ilosc As Object
        Public Cecha1_DeAId, Cecha1_Format, Cecha1_Wartosc As Object, Cecha1_Kod As Object = "", Cecha1_WartoscSformatowana As Object = ""
        Public Cecha2_DeAId, Cecha2_Format, Cecha2_Wartosc As Object, Cecha2_Kod As Object = "", Cecha2_WartoscSformatowana As Object = ""
        Public Cecha3_DeAId, Cecha3_Format, Cecha3_Wartosc As Object, Cecha3_Kod As Object = "", Cecha3_WartoscSformatowana As Object = ""
        Public Cecha4_DeAId, Cecha4_Format, Cecha4_Wartosc As Object, Cecha4_Kod As Object = "", Cecha4_WartoscSformatowana As Object = ""
        Public Cecha5_DeAId, Cecha5_Format, Cecha5_Wartosc As Object, Cecha5_Kod As Object = "", Cecha5_WartoscSformatowana As Object = ""
        Public Cecha6_DeAId, Cecha6_Format, Cecha6_Wartosc As Object, Cecha6_Kod As Object = "", Cecha6_WartoscSformatowana As Object = ""
        Public Cecha7_DeAId, Cecha7_Format, Cecha7_Wartosc As Object, Cecha7_Kod As Object = "", Cecha7_WartoscSformatowana As Object = ""
        Public Cecha8_DeAId, Cecha8_Format, Cecha8_Wartosc As Object, Cecha8_Kod As Object = "", Cecha8_WartoscSformatowana As Object = ""
        Public Cecha9_DeAId, Cecha9_Format, Cecha9_Wartosc As Object, Cecha9_Kod As Object = "", Cecha9_WartoscSformatowana As Object = ""
        Public Cecha10_DeAId, Cecha10_Format, Cecha10_Wartosc As Object, Cecha10_Kod As Object = "", Cecha10_WartoscSformatowana As Object = ""
    End Class

    ''' <summary>
    ''' The documents made from a document (AgregujDokumenty). Its recordset has a row per made document: TrR_TrRID,
    ''' TrR_TrNID (this document), TrR_TrNTyp, TrR_FaTyp (the made document's type), TrR_FaID (its ID).
    ''' </summary>
    Public Class RelacjeHaMag
        Inherits ClientCollectionClass
        Friend ReadOnly Dokumenty As New List(Of DokumentHaMag)

        Public Overrides ReadOnly Property Recordset As Object
            Get
                Dim _Tabela As New DataTable, _Dok As DokumentHaMag = Wlasciciel
                For Each _Kolumna In {"TrR_TrRID", "TrR_TrNID", "TrR_TrNTyp", "TrR_FaTyp", "TrR_FaID"}
                    _Tabela.Columns.Add(_Kolumna, GetType(Integer))
                Next
                For Each _d In Dokumenty
                    _Tabela.Rows.Add(_Tabela.Rows.Count + 1, _Dok.ID, _Dok.TypDokumentu, _d.TypDokumentu, _d.ID)
                Next
                Return New ADODB.RecordsetClass(_Tabela)
            End Get
        End Property
    End Class

    Public Class SerwisHaMagClass
        Inherits ObiektERP

        Public Sub AgregujDokumenty(TypZrodla As Integer, Dokumenty As Object, Opcje As Integer, TypDocelowy As Integer)
            AgregujDokumenty2(TypZrodla, Dokumenty, Opcje, TypDocelowy, 0, 0, 0)
        End Sub

        ''' <summary>
        ''' Makes one document of type TypDocelowy out of the documents whose IDs the recordset Dokumenty holds: the values
        ''' of the first, the lines of all. The new document has its ID at once.
        ''' </summary>
        Public Sub AgregujDokumenty2(TypZrodla As Integer, Dokumenty As Object, Opcje As Integer, TypDocelowy As Integer, ByRef NrDokumentu As Integer, ByRef Blad As Integer, ByRef NowyTrNID As Integer)
            Dim _Kolekcja = Sesja.CreateObject("CDN.DokumentyHaMag"), _Id = Dokumenty.GetRows()
            Dim _Nowy As DokumentHaMag = _Kolekcja.AddNew()
            For _i = 0 To UBound(_Id, 2)
                Dim _Zrodlo As DokumentHaMag = _Kolekcja.Item("TrN_TrNID = " & _Id(0, _i))
                If _i = 0 Then Kopiuj(_Zrodlo, _Nowy)
                For Each _e In _Zrodlo.Elementy
                    Kopiuj(_e, _Nowy.Elementy.AddNew())
                Next
            Next
            _Nowy.TypDokumentu = TypDocelowy
            _Nowy.Rodzaj = TypDocelowy * 1000
            Sesja.NadajID(_Nowy)
            For _i = 0 To UBound(_Id, 2)
                DirectCast(_Kolekcja.Item("TrN_TrNID = " & _Id(0, _i)), DokumentHaMag).Relacje.Dokumenty.Add(_Nowy)
            Next
            NowyTrNID = _Nowy.ID
            Blad = 0
        End Sub

        Private Shared Sub Kopiuj(Z As Object, Na As Object)
            For Each _p In Z.GetType.GetFields
                If _p.FieldType Is GetType(Object) Then _p.SetValue(Na, _p.GetValue(Z))
            Next
        End Sub
    End Class

End Namespace

Namespace CDNLib

    ''' <summary>Print variables by name; adding a name again replaces its value.</summary>
    Public Class Dictionary
        Inherits Collections.Generic.Dictionary(Of Object, Object)
        Public Shadows Sub Add(Klucz As Object, Wartosc As Object)
            Me(Klucz) = Wartosc
        End Sub
    End Class

    Public Class ZmiennaDyn : Inherits ObiektERP : Public Nazwa, Wartosc As Object : End Class

    Public Class WydrFormat
        Inherits ObiektERP
        Public OptimaObjectTypeInfo, DokumentTyp, DokumentID, WatekID, FiltrTPS, FiltrSQL, ZrodloID, Sortowanie, IloscKopii, Urzadzenie, FormatPlikuDocelowego, PlikDocelowy, EMAIL_ATTACHFILEPREFIX As Object
        Private ReadOnly Zapytania As New List(Of String)

        Public Sub DodajZapytanieAktualizacjiDanychRecordsetu(Zapytanie As String)
            Zapytania.Add(Zapytanie)
        End Sub

        ''' <summary>The stand-in has no report engine: it writes the print's definition and variables as text to PlikDocelowy.</summary>
        Public Sub Wykonaj(Zmienne As Dictionary)
            IO.File.WriteAllLines(CStr(PlikDocelowy), {CStr("Wydruk " & ID & " (ZrodloID " & ZrodloID & "), filtr: " & FiltrSQL)}.Concat(Zapytania).Concat(Zmienne.Values.Select(Function(z) CStr(z.Nazwa & " = " & z.Wartosc))))
        End Sub
    End Class

End Namespace

Namespace CDNTwrb1

    Public Class Towary : Inherits ClientCollectionClass : End Class
    Public Class DaneBinarne : Inherits ClientCollectionClass : End Class
    Public Class DanaBinarnaClass : Inherits DanaBinarna : End Class
    Public Class Cena : Inherits ObiektERP : Public Numer, Aktualizacja, Marza, MarzaWStu, NazwaCeny, Offset, Wartosc As Object : End Class
    Public Class DefAtrybutClass : Inherits ObiektERP : Public Kod As Object : End Class
    Public Class DokAtrybutClass : Inherits ObiektERP : Public DeAId, Kod, Wartosc As Object : End Class
    Public Class TwrAtrybutClass : Inherits ObiektERP : Public DeAID, Kod, Wartosc, CzyObowiazkowyDostawy, CzyPrzenosicNaDostawy, CzyPrzenosic As Object : End Class
    Public Class SkladnikReceptury : Inherits ObiektERP : Public TwrID, MagID, JM, IloscJM As Object : End Class

    Public Class DanaBinarna
        Inherits ObiektERP

        ''' <summary>Writes the stored value (CDN.DaneBinarne.DAB_Wartosc of this ID in the company database) to the file.</summary>
        Public Sub PobierzWartoscEx(SciezkaPliku As String)
            Using _Polaczenie As New SqlClient.SqlConnection(Sesja.Connection.ConnectionString), _Polecenie As New SqlClient.SqlCommand("SELECT DAB_Wartosc FROM CDN.DaneBinarne WHERE DAB_DABID = @ID", _Polaczenie)
                _Polecenie.Parameters.AddWithValue("@ID", ID)
                _Polaczenie.Open()
                IO.File.WriteAllBytes(SciezkaPliku, _Polecenie.ExecuteScalar())
            End Using
        End Sub
    End Class

    Public Class Receptura
        Inherits ObiektERP
        Public Kod, Nazwa, Ilosc, JM, Domyslna, Opis As Object
        Public Skladniki As ClientCollectionClass = Kolekcja(GetType(SkladnikReceptury))
    End Class

    Public Class Towar
        Inherits ObiektERP
        Public Kod As Object = ""
        Public Nieaktywny, EdycjaOpisu, EdycjaNazwy, JMCalkowite, SplitPay, KV7ID, KodDostawcy, EAN, NumerKat, TwGGIDNumer, Produkt, Typ, Nazwa, Opis, Stawka, StawkaZak, Flaga, FlagaZak, JM As Object
        Public Ceny As ClientCollectionClass = Kolekcja(GetType(Cena)), Atrybuty As ClientCollectionClass = Kolekcja(GetType(TwrAtrybutClass))
        Private ReadOnly Receptury As ClientCollectionClass = Kolekcja(GetType(Receptura))

        Public Function RecepturyColl() As ClientCollectionClass
            Return Receptury
        End Function
    End Class

End Namespace

Namespace OP_KASBOLib

    Public Class FormyPlatnosci : Inherits ClientCollectionClass : End Class
    Public Class Rachunki : Inherits ClientCollectionClass : End Class
    Public Class RaportyKB : Inherits ClientCollectionClass : End Class
    Public Class ZapisyKB : Inherits ClientCollectionClass : End Class
    Public Class ZdarzeniaKB : Inherits ClientCollectionClass : End Class
    Public Class KartaKr : Inherits ObiektERP : End Class
    Public Class DokumentKK : Inherits ObiektERP : Public PodmiotID As Object : End Class
    Public Class ZdarzenieKB : Inherits ObiektERP : Public PodmiotID, DokumentTyp, DokumentID, KwotaSys, KwotaRozSys As Object : End Class
    Public Class FormaPlatnosci : Inherits ObiektERP : Public Nazwa, Typ, Rachunek, Termin, Nieaktywny As Object : End Class
    Public Class RaportKB : Inherits ObiektERP : Public Rachunek, NumerObcy, DataOtw, DataZam, Zamkniety As Object : End Class
    Public Class INumerator : Public DefinicjaDokumentu As CDNHeal.DefinicjaDokumentu : End Class
    Public Class Numerator : Inherits INumerator : Public Rejestr As Object, NumerNr As Object = 0 : End Class
    Public Class NumeratorClass : Inherits Numerator : End Class

    Public Class Rachunek
        Inherits ObiektERP
        Public Akronim, Symbol, Nazwa, Bank, RachunekNr, IBAN, KartaKr, KartaKrDW, Waluta, KursL, KursM, SaldoBO, SaldoBOSys, BRpOkres, Typ, LimitKredytu As Object
        Public OprocRachunku, OprocKredytu, OprocKarne, KaraZaPrzekr, NumeryObce, KontoPrzeciwstawne, Nieaktywny, MagazynWalut, KursHistorycznyMW, RozKur2SumaMW As Object
    End Class

    Public Class ZapisKB
        Inherits ObiektERP
        Public RelTyp, RelID, RaportKB, Rachunek, Typ, KartaKr, KartaKrNr, KartaKrDW, NumerObcy, PodTypZrodla, Podmiot, PodmiotRachunekLp, Bank, RachunekNr, IBAN, Nazwa1, Nazwa2, Nazwa3 As Object
        Public Kategoria, DataDok, KwotaSys, Kwota, Waluta, WalutaDok, KursL, KursM, Kierunek, Rozliczono, DataKur, Opis, KontoPrzeciwstawne, MagazynWalut, WgKursuMW, Wynagrodzenie, KolumnaKPR As Object
        Public Numerator As New NumeratorClass
        Public RozliczeniaKB As ClientCollectionClass = Kolekcja(GetType(RozliczenieKBClass))
    End Class

    Public Class RozliczenieKBClass
        Inherits ObiektERP
        Public Kwota As Object

        ''' <summary>Settles Kwota of the event by the entry: the event's settled amount grows by it.</summary>
        Public Sub UstawDokumentyKBiKwoteRoz(Zdarzenie As ZdarzenieKB, Zapis As ZapisKB, Kwota As Double, Tryb As Integer)
            Me.Kwota = Kwota
            Zdarzenie.KwotaRozSys += Kwota
        End Sub
    End Class

End Namespace
