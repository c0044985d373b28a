Imports System.Configuration
Imports System.Net

''' <summary>
''' The maker's licence server, reached over FTP at the address in appSettings key JK_FTP_Adres (e.g. ftp://host:port/).
''' </summary>
Public Module JK_FTP
    Public _Czy_Pokazano_Informacje_O_NowychLepszych_Wersjach As Boolean = False
    ''' <summary>Public IP address of this machine as learned from outside; no outside service is asked here, so it stays "".</summary>
    Public Pobrany_Publiczny_Adres_IP As String = ""

    ''' <summary>
    ''' Asks the licence server for the licence of tax id _NIP and application _Aplikacja, without any window (nothing is shown,
    ''' whatever _Pokaz). Nothing here turns a downloaded file into a licence, so it always ends False and the DEMO values
    ''' the caller set stay; a refusal or failure is kept in _Bledy_Ostatni_Komunikat.
    ''' </summary>
    Public Function FTP_Licencja_Bez_Okien(ByVal _NIP As String, ByVal _Aplikacja As String, ByVal _Pokaz As Boolean) As Boolean
        Try
            Zadanie_FTP(_Aplikacja & "/" & _NIP & ".lic", WebRequestMethods.Ftp.DownloadFile).GetResponse().Close()
        Catch ex As Exception
            _Bledy_Ostatni_Komunikat = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uploads the usage record _Tresc as file _NazwaPliku. A failure is only kept in _Bledy_Ostatni_Komunikat.
    ''' </summary>
    Public Sub FTP_Update_Uzycie_Aplikacji(ByVal _Tresc As String, ByVal _NazwaPliku As String)
        Try
            Dim _Zadanie As FtpWebRequest = Zadanie_FTP(_NazwaPliku, WebRequestMethods.Ftp.UploadFile)
            Dim _Bajty As Byte() = System.Text.Encoding.UTF8.GetBytes(_Tresc)
            Using _Strumien = _Zadanie.GetRequestStream()
                _Strumien.Write(_Bajty, 0, _Bajty.Length)
            End Using
            _Zadanie.GetResponse().Close()
        Catch ex As Exception
            _Bledy_Ostatni_Komunikat = ex.Message
        End Try
    End Sub

    ''' <summary>A request for file _Plik on the server, giving up after 5 seconds.</summary>
    Private Function Zadanie_FTP(ByVal _Plik As String, ByVal _Metoda As String) As FtpWebRequest
        Zadanie_FTP = WebRequest.Create(ConfigurationManager.AppSettings("JK_FTP_Adres") & _Plik)
        Zadanie_FTP.Method = _Metoda
        Zadanie_FTP.Timeout = 5000
        Zadanie_FTP.ReadWriteTimeout = 5000
    End Function
End Module
