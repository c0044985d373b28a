' Builds product offer feeds as XML text from database queries and a folder of product photos.
' Each XML_n entry point first replaces the shared Pliki_Z_FTP list and fills it, either by
' walking an FTP listing and downloading new or changed .jpg files, or by scanning the local photo
' folder, then sorts it. It then runs a stock-and-price query through Tabela_Select_Local and
' appends one <oferta> element per row after the _Naglowek_XML prefix. Success is judged
' afterwards by comparing the shared _Last_Error with _Odp_OK. On failure the entire result,
' prefix included, becomes a single <Błąd> element. The builders differ in the columns written,
' how photos are matched, and whether the product set is limited to one customer.
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Module Module_XML
    ''' <summary>
    ''' Text placed unchanged in front of every successful feed. It starts empty, and the builders
    ''' here only read it, so whatever the caller stores here becomes the feed's leading text.
    ''' </summary>
    Public _Naglowek_XML As String = ""
    ''' <summary>
    ''' Holds bare photo file names with no folder part. It is module-level state: each XML_n
    ''' assigns a fresh list before filling it, while both fill routines only append, so calling a
    ''' fill routine on its own keeps the earlier names.
    ''' </summary>
    Public Pliki_Z_FTP As New ArrayList
    ''' <summary>
    ''' Walks an FTP directory tree, recursing into subdirectories with the same _form for logging.
    ''' Every .jpg name is recorded in Pliki_Z_FTP and mirrored into one flat local photo folder.
    ''' Files from different remote subfolders therefore share that local folder and are keyed only
    ''' by name.
    ''' </summary>
    Public Sub Pobierz_Pliki_Z_FTP(ByVal _Adres As String, ByVal _form As Object)
        Try
            'Połaczenie
            Dim request As FtpWebRequest = CType(FtpWebRequest.Create(_Adres), FtpWebRequest)
            ' LIST returns the server's text listing, one entry per line, which the regex below
            ' parses instead of a structured result.
            request.Method = "LIST"
            request.Credentials = New NetworkCredential(My.Settings.Login_FTP, My.Settings.Haslo_FTP)
            ' Errors from connecting, logging in or listing are caught by the outer handler, so
            ' the caller never sees an exception from this method.
            Dim response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
            Dim strm As Stream = response.GetResponseStream()

            'Odczyt Listy
            Dim s As New StreamReader(strm)

            'Pobierz
            Dim WC As New WebClient()
            ' One WebClient serves every download made by this call; each recursive call creates
            ' its own.
            WC.Credentials = New NetworkCredential(My.Settings.Login_FTP, My.Settings.Haslo_FTP)

            'Regex
            Dim rex As New Regex(".* +(?<size>\d+) (?<month>(Jan|Feb|Mar|Apr|May|Jun|Jul|Aug|Sep|Oct|Nov|Dec))\s*(?<day>[0-9]*)\s*(?<yearTime>([0-9]|:)*)\s*(?<fileName>.*)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

            ' Example of a parsed line: "-rw-r--r-- 1 owner group 12345 Mar 5 12:30 ABC_123.jpg"
            ' yields size 12345, month Mar, day 5, yearTime 12:30 and fileName ABC_123.jpg. A line
            ' the pattern does not match leaves every group as an empty string.
            While Not s.EndOfStream
                Dim linia As String = s.ReadLine
                Dim m As Match = rex.Match(linia)
                Dim Month As String = m.Groups("month").Value
                Dim Day As String = m.Groups("day").Value
                Dim YTime As String = m.Groups("yearTime").Value
                Dim FName As String = m.Groups("fileName").Value
                Dim FSize As String = m.Groups("size").Value

                ' Unix-style listings begin a directory entry with "d". Because of ToUpper either
                ' case counts, and the recursion extends the remote path with "/" and the entry
                ' name.
                If Mid(linia, 1, 1).ToUpper = "D" Then
                    'Jesli folder to rekurencja
                    Pobierz_Pliki_Z_FTP(_Adres & "/" & FName, _form)
                Else
                    'Jeżeli plik to: sprawdz czy jpg
                    Dim folderZdjec As String = JK_LastChar(My.Settings.Sciezka_do_Folderu_Zdjec, "\") & JK_LastChar(My.Settings.Folder_Zdjec, "\")
                    ' ".JPG" may appear anywhere in the upper-cased name, so "x.jpg.bak" also
                    ' passes. The name is accepted only when, joined to the photo folder, it still
                    ' resolves inside that folder; the path checks below rely on that.
                    If InStrRev(FName.ToUpper, ".JPG") > 0 AndAlso Sciezka_W_Folderze(folderZdjec, folderZdjec & FName) Then
                        'Pobierz Pliki Jeżeli trzeba
                        Pliki_Z_FTP.Add(FName)
                        ' Local target for the download and for the size comparison, the same path
                        ' that is rebuilt inside DownloadFile below.
                        Dim plik As String = folderZdjec & FName 'z aktualizacją
                        Dim F As New FileInfo(plik)

                        ' OrElse matters here: F.Length is read only when the file exists, because
                        ' FileInfo.Length on a missing file throws. A file is fetched again when
                        ' its local length differs from the size reported in the listing.
                        If (File.Exists(plik) = False) OrElse (FSize <> F.Length) Then
                            Try
                                ' DownloadFile overwrites an existing local file of the same name.
                                WC.DownloadFile(_Adres & "/" & FName, JK_LastChar(My.Settings.Sciezka_do_Folderu_Zdjec, "\") & JK_LastChar(My.Settings.Folder_Zdjec, "\") & FName)
                            Catch ex As Exception
                                Dim a_id = 0
                                ' A failed download is logged and the loop moves on to the next
                                ' listing line, so one bad file does not stop the rest. The name
                                ' has already been added to Pliki_Z_FTP, so it can still be
                                ' offered as a photo.
                                _writeFileLOG("Błąd! (Pobierz_Pliki_Z_FTP(0)): " & ex.Message, _form)
                            End Try
                        End If

                    End If
                End If
            End While
            ' Closing the reader and the response ends the FTP exchange for this directory.
            ' Subdirectory listings were read and closed within their own recursive calls.
            s.Close()
            response.Close()
        Catch ex As Exception
            Dim a_id = 0
            ' Any other error stops processing of the remaining lines in this directory only. A
            ' failure inside a subdirectory is caught by that recursive call, so the parent
            ' listing continues.
            _writeFileLOG("Błąd! (Pobierz_Pliki_Z_FTP): " & ex.Message, _form)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when _Plik, once fully resolved, lies inside _Folder. An empty folder means the
    ''' current directory.
    ''' </summary>
    Private Function Sciezka_W_Folderze(ByVal _Folder As String, ByVal _Plik As String) As Boolean
        ' GetFullPath resolves "." and ".." segments. For example, "C:\foto\..\x.jpg" becomes
        ' "C:\x.jpg" and fails the prefix test against "C:\foto\".
        Dim baza As String = Path.GetFullPath(If(String.IsNullOrEmpty(_Folder), ".", _Folder))
        ' The trailing separator stops a sibling such as "C:\foto2\a.jpg" from matching the prefix
        ' "C:\foto".
        If Not baza.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baza &= Path.DirectorySeparatorChar
        ' The comparison ignores case, like Windows paths.
        Return Path.GetFullPath(_Plik).StartsWith(baza, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Fills Pliki_Z_FTP from the local photo folder without contacting FTP. Directory.GetFiles
    ''' throws when the folder is missing, and there is no handler here, so the exception reaches
    ''' the calling XML_n.
    ''' </summary>
    Public Sub Odczytaj_Pliki_Z_FTP()
        Dim files As String() = Directory.GetFiles(JK_LastChar(My.Settings.Sciezka_do_Folderu_Zdjec, "\") & JK_LastChar(My.Settings.Folder_Zdjec, "\"), "*.jpg")
        For Each plik As String In files
            ' Keeps only the part after the last "\". For "C:\foto\ABC_1.jpg" that is "ABC_1.jpg",
            ' the same form Pobierz_Pliki_Z_FTP stores.
            Pliki_Z_FTP.Add(Mid(plik, InStrRev(plik, "\") + 1))
        Next
    End Sub
    ''' <summary>
    ''' Full offer feed with prices and quantities scaled by pack size and photos matched by code
    ''' fragments. _Aktualizuj_FOTO chooses between FTP sync and a local scan. _Od and _Ile are
    ''' passed straight to Tabela_Select_Local, and _form is used only for logging.
    ''' </summary>
    Public Function XML_1(ByVal _Aktualizuj_FOTO As Boolean, ByVal _form As Object, Optional _Od As Integer = 0, Optional _Ile As Integer = 0) As String
        ' A fresh list stops names from an earlier call from piling up, since both fill routines
        ' only append.
        Pliki_Z_FTP = New ArrayList
        If (_Aktualizuj_FOTO = True) Then
            Pobierz_Pliki_Z_FTP(My.Settings.Adres_FTP, _form) 'z aktualizacją
        Else
            Odczytaj_Pliki_Z_FTP() 'bez aktualizacji
        End If
        ' Sorting with the default comparer fixes which matching file later becomes the main
        ' <foto>; the alphabetically first match wins.
        Pliki_Z_FTP.Sort()

        Dim Naglowek_XML = ""
        Naglowek_XML = _Naglowek_XML

        ' Cena_Netto and Cena_Brutto come from two joins of the price table, told apart by the
        ' price numbers in the filter below.
        Dim Pola_Zapytania As String = "CDN.TwrCeny.TwC_Wartosc AS Cena_Netto, TwrCeny_1.TwC_Wartosc AS Cena_Brutto, CDN.Towary.Twr_Kod, CDN.Towary.Twr_Nazwa, CDN.Towary.Twr_EAN, CDN.Towary.Twr_URL, CDN.Towary.Twr_Opis, CDN.Towary.Twr_JM, CDN.Towary.Twr_Stawka, derivedtbl_1.Dostepne"
        ' Each attribute subquery takes one value per product by attribute id from the settings.
        ' Pack size defaults to '1' when absent, so the multiplications and division below still
        ' have a value; the other attributes default to empty text.
        Pola_Zapytania &= ",ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty AS TwrAtrybuty_1 WHERE (TwA_DeAId = " & My.Settings.Atrybut_ID_Szt_W_Opak_Jedn & ") AND (TwA_TwrId = CDN.Towary.Twr_TwrId)), '1') AS Szt_W_Opak_Jedn"
        Pola_Zapytania &= ",ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty AS TwrAtrybuty_1 WHERE (TwA_DeAId = " & My.Settings.Atrybut_ID_Kolor & ") AND (TwA_TwrId = CDN.Towary.Twr_TwrId)), '') AS Kolor"
        Pola_Zapytania &= ",ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty AS TwrAtrybuty_2 WHERE (TwA_DeAId = " & My.Settings.Atrybut_ID_Rozmiar & ") AND (TwA_TwrId = CDN.Towary.Twr_TwrId)), '') AS Rozmiar"
        Pola_Zapytania &= ",ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty AS TwrAtrybuty_3 WHERE (TwA_DeAId = " & My.Settings.Atrybut_ID_Producent & ") AND (TwA_TwrId = CDN.Towary.Twr_TwrId)), '') AS Producent"

        Dim Warunek_Towary As String
        ' derivedtbl_1 gives stock per product in the configured warehouse as quantity minus
        ' reservations. The inner OSTSTANY picks, per product and warehouse, the latest dated row
        ' not after today, and only that row is used.
        Warunek_Towary = "CDN.Towary INNER JOIN (SELECT CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS Dostepne, CDN.TwrIlosci.TwI_TwrId " &
                         "FROM CDN.TwrIlosci INNER JOIN " &
                         "(SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA " &
                         "FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN " &
                         "CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId " &
                         "WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, GETDATE(), 102)) " &
                         "GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON " &
                         "OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND  " &
                         "OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId " &
                         "where (CDN.TwrIlosci.TwI_MagId = " & My.Settings.Magazyn_dla_XML & ") " &
                         ") AS derivedtbl_1 " &
                         "ON  CDN.Towary.Twr_TwrId = derivedtbl_1.TwI_TwrId RIGHT OUTER JOIN " &
                         "CDN.TwrCeny ON CDN.Towary.Twr_TwrId = CDN.TwrCeny.TwC_TwrID LEFT OUTER JOIN " &
                         "CDN.TwrCeny AS TwrCeny_1 ON CDN.Towary.Twr_TwrId = TwrCeny_1.TwC_TwrID"
        ' Both price-number conditions sit in WHERE, so a product lacking either price is dropped.
        ' The dostepne > 0 condition also removes rows where the outer join left no stock.
        Dim Warunki_Filtrowania As String = "(CDN.TwrCeny.TwC_TwCNumer = " & My.Settings.Cena_Netto & ") AND (TwrCeny_1.TwC_TwCNumer = " & My.Settings.Cena_Brutto & ") and (dostepne > 0)"

        ' Rows are ordered by Twr_TwrID, and _Od and _Ile are forwarded unchanged.
        Dim _Dane = Tabela_Select_Local(Pola_Zapytania, Warunek_Towary, Warunki_Filtrowania, "Twr_TwrID", False, _Od, _Ile)
        ' The query reports success through the shared _Last_Error rather than through its return
        ' value.
        If (_Last_Error = _Odp_OK) Then
            Naglowek_XML = Naglowek_XML & "<oferty>" & vbNewLine
            For Each _Wiersz As DataRow In _Dane.Rows

                Naglowek_XML = Naglowek_XML & "<oferta>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <symbol><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_kod")) & "]]></symbol>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <nazwa><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_nazwa")) & "]]></nazwa>" & vbNewLine
                ' The replacements assume a culture whose decimal separator is a comma. "12.50"
                ' becomes "12,50", which CDbl reads as 12.5; with pack size "4" the product is 50,
                ' written as "50". A result such as 12,5 is written back as "12.5".
                Naglowek_XML = Naglowek_XML & "        <cena>" & (CDbl(_Wiersz("Cena_Netto").ToString.Replace(".", ",")) * CDbl(_Wiersz("Szt_W_Opak_Jedn").ToString.Replace(".", ","))).ToString.Replace(",", ".") & "</cena>" & vbNewLine
                ' The same pack size divides Dostepne for <ilosc> below, using integer division
                ' (\). For example, 10 available with a pack of 4 gives 2 whole packs, and a pack
                ' size of 0 makes \ throw.
                Naglowek_XML = Naglowek_XML & "        <Szt_W_Opak_Jedn>" & _Wiersz("Szt_W_Opak_Jedn").ToString.Replace(",", ".") & "</Szt_W_Opak_Jedn>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <sugerowana_cena_detaliczna_brutto>" & (CDbl(_Wiersz("Cena_Brutto").ToString.Replace(".", ",")) * CDbl(_Wiersz("Szt_W_Opak_Jedn").ToString.Replace(".", ","))).ToString.Replace(",", ".") & "</sugerowana_cena_detaliczna_brutto>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <opis><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_opis")) & "]]></opis>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <kolor><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("Kolor")) & "]]></kolor>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <rozmiar><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("Rozmiar")) & "]]></rozmiar>" & vbNewLine

                'v2.3
                Naglowek_XML = Naglowek_XML & "        <ilosc>" & (_Wiersz("Dostepne") \ CDbl(_Wiersz("Szt_W_Opak_Jedn").ToString.Replace(".", ","))).ToString.Replace(",", ".") & "</ilosc>" & vbNewLine


                Naglowek_XML = Naglowek_XML & "        <kod_kreskowy><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_ean")) & "]]></kod_kreskowy>" & vbNewLine

                'Foto
                Dim foty() As Object = Pliki_Z_FTP.ToArray()
                ' First three characters of the product code. Mid returns the whole code when it
                ' is shorter, and Contains then matches any file name holding that code.
                Dim Fragment_Kodu As String = Mid(_Wiersz("twr_kod"), 1, 3)
                ' First filter: file names containing the three-character prefix, kept in sorted
                ' order.
                Dim wynik() = Array.FindAll(foty, Function(x) x IsNot Nothing AndAlso x.ToString().Contains(Fragment_Kodu))
                If wynik.Length > 0 Then
                    Try
                        ' Second filter uses characters 5 to 7, skipping the fourth. For
                        ' "ABC-123-X" the fragments are "ABC" and "123", so "ABC_123_1.jpg"
                        ' matches. If the code is shorter than 5 characters, Mid gives "" and
                        ' every first-stage match survives.
                        Fragment_Kodu = Mid(_Wiersz("twr_kod"), 5, 3)
                        Dim foty2 As New ArrayList
                        foty2.AddRange(Array.FindAll(wynik, Function(y) y IsNot Nothing AndAlso y.ToString().Contains(Fragment_Kodu)))

                        'Wyświetlamy wyniki
                        If foty2.Count > 0 Then
                            ' The first surviving name becomes the main photo URL, built from the
                            ' HTTP base path, the photo folder name and the trimmed file name.
                            Naglowek_XML = Naglowek_XML & "        <foto><![CDATA[" & JK_LastChar(My.Settings.Sciezka_HTTP_Zdjec, "/") & JK_LastChar(My.Settings.Folder_Zdjec, "/") & foty2(0).Trim & "]]></foto>" & vbNewLine

                            ' With two or more matches, every name after the first is listed under
                            ' <foto_dodatkowe>.
                            If (foty2.Count >= 2) Then
                                Naglowek_XML = Naglowek_XML & "        <foto_dodatkowe>" & vbNewLine
                                ' Starts at 1 because index 0 was already written as the main
                                ' photo.
                                For II = 1 To foty2.Count - 1
                                    Naglowek_XML = Naglowek_XML & "                <foto><![CDATA[" & JK_LastChar(My.Settings.Sciezka_HTTP_Zdjec, "/") & JK_LastChar(My.Settings.Folder_Zdjec, "/") & foty2(II).Trim & "]]></foto>" & vbNewLine
                                Next
                                Naglowek_XML = Naglowek_XML & "        </foto_dodatkowe>" & vbNewLine
                            End If

                        End If

                    Catch ex As Exception
                        Dim a_id = 0
                        ' A failure while matching or writing photos is logged. The offer still
                        ' closes with vat, url and producent, though it may carry a partly written
                        ' photo block.
                        _writeFileLOG("Błąd! (XML_1): " & ex.Message, _form)
                    End Try
                End If

                ' The VAT rate is written with a dot as the decimal mark, the same way as the
                ' prices.
                Naglowek_XML = Naglowek_XML & "        <vat>" & _Wiersz("twr_stawka").ToString.Replace(",", ".") & "</vat>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <url><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("Twr_URL")) & "]]></url>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <producent><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("Producent")) & "]]></producent>" & vbNewLine

                Naglowek_XML = Naglowek_XML & "</oferta>" & vbNewLine
            Next

            Naglowek_XML = Naglowek_XML & "</oferty>"
        Else
            ' On query failure this replaces everything built so far, including the _Naglowek_XML
            ' prefix.
            Naglowek_XML = "<Błąd><![CDATA[Błąd: " & _Last_Error & "]]></Błąd>"
        End If

        ' Without rows the result is the prefix followed by an empty <oferty></oferty> pair.
        Return Naglowek_XML
    End Function
    ''' <summary>
    ''' Same query and output layout as XML_1. The photo list always comes from the local folder,
    ''' and photos are matched by the full product code instead of code fragments.
    ''' </summary>
    Public Function XML_2(ByVal _Aktualizuj_FOTO As Boolean, ByVal _form As Object, Optional _Od As Integer = 0, Optional _Ile As Integer = 0) As String
        Pliki_Z_FTP = New ArrayList
        ' Only the local scan runs here, so no FTP traffic happens whatever _Aktualizuj_FOTO
        ' holds.
        Odczytaj_Pliki_Z_FTP() 'bez aktualizacji
        Pliki_Z_FTP.Sort()

        Dim Naglowek_XML = ""
        Naglowek_XML = _Naglowek_XML

        Dim Pola_Zapytania As String = "CDN.TwrCeny.TwC_Wartosc AS Cena_Netto, TwrCeny_1.TwC_Wartosc AS Cena_Brutto, CDN.Towary.Twr_Kod, CDN.Towary.Twr_Nazwa, CDN.Towary.Twr_EAN, CDN.Towary.Twr_URL, CDN.Towary.Twr_Opis, CDN.Towary.Twr_JM, CDN.Towary.Twr_Stawka, derivedtbl_1.Dostepne"
        Pola_Zapytania &= ",ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty AS TwrAtrybuty_1 WHERE (TwA_DeAId = " & My.Settings.Atrybut_ID_Szt_W_Opak_Jedn & ") AND (TwA_TwrId = CDN.Towary.Twr_TwrId)), '1') AS Szt_W_Opak_Jedn"
        Pola_Zapytania &= ",ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty AS TwrAtrybuty_1 WHERE (TwA_DeAId = " & My.Settings.Atrybut_ID_Kolor & ") AND (TwA_TwrId = CDN.Towary.Twr_TwrId)), '') AS Kolor"
        Pola_Zapytania &= ",ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty AS TwrAtrybuty_2 WHERE (TwA_DeAId = " & My.Settings.Atrybut_ID_Rozmiar & ") AND (TwA_TwrId = CDN.Towary.Twr_TwrId)), '') AS Rozmiar"
        Pola_Zapytania &= ",ISNULL ((SELECT top(1) TwA_WartoscTxt FROM CDN.TwrAtrybuty AS TwrAtrybuty_3 WHERE (TwA_DeAId = " & My.Settings.Atrybut_ID_Producent & ") AND (TwA_TwrId = CDN.Towary.Twr_TwrId)), '') AS Producent"

        Dim Warunek_Towary As String
        Warunek_Towary = "CDN.Towary INNER JOIN (SELECT CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS Dostepne, CDN.TwrIlosci.TwI_TwrId " &
                         "FROM CDN.TwrIlosci INNER JOIN " &
                         "(SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA " &
                         "FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN " &
                         "CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId " &
                         "WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, GETDATE(), 102)) " &
                         "GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON " &
                         "OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND  " &
                         "OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId " &
                         "where (CDN.TwrIlosci.TwI_MagId = " & My.Settings.Magazyn_dla_XML & ") " &
                         ") AS derivedtbl_1 " &
                         "ON  CDN.Towary.Twr_TwrId = derivedtbl_1.TwI_TwrId RIGHT OUTER JOIN " &
                         "CDN.TwrCeny ON CDN.Towary.Twr_TwrId = CDN.TwrCeny.TwC_TwrID LEFT OUTER JOIN " &
                         "CDN.TwrCeny AS TwrCeny_1 ON CDN.Towary.Twr_TwrId = TwrCeny_1.TwC_TwrID"
        Dim Warunki_Filtrowania As String = "(CDN.TwrCeny.TwC_TwCNumer = " & My.Settings.Cena_Netto & ") AND (TwrCeny_1.TwC_TwCNumer = " & My.Settings.Cena_Brutto & ") and (dostepne > 0)"

        ' Query and success check mirror XML_1; only the photo matching below differs.
        Dim _Dane = Tabela_Select_Local(Pola_Zapytania, Warunek_Towary, Warunki_Filtrowania, "Twr_TwrID", False, _Od, _Ile)
        If (_Last_Error = _Odp_OK) Then
            Naglowek_XML = Naglowek_XML & "<oferty>" & vbNewLine
            For Each _Wiersz As DataRow In _Dane.Rows

                Naglowek_XML = Naglowek_XML & "<oferta>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <symbol><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_kod")) & "]]></symbol>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <nazwa><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_nazwa")) & "]]></nazwa>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <cena>" & (CDbl(_Wiersz("Cena_Netto").ToString.Replace(".", ",")) * CDbl(_Wiersz("Szt_W_Opak_Jedn").ToString.Replace(".", ","))).ToString.Replace(",", ".") & "</cena>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <Szt_W_Opak_Jedn>" & _Wiersz("Szt_W_Opak_Jedn").ToString.Replace(",", ".") & "</Szt_W_Opak_Jedn>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <sugerowana_cena_detaliczna_brutto>" & (CDbl(_Wiersz("Cena_Brutto").ToString.Replace(".", ",")) * CDbl(_Wiersz("Szt_W_Opak_Jedn").ToString.Replace(".", ","))).ToString.Replace(",", ".") & "</sugerowana_cena_detaliczna_brutto>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <opis><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_opis")) & "]]></opis>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <kolor><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("Kolor")) & "]]></kolor>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <rozmiar><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("Rozmiar")) & "]]></rozmiar>" & vbNewLine

                'V2.3
                Naglowek_XML = Naglowek_XML & "        <ilosc>" & (_Wiersz("Dostepne") \ CDbl(_Wiersz("Szt_W_Opak_Jedn").ToString.Replace(".", ","))).ToString.Replace(",", ".") & "</ilosc>" & vbNewLine

                Naglowek_XML = Naglowek_XML & "        <kod_kreskowy><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_ean")) & "]]></kod_kreskowy>" & vbNewLine

                'Foto
                Dim foty() As Object = Pliki_Z_FTP.ToArray()
                ' The whole product code is the search key. "ABC-123" matches "ABC-123.jpg" and
                ' "ABC-123_2.jpg" but not "ABC_123.jpg".
                Dim symbol As String = _Wiersz("twr_kod")
                Dim wynik() = Array.FindAll(foty, Function(x) x IsNot Nothing AndAlso x.ToString().Contains(symbol))
                If wynik.Length > 0 Then
                    Try
                        symbol = _Wiersz("twr_kod")
                        Dim foty2 As New ArrayList
                        ' The second filter applies the same key, so foto2 holds the same names as
                        ' wynik, in sorted order.
                        foty2.AddRange(Array.FindAll(wynik, Function(y) y IsNot Nothing AndAlso y.ToString().Contains(symbol)))

                        'Wyświetlamy wyniki
                        If foty2.Count > 0 Then
                            ' The alphabetically first file containing the code becomes the main
                            ' photo.
                            Naglowek_XML = Naglowek_XML & "        <foto><![CDATA[" & JK_LastChar(My.Settings.Sciezka_HTTP_Zdjec, "/") & JK_LastChar(My.Settings.Folder_Zdjec, "/") & foty2(0).Trim & "]]></foto>" & vbNewLine

                            If (foty2.Count >= 2) Then
                                Naglowek_XML = Naglowek_XML & "        <foto_dodatkowe>" & vbNewLine
                                For II = 1 To foty2.Count - 1
                                    Naglowek_XML = Naglowek_XML & "                <foto><![CDATA[" & JK_LastChar(My.Settings.Sciezka_HTTP_Zdjec, "/") & JK_LastChar(My.Settings.Folder_Zdjec, "/") & foty2(II).Trim & "]]></foto>" & vbNewLine
                                Next
                                Naglowek_XML = Naglowek_XML & "        </foto_dodatkowe>" & vbNewLine
                            End If

                        End If

                    Catch ex As Exception
                        Dim a_id = 0
                        ' Logged like XML_1; the remaining fields of the offer are still written.
                        _writeFileLOG("Błąd! (XML_2): " & ex.Message, _form)
                    End Try
                End If

                Naglowek_XML = Naglowek_XML & "        <vat>" & _Wiersz("twr_stawka").ToString.Replace(",", ".") & "</vat>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <url><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("Twr_URL")) & "]]></url>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <producent><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("Producent")) & "]]></producent>" & vbNewLine

                Naglowek_XML = Naglowek_XML & "</oferta>" & vbNewLine
            Next

            Naglowek_XML = Naglowek_XML & "</oferty>"
        Else
            Naglowek_XML = "<Błąd><![CDATA[Błąd: " & _Last_Error & "]]></Błąd>"
        End If

        Return Naglowek_XML
    End Function
    ''' <summary>
    ''' Feed limited to products assigned to one customer, identified by _KntID. Photos come from
    ''' attribute counts rather than from Pliki_Z_FTP, and stock is shown as words. Several optional
    ''' parts depend on settings compared, trimmed and upper-cased, with "TAK".
    ''' </summary>
    Public Function XML_3(ByVal _Aktualizuj_FOTO As Boolean, ByVal _form As Object, Optional _Od As Integer = 0, Optional _Ile As Integer = 0, Optional _KntID As Integer = 0) As String
        Pliki_Z_FTP = New ArrayList
        If (_Aktualizuj_FOTO = True) Then
            Pobierz_Pliki_Z_FTP(My.Settings.Adres_FTP, _form) 'z aktualizacją
        Else
            Odczytaj_Pliki_Z_FTP() 'bez aktualizacji
        End If
        Pliki_Z_FTP.Sort()

        Dim Naglowek_XML = ""
        Naglowek_XML = _Naglowek_XML

        'FILTR po Kontrahencie
        Dim _Kontrahent = Tabela_Select_Local("Knt_Kod", "cdn.kontrahenci", "Knt_KntID = " & _KntID, "", False, 0, 0)

        'pobieramy jeżeli jest kod kontrahenta!
        If (_Kontrahent.Rows.Count > 0) Then

            ' Adds the group label in the form "[code] name", the brand name under the alias
            ' Twr_MrkId, weight, KGO cost and twr_twrid. twr_twrid feeds the per-product
            ' attribute, photo and substitute queries below.
            Dim Pola_Zapytania As String = " '[' + CDN.TwrGrupy.TwG_Kod + '] ' + CDN.TwrGrupy.TwG_Nazwa AS Grupa, twr_twrid, isnull((SELECT top(1) Mrk_Nazwa FROM CDN.Marki WHERE (Mrk_MrkId = Twr_MrkId)),'') as Twr_MrkId, Twr_KosztKGO, Twr_WagaKG, CDN.TwrCeny.TwC_Wartosc AS Cena_Netto, TwrCeny_1.TwC_Wartosc AS Cena_Brutto, CDN.Towary.Twr_Kod, CDN.Towary.Twr_Nazwa, CDN.Towary.Twr_EAN, CDN.Towary.Twr_URL, CDN.Towary.Twr_Opis, CDN.Towary.Twr_JM, CDN.Towary.Twr_Stawka, derivedtbl_1.Dostepne"
            'zakres
            If (My.Settings._XML_v3_Eksportuj_Cene_Klienta.Trim.ToUpper = "TAK") Then
                ' The customer price comes from the price list number stored in the customer's
                ' Knt_Ceny. It is NULL when the product has no price there; <cena> then takes the
                ' net price (Cena_Netto).
                Pola_Zapytania &= " , (SELECT top(1) CDN.TwrCeny.TwC_Wartosc FROM CDN.Kontrahenci INNER JOIN CDN.TwrCeny ON CDN.Kontrahenci.Knt_Ceny = CDN.TwrCeny.TwC_TwCNumer WHERE (CDN.TwrCeny.TwC_TwrID = twr_twrid ) AND (CDN.Kontrahenci.Knt_KntId = " & _KntID & ")) as cena_KNT "
            End If

            'zakres
            If (My.Settings._XML_v3_Zakresy_Ilosci_z_Atrybutu.Trim.ToUpper = "TAK") Then
                ' Both range columns read the same attribute, defaulting to 0. The first supplies
                ' the lower bound and the second the upper bound once split on ";" below.
                Pola_Zapytania &= " , isnull( (SELECT  TOP (1) TwA_WartoscTxt " &
                                "FROM CDN.TwrAtrybuty " &
                                " WHERE (TwA_DeAId = " & _
                                             My.Settings._XML_v3_Zakresy_Ilosci_z_IDAtrybutu & ") AND " &
                                             "(TwA_TwrId = twr_twrid)) ,0) as zakres_XML_1 "

                ' Second copy of the same attribute, used only for its upper bound.
                Pola_Zapytania &= " , isnull( (SELECT  TOP (1) TwA_WartoscTxt " &
                                "FROM CDN.TwrAtrybuty " &
                                " WHERE (TwA_DeAId = " & _
                                             My.Settings._XML_v3_Zakresy_Ilosci_z_IDAtrybutu & ") AND " &
                                             "(TwA_TwrId = twr_twrid)) ,0) as zakres_XML_2 "
            End If

            Dim Warunek_Towary As String
            ' The extra inner joins to TwrAtrybuty and TwrGrupy keep only products that have
            ' attributes and a matching group row. The filter below narrows those to the
            ' customer's own products.
            Warunek_Towary = "CDN.Towary INNER JOIN (SELECT     CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS Dostepne, CDN.TwrIlosci.TwI_TwrId " &
                         "FROM          CDN.TwrIlosci INNER JOIN " &
                         "(SELECT     TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA " &
                         "FROM          CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN " &
                         "CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId " &
                         "WHERE      (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, GETDATE(), 102)) " &
                         "GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON " &
                         "OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND  " &
                         "OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId " &
                         "WHERE      (CDN.TwrIlosci.TwI_MagId = " & My.Settings.Magazyn_dla_XML & ")" &
                         ") AS derivedtbl_1 ON " &
                         "CDN.Towary.Twr_TwrId = derivedtbl_1.TwI_TwrId " &
                         "INNER JOIN CDN.TwrAtrybuty ON CDN.Towary.Twr_TwrId = CDN.TwrAtrybuty.TwA_TwrId " &
                         "INNER JOIN CDN.TwrGrupy ON CDN.Towary.Twr_TwGGIDNumer = CDN.TwrGrupy.TwG_GIDNumer " &
                         "RIGHT OUTER JOIN CDN.TwrCeny ON CDN.Towary.Twr_TwrId = CDN.TwrCeny.TwC_TwrID " &
                         "LEFT OUTER JOIN CDN.TwrCeny AS TwrCeny_1 ON CDN.Towary.Twr_TwrId = TwrCeny_1.TwC_TwrID"
            ' A product belongs to the customer when the configured attribute holds the customer's
            ' Knt_Kod as text. Doubling single quotes keeps a code such as "O'X" inside the N''
            ' literal. When zero stock is exported, the dostepne filter is left out.
            Dim Warunki_Filtrowania As String = "(CDN.TwrCeny.TwC_TwCNumer = " & My.Settings.Cena_Netto & ") " &
                                      IIf(My.Settings._XML_v3_Eksportuj_Zerowe_Stany.Trim.ToUpper = "TAK", "", "  and (dostepne > 0) ") &
                                      " AND (CDN.TwrAtrybuty.TwA_DeAId = " & My.Settings._XML_v3_ID_TWR_ATR_KNT & ") and (CDN.TwrAtrybuty.TwA_WartoscTxt = N'" & _Kontrahent.Rows(0)("Knt_Kod").ToString.Replace("'", "''") & "') " &
                                      "AND (TwrCeny_1.TwC_TwCNumer = " & My.Settings.Cena_Brutto & ") "
            ' Keeps only groups whose two type columns are both -16.
            Warunki_Filtrowania &= " and (CDN.TwrGrupy.TwG_GIDTyp = - 16) AND (CDN.TwrGrupy.TwG_GrOTyp = - 16) "

            ' Query result and success check work as in XML_1.
            Dim _Dane = Tabela_Select_Local(Pola_Zapytania, Warunek_Towary, Warunki_Filtrowania, "Twr_TwrID", False, _Od, _Ile)
            If (_Last_Error = _Odp_OK) Then
                Naglowek_XML = Naglowek_XML & "<oferty>" & vbNewLine
                For Each _Wiersz As DataRow In _Dane.Rows

                    Naglowek_XML = Naglowek_XML & "   <oferta>" & vbNewLine
                    ' Values in this feed are written as read, without the Kodowanie_WIN1250_UTF8
                    ' step that XML_1, XML_2 and XML_4 apply.
                    Naglowek_XML = Naglowek_XML & "        <symbol><![CDATA[" & _Wiersz("twr_kod") & "]]></symbol>" & vbNewLine
                    Naglowek_XML = Naglowek_XML & "        <nazwa><![CDATA[" & _Wiersz("twr_nazwa") & "]]></nazwa>" & vbNewLine
                    Naglowek_XML = Naglowek_XML & "        <kod_kreskowy><![CDATA[" & _Wiersz("twr_ean") & "]]></kod_kreskowy>" & vbNewLine
                    Naglowek_XML = Naglowek_XML & "        <grupa><![CDATA[" & _Wiersz("Grupa") & "]]></grupa>" & vbNewLine

                    If (My.Settings._XML_v3_Eksportuj_Cene_Klienta.Trim.ToUpper = "TAK") Then
                        Naglowek_XML = Naglowek_XML & "        <cena>" & CDbl(JK_DBNull(_Wiersz("cena_KNT"), _Wiersz("Cena_Netto")).ToString.Replace(".", ",")).ToString.Replace(",", ".") & "</cena>" & vbNewLine
                    Else
                        ' Unlike XML_1, the net price is not multiplied by a pack size.
                        Naglowek_XML = Naglowek_XML & "        <cena>" & CDbl(_Wiersz("Cena_Netto").ToString.Replace(".", ",")).ToString.Replace(",", ".") & "</cena>" & vbNewLine
                    End If

                    ' The gross price also goes out unscaled, with a dot as the decimal mark.
                    Naglowek_XML = Naglowek_XML & "        <sugerowana_cena_detaliczna_brutto>" & CDbl(_Wiersz("Cena_Brutto").ToString.Replace(".", ",")).ToString.Replace(",", ".") & "</sugerowana_cena_detaliczna_brutto>" & vbNewLine
                    ' A missing weight is written as 0.
                    Naglowek_XML = Naglowek_XML & "        <masa>" & CDbl(JK_DBNull(_Wiersz("Twr_WagaKG"), 0).ToString.Replace(".", ",")).ToString.Replace(",", ".") & "</masa>" & vbNewLine
                    Naglowek_XML = Naglowek_XML & "        <marka><![CDATA[" & _Wiersz("Twr_MrkId") & "]]></marka>" & vbNewLine
                    Naglowek_XML = Naglowek_XML & "        <kgo>" & CDbl(_Wiersz("Twr_KosztKGO").ToString.Replace(".", ",")).ToString.Replace(",", ".") & "</kgo>" & vbNewLine
                    'ilość
                    If (My.Settings._XML_v3_Zakresy_Ilosci_z_Atrybutu.Trim.ToUpper = "TAK") Then

                        ' The attribute text is expected as "min;max"; "& """ turns DBNull into
                        ' text before splitting.
                        Dim K1() As String = (_Wiersz("zakres_XML_1") & "").ToString.Split(";")
                        Dim Min_1 As Integer = 0
                        Try
                            ' A missing or non-numeric first part leaves Min_1 at 0 because the
                            ' exception is swallowed.
                            Min_1 = Int(K1(0))
                        Catch ex As Exception

                        End Try

                        Dim K2() As String = (_Wiersz("zakres_XML_2") & "").ToString.Split(";")
                        Dim Max_1 As Integer = 0
                        Try
                            ' Index 1 needs a ";" in the value. A value without one, such as the
                            ' default "0", raises an exception that leaves Max_1 at 0.
                            Max_1 = Int(K2(1))
                        Catch ex As Exception

                        End Try

                        'Porówanie
                        If (_Wiersz("Dostepne") <= 0) Then
                            ' With "5;20": 0 or less gives Brak, 3 gives Mało, 10 gives Średnio,
                            ' and 20 or more gives Dużo. With the default 0 both bounds are 0, so
                            ' any positive stock gives Dużo. Brak appears only when zero stock is
                            ' exported.
                            Naglowek_XML = Naglowek_XML & "        <ilosc><![CDATA[Brak]]></ilosc>" & vbNewLine
                        ElseIf (_Wiersz("Dostepne") > 0) And _Wiersz("Dostepne") <= Min_1 Then
                            Naglowek_XML = Naglowek_XML & "        <ilosc><![CDATA[Mało]]></ilosc>" & vbNewLine
                        ElseIf (_Wiersz("Dostepne") > Min_1) And _Wiersz("Dostepne") < Max_1 Then
                            Naglowek_XML = Naglowek_XML & "        <ilosc><![CDATA[Średnio]]></ilosc>" & vbNewLine
                        Else
                            Naglowek_XML = Naglowek_XML & "        <ilosc><![CDATA[Dużo]]></ilosc>" & vbNewLine
                        End If

                    Else
                        'porównanie z wartością stałą
                        If (_Wiersz("Dostepne") <= 0) Then
                            ' The fixed thresholds from the settings follow the same boundaries as
                            ' the attribute ranges: up to Malo inclusive gives Mało, below Duzo
                            ' gives Średnio, and the rest gives Dużo.
                            Naglowek_XML = Naglowek_XML & "        <ilosc><![CDATA[Brak]]></ilosc>" & vbNewLine
                        ElseIf (_Wiersz("Dostepne") > 0) And _Wiersz("Dostepne") <= My.Settings._Ilosc_XML_Malo Then
                            Naglowek_XML = Naglowek_XML & "        <ilosc><![CDATA[Mało]]></ilosc>" & vbNewLine
                        ElseIf (_Wiersz("Dostepne") > My.Settings._Ilosc_XML_Malo) And _Wiersz("Dostepne") < My.Settings._Ilosc_XML_Duzo Then
                            Naglowek_XML = Naglowek_XML & "        <ilosc><![CDATA[Średnio]]></ilosc>" & vbNewLine
                        Else
                            Naglowek_XML = Naglowek_XML & "        <ilosc><![CDATA[Dużo]]></ilosc>" & vbNewLine
                        End If

                    End If

                    'Atrybuty danymi
                    Dim Atrybuty = Tabela_Select_Local("DeA_Kod, TwA_WartoscTxt", "CDN.TwrAtrybuty INNER JOIN CDN.DefAtrybuty ON CDN.TwrAtrybuty.TwA_DeAId = CDN.DefAtrybuty.DeA_DeAId", "(CDN.TwrAtrybuty.TwA_TwrId = " & _Wiersz("twr_twrid") & ") AND (CDN.DefAtrybuty.DeA_Kod in (" & My.Settings._Atrybuty_XML3 & "))", "", False, 0, 0)
                    ' One extra query runs per product. Its setting is placed inside IN (...) as
                    ' written, so it must be a valid SQL list such as 'A','B'. Each attribute gets
                    ' its own <atrybuty> wrapper.
                    For Each Atrybut As DataRow In Atrybuty.Rows
                        Naglowek_XML = Naglowek_XML & "        <atrybuty>" & vbNewLine
                        Naglowek_XML = Naglowek_XML & "                <atrybut_kod><![CDATA[" & Atrybut("DeA_Kod") & "]]></atrybut_kod>" & vbNewLine
                        Naglowek_XML = Naglowek_XML & "                <atrybut_wartosc><![CDATA[" & Atrybut("TwA_WartoscTxt") & "]]></atrybut_wartosc>" & vbNewLine
                        Naglowek_XML = Naglowek_XML & "        </atrybuty>" & vbNewLine
                    Next

                    'Foto
                    If (_Wiersz(My.Settings._XML_v3_szukaj_zdjec_po).Trim <> "") Then

                        ' Only the number of photo-attribute rows is used; their values are not
                        ' read.
                        Dim _Zdjecia = Tabela_Select_Local("TwA_TwAId", "CDN.TwrAtrybuty", "(CDN.TwrAtrybuty.TwA_TwrId = " & _Wiersz("twr_twrid") & ") AND (TwA_DeAId = " & My.Settings._XML_v3_ID_TWR_ATR_Foto & ")", "", False, 0, 0)
                        If (_Zdjecia.Rows.Count > 0) Then

                            'pierwsze foto
                            Naglowek_XML = Naglowek_XML & "        <foto><![CDATA[" & JK_LastChar(My.Settings.Sciezka_HTTP_Zdjec, "/") & _Wiersz(My.Settings._XML_v3_szukaj_zdjec_po).Trim & ".jpg]]></foto>" & vbNewLine

                            ' The extra photos are numbered rather than listed. With key "ABC", 3
                            ' rows and a start of 1, the main photo is ABC.jpg, followed by
                            ' ABC_1.jpg, ABC_2.jpg and ABC_3.jpg, one extra per row.
                            If (_Zdjecia.Rows.Count >= 2) Then

                                Naglowek_XML = Naglowek_XML & "        <foto_dodatkowe>" & vbNewLine

                                For i_f = My.Settings._XML_v3_Numeruj_Foto_Od To My.Settings._XML_v3_Numeruj_Foto_Od + _Zdjecia.Rows.Count - 1

                                    Naglowek_XML = Naglowek_XML & "                <foto><![CDATA[" & JK_LastChar(My.Settings.Sciezka_HTTP_Zdjec, "/") & _Wiersz(My.Settings._XML_v3_szukaj_zdjec_po).Trim & "_" & i_f & ".jpg]]></foto>" & vbNewLine

                                Next

                                Naglowek_XML = Naglowek_XML & "        </foto_dodatkowe>" & vbNewLine

                            End If
                        End If
                    End If

                    'Stawka VAT
                    Naglowek_XML = Naglowek_XML & "        <vat>" & _Wiersz("twr_stawka").ToString.Replace(",", ".") & "</vat>" & vbNewLine

                    'Propozycje
                    Dim _Prop = Tabela_Select_Local("*", "CDN.Zamienniki INNER JOIN CDN.Towary ON CDN.Zamienniki.ZAM_TwrId = CDN.Towary.Twr_TwrId", " (CDN.Towary.Twr_NieAktywny = 0) and ZAM_TwrId = " & _Wiersz("Twr_TwrID"), "ZAM_Lp", False, 0, 0)
                    ' Rows come from the substitutes table in ZAM_Lp order, for active products
                    ' only. Each row adds one <symbol>, and nothing is written when there are no
                    ' rows.
                    If (_Prop.Rows.Count > 0) Then
                        Naglowek_XML = Naglowek_XML & "      <propozycje>" & vbNewLine
                        For Each _P As DataRow In _Prop.Rows
                            Naglowek_XML = Naglowek_XML & "         <propozycja>" & vbNewLine
                            Naglowek_XML = Naglowek_XML & "            <symbol><![CDATA[" & _P("Twr_Kod") & "]]></symbol>" & vbNewLine
                            Naglowek_XML = Naglowek_XML & "         </propozycja>" & vbNewLine
                        Next
                        Naglowek_XML = Naglowek_XML & "      </propozycje>" & vbNewLine
                    End If

                    Naglowek_XML = Naglowek_XML & "   </oferta>" & vbNewLine
                Next
                Naglowek_XML = Naglowek_XML & "</oferty>"
            Else
                ' Query failure replaces the whole output, prefix included, as in XML_1.
                Naglowek_XML = "<Błąd><![CDATA[Błąd: " & _Last_Error & "]]></Błąd>"
            End If
        Else
            ' Reached when no customer row has this id, for example the default _KntID of 0 when
            ' no such row exists. The text says the customer is missing or has no assigned
            ' products.
            Naglowek_XML = "<Błąd><![CDATA[Błąd: Kontrahent nie ma przypisanych towarów lub brak kontrahenta! (szukam: cdn.kontrahenci where Knt_KntID = " & _KntID & ")]]></Błąd>"
        End If

        Return Naglowek_XML
    End Function
    ''' <summary>
    ''' Short feed with product code, name, net price and a stock word. It always scans the local
    ''' folder and never reads the photo list it fills.
    ''' </summary>
    Public Function XML_4(ByVal _Aktualizuj_FOTO As Boolean, ByVal _form As Object, Optional _Od As Integer = 0, Optional _Ile As Integer = 0) As String
        Pliki_Z_FTP = New ArrayList
        Odczytaj_Pliki_Z_FTP() ' bez aktualizacji
        Pliki_Z_FTP.Sort()

        Dim Naglowek_XML = ""
        Naglowek_XML = _Naglowek_XML

        ' Only net-price and stock columns are written below; the other columns come back unused
        ' in the output.
        Dim Pola_Zapytania As String = "twr_twrid, isnull((SELECT top(1) Mrk_Nazwa FROM CDN.Marki WHERE (Mrk_MrkId = Twr_MrkId)),'') as Twr_MrkId, Twr_KosztKGO, Twr_WagaKG, CDN.TwrCeny.TwC_Wartosc AS Cena_Netto, TwrCeny_1.TwC_Wartosc AS Cena_Brutto, CDN.Towary.Twr_Kod, CDN.Towary.Twr_Nazwa, CDN.Towary.Twr_EAN, CDN.Towary.Twr_URL, CDN.Towary.Twr_Opis, CDN.Towary.Twr_JM, CDN.Towary.Twr_Stawka, derivedtbl_1.Dostepne"

        Dim Warunek_Towary As String
        ' The gross-price number is a condition of the LEFT OUTER JOIN itself rather than WHERE,
        ' so a product without that price keeps its row with a NULL Cena_Brutto.
        Warunek_Towary = "CDN.Towary INNER JOIN (SELECT CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS Dostepne, CDN.TwrIlosci.TwI_TwrId " &
                         "FROM CDN.TwrIlosci INNER JOIN " &
                         "(SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA " &
                         "FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN " &
                         "CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId " &
                         "WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, GETDATE(), 102)) " &
                         "GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON " &
                         "OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND  " &
                         "OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId " &
                         "where (CDN.TwrIlosci.TwI_MagId = " & My.Settings.Magazyn_dla_XML & ") " &
                         ") AS derivedtbl_1 " &
                         "ON  CDN.Towary.Twr_TwrId = derivedtbl_1.TwI_TwrId RIGHT OUTER JOIN " &
                         "CDN.TwrCeny ON CDN.Towary.Twr_TwrId = CDN.TwrCeny.TwC_TwrID LEFT OUTER JOIN " &
                         "CDN.TwrCeny AS TwrCeny_1 ON CDN.Towary.Twr_TwrId = TwrCeny_1.TwC_TwrID AND TwrCeny_1.TwC_TwCNumer = " & My.Settings.Cena_Brutto
        ' Only the net price number and positive stock restrict the rows.
        Dim Warunki_Filtrowania As String = "(CDN.TwrCeny.TwC_TwCNumer = " & My.Settings.Cena_Netto & ") and (dostepne > 0) "

        Dim _Dane = Tabela_Select_Local(Pola_Zapytania, Warunek_Towary, Warunki_Filtrowania, "Twr_TwrID", False, _Od, _Ile)
        If (_Last_Error = _Odp_OK) Then
            Naglowek_XML = Naglowek_XML & "<oferty>" & vbNewLine
            For Each _Wiersz As DataRow In _Dane.Rows

                Naglowek_XML = Naglowek_XML & "<oferta>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <kod_produktu><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_kod")) & "]]></kod_produktu>" & vbNewLine
                Naglowek_XML = Naglowek_XML & "        <nazwa_produktu><![CDATA[" & Kodowanie_WIN1250_UTF8(_Wiersz("twr_nazwa")) & "]]></nazwa_produktu>" & vbNewLine
                ' The net price is written with a dot as the decimal mark and is not scaled by
                ' pack size.
                Naglowek_XML = Naglowek_XML & "        <cena_netto>" & CDbl(_Wiersz("Cena_Netto").ToString.Replace(".", ",")).ToString.Replace(",", ".") & "</cena_netto>" & vbNewLine

                ' There is no Brak level here since stock is always positive. With Malo 5 and Duzo
                ' 50, 3 gives Mało, 10 gives Średnio and 50 gives Dużo.
                If _Wiersz("Dostepne") <= My.Settings._Ilosc_XML_Malo Then
                    Naglowek_XML = Naglowek_XML & "        <stan_magazynowy><![CDATA[" & Kodowanie_WIN1250_UTF8("Mało") & "]]></stan_magazynowy>" & vbNewLine
                ElseIf (_Wiersz("Dostepne") > My.Settings._Ilosc_XML_Malo) And _Wiersz("Dostepne") < My.Settings._Ilosc_XML_Duzo Then
                    Naglowek_XML = Naglowek_XML & "        <stan_magazynowy><![CDATA[" & Kodowanie_WIN1250_UTF8("Średnio") & "]]></stan_magazynowy>" & vbNewLine
                Else
                    Naglowek_XML = Naglowek_XML & "        <stan_magazynowy><![CDATA[" & Kodowanie_WIN1250_UTF8("Dużo") & "]]></stan_magazynowy>" & vbNewLine
                End If

                Naglowek_XML = Naglowek_XML & "</oferta>" & vbNewLine
            Next

            Naglowek_XML = Naglowek_XML & "</oferty>"
        Else
            ' As in the other builders, an error replaces the whole feed with one <Błąd> element.
            Naglowek_XML = "<Błąd><![CDATA[Błąd: " & _Last_Error & "]]></Błąd>"
        End If

        Return Naglowek_XML
    End Function
End Module
