Namespace JK_Struktury
    Public Class MyApp_CFG_Parametry_Class
        ''' <summary>Value type of a JK_CFG configuration parameter (stored as its CFG_Typ text).</summary>
        Public Enum MyApp_CFG_Parametry_Enum_Typ
            Tekst
            BezTypu
            CBL_CheckBoxList
            Liczba_Dodatnia
            Liczba_z_Ujemnymi
            Tablica
        End Enum
    End Class
End Namespace
