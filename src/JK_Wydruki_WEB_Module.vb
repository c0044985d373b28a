' Produces a PDF printout for a document. The call is logged first, then Logowanie_Do_Optimy runs,
' and only when it returns _Odp_OK is the session's firm database used to build
' JK_Wydruki_WEB_Class and call Wydruk_do_PDF. The filter, source and document IDs, output path
' and name, document kind and extra parameter are passed to it unchanged. Success is wrapped by
' Return_OK and an exception by Return_Blad. A failed login returns the login result as it is.
Imports System.Web.HttpContext
Imports System.Web.HttpResponse
Imports MilaTia.GenerujDokumenty
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Classes_Konwersja
Imports JK_Bibliotekax_4.JK_Struktury.MyApp_Struktura
Imports JK_Bibliotekax_4.JK_Struktury.MyApp_CFG_Parametry_Class
Imports JK_Bibliotekax_4.MojePrzyciski
Imports JK_Bibliotekax_4.Module_JK_Wydruki
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Visual_Basic
Imports JK_Bibliotekax_4.Module_Konwersja
Imports JK_Bibliotekax_4.Module_JK_Hash
Imports JK_Bibliotekax_4.Module_JK_IO_Pliki
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.My
Imports JK_Bibliotekax_4.Myapp_Cfg_JK_Parametry_Gen_Class
Imports Microsoft.Win32
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports CDNBase
Imports System.Xml.Serialization

Public Module JK_Wydruki_WEB_Module

    Public Czy_Byl_JK_Wydruki_Inicjuj_GenRap As Boolean = False


    Function Generuj_Wydruk(ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String, ByVal FiltrTPS As String, Optional ByVal ZrodloID As Integer = -1, Optional ByVal ID As Integer = -1, Optional _Plik_Wynikowy_Sciezka As String = "", Optional _Plik_Wynikowy_Nazwa As String = "", Optional _Rodzaj_Dokumentu As JK_Wydruki_WEB_Class.Rodzaj_Dokumentu? = JK_Wydruki_WEB_Class.Rodzaj_Dokumentu.Handlowy, Optional ByVal Param As Object = Nothing) As String

        _writeFileLOG("Generuj_Wydruk( _Funkcja_Wolajaca:=" & _Funkcja_Wolajaca & " _KEY:=" & _KEY & " FiltrTPS:=" & FiltrTPS & ")", _form)
        Dim L_Wynik As String


        ' Login must come before the session is read below.
        Dim L_Wynik_Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If L_Wynik_Logowanie = _Odp_OK Then

            Try


                Dim CDNBase_Sesja As CDNBase.AdoSessionClass = Sesja
                ' The firm database name is used both to construct the class and as the first
                ' argument of Wydruk_do_PDF.
                Dim _JK_Wydruki_WEB_Class As New Global.MilaTia.JK_Wydruki_WEB_Class(CDNBase_Sesja.Login.Firm.Database)

                Dim L_Wynik_WYD As String = _JK_Wydruki_WEB_Class.Wydruk_do_PDF(CDNBase_Sesja.Login.Firm.Database, FiltrTPS, ZrodloID, ID, _Plik_Wynikowy_Sciezka, _Plik_Wynikowy_Nazwa, _Rodzaj_Dokumentu, Param)
                ' oo() runs on both the success path and the exception path before the result is
                ' built.
                oo()

                L_Wynik = Return_OK(L_Wynik_WYD)


            Catch ex As Exception
                oo()
                ' Only the exception message reaches the caller.
                L_Wynik = Return_Blad(ex.Message)
            End Try

        Else
            ' The login result is passed through unchanged, so the caller sees its reason for
            ' failing.
            L_Wynik = L_Wynik_Logowanie


        End If

        Return L_Wynik
    End Function


End Module
