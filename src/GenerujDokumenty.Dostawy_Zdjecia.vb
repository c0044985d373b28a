' Writes delivery data onto the lines of a document held in the buffer, and exports product or
' brand images to a folder while returning a JSON list of their web links.
' Dodaj_dostawy_pozycji_dokumentuHA logs in through Logowanie_Do_Optimy. It applies a decoded list
' of key/value entries to the document in list order, then saves the shared Sesja in one step.
' Zapisz_zdjecia and Zapisz_zdjecia_marek do not log in and rely on Sesja already being open. They
' read binary-record ids with a local SQL query, optionally rewrite the image files on disk, and
' build a JSON answer with one link per record. Every method answers with text: an OK or error
' wrapper from Return_OK_Tekst or Return_Blad, the raw _Last_Error, or plain JSON.
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Net.Mail
Imports JK_Bibliotekax_4

Partial Module GenerujDokumenty

#Region "Zmienne Stale"

#End Region

#Region "Funkcje Publiczne"

    ''' <summary>
    ''' _Wyloguj_Z_Optimy decides whether the session is closed on each exit path after a successful
    ''' login. A caller passing False keeps the session open and must log out itself.
    ''' </summary>
    Public Function Dodaj_dostawy_pozycji_dokumentuHA(_TrnID As String, _JSON_Dostawy As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String, Optional _Wyloguj_Z_Optimy As Boolean = True) As String
        Dim Logowanie As String = ""

        ' This runs before the Try, so a Nothing _TrnID or _JSON_Dostawy throws here and the
        ' exception is not caught by this method.
        _writeFileLOG("dodaj_dostawy_pozycji_dokumentuHA(_TrnID :=" & _TrnID.Trim & " ; _JSON_Dostawy:=" & _JSON_Dostawy.Trim & ")", _form)
        Logowanie = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

        ' Any login answer other than _Odp_OK is handed back unchanged, and no logout is attempted
        ' in that case.
        If Logowanie = _Odp_OK Then
            Try
                Dim pHaMag As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                ' The filter is built from CLng(_TrnID), so "123" gives " Trn_TrnID = 123 ". A
                ' non-numeric id throws, and the Catch turns it into Return_Blad.
                Dim p_Doc As CDNHlmn.DokumentHaMag = pHaMag.Item(" Trn_TrnID = " & CLng(_TrnID) & " ")
                Dim p_lDoku_Elem As Object
                Dim p_Doku_Elem As CDNHlmn.ElementHaMag = Nothing
                Dim p_lDostawaElem As Object = Nothing
                Dim p_DostawaElem As CDNHlmn.DostawaElem = Nothing
                Dim lp_Lp = 0

                ' Only a document with Bufor = 1 is edited; any other document gets an error
                ' answer without changes.
                If p_Doc.Bufor = 1 Then
                    ' Each decoded entry carries a key name at index 1 and its value at index 2.
                    ' They act as a sequence: TrE_TreId selects a line, Cecha_Ilosc opens a
                    ' delivery on it, Cecha_Kod picks an attribute slot and Cecha_Wartosc fills
                    ' that slot.
                    Dim al_Dostawy As ArrayList = dekoduj_dane(_JSON_Dostawy)
                    p_lDoku_Elem = p_Doc.Elementy

                    For Each l_Dostawa In al_Dostawy
                        ' Entries with a blank value are skipped entirely, so a blank TrE_TreId
                        ' keeps the previous line and a blank Cecha_Kod keeps the previous slot.
                        If l_Dostawa(2).ToString.Trim <> "" Then
                            ' Keys are compared case-insensitively because both sides are
                            ' upper-cased; unknown keys are ignored.
                            Select Case l_Dostawa(1).ToString.Trim.ToUpper
                                Case "TrE_TreId".ToUpper
                                    p_Doku_Elem = p_lDoku_Elem.Item(" Tre_TreID = " & CLng(l_Dostawa(2).ToString.Trim))
                                    ' UstawDostawy is called before Dostawy is read. Every later
                                    ' Cecha_Ilosc adds to this collection until another TrE_TreId
                                    ' arrives.
                                    p_Doku_Elem.UstawDostawy()
                                    p_lDostawaElem = p_Doku_Elem.Dostawy
                                Case "Cecha_Ilosc".ToUpper
                                    ' p_lDostawaElem starts as Nothing, so a Cecha_Ilosc before
                                    ' any TrE_TreId throws. The call then ends in the Catch before
                                    ' Sesja.Save.
                                    p_DostawaElem = p_lDostawaElem.AddNew
                                    ' An input of "2.5" is written to Ilosc as "2,5".
                                    p_DostawaElem.Ilosc = l_Dostawa(2).ToString.Trim.Replace(".", ",")
                                Case "Cecha_Kod".ToUpper
                                    ' The ten attribute codes of the current delivery are tried in
                                    ' order 1 to 10, and the first match wins. If none matches,
                                    ' lp_Lp keeps its earlier value; at the start that is 0, and a
                                    ' following Cecha_Wartosc then writes nothing.
                                    If p_DostawaElem.Cecha1_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 1
                                    ElseIf p_DostawaElem.Cecha2_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 2
                                    ElseIf p_DostawaElem.Cecha3_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 3
                                    ElseIf p_DostawaElem.Cecha4_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 4
                                    ElseIf p_DostawaElem.Cecha5_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 5
                                    ElseIf p_DostawaElem.Cecha6_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 6
                                    ElseIf p_DostawaElem.Cecha7_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 7
                                    ElseIf p_DostawaElem.Cecha8_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 8
                                    ElseIf p_DostawaElem.Cecha9_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 9
                                    ElseIf p_DostawaElem.Cecha10_Kod.ToString.ToUpper = l_Dostawa(2).ToString.Trim.ToUpper Then
                                        lp_Lp = 10
                                    End If
                                Case "Cecha_Wartosc".ToUpper
                                    ' lp_Lp is never reset. A second Cecha_Wartosc without a new
                                    ' Cecha_Kod overwrites the same slot, and the slot number
                                    ' carries over to the next delivery.
                                    Select Case lp_Lp
                                        Case 1
                                            ' Format 4 gets date handling: the text is parsed by
                                            ' CDate and passed through JK_Data_to_Data_Clarion.
                                            ' Text CDate cannot parse throws and aborts the whole
                                            ' call; other formats receive the trimmed text.
                                            If p_DostawaElem.Cecha1_Format = 4 Then
                                                p_DostawaElem.Cecha1_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha1_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                        Case 2
                                            If p_DostawaElem.Cecha2_Format = 4 Then
                                                p_DostawaElem.Cecha2_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha2_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                        Case 3
                                            If p_DostawaElem.Cecha3_Format = 4 Then
                                                p_DostawaElem.Cecha3_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha3_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                        Case 4
                                            If p_DostawaElem.Cecha4_Format = 4 Then
                                                p_DostawaElem.Cecha4_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha4_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                        Case 5
                                            If p_DostawaElem.Cecha5_Format = 4 Then
                                                p_DostawaElem.Cecha5_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha5_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                        Case 6
                                            If p_DostawaElem.Cecha6_Format = 4 Then
                                                p_DostawaElem.Cecha6_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha6_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                        Case 7
                                            If p_DostawaElem.Cecha7_Format = 4 Then
                                                p_DostawaElem.Cecha7_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha7_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                        Case 8
                                            If p_DostawaElem.Cecha8_Format = 4 Then
                                                p_DostawaElem.Cecha8_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha8_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                        Case 9
                                            If p_DostawaElem.Cecha9_Format = 4 Then
                                                p_DostawaElem.Cecha9_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha9_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                        Case 10
                                            If p_DostawaElem.Cecha10_Format = 4 Then
                                                p_DostawaElem.Cecha10_Wartosc = JK_Data_to_Data_Clarion(CDate(l_Dostawa(2).ToString.Trim))
                                            Else
                                                p_DostawaElem.Cecha10_Wartosc = l_Dostawa(2).ToString.Trim
                                            End If
                                    End Select
                            End Select
                        End If
                    Next
                    ' UsunDostawy is called only on the line chosen by the last TrE_TreId entry.
                    ' Without any such entry p_Doku_Elem is Nothing and this throws into the
                    ' Catch.
                    p_Doku_Elem.UsunDostawy()
                    ' All changes made in the loop are persisted here together; an exception
                    ' anywhere earlier skips the save.
                    Sesja.Save()

                    If _Wyloguj_Z_Optimy Then
                        Wylogowanie_Z_Optimy(_form)
                    End If

                    ' On success the answer wraps the document id, for example {"TrN_TrNID":123}.
                    Return Return_OK_Tekst("{""TrN_TrNID"":" & p_Doc.ID & "}")
                Else
                    If _Wyloguj_Z_Optimy Then
                        Wylogowanie_Z_Optimy(_form)
                    End If

                    Return Return_Blad("Dokument NIE jest w BUFORZE!")
                End If
            Catch ex As Exception
                ' The session is also closed on failure when the flag is set, and the exception
                ' message becomes the error answer.
                If _Wyloguj_Z_Optimy Then
                    Wylogowanie_Z_Optimy(_form)
                End If

                Return Return_Blad(ex.Message)
            End Try
        Else
            Return Logowanie
        End If
    End Function


#End Region

#Region "Funkcje Prywatne"
    ''' <summary>
    ''' This method needs an open Sesja, which it uses both for the binary-data object and the
    ''' query. It answers with _Last_Error text if the query fails, raw JSON on success, and
    ''' Return_Blad after an unconditional logout on an exception.
    ''' </summary>
    Public Function Zapisz_zdjecia(_TwR_Kod As String, _form As Object, _Czy_Pobierac_z_Bazy As Boolean) As String
        _writeFileLOG("zapisz_zdjecia(_TwR_Kod:=" & _TwR_Kod & ")", _form)
        Dim lp_Dab As CDNTwrb1.DaneBinarne
        Dim lp_DanaBinarna As CDNTwrb1.DanaBinarna
        Dim SQL_zapytanie As String
        Dim SQL_Dane As DataTable
        Dim di As IO.DirectoryInfo
        Dim aryFi As IO.FileInfo()
        Dim fi As IO.FileInfo

        lp_Dab = Sesja.CreateObject("CDN.DaneBinarne")

        SQL_zapytanie = "SELECT DAB_DABID, DAB_TS_Mod, TwR_TwRID, Twr_Kod"
        SQL_zapytanie += " FROM CDN.Towary INNER JOIN CDN.DaneBinarneLinki ON CDN.Towary.Twr_TwrId = CDN.DaneBinarneLinki.DBL_TwrID INNER JOIN CDN.DaneBinarne ON CDN.DaneBinarneLinki.DBL_DabId = CDN.DaneBinarne.DAB_DABID"
        ' Single quotes are doubled, so a code such as O'B stays one SQL string literal.
        SQL_zapytanie += " WHERE (Twr_Kod = '" & _TwR_Kod.Replace("'", "''") & "')"

        SQL_Dane = Tabela_WykonajPolecenie_ExecuteReader_Local(SQL_zapytanie, False)

        ' The query helper reports failure through _Last_Error rather than by throwing, so it is
        ' checked here.
        If _Last_Error <> _Odp_OK Then
            Return _Last_Error
        End If

        ' This turns the code into a file stem after the query has used the original text, so
        ' "ab/12 x" becomes "AB_12_X".
        _TwR_Kod = _TwR_Kod.ToUpper.Replace(",", "_").Replace(" ", "_").Replace(">", "_").Replace("<", "_").Replace("|", "_").Replace("*", "_").Replace("?", "_").Replace("/", "_").Replace("\", "_").Replace("'", "_").Replace("""", "_").Replace("%", "_").Replace("&", "_")

        If _Czy_Pobierac_z_Bazy Then
            ' Old files are removed only when images are downloaded again. The pattern
            ' "_?????.jpg" matches exactly five characters, the width Format(Nr_Pliku, "00000")
            ' produces. This block is outside the Try, so a disk error reaches the caller.
            di = New IO.DirectoryInfo(JK_LastChar(My.Settings.Sciezka_do_Folderu_Zdjec, "\") & JK_LastChar(My.Settings.Folder_Zdjec, "\"))
            aryFi = di.GetFiles(_TwR_Kod & "_?????.jpg")
            For Each fi In aryFi
                IO.File.Delete(fi.FullName)
            Next
        End If

        Try
            Dim Nr_Pliku As Integer = 0

            Dim lp_Linki As New Text.StringBuilder
            ' Rows are numbered from 1 in query order, so the first image is stored as
            ' STEM_00001.jpg.
            For Each r As DataRow In SQL_Dane.Rows
                Try
                    ' The counter rises before anything can fail. A row whose export throws still
                    ' uses up its number; the swallowed exception drops only that row's link.
                    Nr_Pliku += 1

                    ' When the flag is False, no files are written, but links are still built from
                    ' row numbers.
                    If _Czy_Pobierac_z_Bazy Then
                        lp_DanaBinarna = lp_Dab.Item("DAB_DABID=" & r("DAB_DABID"))

                        'Eksporotwanie do formatów jpg, png, gif obrazów o wymiarach do 2000 pikseli. 
                        lp_DanaBinarna.PobierzWartoscEx(
                                                        JK_LastChar(My.Settings.Sciezka_do_Folderu_Zdjec, "\") &
                                                        JK_LastChar(My.Settings.Folder_Zdjec, "\") &
                                                        _TwR_Kod & "_" & Format(Nr_Pliku, "00000") & ".jpg")
                    End If

                    ' A comma is added only between entries, keeping the array valid JSON when
                    ' there is a single link.
                    If lp_Linki.Length > 0 Then
                        lp_Linki.Append(",")
                    End If

                    ' Each entry looks like {"Link":"<http
                    ' path><folder>STEM_00001.jpg","Czas":"<DAB_TS_Mod>"}. The link joins settings
                    ' with "/" while the disk path joins them with "\".
                    lp_Linki.Append("{""Link"":""")
                    lp_Linki.Append(JK_LastChar(My.Settings.Sciezka_HTTP_Zdjec, "/"))
                    lp_Linki.Append(JK_LastChar(My.Settings.Folder_Zdjec, "/"))
                    lp_Linki.Append(_TwR_Kod.ToUpper)
                    lp_Linki.Append("_")
                    lp_Linki.Append(Format(Nr_Pliku, "00000"))
                    lp_Linki.Append(".jpg"",""Czas"":""")
                    lp_Linki.Append(r("DAB_TS_Mod"))
                    lp_Linki.Append("""}")
                Catch ex As Exception

                End Try
            Next

            ' The code and id are taken from the first row, in database spelling rather than the
            ' sanitized stem. With no rows, Rows(0) throws, so a product without images ends in
            ' the Catch.
            Return "{""TwR_Kod"":""" & SQL_Dane.Rows(0)("Twr_Kod") & """,""TwR_TwRID"":" & SQL_Dane.Rows(0)("TwR_TwRID") & ",""Linki"":[" & lp_Linki.ToString & "]}"
        Catch ex As Exception
            Wylogowanie_Z_Optimy(_form)
            Return Return_Blad(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This follows the same steps as Zapisz_zdjecia for brand logos, keyed by Mrk_Nazwa.
    ''' </summary>
    Public Function Zapisz_zdjecia_marek(_Mrk_Nazwa As String, _form As Object, _Czy_Pobierac_z_Bazy As Boolean) As String
        _writeFileLOG("zapisz_zdjecia(_Mrk_Nazwa:=" & _Mrk_Nazwa & ")", _form)
        Dim lp_Dab As CDNTwrb1.DaneBinarne
        Dim lp_DanaBinarna As CDNTwrb1.DanaBinarna
        Dim SQL_zapytanie As String
        Dim SQL_Dane As DataTable
        Dim di As IO.DirectoryInfo
        Dim aryFi As IO.FileInfo()
        Dim fi As IO.FileInfo

        lp_Dab = Sesja.CreateObject("CDN.DaneBinarne")

        SQL_zapytanie = "SELECT DAB_DABID, DAB_TS_Mod, Mrk_MrkID, Mrk_Nazwa"
        ' Here Mrk_Logo is matched against DBL_DBLID, the link row's own id, whereas the product
        ' query matches DBL_TwrID.
        SQL_zapytanie += " FROM CDN.Marki INNER JOIN CDN.DaneBinarneLinki ON CDN.Marki.Mrk_Logo = CDN.DaneBinarneLinki.DBL_DBLID INNER JOIN CDN.DaneBinarne ON CDN.DaneBinarneLinki.DBL_DabId = CDN.DaneBinarne.DAB_DABID"
        SQL_zapytanie += " WHERE ( Mrk_Nazwa = '" & _Mrk_Nazwa.Replace("'", "''") & "')"

        SQL_Dane = Tabela_WykonajPolecenie_ExecuteReader_Local(SQL_zapytanie, False)

        If _Last_Error <> _Odp_OK Then
            Return _Last_Error
        End If

        ' Brands and products share one folder and the STEM_nnnnn.jpg pattern, so a brand stem
        ' equal to a product stem names the same files.
        _Mrk_Nazwa = _Mrk_Nazwa.ToUpper.Replace(",", "_").Replace(" ", "_").Replace(">", "_").Replace("<", "_").Replace("|", "_").Replace("*", "_").Replace("?", "_").Replace("/", "_").Replace("\", "_").Replace("'", "_").Replace("""", "_").Replace("%", "_").Replace("&", "_")

        If _Czy_Pobierac_z_Bazy Then
            di = New IO.DirectoryInfo(JK_LastChar(My.Settings.Sciezka_do_Folderu_Zdjec, "\") & JK_LastChar(My.Settings.Folder_Zdjec, "\"))
            ' Deleting by this pattern also removes product images whose stem is identical to the
            ' brand stem.
            aryFi = di.GetFiles(_Mrk_Nazwa & "_?????.jpg")
            For Each fi In aryFi
                IO.File.Delete(fi.FullName)
            Next
        End If

        Try
            Dim Nr_Pliku As Integer = 0

            Dim lp_Linki As New Text.StringBuilder
            For Each r As DataRow In SQL_Dane.Rows
                Try
                    Nr_Pliku += 1

                    If _Czy_Pobierac_z_Bazy Then
                        lp_DanaBinarna = lp_Dab.Item("DAB_DABID=" & r("DAB_DABID"))

                        'Eksporotwanie do formatów jpg, png, gif obrazów o wymiarach do 2000 pikseli. 
                        lp_DanaBinarna.PobierzWartoscEx(
                                                        JK_LastChar(My.Settings.Sciezka_do_Folderu_Zdjec, "\") &
                                                        JK_LastChar(My.Settings.Folder_Zdjec, "\") &
                                                       _Mrk_Nazwa & "_" & Format(Nr_Pliku, "00000") & ".jpg")
                    End If

                    If lp_Linki.Length > 0 Then
                        lp_Linki.Append(",")
                    End If

                    lp_Linki.Append("{""Link"":""")
                    lp_Linki.Append(JK_LastChar(My.Settings.Sciezka_HTTP_Zdjec, "/"))
                    lp_Linki.Append(JK_LastChar(My.Settings.Folder_Zdjec, "/"))
                    lp_Linki.Append(_Mrk_Nazwa.ToUpper)
                    lp_Linki.Append("_")
                    lp_Linki.Append(Format(Nr_Pliku, "00000"))
                    lp_Linki.Append(".jpg"",""Czas"":""")
                    lp_Linki.Append(r("DAB_TS_Mod"))
                    lp_Linki.Append("""}")
                Catch ex As Exception

                End Try
            Next

            ' The brand name and id come from the first row; an empty result throws here and is
            ' answered by the Catch.
            Return "{""Mrk_Nazwa"":""" & SQL_Dane.Rows(0)("Mrk_Nazwa") & """,""Mrk_MrkID"":" & SQL_Dane.Rows(0)("Mrk_MrkID") & ",""Linki"":[" & lp_Linki.ToString & "]}"
        Catch ex As Exception
            ' As in the product version, the session is closed whatever the caller intended.
            Wylogowanie_Z_Optimy(_form)
            Return Return_Blad(ex.Message)
        End Try
    End Function
#End Region
End Module
