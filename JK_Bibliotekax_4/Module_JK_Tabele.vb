Public Module Module_JK_Tabele
    ''' <summary>Acronym of the company database the program works on (set before the licence is read).</summary>
    Public _Serwer_Baza_Akronim As String = ""
End Module
