' Creates, edits and deletes production recipes of goods and their components through the CDN COM
' objects (CDNTwrb1, CDNBase), driven by key/value lists decoded from JSON strings. Each public
' function follows the same shape: log the call, log in with Logowanie_Do_Optimy, work on the
' shared Sesja object, call Sesja.Save, log out with Wylogowanie_Z_Optimy, and return either
' Return_OK_Tekst with a small JSON id or Return_Blad with a message. The edit and delete
' functions first read the owning product id (and, for components, the recipe id) from
' CDN.ProdReceptury and CDN.ProdSkladniki with Tabela_Select_Local, because the objects are
' reached only through a product's RecepturyColl collection. In decoded entries, item 1 holds the
' field key, compared case-insensitively, and item 2 holds its value. Entries with an empty value
' are skipped, so a field cannot be set to an empty string here.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Security.Cryptography
Imports System.Web.HttpUtility
Imports CDNBase
Imports ADODB

Imports CDNKsiez 'ZOSTAWIAM
Imports CDNTwrb1
Imports CDNCdn

Partial Module GenerujDokumenty

#Region "Towar_Receptura"

    ''' <summary>
    ''' Adds a recipe to a product and, optionally, its components. Entries are applied in list
    ''' order: the PdR_TwrId entry replaces the placeholder Receptura with a new item of that
    ''' product's recipe collection, so header fields listed before it land on the discarded
    ''' placeholder. Returns {"PdR_PdRId":&lt;id&gt;} read after Save. If the header list holds two
    ''' PdR_TwrId entries, AddNew runs twice and only the last recipe's id is returned.
    ''' </summary>
    Function Towar_Receptura_dodaj(_JSON_Nag As String, _JSON_Elem As String, ByVal _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        ' The JSON strings are trimmed only for the log line. Trim on a Nothing argument throws
        ' here, outside the Try, so the exception reaches the caller and no login happens.
        _writeFileLOG("TWR_receptura_dodaj(_JSON_Nag:=" & _JSON_Nag.Trim() & " ; _JSON_Elem:=" & _JSON_Elem.Trim() & ")", _form)
        ' Any result other than _Odp_OK is returned to the caller unchanged, with no further work.
        Dim _Login As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Login = _Odp_OK Then

            Dim Towary As CDNTwrb1.Towary = Sesja.CreateObject("CDN.Towary")
            Dim Towar As CDNTwrb1.Towar

            Dim Kolekcja As CDNBase.ClientCollectionClass
            ' Placeholder, so that field assignments made before PdR_TwrId don't hit Nothing. It
            ' is never added to a collection.
            Dim Receptura As CDNTwrb1.Receptura = New CDNTwrb1.Receptura

            Try

                ' If decoding yields Nothing, For Each throws NullReferenceException, and the
                ' Catch turns it into an error result after logging out.
                Dim _LISTA_JSON_Nag As ArrayList = dekoduj_dane(_JSON_Nag)
                For Each ElementJSON As Object In _LISTA_JSON_Nag

                    If ElementJSON(2).ToString().Trim() <> "" Then
                        Dim _Opcja As String = ElementJSON(1).ToString().Trim().ToUpper()

                        If _Opcja = "PdR_TwrId".ToUpper() Then
                            ' CInt throws on non-numeric text such as "abc", which jumps to the
                            ' Catch before Save is reached.
                            Towar = Towary(" Twr_TwrID = " & CInt(ElementJSON(2).ToString().Trim()) & " ")
                            Kolekcja = Towar.RecepturyColl()
                            Receptura = Kolekcja.AddNew()
                        ElseIf _Opcja = "PdR_Kod".ToUpper() Then
                            Receptura.Kod = ElementJSON(2).ToString().Trim()
                        ElseIf _Opcja = "PdR_Nazwa".ToUpper() Then
                            Receptura.Nazwa = ElementJSON(2).ToString().Trim()
                        ElseIf _Opcja = "PdR_Ilosc".ToUpper() Then
                            ' Dots become commas, so "2.5" is assigned as "2,5".
                            Receptura.Ilosc = ElementJSON(2).ToString().Trim().Replace(".", ",")
                        ElseIf _Opcja = "PdR_JM".ToUpper() Then
                            Receptura.JM = ElementJSON(2).ToString().Trim()
                        ElseIf _Opcja = "PdR_Domyslna".ToUpper() Then
                            Receptura.Domyslna = ElementJSON(2).ToString().Trim()
                        ElseIf _Opcja = "PdR_Opis".ToUpper() Then
                            Receptura.Opis = ElementJSON(2).ToString().Trim()
                        End If
                    End If

                Next

                ' Unlike the header list, a Nothing component list is tolerated and simply adds no
                ' components.
                Dim _LISTA_JSON_Elem As ArrayList = dekoduj_dane(_JSON_Elem)
                If IsNothing(_LISTA_JSON_Elem) = False Then
                    ' Same placeholder role as Receptura: component fields listed before the first
                    ' PdS_TwrId go to this unattached object.
                    Dim Element As CDNTwrb1.SkladnikReceptury = New CDNTwrb1.SkladnikReceptury
                    For Each ElementJSON As Object In _LISTA_JSON_Elem
                        If ElementJSON(2).ToString().Trim() <> "" Then
                            Dim _Opcja As String = ElementJSON(1).ToString().Trim().ToUpper()

                            If _Opcja = "PdS_TwrId".ToUpper() Then
                                ' Each PdS_TwrId entry starts a new component. The list TwrId=5,
                                ' MagId=1, TwrId=7, IloscJM=2.5 gives one component for 5 with
                                ' MagID 1 and one for 7 with IloscJM 2,5.
                                Element = Receptura.Skladniki.AddNew()
                                Element.TwrID = CInt(ElementJSON(2).ToString().Trim())
                            ElseIf _Opcja = "PdS_MagId".ToUpper() Then
                                Element.MagID = CInt(ElementJSON(2).ToString().Trim())
                            ElseIf _Opcja = "PdS_Jm".ToUpper() Then
                                Element.JM = ElementJSON(2).ToString().Trim()
                            ElseIf _Opcja = "PdS_IloscJM".ToUpper() Then
                                Element.IloscJM = ElementJSON(2).ToString().Trim().Replace(".", ",")
                            End If

                        End If
                    Next
                End If

                ' Save runs once, after both lists are applied. Logout follows on both the success
                ' path and the error path.
                Sesja.Save()
                Wylogowanie_Z_Optimy(_form)
                ' The ID is read after Save, so it is the id the new recipe received when it was
                ' stored.
                Return _
                    Return_OK_Tekst("{" & """PdR_PdRId"":" & Receptura.ID & "}")

            Catch e As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(e.Message)
            End Try
        Else
            Return _Login
        End If
    End Function

    ''' <summary>
    ''' Changes the header fields of an existing recipe found by its id. The SQL lookup gives the
    ''' owning product, and that product's recipe collection is then filtered by PdR_PdRID to get
    ''' the object. Only Kod, Nazwa, Ilosc, JM, Domyslna and Opis are handled. A PdR_TwrId entry is
    ''' ignored, so the recipe stays with its product, and components are not touched.
    ''' </summary>
    Function Towar_Receptura_Zmien(_PdRId As Integer, _JSON_Nag As String, ByVal _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & "(_PdRId:=" & _PdRId & " ; _JSON_Nag:=" & _JSON_Nag.Trim() & ")", _form)
        Dim _Login As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Login = _Odp_OK Then

            Try

                ' Reads only PdR_TwrId for the requested recipe. Zero rows means the id doesn't
                ' exist, and the not-found branch below is taken.
                Dim Dane As DataTable = Tabela_Select_Local("PdR_TwrId", "CDN.ProdReceptury",
                    "PdR_PdRId = " & _PdRId, "", False, 0, 0)

                If Dane.Rows.Count > 0 Then


                    Dim Towary As CDNTwrb1.Towary = Sesja.CreateObject("CDN.Towary")
                    Dim Towar As CDNTwrb1.Towar = Towary("Twr_TwrID = " & Dane.Rows(0)("PdR_TwrId"))

                    Dim Kolekcja As CDNBase.ClientCollectionClass = Towar.RecepturyColl()
                    ' _PdRId is an Integer, so the filter text always contains a plain number.
                    Dim Receptura As CDNTwrb1.Receptura = Kolekcja(" PdR_PdRID = " & _PdRId)

                    Dim _LISTA_JSON_Nag As ArrayList = dekoduj_dane(_JSON_Nag)
                    For Each ElementJSON As Object In _LISTA_JSON_Nag

                        If ElementJSON(2).ToString().Trim() <> "" Then
                            Dim _Opcja As String = ElementJSON(1).ToString().Trim().ToUpper()

                            If _Opcja = "PdR_Kod".ToUpper() Then
                                Receptura.Kod = ElementJSON(2).ToString().Trim()
                            ElseIf _Opcja = "PdR_Nazwa".ToUpper() Then
                                Receptura.Nazwa = ElementJSON(2).ToString().Trim()
                            ElseIf _Opcja = "PdR_Ilosc".ToUpper() Then
                                ' Same dot-to-comma conversion as in Towar_Receptura_dodaj.
                                Receptura.Ilosc = ElementJSON(2).ToString().Trim().Replace(".", ",")
                            ElseIf _Opcja = "PdR_JM".ToUpper() Then
                                Receptura.JM = ElementJSON(2).ToString().Trim()
                            ElseIf _Opcja = "PdR_Domyslna".ToUpper() Then
                                Receptura.Domyslna = ElementJSON(2).ToString().Trim()
                            ElseIf _Opcja = "PdR_Opis".ToUpper() Then
                                Receptura.Opis = ElementJSON(2).ToString().Trim()
                            End If
                        End If

                    Next


                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{" & """PdR_PdRId"":" & Receptura.ID() & "}")

                Else
                    Wylogowanie_Z_Optimy(_form)
                    ' Logout also precedes this not-found result, so each exit of the Try is
                    ' paired with the login above.
                    Return Return_Blad("Brak receptury o _PdRId:=" & _PdRId)
                End If


            Catch e As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(e.Message)
            End Try
        Else
            Return _Login
        End If
    End Function

    ''' <summary>
    ''' Deletes a whole recipe. It uses the same product lookup as Towar_Receptura_Zmien, then calls
    ''' Kolekcja.Delete on the matched item and Save. Returns the requested id, not a value read
    ''' back from the object.
    ''' </summary>
    Function Towar_Receptura_Usun(_PdRId As Integer, ByVal _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & "(_PdRId:=" & _PdRId & ")", _form)
        Dim _Login As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Login = _Odp_OK Then

            Try

                Dim Dane As DataTable = Tabela_Select_Local("PdR_TwrId", "CDN.ProdReceptury",
                    "PdR_PdRID = " & _PdRId, "", False, 0, 0)

                If Dane.Rows.Count > 0 Then

                    Dim Towary As CDNTwrb1.Towary = Sesja.CreateObject("CDN.Towary")
                    Dim Towar As CDNTwrb1.Towar = Towary("Twr_TwrID = " & Dane.Rows(0)("PdR_TwrId"))

                    Dim Kolekcja As CDNBase.ClientCollectionClass = Towar.RecepturyColl()

                    Dim Receptura As Object = Kolekcja(" PdR_PdRID = " & _PdRId)

                    ' The deletion is done through the product's recipe collection and takes
                    ' effect with the Save that follows.
                    Kolekcja.Delete(Receptura)

                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{" & """PdR_PdRID"":" & _PdRId & "}")

                Else
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("Brak receptury o _PdRId:=" & _PdRId)
                End If

            Catch e As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(e.Message)
            End Try
        Else
            Return _Login
        End If
    End Function

    ''' <summary>
    ''' Changes one component, located by its PdS id. Two lookups climb from the component to its
    ''' recipe (PdS_PdRId) and from the recipe to its product (PdR_TwrId). The object path then goes
    ''' down again: product, recipe collection, recipe, and Skladniki filtered by PdS_PdSId. Returns
    ''' the parent recipe id, not the component id.
    ''' </summary>
    Function Towar_Receptura_Pozycja_Zmien(_PdSId As Integer, _JSON_Elem As String, ByVal _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & "(_PdSId:=" & _PdSId & " ; _JSON_Elem:=" & _JSON_Elem.Trim() & ")", _form)
        Dim _Login As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Login = _Odp_OK Then

            Try

                Dim Dane_PozycjiReceptury_Docelowej As DataTable = Tabela_Select_Local("PdS_PdSID, PdS_PdRId",
                    "CDN.ProdSkladniki", "PdS_PdSId = " & _PdSId, "", False, 0, 0)

                If Dane_PozycjiReceptury_Docelowej.Rows.Count > 0 Then

                    Dim Dane_Receptury_Docelowej As DataTable =
                            Tabela_Select_Local("PdR_TwrId", "CDN.ProdReceptury",
                                                "PdR_PdRId = " & Dane_PozycjiReceptury_Docelowej.Rows(0)("PdS_PdRId"),
                                                "", False, 0, 0)

                    If Dane_Receptury_Docelowej.Rows.Count > 0 Then

                        Dim Towary As CDNTwrb1.Towary = Sesja.CreateObject("CDN.Towary")
                        Dim Towar As CDNTwrb1.Towar = Towary("Twr_TwrID = " & Dane_Receptury_Docelowej.Rows(0)("PdR_TwrId"))

                        Dim Kolekcja As CDNBase.ClientCollectionClass = Towar.RecepturyColl()
                        Dim Receptura As CDNTwrb1.Receptura = Kolekcja(" PdR_PdRID = " & Dane_PozycjiReceptury_Docelowej.Rows(0)("PdS_PdRId"))

                        Dim _LISTA_JSON_Elem As ArrayList = dekoduj_dane(_JSON_Elem)
                        If IsNothing(_LISTA_JSON_Elem) = False Then
                            ' Fetched once, before the loop. Unlike in Towar_Receptura_dodaj, a
                            ' PdS_TwrId entry here changes the product of this same component
                            ' instead of starting a new one.
                            Dim Element As CDNTwrb1.SkladnikReceptury = CType(Receptura.Skladniki(" PdS_PdSId = " & _PdSId), CDNTwrb1.SkladnikReceptury)
                            For Each ElementJSON As Object In _LISTA_JSON_Elem
                                If ElementJSON(2).ToString().Trim() <> "" Then
                                    Dim _Opcja As String = ElementJSON(1).ToString().Trim().ToUpper()

                                    If _Opcja = "PdS_TwrId".ToUpper() Then
                                        Element.TwrID = CInt(ElementJSON(2).ToString().Trim())
                                    ElseIf _Opcja = "PdS_MagId".ToUpper() Then
                                        Element.MagID = CInt(ElementJSON(2).ToString().Trim())
                                    ElseIf _Opcja = "PdS_Jm".ToUpper() Then
                                        Element.JM = ElementJSON(2).ToString().Trim()
                                    ElseIf _Opcja = "PdS_IloscJM".ToUpper() Then
                                        ' Same dot-to-comma conversion, so "0.75" becomes "0,75".
                                        Element.IloscJM = ElementJSON(2).ToString().Trim().Replace(".", ",")
                                    End If

                                End If
                            Next
                        End If

                        Sesja.Save()
                        Wylogowanie_Z_Optimy(_form)
                        Return Return_OK_Tekst("{" & """PdR_PdRId"":" & Receptura.ID() & "}")
                    Else
                        Wylogowanie_Z_Optimy(_form)
                        ' The message names the recipe id read from the component row.
                        Return Return_Blad("Brak PdR_PdRId = " & Dane_PozycjiReceptury_Docelowej.Rows(0)("PdS_PdRId"))
                    End If
                Else
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("Brak pozycji receptury o _PdSId:=" & _PdSId)
                End If

            Catch e As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(e.Message)
            End Try
        Else
            Return _Login
        End If
    End Function

    ''' <summary>
    ''' Deletes one component, using the same two-step lookup as Towar_Receptura_Pozycja_Zmien, and
    ''' returns {"PdS_PdSID":&lt;id&gt;}.
    ''' </summary>
    Function Towar_Receptura_Pozycja_Usun(_PdSId As Integer, ByVal _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & "(_PdSId:=" & _PdSId & ")", _form)
        Dim _Login As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Login = _Odp_OK Then

            Try
                ' Musze znac id receptury zawartej w tym wierszu by pozniej sprawdzic czy ta pozycja w ogole istnieje

                Dim Dane_Nagłówka As DataTable = Tabela_Select_Local("PdS_PdRId", "CDN.ProdSkladniki",
                                                                       "PdS_PdSID = " & _PdSId, "", False, 0, 0)

                If Dane_Nagłówka.Rows.Count > 0 Then

                    Dim Dane_Receptury As DataTable =
                            Tabela_Select_Local("PdR_TwrId", "CDN.ProdReceptury",
                                                "PdR_PdRID = " & Dane_Nagłówka.Rows(0)("PdS_PdRId"), "", False, 0, 0)

                    If Dane_Receptury.Rows.Count > 0 Then

                        Dim Towary As CDNTwrb1.Towary = Sesja.CreateObject("CDN.Towary")
                        Dim Towar As CDNTwrb1.Towar = Towary("Twr_TwrID = " & Dane_Receptury.Rows(0)("PdR_TwrId"))

                        Dim Kolekcja As CDNBase.ClientCollectionClass = Towar.RecepturyColl()

                        Dim Receptura As Object = Kolekcja(" PdR_PdRID = " & Dane_Nagłówka.Rows(0)("PdS_PdRId"))

                        Dim KolekcjaSkladniki As CDNBase.ClientCollectionClass = CType(Receptura, CDNTwrb1.Receptura).Skladniki
                        ' Delete is called on the recipe's Skladniki collection, not on the
                        ' product's recipe collection, so the recipe itself remains.
                        KolekcjaSkladniki.Delete(KolekcjaSkladniki(" PdS_PdSID = " & _PdSId & " "))

                        Sesja.Save()
                        Wylogowanie_Z_Optimy(_form)
                        Return Return_OK_Tekst("{" & """PdS_PdSID"":" & _PdSId & "}")
                    End If
                Else
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("Brak pozycji receptury o _PdSId:=" & _PdSId)
                End If

                ' Reached only when the component row exists but no recipe row matches its
                ' PdS_PdRId. The message then names the component id.
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad("Brak PdS_PdSID = " & _PdSId)

            Catch e As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(e.Message)
            End Try
        Else
            Return _Login
        End If
    End Function


#End Region


End Module
