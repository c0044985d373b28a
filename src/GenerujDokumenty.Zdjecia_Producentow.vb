' Writes a producer's logo images from the database to numbered JPEG files in the configured
' picture folder, and returns a JSON string with one HTTP link and modification time per image. A
' file-safe form of the producer code names the files and the links. Only when refreshing from the
' database are old files deleted and new ones saved; links are built either way.
Imports System.ComponentModel.LicenseProviderAttribute
Imports System.Web.Services

Imports System.Web.Services.Protocols

Imports ADODB
Imports System.Xml.Serialization

Imports CDNBase
Imports CDNTwrb1
Imports CDNHlmn
Imports CDNHeal

Imports System.Web
Imports System.Net.Json
Imports System.Reflection


Partial Module GenerujDokumenty

    Function Zapisz_zdjecia_producentow(ByVal _Prd_Kod As String, ByVal _form As Object, ByVal _Czy_Pobierac_z_Bazy As Boolean) As String
        _writeFileLOG("zapisz_zdjecia(_Prd_Kod:=" & _Prd_Kod & ")", _form)

        Dim sSQL As String
        Dim Dane_Binarne As CDNTwrb1.DaneBinarne
        Dim Dana_Binarna As CDNTwrb1.DanaBinarna

        ' Each listed character becomes an underscore after upper-casing, so "ab/c d" gives
        ' "AB_C_D"; deleting, saving and linking all use this form.
        Dim _Prd_Kod_Pliku As String = _Prd_Kod.ToUpper.Replace(",", "_").Replace(" ", "_").Replace(">", "_").Replace("<", "_").Replace("|", "_").Replace("*", "_").Replace("?", "_").Replace("/", "_").Replace("\", "_").Replace("'", "_").Replace("""", "_").Replace("%", "_").Replace("&", "_").Replace(":", "_")

        If _Czy_Pobierac_z_Bazy Then
            Dim directory = New System.IO.DirectoryInfo(JK_LastChar(My.Settings.Sciezka_do_Folderu_Zdjec, "\") & JK_LastChar(My.Settings.Folder_Zdjec, "\"))
            ' The pattern matches the five-digit numbered files written below, so every old image
            ' for this code is removed before the set is rewritten.
            Dim fileArray() As System.IO.FileInfo = directory.GetFiles(_Prd_Kod_Pliku & "_?????.jpg")
            For Each file As System.IO.FileInfo In fileArray
                System.IO.File.Delete(file.FullName)
            Next
        End If

        Dane_Binarne = Sesja.CreateObject("CDN.DaneBinarne")

        sSQL = "SELECT DAB_DABID, DAB_TS_Mod, Prd_PrdID, Prd_Kod"
        sSQL = sSQL & " FROM CDN.DaneBinarne INNER JOIN CDN.Producenci ON CDN.DaneBinarne.DAB_DABID = CDN.Producenci.Prd_Logo"
        ' Quotes are doubled so the code stays inside the SQL literal.
        sSQL = sSQL & " WHERE ( Prd_Kod = '" & _Prd_Kod.Replace("'", "''") & "')"
        Dim dt_Producent As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(sSQL, False)

        If _Last_Error <> _Odp_OK Then Return _Last_Error

        ' From here only the file-safe code is used; the reply takes the real code from the row.
        _Prd_Kod = _Prd_Kod_Pliku

        Try

            Dim Ile As Integer = 0

            Dim sw As New Text.StringBuilder
            For Each A_Wiersz As DataRow In dt_Producent.Rows

                Try
                    ' Counting starts at 1, so the first file is CODE_00001.jpg, and a row that
                    ' fails still uses up its number.
                    Ile += 1

                    If _Czy_Pobierac_z_Bazy Then
                        Dana_Binarna = Dane_Binarne("DAB_DABID=" & A_Wiersz("DAB_DABID"))
                        Dana_Binarna.PobierzWartoscEx(JK_LastChar(My.Settings.Sciezka_do_Folderu_Zdjec, "\") & JK_LastChar(My.Settings.Folder_Zdjec, "\") & _Prd_Kod & "_" & Format(Ile, "00000") & ".jpg")
                    End If

                    If sw.Length > 0 Then sw.Append(",")
                    sw.Append("{""Link"":""")
                    sw.Append(JK_LastChar(My.Settings.Sciezka_HTTP_Zdjec, "/"))
                    sw.Append(JK_LastChar(My.Settings.Folder_Zdjec, "/"))
                    sw.Append(_Prd_Kod.ToUpper)
                    sw.Append("_")
                    sw.Append(Format(Ile, "00000"))
                    sw.Append(".jpg"",""Czas"":""")
                    sw.Append(A_Wiersz("DAB_TS_Mod"))
                    sw.Append("""}")
                Catch ex2 As Exception
                End Try

            Next

            ' With no rows, Rows(0) raises, and the handler below returns an error.
            Return "{""Prd_Kod"":""" & dt_Producent.Rows(0)("Prd_Kod") & """,""Prd_PrdID"":" & dt_Producent.Rows(0)("Prd_PrdID") & ",""Linki"":[" & sw.ToString & "]}"

        Catch ex As Exception
            Wylogowanie_Z_Optimy(_form)
            Return Return_Blad(ex.Message)
        End Try

    End Function

End Module
