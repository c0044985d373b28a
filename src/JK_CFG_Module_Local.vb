' Reads and writes configuration values in the dbo.JK_CFG table, where each row is keyed by
' parameter name, type, database, application, workstation, user, session ID and profile. The
' writer acts as an upsert: it runs an UPDATE first and INSERTs only when that reports zero rows.
' The reader builds a WHERE clause for an exact or LIKE match on the name and returns name/value
' pairs. When nothing matches, it calls the writer to store the default and returns that default.
' Both methods turn the type enum into the same CFG_Typ strings, so the two mappings must stay in
' step.
Imports JK_Bibliotekax_4.JK_Struktury.MyApp_CFG_Parametry_Class
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Myapp_Cfg_JK_Parametry_Gen_Class
Imports System.Data
Imports System.Data.SqlClient


Public Module JK_CFG_Module_Local

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside an N'...' literal; O'Brien becomes
    ''' O''Brien. A % or _ in the text keeps its LIKE wildcard meaning.
    ''' </summary>
    Private Function Sql_Tekst(ByVal _Tekst As String) As String
        Return Replace(_Tekst, "'", "''")
    End Function

    Sub JK_CFG_Parametr_Zapisz_Wartosc_Local(ByVal _Parametr As String, ByVal _Wartosc As String, ByVal _Baza As String, Optional ByVal _Aplikacja As String = Nothing, Optional ByVal _Stanowisko As String = Nothing, Optional ByVal _Uzytkownik As String = Nothing, Optional ByVal _SessionID As String = Nothing, Optional ByVal _Profil As String = Nothing, Optional ByVal _Uwagi As String = Nothing, Optional ByVal _Typ As JK_Bibliotekax_4.JK_Struktury.MyApp_CFG_Parametry_Class.MyApp_CFG_Parametry_Enum_Typ = MyApp_CFG_Parametry_Enum_Typ.Tekst, Optional ByVal _ListaWartosci As String = Nothing, Optional ByVal _GrupaPar As String = Nothing)

        ' A Nothing parameter name makes the call write nothing at all.
        If IsNothing(_Parametr) = False Then

            'wartosci niepodane ustawiamy na domyslne
            If IsNothing(_Wartosc) = True Then _Wartosc = ""

            ' Missing scope values come from the running assembly name, the machine name and the
            ' current user, which are the same defaults the reader resolves.
            If IsNothing(_Aplikacja) = True Then _Aplikacja = My.Application.Info.AssemblyName
            If IsNothing(_Stanowisko) = True Then _Stanowisko = My.Computer.Name
            If IsNothing(_Uzytkownik) = True Then _Uzytkownik = My.User.Name
            ' The reader always filters on CFG_SessionID = '', so a row written with a non-empty
            ' session ID is never returned by JK_CFG_Parametr_Odczytaj_Wartosci_Local.
            If IsNothing(_SessionID) = True Then _SessionID = ""

            ' "Podstawowy" matches the reader's default profile, so values written and read with
            ' defaults meet on the same row.
            If IsNothing(_Profil) = True Then _Profil = "Podstawowy"
            If IsNothing(_Uwagi) = True Then _Uwagi = ""
            If IsNothing(_Typ) = True Then _Typ = MyApp_CFG_Parametry_Enum_Typ.Tekst

            ' The lowercase "tekst" stays only for an enum value not listed below; Tekst itself
            ' maps to "Tekst".
            Dim CfgTyp As String = "tekst"
            Select Case _Typ
                Case MyApp_CFG_Parametry_Enum_Typ.BezTypu
                    CfgTyp = ""
                Case MyApp_CFG_Parametry_Enum_Typ.CBL_CheckBoxList
                    CfgTyp = "CheckBoxList"
                Case MyApp_CFG_Parametry_Enum_Typ.Tekst
                    CfgTyp = "Tekst"
                Case MyApp_CFG_Parametry_Enum_Typ.Liczba_Dodatnia
                    CfgTyp = "Liczba_Dodatnia"
                Case MyApp_CFG_Parametry_Enum_Typ.Liczba_z_Ujemnymi
                    CfgTyp = "Liczba_z_Ujemnymi"
                Case MyApp_CFG_Parametry_Enum_Typ.Tablica
                    CfgTyp = "Tablica"
            End Select


            If IsNothing(_ListaWartosci) = True Then _ListaWartosci = ""
            If IsNothing(_GrupaPar) = True Then _GrupaPar = ""

            ' CFG_Typ is part of this key, as in JK_CFG_Parametr_Odczytaj_Wartosci_Local, so a row
            ' stored with another type is left as it is.
            Dim Warunek As String = " CFG_Typ = N'" & CfgTyp & "' and CFG_Parametr = N'" & Sql_Tekst(_Parametr) & "' and CFG_Baza = N'" & Sql_Tekst(_Baza) & "' and CFG_Aplikacja = N'" & Sql_Tekst(_Aplikacja) & "' and CFG_Stanowisko = N'" & Sql_Tekst(_Stanowisko) & "' and CFG_Uzytkownik = N'" & Sql_Tekst(_Uzytkownik) & "' and CFG_SessionID = N'" & Sql_Tekst(_SessionID) & "' and CFG_Profil = N'" & Sql_Tekst(_Profil) & "'"


            ' Only CFG_Wartosc is updated, so the comments, value list and group of an existing
            ' row keep their stored values. A zero result is taken to mean that no row matched,
            ' and it leads to the insert.
            Dim _Ile As Integer = Tabela_WykonajPolecenie_Local("Update dbo.JK_CFG set  CFG_Wartosc = N'" & Sql_Tekst(_Wartosc) & "'  Where " & Warunek, True)


            If _Ile = 0 Then

                ' The values are in the same order as the column list passed on the next line, and
                ' the two must be kept aligned.
                Dim _Wartosci As String = "N'" & Sql_Tekst(_Baza) & "', N'" & Sql_Tekst(_Aplikacja) & "',N'" & Sql_Tekst(_Stanowisko) & "',N'" & Sql_Tekst(_Uzytkownik) & "',N'" & Sql_Tekst(_SessionID) & "',N'" & Sql_Tekst(_Profil) & "',N'" & Sql_Tekst(_Uwagi) & "',N'" & CfgTyp & "',N'" & Sql_Tekst(_Parametr) & "',N'" & Sql_Tekst(_Wartosc) & "',N'" & Sql_Tekst(_ListaWartosci) & "',N'" & Sql_Tekst(_GrupaPar) & "'"

                Tabela_Insert_Local("JK_CFG", "CFG_Baza, CFG_Aplikacja, CFG_Stanowisko, CFG_Uzytkownik, CFG_SessionID, CFG_Profil, CFG_Uwagi, CFG_Typ, CFG_Parametr, CFG_Wartosc, CFG_ListaWartosci, CFG_GrupaPar", _Wartosci, "CFG_ID", "CFG_ID", True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' The numbers do not follow declaration order: 5 and 6 sit between 0 and 1. Code that passes
    ''' these modes as integers must use the numbers shown.
    ''' </summary>
    Enum JK_CFG_Parametr_Odczytaj_Wartosci_ParametrTyp_Enum As Integer
        Rowna_Sie = 0
        Like_Zawiera_Sie = 5
        Like_Zaczyna_Sie_Od = 1
        Like_Konczy_Sie_Na = 2
        Like_Nie_Zawiera = 6
    End Enum

    ''' <summary>
    ''' Returns one two-element Object array of name and value per matching row. When nothing
    ''' matches, the default is stored and returned, except in Like_Nie_Zawiera.
    ''' </summary>
    Function JK_CFG_Parametr_Odczytaj_Wartosci_Local(ByVal _Baza As String, ByVal _Typ As JK_Bibliotekax_4.JK_Struktury.MyApp_CFG_Parametry_Class.MyApp_CFG_Parametry_Enum_Typ, ByVal _Parametr As String, ByVal _ParametrTyp As JK_CFG_Parametr_Odczytaj_Wartosci_ParametrTyp_Enum, Optional ByVal _Aplikacja As String = "My.Application.Info.AssemblyName", Optional ByVal _Uzytkownik As String = "My.User.Name", Optional ByVal _Stanowisko As String = "My.Computer.Name", Optional ByVal _Profil As String = "Podstawowy", Optional ByVal _Dopisz_Wartosc_Jak_Nie_Ma As String = "") As ArrayList

        JK_Stop("JK_CFG_Parametr_Odczytaj_Wartosci")

        ' Each entry is a two-element Object array of name and value.
        Dim _L As New ArrayList

        ' Optional parameters need compile-time constants, so the defaults are marker strings.
        ' They are replaced here by the real runtime values. Passing the marker text explicitly
        ' gives the same result.
        If _Aplikacja = "My.Application.Info.AssemblyName" Then _Aplikacja = My.Application.Info.AssemblyName
        If _Uzytkownik = "My.User.Name" Then _Uzytkownik = My.User.Name
        If _Stanowisko = "My.Computer.Name" Then _Stanowisko = My.Computer.Name

        ' Stays empty if _ParametrTyp is none of the five handled values.
        Dim Warunek As String = ""

        Dim CfgTyp As String = "tekst"
        Select Case _Typ
            Case MyApp_CFG_Parametry_Enum_Typ.BezTypu
                CfgTyp = ""
            Case MyApp_CFG_Parametry_Enum_Typ.CBL_CheckBoxList
                CfgTyp = "CheckBoxList"
            Case MyApp_CFG_Parametry_Enum_Typ.Tekst
                CfgTyp = "Tekst"
            Case MyApp_CFG_Parametry_Enum_Typ.Liczba_Dodatnia
                CfgTyp = "Liczba_Dodatnia"
            Case MyApp_CFG_Parametry_Enum_Typ.Liczba_z_Ujemnymi
                CfgTyp = "Liczba_z_Ujemnymi"
            Case MyApp_CFG_Parametry_Enum_Typ.Tablica
                CfgTyp = "Tablica"
        End Select

        ' The cases differ only in the name test. For "Druk": Rowna_Sie gives = N'Druk',
        ' Like_Zawiera_Sie gives %Druk%, Like_Zaczyna_Sie_Od gives Druk%, Like_Konczy_Sie_Na gives
        ' %Druk, and Like_Nie_Zawiera gives Not Like %Druk%.
        Select Case _ParametrTyp
            Case JK_CFG_Parametr_Odczytaj_Wartosci_ParametrTyp_Enum.Rowna_Sie
                ' The session ID is fixed to an empty string here and in every mode below.
                Warunek = " CFG_Typ = N'" & CfgTyp & "' and CFG_Baza = N'" & Sql_Tekst(_Baza) & "' and CFG_Parametr = N'" & Sql_Tekst(_Parametr) & "' and CFG_Aplikacja = N'" & Sql_Tekst(_Aplikacja) & "' and CFG_Stanowisko = N'" & Sql_Tekst(_Stanowisko) & "' and CFG_Uzytkownik = N'" & Sql_Tekst(_Uzytkownik) & "' and CFG_SessionID = N'" & "" & "' and CFG_Profil = N'" & Sql_Tekst(_Profil) & "'"
            Case JK_CFG_Parametr_Odczytaj_Wartosci_ParametrTyp_Enum.Like_Zawiera_Sie
                Warunek = " CFG_Typ = N'" & CfgTyp & "' and  CFG_Baza = N'" & Sql_Tekst(_Baza) & "' and CFG_Parametr Like N'%" & Sql_Tekst(_Parametr) & "%' and CFG_Aplikacja = N'" & Sql_Tekst(_Aplikacja) & "' and CFG_Stanowisko = N'" & Sql_Tekst(_Stanowisko) & "' and CFG_Uzytkownik = N'" & Sql_Tekst(_Uzytkownik) & "' and CFG_SessionID = N'" & "" & "' and CFG_Profil = N'" & Sql_Tekst(_Profil) & "'"
            Case JK_CFG_Parametr_Odczytaj_Wartosci_ParametrTyp_Enum.Like_Nie_Zawiera
                Warunek = " CFG_Typ = N'" & CfgTyp & "' and  CFG_Baza = N'" & Sql_Tekst(_Baza) & "' and CFG_Parametr Not Like N'%" & Sql_Tekst(_Parametr) & "%' and CFG_Aplikacja = N'" & Sql_Tekst(_Aplikacja) & "' and CFG_Stanowisko = N'" & Sql_Tekst(_Stanowisko) & "' and CFG_Uzytkownik = N'" & Sql_Tekst(_Uzytkownik) & "' and CFG_SessionID = N'" & "" & "' and CFG_Profil = N'" & Sql_Tekst(_Profil) & "'"
            Case JK_CFG_Parametr_Odczytaj_Wartosci_ParametrTyp_Enum.Like_Zaczyna_Sie_Od
                Warunek = " CFG_Typ = N'" & CfgTyp & "' and  CFG_Baza = N'" & Sql_Tekst(_Baza) & "' and CFG_Parametr Like N'" & Sql_Tekst(_Parametr) & "%' and CFG_Aplikacja = N'" & Sql_Tekst(_Aplikacja) & "' and CFG_Stanowisko = N'" & Sql_Tekst(_Stanowisko) & "' and CFG_Uzytkownik = N'" & Sql_Tekst(_Uzytkownik) & "' and CFG_SessionID = N'" & "" & "' and CFG_Profil = N'" & Sql_Tekst(_Profil) & "'"
            Case JK_CFG_Parametr_Odczytaj_Wartosci_ParametrTyp_Enum.Like_Konczy_Sie_Na
                Warunek = " CFG_Typ = N'" & CfgTyp & "' and  CFG_Baza = N'" & Sql_Tekst(_Baza) & "' and CFG_Parametr Like N'%" & Sql_Tekst(_Parametr) & "' and CFG_Aplikacja = N'" & Sql_Tekst(_Aplikacja) & "' and CFG_Stanowisko = N'" & Sql_Tekst(_Stanowisko) & "' and CFG_Uzytkownik = N'" & Sql_Tekst(_Uzytkownik) & "' and CFG_SessionID = N'" & "" & "' and CFG_Profil = N'" & Sql_Tekst(_Profil) & "'"
        End Select


        Dim Select_DataTable As DataTable = Tabela_Select_Local("CFG_Parametr, CFG_Wartosc", "dbo.JK_CFG", Warunek, "", True, 0, 0)

        For Each row As DataRow In Select_DataTable.Rows
            ' Column values are added as they come from the DataRow, without conversion.
            _L.Add({row.Item("CFG_Parametr"), row.Item("CFG_Wartosc")})
        Next
        ' In the LIKE modes the default is still stored under _Parametr as written. For example,
        ' Like_Zaczyna_Sie_Od "Druk" with no match creates a row named "Druk". Like_Nie_Zawiera
        ' stores and returns no default, since a row named _Parametr is the one it excludes.
        If _L.Count = 0 And _ParametrTyp <> JK_CFG_Parametr_Odczytaj_Wartosci_ParametrTyp_Enum.Like_Nie_Zawiera Then
            ' The same _Typ and scope are passed, so in Rowna_Sie the writer's UPDATE uses the
            ' condition that just matched nothing. It therefore inserts a new row.
            JK_CFG_Parametr_Zapisz_Wartosc_Local(_Parametr:=_Parametr, _Wartosc:=_Dopisz_Wartosc_Jak_Nie_Ma, _Baza:=_Baza, _Aplikacja:=_Aplikacja, _Stanowisko:=_Stanowisko, _Uzytkownik:=_Uzytkownik, _Profil:=_Profil, _Typ:=_Typ)
            ' The default is added in the same name/value shape as a database row, so callers can
            ' treat the result the same either way.
            _L.Add({_Parametr, _Dopisz_Wartosc_Jak_Nie_Ma})
        End If

        Return _L
    End Function

End Module
