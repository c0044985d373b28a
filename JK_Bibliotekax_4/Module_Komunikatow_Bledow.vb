Public Module Module_Komunikatow_Bledow
    ''' <summary>The last error message the library met (e.g. the licence server's refusal).</summary>
    Public _Bledy_Ostatni_Komunikat As String = ""
End Module
