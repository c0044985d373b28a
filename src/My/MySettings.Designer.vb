Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.10.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("CDN_KNF_WWW")>  _
        Public ReadOnly Property WS_Serwer_Konfiguracja() As String
            Get
                Return CType(Me("WS_Serwer_Konfiguracja"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sa")>  _
        Public ReadOnly Property WS_Serwer_User() As String
            Get
                Return CType(Me("WS_Serwer_User"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<SQL_PASSWORD>")>  _
        Public ReadOnly Property WS_Serwer_Haslo() As String
            Get
                Return CType(Me("WS_Serwer_Haslo"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("E:\Projekty_VB\MilaTia\MilaTia\LOG")>  _
        Public ReadOnly Property WS_LOGI() As String
            Get
                Return CType(Me("WS_LOGI"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ZDJĘCIE")>  _
        Public ReadOnly Property Kod_atrybutu_FOTO() As String
            Get
                Return CType(Me("Kod_atrybutu_FOTO"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Zdjecia")>  _
        Public ReadOnly Property Folder_Zdjec() As String
            Get
                Return CType(Me("Folder_Zdjec"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("E:\Projekty_VB\MilaTia\MilaTia")>  _
        Public ReadOnly Property Sciezka_do_Folderu_Zdjec() As String
            Get
                Return CType(Me("Sciezka_do_Folderu_Zdjec"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://wsdl2.example/")>  _
        Public ReadOnly Property Sciezka_HTTP_Zdjec() As String
            Get
                Return CType(Me("Sciezka_HTTP_Zdjec"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1234567890")>  _
        Public ReadOnly Property KEY_CONST() As String
            Get
                Return CType(Me("KEY_CONST"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("xxx")>  _
        Public ReadOnly Property Login_FTP() As String
            Get
                Return CType(Me("Login_FTP"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("xxx")>  _
        Public ReadOnly Property Haslo_FTP() As String
            Get
                Return CType(Me("Haslo_FTP"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ftp://ftp.example")>  _
        Public ReadOnly Property Adres_FTP() As String
            Get
                Return CType(Me("Adres_FTP"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Nie")>  _
        Public ReadOnly Property Tylko_Pobieranie_XML() As String
            Get
                Return CType(Me("Tylko_Pobieranie_XML"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("51")>  _
        Public ReadOnly Property Atrybut_ID_Kolor() As String
            Get
                Return CType(Me("Atrybut_ID_Kolor"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("52")>  _
        Public ReadOnly Property Atrybut_ID_Rozmiar() As String
            Get
                Return CType(Me("Atrybut_ID_Rozmiar"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("53")>  _
        Public ReadOnly Property Atrybut_ID_Producent() As String
            Get
                Return CType(Me("Atrybut_ID_Producent"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public ReadOnly Property Cena_Netto() As String
            Get
                Return CType(Me("Cena_Netto"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("5")>  _
        Public ReadOnly Property Cena_Brutto() As String
            Get
                Return CType(Me("Cena_Brutto"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public ReadOnly Property Magazyn_dla_XML() As String
            Get
                Return CType(Me("Magazyn_dla_XML"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public ReadOnly Property WS_Serwer_Integrated_Security() As Boolean
            Get
                Return CType(Me("WS_Serwer_Integrated_Security"),Boolean)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public ReadOnly Property Atrybut_ID_Szt_W_Opak_Jedn() As String
            Get
                Return CType(Me("Atrybut_ID_Szt_W_Opak_Jedn"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("SERWER_SQL\DEV")>  _
        Public ReadOnly Property WS_Serwer() As String
            Get
                Return CType(Me("WS_Serwer"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property Serwer_HASP() As String
            Get
                Return CType(Me("Serwer_HASP"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public ReadOnly Property _Ilosc_XML_Malo() As Integer
            Get
                Return CType(Me("_Ilosc_XML_Malo"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("50")>  _
        Public ReadOnly Property _Ilosc_XML_Duzo() As Integer
            Get
                Return CType(Me("_Ilosc_XML_Duzo"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("'CZĘSTOTLIWOŚĆ','GWARANCJA','IP','KOLOR OBUDOWY','MOC','NAPIĘCIE WEJŚCIOWE','NAPIĘCIE WYJŚCIOWE','PRĄD WYJŚCIOWY','TEMPERATURA MAGAZYNO','TEMPERATURA PRACY','WYMIAR','CRI','ILOŚĆ LED','KĄT ŚWIECENIA','KLASA ENERG.','KOLOR ŚWIATŁA','NAPIĘCIE','TEMPERATURA BARWO.','TYP LED','SPOSÓB MONTAŻU','STRUMIEŃ ŚWIETLNY','WIELKOŚĆ OTWORU M.'")>  _
        Public ReadOnly Property _Atrybuty_XML3() As String
            Get
                Return CType(Me("_Atrybuty_XML3"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Twr_Ean")>  _
        Public ReadOnly Property _XML_v3_szukaj_zdjec_po() As String
            Get
                Return CType(Me("_XML_v3_szukaj_zdjec_po"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("49")>  _
        Public ReadOnly Property _XML_v3_ID_TWR_ATR_Foto() As Integer
            Get
                Return CType(Me("_XML_v3_ID_TWR_ATR_Foto"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("117")>  _
        Public ReadOnly Property _XML_ID_KNT_ATR_Haslo() As Integer
            Get
                Return CType(Me("_XML_ID_KNT_ATR_Haslo"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("116")>  _
        Public ReadOnly Property _XML_v3_ID_TWR_ATR_KNT() As Integer
            Get
                Return CType(Me("_XML_v3_ID_TWR_ATR_KNT"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Tak")>  _
        Public ReadOnly Property _XML_v3_Eksportuj_Zerowe_Stany() As String
            Get
                Return CType(Me("_XML_v3_Eksportuj_Zerowe_Stany"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Tak")>  _
        Public ReadOnly Property _XML_v3_Eksportuj_Cene_Klienta() As String
            Get
                Return CType(Me("_XML_v3_Eksportuj_Cene_Klienta"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Tak")>  _
        Public ReadOnly Property _XML_v3_Zakresy_Ilosci_z_Atrybutu() As String
            Get
                Return CType(Me("_XML_v3_Zakresy_Ilosci_z_Atrybutu"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("118")>  _
        Public ReadOnly Property _XML_v3_Zakresy_Ilosci_z_IDAtrybutu() As Integer
            Get
                Return CType(Me("_XML_v3_Zakresy_Ilosci_z_IDAtrybutu"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("<PERMANENT_KEY_1>|JK_dodaj_dokumentHA_Assecobs|admin||dev#<PERMANENT_KEY_2>|JK_dodaj_dokumentHA_Assecobs|admin||dev#")>  _
        Public ReadOnly Property _permanent_keys() As String
            Get
                Return CType(Me("_permanent_keys"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Tak")>  _
        Public ReadOnly Property _CzySprawdzacSesje() As String
            Get
                Return CType(Me("_CzySprawdzacSesje"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public ReadOnly Property _XML_v3_Numeruj_Foto_Od() As Integer
            Get
                Return CType(Me("_XML_v3_Numeruj_Foto_Od"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Nie")>  _
        Public ReadOnly Property Czy_metody_ograniczone_haslem() As String
            Get
                Return CType(Me("Czy_metody_ograniczone_haslem"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("253")>  _
        Public ReadOnly Property Id_Atrybutu_KNT_z_ID_Metod() As String
            Get
                Return CType(Me("Id_Atrybutu_KNT_z_ID_Metod"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("254")>  _
        Public ReadOnly Property Id_Atrybutu_KNT_z_Haslem_Metod() As String
            Get
                Return CType(Me("Id_Atrybutu_KNT_z_Haslem_Metod"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ASSECOBS_KOD_OPIEKUN")>  _
        Public ReadOnly Property _dodaj_dokumentHA_Assecobs_Kod_Atrybutu_Opiekuna() As String
            Get
                Return CType(Me("_dodaj_dokumentHA_Assecobs_Kod_Atrybutu_Opiekuna"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("KB;HA+;PK")>  _
        Public ReadOnly Property Wymagane_moduły_Optimy() As String
            Get
                Return CType(Me("Wymagane_moduły_Optimy"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("C:\Program Files (x86)\Comarch ERP Optima")>  _
        Public ReadOnly Property _Sciezka_Do_Optimy() As String
            Get
                Return CType(Me("_Sciezka_Do_Optimy"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("E:\Projekty_VB\MilaTia\MilaTia\Wydruki")>  _
        Public ReadOnly Property _Sciezka_Zapisu_Wydrukow() As String
            Get
                Return CType(Me("_Sciezka_Zapisu_Wydrukow"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://plikplaski.mf.gov.pl/pliki//")>  _
        Public ReadOnly Property Adres_Plik_Plaski_VAT() As String
            Get
                Return CType(Me("Adres_Plik_Plaski_VAT"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("C:\Program Files\7-Zip\7z.exe")>  _
        Public ReadOnly Property Sciezka_Do_7Zip() As String
            Get
                Return CType(Me("Sciezka_Do_7Zip"),String)
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.MilaTia.My.MySettings
            Get
                Return Global.MilaTia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
