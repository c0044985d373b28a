''' <summary>
''' Licence of the running program. It is DEMO until a licence is read (JK_FTP.FTP_Licencja_Bez_Okien).
''' </summary>
Public Module Module_JK_Licencja
    Public _Licencja_Wersja As String = "DEMO"
    ''' <summary>Licence level, read bit by bit as licence options; 0 = DEMO.</summary>
    Public _Licencja_WersjaNr As Integer = 0
    Public _Licencja_Text As String = "DEMO"
    Public _Licencja_Data_Licencji As String = "DEMO"
    Public _Licencja_Data_Produkcji As String = ""
    Public _Licencja_Asysta As String = "DEMO"
    Public _Licencja_NIP As String = ""
End Module
