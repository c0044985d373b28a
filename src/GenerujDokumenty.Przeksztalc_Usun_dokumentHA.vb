' Converts, deletes and trims Optima trade and warehouse documents through the Optima COM objects.
' Every function follows the same path: it checks the session for _KEY, logs in to Optima, works
' on the shared Sesja object, saves, logs out and returns text built by Return_OK_Tekst, Return_OK
' or Return_Blad. An expired session returns an error without logging in, and a failed login
' returns the login result unchanged. Any exception is caught, the session is logged out and the
' exception message is returned.
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4
Partial Module GenerujDokumenty

#Region "Optima HA"
    ''' <summary>
    ''' Turns the documents in a comma-separated ID list into one document of type
    ''' _NEW_TrN_TypDokumentu, adds the items from _JSON_Elem and returns the new ID as JSON. When
    ''' _Kasuj_Pozycje is true, the items copied from the sources are deleted afterwards.
    ''' </summary>
    Function Przeksztalc_dokumentyHA_DleteInsert(_TrN_TrNID As String, _NEW_TrN_TypDokumentu As Integer, _Kasuj_Pozycje As Boolean _
         , _JSON_Elem As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim Wynik_L As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik_L = _Odp_OK Then
                Try
                    ' Only the first ID in the list is loaded here, for example " 12, 15" loads
                    ' 12. Its type and relations stand for the whole list. CLng throws on a
                    ' non-numeric entry, which ends in Return_Blad.
                    Dim Doc As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item("TrN_TrNID=" & CLng(_TrN_TrNID.Split(","c)(0).Trim).ToString)
                    Dim rs = Sesja.CreateObject("ADODB.Recordset")
                    Dim objDocServices As CDNHlmn.SerwisHaMagClass = Sesja.CreateObject("CDN.SerwisHaMag")
                    Dim _SQL As String = ""
                    ' Builds a query with one id row per listed document, joined by union all, for
                    ' example "12,15" gives ids 12 and 15. CLng turns each entry into a number
                    ' before it is concatenated.
                    For Each _Dok In _TrN_TrNID.Split(","c)
                        _SQL = Module_JK_Funkcje.JK_Czy_Puste(_SQL, " union all ", True) & " select id = " & CLng(_Dok.Trim).ToString
                    Next
                    ' These are the ADO constants for a static cursor, batch optimistic locking
                    ' and a text command.
                    rs.Open(_SQL, Sesja.Connection, 3, 4, 1)
                    Dim Tren_TrNID As Integer = 0
                    ' AgregujDokumenty gives back no ID, so Tren_TrNID is still 0 after this call
                    ' and the relation lookup below always runs.
                    objDocServices.AgregujDokumenty(Doc.TypDokumentu, rs, 0, _NEW_TrN_TypDokumentu) 'Przeksztalcamy
                    Sesja.Save()
                    If Tren_TrNID = 0 Then
                        ' Narrows the source document's relations to those of the new type.
                        ' MoveLast followed by GetRows(-1) returns only the last matching row.
                        ' Element (4, 0) is field five of that row and becomes the new ID. If no
                        ' relation matches, MoveLast raises and the error result is returned.
                        Dim rsRelacje As ADODB.RecordsetClass = CType(Doc.Relacje, CDNBase.ClientCollectionClass).Recordset
                        rsRelacje.Filter = " trr_trnid = " & Doc.ID & " and trr_fatyp = " & _NEW_TrN_TypDokumentu
                        rsRelacje.MoveLast()
                        Dim Wiersze = rsRelacje.GetRows(-1)
                        Tren_TrNID = CType(Wiersze, Object(,))(4, 0)
                    End If

                    'Kasujemy pozycje wygenerowane z dokumentu oryginalnego
                    If Not _Kasuj_Pozycje Then
                        Dodaj_pozycje_dokumentuHA(Tren_TrNID, _JSON_Elem, _Funkcja_Wolajaca, _form, _KEY, False)
                    Else
                        ' Records the IDs of the items copied into the new document before the
                        ' JSON items are added, so the copied items can be told apart later.
                        Dim objDoc As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                        Dim Faktura As CDNHlmn.DokumentHaMag = objDoc("TrN_TrNID=" & Tren_TrNID)
                        Dim Elems = CType(Faktura.Elementy, CDNBase.ClientCollectionClass)
                        Dim ile = Elems.Count
                        Dim treid_list As New ArrayList
                        Dim element As CDNHlmn.ElementHaMag
                        For Each element In Elems
                            treid_list.Add(element.ID)
                        Next

                        Dodaj_pozycje_dokumentuHA(Tren_TrNID, _JSON_Elem, _Funkcja_Wolajaca, _form, _KEY, False)

                        ' Reloads the document so the deletes act on a copy that already holds the
                        ' added items.
                        objDoc = Sesja.CreateObject("CDN.DokumentyHaMag")
                        Faktura = objDoc("TrN_TrNID=" & Tren_TrNID)

                        For Each treid In treid_list
                            ' Deletes only the recorded IDs, so just the items from _JSON_Elem
                            ' remain.
                            Faktura.Elementy.Delete(" tre_treid = " & treid)
                        Next
                        ' The conversion was already saved at the earlier Save. If this step
                        ' fails, the new document still exists with both sets of items.
                        Sesja.Save()
                    End If

                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""TrN_TrNID"":" & Tren_TrNID & "}")
                Catch e As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(e.Message)
                End Try
            Else
                Return Wynik_L
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Converts a single document. AgregujDokumenty2 also receives Nr_Dokumentu, Blad and
    ''' Tren_TrNID. The relation lookup runs only when Tren_TrNID is still 0 after the call.
    ''' </summary>
    Function Przeksztalc_dokumentHA(_TrN_TrNID As Integer, _NEW_TrN_TypDokumentu As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim Wynik_L As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik_L = _Odp_OK Then
                Try
                    Dim Doc As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item("TrN_TrNID=" & _TrN_TrNID)
                    Dim rs = Sesja.CreateObject("ADODB.Recordset")
                    Dim objDocServices As CDNHlmn.SerwisHaMagClass = Sesja.CreateObject("CDN.SerwisHaMag")
                    Dim Blad As Integer
                    Dim Nr_Dokumentu As Integer
                    ' A one-row query naming the source document, which is the input the service
                    ' expects.
                    rs.Open("select ID= " & _TrN_TrNID, Sesja.Connection, 3, 4, 1)
                    Dim Tren_TrNID As Integer = 0
                    objDocServices.AgregujDokumenty2(Doc.TypDokumentu, rs, 0, _NEW_TrN_TypDokumentu, Nr_Dokumentu, Blad, Tren_TrNID) 'Przeksztalcamy
                    Sesja.Save()
                    If Tren_TrNID = 0 Then
                        Dim rsRelacje As ADODB.RecordsetClass = CType(Doc.Relacje, CDNBase.ClientCollectionClass).Recordset
                        rsRelacje.Filter = " trr_trnid = " & Doc.ID & " and trr_fatyp = " & _NEW_TrN_TypDokumentu
                        rsRelacje.MoveLast()
                        Dim Wiersze = rsRelacje.GetRows(-1)
                        Tren_TrNID = CType(Wiersze, Object(,))(4, 0)
                    End If
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""TrN_TrNID"":" & Tren_TrNID & "}")
                Catch e As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(e.Message)
                End Try
            Else
                Return Wynik_L
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function


    ''' <summary>
    ''' Deletes the whole document with the given ID and commits it with Sesja.Save.
    ''' </summary>
    Function Usun_dokumentHA(_TrN_TrNID As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim Wynik_L As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik_L = _Odp_OK Then
                Try
                    Dim objDoc As CDNHlmn.DokumentyHaMag
                    objDoc = Sesja.CreateObject("CDN.DokumentyHaMag")
                    objDoc.Delete("TrN_TrNID=" & _TrN_TrNID)
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch e As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(e.Message)
                End Try
            Else
                Return Wynik_L
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function


    ''' <summary>
    ''' Deletes items from one document. _TrE_TrEID is a comma-separated list, so "5,9" issues two
    ''' deletes.
    ''' </summary>
    Function Usun_pozycjeHA(_TrN_TrNID As Integer, _TrE_TrEID As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim Wynik_L As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik_L = _Odp_OK Then
                Try
                    Dim objDoc As CDNHlmn.DokumentyHaMag
                    objDoc = Sesja.CreateObject("CDN.DokumentyHaMag")
                    Dim Faktura As CDNHlmn.DokumentHaMag = objDoc("TrN_TrNID=" & _TrN_TrNID)
                    Dim Elementy As Object = Faktura.Elementy
                    For Each elem In _TrE_TrEID.Split(","c)
                        ' CLng makes each entry numeric. A non-numeric entry throws before
                        ' Sesja.Save is reached.
                        Elementy.Delete("TrE_TrEID = " & CLng(elem).ToString & " ")
                    Next
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch e As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(e.Message)
                End Try
            Else
                Return Wynik_L
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function


#End Region

End Module
