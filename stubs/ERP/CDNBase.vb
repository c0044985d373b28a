' Stand-in for the ERP's COM API (not the real product): the application and its login, the session, the base of the ERP's
' objects and the collection that holds them. There is no COM here: CreateObject maps a ProgID to a class of this assembly,
' and what a session holds lives in memory until the session ends.
Namespace CDNBase

    Public Class Application
        Public HASPServerCommandLine As String
        ' The stand-in has no HASP key: nothing to report and no key number.
        Public HASPErrorDesc As String = ""
        Public HASPKeyNumber, HASPKeyNumberEx As Integer
        Friend Zalogowany As ILogin

        ''' <summary>
        ''' Logs the operator in when the pair is listed in appSettings ERP_Operatorzy ("OPERATOR:haslo;OP2:haslo2"; the operator
        ''' is compared without case, the password exactly). Any other pair throws, and so does a company whose database
        ''' (appSettings ERP_Polaczenie, {0} = company) can't be opened. Module flags are not checked.
        ''' </summary>
        Public Function Login(Kod As String, Haslo As String, Baza As String, ParamArray Moduly() As Object) As ILogin
            For Each _Para In (ConfigurationManager.AppSettings("ERP_Operatorzy") & "").Split(";"c)
                Dim _p = _Para.Trim.Split(New Char() {":"c}, 2)
                If _p.Length = 2 AndAlso String.Equals(_p(0).Trim, Kod, StringComparison.OrdinalIgnoreCase) AndAlso _p(1) = Haslo Then
                    Dim _Firma As New Firma With {.Database = Baza}
                    Try
                        Using _Baza As New SqlClient.SqlConnection(_Firma.Polaczenie)
                            _Baza.Open()
                        End Using
                    Catch ex As Exception
                        Throw New Exception("Nie można otworzyć bazy firmy " & Baza & ".")
                    End Try
                    Zalogowany = New ILogin With {.Aplikacja = Me, .Firm = _Firma}
                    Return Zalogowany
                End If
            Next
            Throw New Exception("Nieprawidłowy operator lub hasło.")
        End Function

        Public Function LoginSubscription(Kod As String, Haslo As String, Baza As String, ParamArray Moduly() As Object) As ILogin
            Return Login(Kod, Haslo, Baza)
        End Function

        ''' <summary>The stand-in knows no subscription keys.</summary>
        Public Function IsSubscriptionKeyTypeForCompany(Kod As String, Baza As String) As Integer
            Return 0
        End Function

        Public Sub LoginOut()
            Zalogowany = Nothing
        End Sub

        Public Sub UnlockApp()
            Zalogowany = Nothing
        End Sub
    End Class

    Public Class ApplicationClass : Inherits Application : End Class

    Public Class ILogin
        Public Firm As Firma
        Friend Aplikacja As Application

        Public Function CreateSession() As AdoSession
            If Aplikacja.Zalogowany IsNot Me Then Throw New Exception("Operator nie jest zalogowany.")
            Return New AdoSessionClass With {.Login = Me}
        End Function
    End Class

    ''' <summary>The company logged in to; Database is the company name given to Login.</summary>
    Public Class Firma
        Public Database As String

        ''' <summary>Its database: appSettings ERP_Polaczenie (a SqlClient connection string), {0} = company name.</summary>
        Friend ReadOnly Property Polaczenie As String
            Get
                Return String.Format(ConfigurationManager.AppSettings("ERP_Polaczenie") & "", Database)
            End Get
        End Property
    End Class

    Public Class AdoSession
        Public Login As ILogin
        ' Collections by element type, so every ProgID of one kind of object gives the same objects.
        Private ReadOnly Kolekcje As New Dictionary(Of Type, ClientCollectionClass)
        Friend ReadOnly Obiekty As New List(Of ObiektERP)

        ' ProgID -> {collection, element} or {object}
        Private Shared ReadOnly Klasy As New Dictionary(Of String, Type())(StringComparer.OrdinalIgnoreCase) From {
            {"ADODB.Recordset", {GetType(ADODB.Recordset)}},
            {"CDN.SerwisHaMag", {GetType(CDNHlmn.SerwisHaMagClass)}},
            {"CDN.WydrFormat", {GetType(CDNLib.WydrFormat)}},
            {"CDN.ZmiennaDyn", {GetType(CDNLib.ZmiennaDyn)}},
            {"CDNLib.Dictionary", {GetType(CDNLib.Dictionary)}},
            {"CDN.Banki", {GetType(ClientCollectionClass), GetType(CDNHeal.IBank)}},
            {"CDN.DaneBinarne", {GetType(CDNTwrb1.DaneBinarne), GetType(CDNTwrb1.DanaBinarnaClass)}},
            {"CDN.DefAtrybuty", {GetType(ClientCollectionClass), GetType(CDNTwrb1.DefAtrybutClass)}},
            {"CDN.DefinicjeDokumentow", {GetType(ClientCollectionClass), GetType(CDNHeal.DefinicjaDokumentu)}},
            {"CDN.DokumentyHaMag", {GetType(CDNHlmn.DokumentyHaMag), GetType(CDNHlmn.DokumentHaMag)}},
            {"CDN.DokumentyKK", {GetType(ClientCollectionClass), GetType(OP_KASBOLib.DokumentKK)}},
            {"CDN.FormyPlatnosci", {GetType(OP_KASBOLib.FormyPlatnosci), GetType(OP_KASBOLib.FormaPlatnosci)}},
            {"CDN.Karty", {GetType(ClientCollectionClass), GetType(OP_KASBOLib.KartaKr)}},
            {"CDN.Kategorie", {GetType(ClientCollectionClass), GetType(CDNHeal.Kategoria)}},
            {"CDN.Kontrahenci", {GetType(CDNHeal.Kontrahenci), GetType(CDNHeal.Kontrahent)}},
            {"CDN.Pracownicy", {GetType(ClientCollectionClass), GetType(CDNHeal.Pracownik)}},
            {"CDN.Rachunki", {GetType(OP_KASBOLib.Rachunki), GetType(OP_KASBOLib.Rachunek)}},
            {"CDN.RaportyKB", {GetType(OP_KASBOLib.RaportyKB), GetType(OP_KASBOLib.RaportKB)}},
            {"CDN.Towary", {GetType(CDNTwrb1.Towary), GetType(CDNTwrb1.Towar)}},
            {"CDN.Waluty", {GetType(ClientCollectionClass), GetType(CDNHeal.Waluta)}},
            {"CDN.ZapisyKB", {GetType(OP_KASBOLib.ZapisyKB), GetType(OP_KASBOLib.ZapisKB)}},
            {"CDN.ZdarzeniaKB", {GetType(OP_KASBOLib.ZdarzeniaKB), GetType(OP_KASBOLib.ZdarzenieKB)}},
            {"CDNDeklaracje.Deklaracje", {GetType(ClientCollectionClass), GetType(CDNHeal.Deklaracja)}},
            {"CDNWyplaty.Wyplaty", {GetType(ClientCollectionClass), GetType(CDNHeal.Wyplata)}}}

        ''' <summary>A collection (the same one for the session) or a new object for the ProgID.</summary>
        Public Function CreateObject(ProgID As String, Optional Kontekst As Object = Nothing) As Object
            If Not Klasy.ContainsKey(ProgID) Then Throw New Exception("Nieprawidłowy ciąg klasy: " & ProgID)
            Dim _t = Klasy(ProgID)
            If _t.Length = 1 Then
                Dim _o = Activator.CreateInstance(_t(0))
                If TypeOf _o Is ObiektERP Then DirectCast(_o, ObiektERP).Sesja = Me
                Return _o
            End If
            If Not Kolekcje.ContainsKey(_t(1)) Then
                Dim _k As ClientCollectionClass = Activator.CreateInstance(_t(0))
                _k.Typ = _t(1)
                _k.SesjaKolekcji = Me
                Kolekcje(_t(1)) = _k
            End If
            Return Kolekcje(_t(1))
        End Function

        ''' <summary>Keeps the session's objects; new ones get an ID.</summary>
        Public Sub Save()
            For Each _o In Obiekty.ToArray
                If _o.ID = 0 Then NadajID(_o)
            Next
        End Sub

        ''' <summary>IDs are numbered from 1 per type.</summary>
        Friend Sub NadajID(Obiekt As ObiektERP)
            Obiekt.ID = 1 + Obiekty.Where(Function(o) o.GetType Is Obiekt.GetType).Max(Function(o) o.ID)
        End Sub

        ''' <summary>The company database (Firma.Polaczenie).</summary>
        Public ReadOnly Property Connection As ADODB.Connection
            Get
                Return New ADODB.Connection With {.ConnectionString = Login.Firm.Polaczenie}
            End Get
        End Property

        Public Sub Dispose()
            Kolekcje.Clear()
            Obiekty.Clear()
        End Sub
    End Class

    Public Class AdoSessionClass : Inherits AdoSession : End Class

    ''' <summary>Base of the ERP's objects.</summary>
    Public Class ObiektERP
        Public Property ID As Integer
        Friend Sesja As AdoSession

        ''' <summary>A collection of this object holding elements of type T.</summary>
        Protected Function Kolekcja(T As Type) As ClientCollectionClass
            Return New ClientCollectionClass With {.Typ = T, .Wlasciciel = Me}
        End Function
    End Class

    ''' <summary>
    ''' Holds objects of one type. Item takes an ordinal (from 0) or a filter such as " Knt_KntID = 5 and DDf_Symbol = 'FA' ":
    ''' the column after the table prefix names the member ("Knt_KntID" -> ID, "DDf_Symbol" -> Symbol). An object the filter
    ''' does not find stands for a stored row: it is made with the filter's values (an error if the type lacks a member).
    ''' </summary>
    Public Class ClientCollectionClass
        Implements IEnumerable
        Friend Typ As Type = GetType(ObiektERP), Wlasciciel As ObiektERP, SesjaKolekcji As AdoSession
        Private ReadOnly Lista As New List(Of Object)

        Private ReadOnly Property Sesja As AdoSession
            Get
                Return If(SesjaKolekcji, Wlasciciel?.Sesja)
            End Get
        End Property

        Public Function AddNew() As Object
            Return Dodaj(Activator.CreateInstance(Typ))
        End Function

        Private Function Dodaj(Obiekt As ObiektERP) As ObiektERP
            Obiekt.Sesja = Sesja
            Lista.Add(Obiekt)
            Sesja?.Obiekty.Add(Obiekt)
            Return Obiekt
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If Not TypeOf Index Is String Then Return Lista(CInt(Index))
                Dim _w = Warunki(Index)
                Dim _z = Lista.FirstOrDefault(Function(o) Pasuje(o, _w))
                If _z IsNot Nothing Then Return _z
                Dim _n As ObiektERP = Activator.CreateInstance(Typ)
                Try
                    For Each _c In _w
                        CallByName(_n, _c(0), CallType.Let, _c(1))
                    Next
                Catch ex As Exception
                    Throw New Exception("Nie znaleziono obiektu (" & Index & ").")
                End Try
                Dodaj(_n)
                If _n.ID = 0 AndAlso Sesja IsNot Nothing Then Sesja.NadajID(_n)
                Return _n
            End Get
        End Property

        ''' <summary>Deletes an object, the object at an ordinal, or every object a filter finds.</summary>
        Public Sub Delete(Index As Object)
            For Each _o In If(TypeOf Index Is String, Lista.Where(Function(o) Pasuje(o, Warunki(Index))).ToArray, {If(TypeOf Index Is ObiektERP, Index, Lista(CInt(Index)))})
                Lista.Remove(_o)
                Sesja?.Obiekty.Remove(_o)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Lista.Count
            End Get
        End Property

        ''' <summary>Only a document's relations (CDNHlmn.RelacjeHaMag) have rows to hand out as a recordset.</summary>
        Public Overridable ReadOnly Property Recordset As Object
            Get
                Throw New NotSupportedException("Kolekcja nie ma zestawu rekordów.")
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Lista.ToArray.GetEnumerator
        End Function

        ' " A_AID = 5 and A_Kod = 'x''y' " -> {{"ID","5"},{"Kod","x'y"}}
        Private Shared Function Warunki(Filtr As String) As List(Of String())
            Dim _w As New List(Of String()), _koniec As Integer
            For Each _m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(Filtr, "\G\s*(\w+?)_(\w+)\s*=\s*(?:'((?:[^']|'')*)'|([^\s']+))\s*(?:and\b|$)", Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim _nazwa = _m.Groups(2).Value
                If _nazwa.StartsWith(_m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then _nazwa = _nazwa.Substring(_m.Groups(1).Length)
                _w.Add({_nazwa, If(_m.Groups(3).Success, _m.Groups(3).Value.Replace("''", "'"), _m.Groups(4).Value)})
                _koniec = _m.Index + _m.Length
            Next
            If _w.Count = 0 OrElse _koniec < Filtr.Length Then Throw New ArgumentException("Nieprawidłowy filtr: " & Filtr)
            Return _w
        End Function

        Private Shared Function Pasuje(Obiekt As Object, Warunki As List(Of String())) As Boolean
            For Each _c In Warunki
                Try
                    If Not String.Equals(Convert.ToString(CallByName(Obiekt, _c(0), CallType.Get)), _c(1), StringComparison.OrdinalIgnoreCase) Then Return False
                Catch ex As MissingMemberException
                    Return False
                End Try
            Next
            Return True
        End Function
    End Class

End Namespace
